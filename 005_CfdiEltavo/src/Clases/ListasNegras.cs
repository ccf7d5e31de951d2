/*
 * Data shapes that JavaScriptSerializer fills from the taxpayer query JSON by matching property
 * names. ListasNegras carries the status and the notFound text, and each Descripcion is one
 * listing entry with its publication dates.
 */
using System.Collections.Generic;

namespace CfdiEltavo.Clases
{
    public class ListasNegras
    {
        public string id { get; set; }
        public string notFound { get; set; }
        public List<Descripcion> listRecords { get; set; }
        public string name { get; set; }
        public string rfc { get; set; }
        public string status { get; set; }
        public string type { get; set; }

        public ListasNegras()
        {
        }
    }

    public class Descripcion
    {
        public string dofPubDate { get; set; }
        public string globalDoc { get; set; }
        public string satPubDate { get; set; }
        public string type { get; set; }

        public Descripcion()
        {
        }
    }
}
