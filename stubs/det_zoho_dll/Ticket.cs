// Stand-in for the in-house det_zoho_dll help-desk client (not in the repository): the ticket that
// 002 and 007 fill in and ZohoService posts as JSON with these member names.
namespace det_zoho_dll.Models
{
    public class Ticket
    {
        public string subCategory { get; set; }
        public string dueDate { get; set; }
        public string classification { get; set; }
        public string departmentId { get; set; }
        public string productId { get; set; }
        public string contactId { get; set; }
        public string status { get; set; }
        public string description { get; set; }
        public string priority { get; set; }
        public string subject { get; set; }
        public string phone { get; set; }
        public string email { get; set; }
    }
}
