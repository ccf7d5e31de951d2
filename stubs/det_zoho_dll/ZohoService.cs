// Stand-in for the in-house det_zoho_dll help-desk client (not in the repository). TrySendTicket
// posts the ticket as JSON to the address in the caller's appSetting UrlZoho (here the stubs/Services
// program); on any failure it returns false and leaves the reason in ERROR_MESSAGE.
using System;
using System.Configuration;
using System.IO;
using System.Net;
using System.Runtime.Serialization.Json;
using System.Text;
using det_zoho_dll.Models;

namespace det_zoho_dll
{
    public class ZohoService
    {
        public string ERROR_MESSAGE { get; private set; } = string.Empty;

        public bool TrySendTicket(Ticket ticket)
        {
            ERROR_MESSAGE = string.Empty;
            try
            {
                string url = ConfigurationManager.AppSettings["UrlZoho"];
                string json;
                using (var ms = new MemoryStream())
                {
                    new DataContractJsonSerializer(typeof(Ticket)).WriteObject(ms, ticket);
                    json = Encoding.UTF8.GetString(ms.ToArray());
                }
                using (var client = new WebClient())
                {
                    client.Encoding = Encoding.UTF8;
                    client.Headers[HttpRequestHeader.ContentType] = "application/json";
                    client.UploadString(url, "POST", json);
                }
                return true;
            }
            catch (Exception ex)
            {
                ERROR_MESSAGE = ex.Message;
                return false;
            }
        }
    }
}
