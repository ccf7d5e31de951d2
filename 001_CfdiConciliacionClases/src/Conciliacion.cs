/*
 * Reconciles cfdi payment comprobantes (the pago10 complement) and egreso comprobantes against
 * stored documents through DataAccess, and hands payment batches to PublicarPago. A caller fills
 * the public properties first: connection strings, user, the loaded XmlDoc or the
 * DoctosRelacionados and CfdiRelacionados arrays, and TotalEgreso. It then calls one Cargar
 * method, and on a false return reads ErrorClase, ErrorMetodo, ErrorCodigo and Resultado, which
 * each failing path sets together. The Crp and Egreso loaders validate every entry, reject
 * duplicates, then reconcile entry by entry. They keep the arrays in fields so RollBackCrp or
 * RollBackEgreso can later reverse the same entries with the same amounts.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Linq;

namespace CfdiConciliacion.Clases
{
    public class Conciliacion
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public Conciliacion() { }

        /// <summary>
        /// Set by the first Dispose call so that later calls, including the one CargarPago makes in
        /// its finally block, return without running cleanup again.
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Método dispose
        /// </summary>
        public void Dispose()
        {
            // Runs the managed cleanup first. It then tells the runtime to skip the finalizer,
            // because the work the finalizer would do is already done.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Método dispose virtual
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // A second or later call returns at once, so Reset runs at most once per instance.
            if (disposed == true)
                return;

            // Reset is reached only from an explicit Dispose; the finalizer passes false and skips
            // it.
            if (disposing)
            {
                //Clean up managed objects
                this.Reset();
            }
            this.disposed = true;
        }

        /// <summary>
        /// Runs only if Dispose was never called. It passes false, so only the disposed flag
        /// changes.
        /// </summary>
        ~Conciliacion()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Setear valores a sus estado original
        /// </summary>
        private void Reset()
        {
            try
            {
                
            }
            catch (Exception) { }
        }

        /// <summary>
        /// Only read through Version; nothing in this class changes it.
        /// </summary>
        private string strVersion = "v1.19.11.08";
        /// <summary>
        /// Versión de la dll
        /// </summary>
        public string Version
        {
            get { return this.strVersion; }
        }

        /// <summary>
        /// ErrorClase, ErrorMetodo and ErrorCodigo are written only on failure paths and never
        /// cleared. After a successful call they still hold whatever the last failure left.
        /// </summary>
        private string strErrorClase = String.Empty;
        /// <summary>
        /// Nombre de la clase que genera el error
        /// </summary>
        public string ErrorClase
        {
            get { return this.strErrorClase; }
        }

        private string strErrorMetodo = String.Empty;
        /// <summary>
        /// Nombre del método que genera la excepción del tipo System.Exception
        /// </summary>
        public string ErrorMetodo
        {
            get { return this.strErrorMetodo; }
        }

        private string strErrorCodigo = String.Empty;
        /// <summary>
        /// Código del error
        /// </summary>
        public string ErrorCodigo
        {
            get { return this.strErrorCodigo; }
        }

        /// <summary>
        /// Holds HTML-style text joined with &lt;br&gt;. Exception messages appended to it have
        /// single quotes, slashes and newlines removed first.
        /// </summary>
        private string strResultado = String.Empty;
        /// <summary>
        /// Mensaje resultado de la operación
        /// </summary>
        public string Resultado
        {
            get { return this.strResultado; }
        }

        /// <summary>
        /// Validar si la app está corriendo en local o en la nube
        /// </summary>
        private bool boolLocal = true;
        /// <summary>
        /// Picks the local or the cloud branch in DesbloqueoUsuario; it starts as true, so the
        /// local branch runs unless a caller sets it false.
        /// </summary>
        public bool Local
        {
            get { return this.boolLocal; }
            set { boolLocal = value; }
        }

        /// <summary>
        /// Id del usuario
        /// </summary>
        private string strUsuarioId = String.Empty;
        public string UsuarioId
        {
            get { return this.strUsuarioId; }
            set { strUsuarioId = value; }
        }

        /// <summary>
        /// Passed to PublicarPago in CargarPago, to insBitacora and to both unlock calls.
        /// </summary>
        private string strUsuario = String.Empty;
        public string Usuario
        {
            get { return this.strUsuario; }
            set { strUsuario = value; }
        }

        /// <summary>
        /// Establece la cadena de conexión a la base de datos 
        /// </summary>
        private string strConexion = String.Empty;
        /// <summary>
        /// Copied into every DataAccess instance and into PublicarPago, so it must be set before
        /// any Cargar, RollBack or InsBitacora call.
        /// </summary>
        public string Conexion
        {
            get { return this.strConexion; }
            set { this.strConexion = value; }
        }

        private string strConexionLic = String.Empty;
        /// <summary>
        /// Read only by DesbloqueoUsuario, which hands it to DataAccess next to Conexion.
        /// </summary>
        public string ConexionLic
        {
            get { return this.strConexionLic; }
            set { this.strConexionLic = value; }
        }

        /// <summary>
        /// Ruta del xml
        /// </summary>
        private string strFileName = String.Empty;
        /// <summary>
        /// Sent as the file name in the bitácora row written by InsBitacora.
        /// </summary>
        public string FileNameWithExt
        {
            get { return this.strFileName; }
            set { this.strFileName = value; }
        }

        /// <summary>
        /// Xml del comprobante timbrada
        /// </summary>
        private MemoryStream msFile = new MemoryStream();
        /// <summary>
        /// InsBitacora stores MsFile.ToArray(), which copies the whole buffer whatever the stream
        /// Position is. An untouched default stream gives an empty array.
        /// </summary>
        public MemoryStream MsFile
        {
            get { return this.msFile; }
            set { msFile = value; }
        }

        /// <summary>
        /// Error al guardar algunos de los uuid's.
        /// </summary>
        private string strUuidsError = String.Empty;
        
        /// <summary>
        /// Error al guardar algunos de los uuid's.
        /// </summary>
        public string UuidsError
        {
            // Built as one UUID per line with a <br> after each. CargarCrp, CargarArrCrp and
            // CargarArrEgreso reset it at the start; in CargarPago it comes from PublicarPago.
            get { return this.strUuidsError; }
        }

        /// <summary>
        /// Uuid's guardados correctamente.
        /// </summary>
        private List<string> listUuidsCorrecto = new List<string>();
        /// <summary>
        /// CargarPago replaces this list with PublicarPago's own list, so the caller sees that
        /// object and not the one created here.
        /// </summary>
        public List<string> UuidsCorrecto
        {
            get { return this.listUuidsCorrecto; }
        }

        /// <summary>
        /// Clase Xml
        /// </summary>
        private XmlDocument xmlDoc = new XmlDocument();

        /// <summary>
        /// Clase Xml
        /// </summary>
        public XmlDocument XmlDoc
        {
            // CargarCrp and CargarEgreso only query this document, so the caller must load the
            // comprobante into it first. On the empty default, CargarCrp finds no Pago nodes and
            // returns true with an empty array, while CargarEgreso fails with CRP120-1.
            get { return this.xmlDoc; }
            set { this.xmlDoc = value; }
        }

        /// <summary>
        /// Conjunton [] de DOctos Relacionados
        /// </summary>
        private ClassDoctoRelacionado[] arrDoctoRel;

        /// <summary>
        /// Conjunton[] de DOctos Relacionados
        /// </summary>
        public ClassDoctoRelacionado[] DoctosRelacionados
        {
            // Filled by CargarCrp from the XML or set directly by the caller before CargarArrCrp.
            // RollBackCrp reads it afterwards, so replacing it between a load and a rollback
            // changes what gets reversed.
            get { return this.arrDoctoRel; }
            set { this.arrDoctoRel = value; }
        }

        /// <summary>
        /// Conjunton [] de Cfdi Relacionados
        /// </summary>
        private ClassCfdiRelacionados[] arrCfdiRel;

        /// <summary>
        /// Conjunton[] de Cfdi Relacionados
        /// </summary>
        public ClassCfdiRelacionados[] CfdiRelacionados
        {
            // CargarEgreso builds a one-element array here, and the caller can supply a longer one
            // for CargarArrEgreso. RollBackEgreso reverses whatever it holds.
            get { return this.arrCfdiRel; }
            set { this.arrCfdiRel = value; }
        }

        /// <summary>
        /// Conjunton[] de Pagos
        /// </summary>
        private ClassPago[] arrPagos;
        public ClassPago[] Pagos
        {
            get { return this.arrPagos; }
            set { this.arrPagos = value; }
        }

        /// <summary>
        /// Total Egreso
        /// </summary>
        private decimal decTotalEgreso = 0;
        /// <summary>
        /// Used only by CargarArrEgreso, which rejects the default 0 and requires the Monto values
        /// to add up to exactly this total.
        /// </summary>
        public decimal TotalEgreso
        {
            get { return this.decTotalEgreso; }
            set { this.decTotalEgreso = value; }
        }

        /// <summary>
        /// Hands Pagos and Usuario to PublicarPago.ProcesarPago and copies back its result text and
        /// UUID lists. When at least one UUID was saved, it writes a bitácora entry with the stored
        /// file bytes. It returns false if processing, the bitácora or anything else throws, and
        /// Dispose runs at the end in every case.
        /// </summary>
        public bool CargarPago()
        {
            PublicarPago clsPublicarPago = new PublicarPago();
            clsPublicarPago.Conexion = this.Conexion;
            bool boolCorrecto = true;
            try
            {
                // The three error fields are copied only when processing reports failure.
                // Resultado and the UUID lists are copied either way, since a partial success can
                // still save some UUIDs.
                if (!clsPublicarPago.ProcesarPago(this.arrPagos, this.strUsuario))
                {
                    strErrorClase = clsPublicarPago.ErrorClase;
                    strErrorMetodo = clsPublicarPago.ErrorMetodo;
                    strErrorCodigo = clsPublicarPago.ErrorCodigo;
                    boolCorrecto = false;
                }

                strResultado = clsPublicarPago.Resultado;
                listUuidsCorrecto = clsPublicarPago.UuidsCorrecto;
                strUuidsError = clsPublicarPago.UuidsError;

                // The bitácora entry depends only on whether any UUID was saved. It can run even
                // after ProcesarPago returned false, and if InsBitacora fails its error fields
                // overwrite the ones copied above.
                if (listUuidsCorrecto.Count > 0)
                {
                    if (!InsBitacora())
                        boolCorrecto = false;
                }
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "CargarPago";
                strErrorCodigo = "CRP100-9001";
                // Any exception, including one from the PublicarPago constructor path or from
                // InsBitacora's caller side, ends here with code CRP100-9001 and the sanitized
                // message chain.
                strResultado = "Error al leer el documento del pago. <br> Documento con estructura incorrecta <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                boolCorrecto = false;
            }
            finally
            {
                // Marks this instance disposed and suppresses its finalizer; no field is cleared
                // by it.
                Dispose();
            }
            return boolCorrecto;
        }

        /// <summary>
        /// Reads every Pago node of the loaded XmlDoc and turns each of its DoctoRelacionado
        /// children into an entry with the stored CfdId. The whole list is validated before any
        /// reconciliation starts. It stops at the first ConciliaCRP failure, leaving earlier
        /// entries applied, which is why the array is kept for RollBackCrp.
        /// </summary>
        public bool CargarCrp()
        {
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            int TotalPago;
            strUuidsError = String.Empty;
            List<ClassDoctoRelacionado> listDoctoRel = new List<ClassDoctoRelacionado>();
            try
            {
                XmlNamespaceManager ns = new XmlNamespaceManager(xmlDoc.NameTable);
                ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");
                ns.AddNamespace("pago10", "http://www.sat.gob.mx/Pagos");

                //Obtenemos la cantidad Nodos Pagos
                TotalPago = xmlDoc.SelectNodes("/cfdi:Comprobante/cfdi:Complemento/pago10:Pagos/pago10:Pago", ns).Count;
                // XPath positions start at 1, so i runs from 1 to the node count to address each
                // Pago[i] in order.
                for (int i = 1; i <= TotalPago; i++)
                {
                    // Selects only the DoctoRelacionado children of the i-th Pago, so each
                    // document keeps its link to its own payment's Monto below.
                    string xpathDoctoRel = "/cfdi:Comprobante/cfdi:Complemento/pago10:Pagos/pago10:Pago[" + i.ToString() + "]/pago10:DoctoRelacionado";

                    // A Pago without any DoctoRelacionado stops the whole load with CRP110-1
                    // before later payments are read.
                    if (xmlDoc.SelectSingleNode(xpathDoctoRel, ns) == null)
                    {
                        strErrorClase = "Conciliacion";
                        strErrorMetodo = "Buscar nodo DoctoRelacionado";
                        strErrorCodigo = "CRP110-1";
                        strResultado = "No se encontro el nodo Docto relacionado " + xpathDoctoRel;
                        return false;
                    }

                    //Obtener nodos DoctoRelacionado por pago
                    XmlNodeList nodeListDoctoRelacionado = xmlDoc.SelectNodes(xpathDoctoRel, ns);
                    //Obtenemos la lista de nodos DoctoRelacionado            
                    for (int j = 0; j <= nodeListDoctoRelacionado.Count - 1; j++)
                    {
                        decimal ImpPagado = 0;
                        string IdDocumento = nodeListDoctoRelacionado.Item(j).Attributes.GetNamedItem("IdDocumento").Value;
                        // A missing NumParcialidad counts as 1. A value that is not an integer
                        // makes Int32.Parse throw, which lands in the catch with CRP110-9001. A
                        // missing IdDocumento throws there as well, through the null attribute.
                        int NumParcialidad = nodeListDoctoRelacionado.Item(j).Attributes.GetNamedItem("NumParcialidad") == null ? 1 : Int32.Parse(nodeListDoctoRelacionado.Item(j).Attributes.GetNamedItem("NumParcialidad").Value);

                        // Without ImpPagado the document takes the full Monto of its parent Pago.
                        // For example, a Pago with Monto 1500.00 and one DoctoRelacionado lacking
                        // ImpPagado yields ImpPagado 1500.00. decimal.Parse uses the current
                        // culture's separators.
                        if (nodeListDoctoRelacionado.Item(j).Attributes.GetNamedItem("ImpPagado") == null)
                            ImpPagado = decimal.Parse(xmlDoc.SelectSingleNode("/cfdi:Comprobante/cfdi:Complemento/pago10:Pagos/pago10:Pago[" + i.ToString() + "]", ns).Attributes.GetNamedItem("Monto").Value);
                        else
                            ImpPagado = decimal.Parse(nodeListDoctoRelacionado.Item(j).Attributes.GetNamedItem("ImpPagado").Value);

                        string CfdId;
                        // A failed validation only adds a line to strUuidsError and the loop goes
                        // on, so the final message lists every failing UUID at once instead of
                        // only the first.
                        if (!dataAccess.ValidarCRP(IdDocumento, ImpPagado, NumParcialidad, out CfdId))
                        {
                            strUuidsError += "UUID: " + IdDocumento + " - " + dataAccess.Error + "<br>";
                        }

                        //Agregar DoctoRelacionado a nuestra lista {IdDocumento,NumParcialidad,ImpPagado}
                        ClassDoctoRelacionado doctoRel = new ClassDoctoRelacionado() { CfdId = CfdId, IdDocumento = IdDocumento, NumParcialidad = NumParcialidad, ImpPagado = ImpPagado };
                        // The entry is added even when its validation failed, with whatever CfdId
                        // ValidarCRP returned. The error check after the loops then returns before
                        // any of them is used.
                        listDoctoRel.Add(doctoRel);
                    }
                }

                //Si existen errores en la validación del CRP
                if (strUuidsError.Length > 0)
                {
                    // Reached when at least one UUID failed validation; Resultado carries the full
                    // accumulated list, and no reconciliation has happened yet.
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "ValidarCRP";
                    strErrorCodigo = "CRP110-2";
                    strResultado = "El CRP contiene errores.<br><br>" + strUuidsError;
                    return false;
                }

                // The array is stored before the duplicate check and the reconciliation loop, so
                // RollBackCrp can see exactly the entries that were about to be applied.
                arrDoctoRel = listDoctoRel.ToArray();

                //Validar si existen dos CRP con igual facturas, parcialidad y monto
                if (arrDoctoRel.GroupBy(x => new { x.IdDocumento, x.ImpPagado, x.NumParcialidad }).Any(g => g.Count() > 1))
                {
                    // Two entries count as duplicates only when IdDocumento, ImpPagado and
                    // NumParcialidad all match. For example, two rows for one UUID with 500.00 and
                    // parcialidad 2 form a group of 2 and fail, while 500.00 with parcialidades 2
                    // and 3 pass.
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "Validar duplicados CRP";
                    strErrorCodigo = "CRP110-3";
                    strResultado = "La lista de CRP contiene duplicados.";
                    return false;
                }

                for (int i = 0; i <= arrDoctoRel.Length - 1; i++)
                {
                    // Entries are applied in array order and the loop returns at the first
                    // failure. Entries before it stay applied in the data store until RollBackCrp
                    // is called.
                    if (!dataAccess.ConciliaCRP(arrDoctoRel[i].CfdId, arrDoctoRel[i].NumParcialidad, arrDoctoRel[i].ImpPagado))
                    {
                        strErrorClase = "DataAccess";
                        strErrorMetodo = "ConciliaCRP";
                        strErrorCodigo = "CRP110-4";
                        strResultado = dataAccess.Error;
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "CargarCrp";
                strErrorCodigo = "CRP110-9001";
                // Covers XPath, parsing, missing-attribute and DataAccess exceptions alike, each
                // reported as CRP110-9001 with the inner message appended when there is one.
                strResultado = "Error al leer el CRP. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Carga la lista de DoctoRelacionados previamente agregadas al arreglo de DoctorRelacionados[]
        /// </summary>
        /// <returns></returns>
        public bool CargarArrCrp()
        {
            // Runs the same validate, duplicate-check and reconcile sequence as CargarCrp, but on
            // entries the caller put in DoctosRelacionados instead of reading XML. Its error codes
            // use the CRP111 series.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                strUuidsError = String.Empty;
                // A null array fails with CRP111-1. An empty array passes every step and returns
                // true without touching the data store.
                if (arrDoctoRel == null)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "CargarArrCrp";
                    strErrorCodigo = "CRP111-1";
                    strResultado = "No hay lista de CRP para procesar.";
                    return false;
                }

                for (int i = 0; i <= arrDoctoRel.Length - 1; i++)
                {
                    string CfdId;
                    // Every entry is validated before any is reconciled, and the errors are
                    // gathered across all entries as in CargarCrp.
                    if (!dataAccess.ValidarCRP(arrDoctoRel[i].IdDocumento, arrDoctoRel[i].ImpPagado, arrDoctoRel[i].NumParcialidad, out CfdId))
                    {
                        strUuidsError += "UUID: " + arrDoctoRel[i].IdDocumento + " - " + dataAccess.Error + "<br>";
                    }
                    // Writes the looked-up CfdId back into the caller's own objects. Both
                    // ConciliaCRP below and RollBackCrp later rely on this value.
                    arrDoctoRel[i].CfdId = CfdId;
                }

                //Si existen errores en la validación del CRP
                if (strUuidsError.Length > 0)
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "ValidarCRP";
                    strErrorCodigo = "CRP111-2";
                    strResultado = "El CRP contiene errores.<br><br>" + strUuidsError;
                    return false;
                }

                //Validar si existen dos CRP con igual facturas, parcialidad y monto
                if (arrDoctoRel.GroupBy(x => new { x.IdDocumento, x.ImpPagado, x.NumParcialidad }).Any(g => g.Count() > 1))
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "Validar duplicados CRP";
                    strErrorCodigo = "CRP111-3";
                    strResultado = "La lista de CRP contiene duplicados.";
                    return false;
                }

                // Stops at the first failing entry with CRP111-4; earlier entries remain applied
                // until RollBackCrp reverses them.
                for (int i = 0; i <= arrDoctoRel.Length - 1; i++)
                {
                    if (!dataAccess.ConciliaCRP(arrDoctoRel[i].CfdId, arrDoctoRel[i].NumParcialidad, arrDoctoRel[i].ImpPagado))
                    {
                        strErrorClase = "DataAccess";
                        strErrorMetodo = "ConciliaCRP";
                        strErrorCodigo = "CRP111-4";
                        strResultado = dataAccess.Error;
                        return false;
                    }
                }
                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "CargarArrCrp";
                strErrorCodigo = "CRP111-9001";
                strResultado = "Error al leer el CRP. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Validar y asignar valor el CfdRelacionado y totalAsignar para Egreso
        /// </summary>
        /// <returns></returns>
        public bool CargarEgreso()
        {
            // Reads the single CfdiRelacionado UUID and the comprobante Total from XmlDoc and
            // stores them as a one-element CfdiRelacionados array. It then validates the amount
            // against the related document and applies it with ConciliaEgreso.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                //Namespace
                XmlNamespaceManager ns = new XmlNamespaceManager(xmlDoc.NameTable);
                ns.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3");

                //Verificar que el Egreso tenga cfdi relacionado
                string xpathCfdiRelacionado = "/cfdi:Comprobante/cfdi:CfdiRelacionados/cfdi:CfdiRelacionado";
                // The node must be present; zero matches ends with CRP120-1 before the count check
                // below.
                if (xmlDoc.SelectNodes(xpathCfdiRelacionado, ns).Count == 0)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "CargarEgreso";
                    strErrorCodigo = "CRP120-1";
                    strResultado = "El comprobante no contiene el nodo /cfdi:Comprobante/cfdi:CfdiRelacionados/cfdi:CfdiRelacionado";
                    return false;
                }

                int TotalCfdiRelacionado = xmlDoc.SelectNodes(xpathCfdiRelacionado, ns).Count;
                // Exactly one related UUID is accepted here. Several related documents go through
                // CargarArrEgreso, where each gets its own Monto.
                if (TotalCfdiRelacionado > 1)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "CargarEgreso";
                    strErrorCodigo = "CRP120-2";
                    strResultado = "El documento contiene mas de un cfdi Relacionado.";
                    return false;
                }

                //Inicializar arreglo
                arrCfdiRel = new ClassCfdiRelacionados[TotalCfdiRelacionado];

                // Only one object is created. Later changes to it, such as the CfdId set after
                // validation, are seen through arrCfdiRel[0] by RollBackEgreso.
                ClassCfdiRelacionados cfdiRelacionados = new ClassCfdiRelacionados();

                cfdiRelacionados.CfdiRelacionado = xmlDoc.SelectSingleNode(xpathCfdiRelacionado, ns).Attributes.GetNamedItem("UUID").Value;
                // The amount applied is the comprobante's own Total and not a per-relation value.
                // A missing Total attribute or an unparseable number throws into the catch as
                // CRP120-9001.
                cfdiRelacionados.Monto = decimal.Parse(xmlDoc.SelectSingleNode("/cfdi:Comprobante", ns).Attributes.GetNamedItem("Total").Value);

                // The array is filled before validation, so after a validation failure
                // RollBackEgreso would find this entry with a null CfdId.
                arrCfdiRel[0] = cfdiRelacionados;

                string CfdId;
                if (!dataAccess.ValidarEgreso(cfdiRelacionados.CfdiRelacionado, cfdiRelacionados.Monto, out CfdId))
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "GetCfdIdByUUID";
                    strErrorCodigo = "CRP120-3";
                    strResultado = dataAccess.Error;
                    return false;
                }

                // Stored on the shared object so that RollBackEgreso later uses the same CfdId
                // that ConciliaEgreso receives next.
                cfdiRelacionados.CfdId = CfdId;

                // A failure here is reported with CRP120-4, with DataAccess's message appended to
                // the fixed text.
                if (!dataAccess.ConciliaEgreso(CfdId, cfdiRelacionados.Monto))
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "ConciliaEgreso";
                    strErrorCodigo = "CRP120-4";
                    strResultado = "No fue posible actualizar el saldo compensado del ingreso.<br>Descripción: " + dataAccess.Error;
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "CargarEgreso";
                strErrorCodigo = "CRP120-9001";
                strResultado = "Error al leer el cfdi Relacionado. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Carga la lita ClassCfdiRelacionados[] de Egresos
        /// </summary>
        /// <returns></returns>
        public bool CargarArrEgreso()
        {
            // Processes caller-supplied CfdiRelacionados in order: a non-null array and a nonzero
            // TotalEgreso, an exact sum match, per-entry validation with gathered errors, a
            // duplicate check, then reconciliation that stops at the first failure.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                strUuidsError = String.Empty;
                if (arrCfdiRel == null)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "CargarArrEgreso";
                    strErrorCodigo = "CRP130-1";
                    strResultado = "No hay lista de Egresos para procesar.";
                    return false;
                }
                // Checked before the sum, so the default 0 fails here with CRP130-2 rather than as
                // a sum mismatch.
                if (this.decTotalEgreso == 0)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "CargarArrEgreso";
                    strErrorCodigo = "CRP130-2";
                    strResultado = "No se ha específicado el total del egreso.";
                    return false;
                }

                // The comparison is exact decimal equality. Entries of 300.00 and 200.00 against a
                // TotalEgreso of 500.00 pass, while 499.99 fails with CRP130-3. An empty array
                // sums to 0 and, given a nonzero total, always fails here.
                decimal TotalAsigando = arrCfdiRel.Sum(item => item.Monto);
                if (TotalAsigando != this.decTotalEgreso)
                {
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "GetCfdIdByUUID";
                    strErrorCodigo = "CRP130-3";
                    strResultado = "El total del egreso no es igual a los montos asignados";
                    return false;
                }

                for (int i = 0; i <= arrCfdiRel.Length - 1; i++)
                {
                    string CfdId;
                    // A failing entry adds its UUID and the DataAccess message to strUuidsError,
                    // and the loop moves on to the next.
                    if (!dataAccess.ValidarEgreso(arrCfdiRel[i].CfdiRelacionado, arrCfdiRel[i].Monto, out CfdId))
                    {
                        strUuidsError += "CfdiRelacionado: " + arrCfdiRel[i].CfdiRelacionado + " - " + dataAccess.Error + "<br>";
                    }
                    // The CfdId is written back into the caller's objects for ConciliaEgreso and
                    // RollBackEgreso. For an entry that failed validation it is the value
                    // ValidarEgreso returned.
                    arrCfdiRel[i].CfdId = CfdId;
                }

                //Si existen errores en la validación del CRP
                if (strUuidsError.Length > 0)
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "ValidarEgreso";
                    strErrorCodigo = "CRP130-4";
                    strResultado = "El egreso contiene errores.<br><br>" + strUuidsError;
                    return false;
                }

                //Validar si existen dos CRP con igual facturas y monto
                if (arrCfdiRel.GroupBy(x => new { x.CfdiRelacionado, x.Monto }).Any(g => g.Count() > 1))
                {
                    // Duplicates are matched on UUID and Monto together, so the same UUID listed
                    // with two different amounts is accepted.
                    strErrorClase = "Conciliacion";
                    strErrorMetodo = "Validar duplicados CRP";
                    strErrorCodigo = "CRP130-5";
                    strResultado = "La lista de Egresos contiene duplicados.";
                    return false;
                }

                for (int i = 0; i <= arrCfdiRel.Length - 1; i++)
                {
                    // Entries are applied in array order and processing ends at the first failure.
                    // The fixed CRP130-6 message does not include the DataAccess error, and
                    // entries already applied need RollBackEgreso.
                    if (!dataAccess.ConciliaEgreso(arrCfdiRel[i].CfdId, arrCfdiRel[i].Monto))
                    {
                        strErrorClase = "DataAccess";
                        strErrorMetodo = "ConciliaEgreso";
                        strErrorCodigo = "CRP130-6";
                        strResultado = "Comprobante Valido.<br>No fue posible actualizar el comprobante de Pagos.";
                        return false;
                    }
                }

                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "CargarArrEgreso";
                strErrorCodigo = "CRP130-9001";
                strResultado = "Error al leer los cfdi Relacionados. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Deshacer cambios de carga del CRP
        /// </summary>
        /// <returns></returns>
        public bool RollBackCrp()
        {
            // Reverses every DoctosRelacionados entry with its stored CfdId, NumParcialidad and
            // ImpPagado, so it should run after a CargarCrp or CargarArrCrp that filled the array.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                // A null array, for instance when no load has run, fails with CRP140-2; an empty
                // array returns true.
                if (this.arrDoctoRel != null)
                {
                    for (int i = 0; i <= this.arrDoctoRel.Length - 1; i++)
                    {
                        // The loop stops at the first entry that cannot be reversed, and the
                        // entries after it stay unreversed. Entries the load never reached are
                        // still included in the loop.
                        if (!dataAccess.RollBackCrp(this.arrDoctoRel[i].CfdId, this.arrDoctoRel[i].NumParcialidad, this.arrDoctoRel[i].ImpPagado))
                        {
                            strErrorClase = "DataAccess";
                            strErrorMetodo = "RollBackCrp";
                            strErrorCodigo = "CRP140-1";
                            strResultado = dataAccess.Error;
                            return false;
                        }
                    }
                }
                else
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "RollBackCrp";
                    strErrorCodigo = "CRP140-2";
                    strResultado = "No hay lista de DoctoRelacionado guardada en memoria para realizar el roll back.";
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "RollBackCrp";
                strErrorCodigo = "CRP140-9001";
                strResultado = "Error al hacer roll back a la carga del crp. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Deshacer cambios de carga del egreso
        /// </summary>
        /// <returns></returns>
        public bool RollBackEgreso()
        {
            // Reverses each CfdiRelacionados entry with its CfdId and Monto, in array order, the
            // same way RollBackCrp handles payment entries.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                if (this.arrCfdiRel != null)
                {
                    for (int i = 0; i <= this.arrCfdiRel.Length - 1; i++)
                    {
                        // Ends at the first failure with CRP150-1, and later entries are not
                        // attempted.
                        if (!dataAccess.RollBackEgreso(this.arrCfdiRel[i].CfdId, this.arrCfdiRel[i].Monto))
                        {
                            strErrorClase = "DataAccess";
                            strErrorMetodo = "RollBackEgreso";
                            strErrorCodigo = "CRP150-1";
                            strResultado = dataAccess.Error;
                            return false;
                        }
                    }
                }
                else
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "RollBackEgreso";
                    strErrorCodigo = "CRP150-2";
                    strResultado = "No hay lista de CfdiRelacionado guardado en memoria para realizar el roll back.";
                    return false;
                }

                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "RollBackEgreso";
                strErrorCodigo = "CRP150-9001";
                strResultado = "Error al hacer roll back a la carga del egreso. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }
        }

        /// <summary>
        /// Ejecutar desbloqueo de datos
        /// </summary>
        /// <returns></returns>
        public bool DesbloqueoUsuario()
        {
            // Calls the local or the cloud unlock in DataAccess for Usuario and UsuarioId,
            // depending on Local. Both connection strings are passed along before either call.
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            dataAccess.ConexionLic = this.strConexionLic;
            try
            {
                // Only one branch runs. Each branch has its own error code, CRP160-1 for local and
                // CRP160-2 for cloud, so the caller can tell which call failed.
                if (this.Local)
                {
                    if (!dataAccess.desbloqueoUsuarioLocal(this.Usuario, this.UsuarioId))
                    {
                        strErrorClase = "DataAccess";
                        strErrorMetodo = "DesbloqueoUsuario";
                        strErrorCodigo = "CRP160-1";
                        strResultado = dataAccess.Error;
                        return false;
                    }
                }
                else
                {
                    if (!dataAccess.desbloqueoUsuarioNube(this.Usuario, this.UsuarioId))
                    {
                        strErrorClase = "DataAccess";
                        strErrorMetodo = "DesbloqueoUsuario";
                        strErrorCodigo = "CRP160-2";
                        strResultado = dataAccess.Error;
                        return false;
                    } 
                }
                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "DesbloqueoUsuario";
                strErrorCodigo = "CRP160-9001";
                strResultado = "Error al intentar desbloquear al usuario. <br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");


                return false;
            }

        }

        /// <summary>
        /// Writes one bitácora row from FileNameWithExt, Usuario and the full contents of MsFile.
        /// CargarPago calls it after saving UUIDs, and callers can also call it directly.
        /// </summary>
        public bool InsBitacora()
        {
            DataAccess dataAccess = new DataAccess();
            dataAccess.Conexion = this.strConexion;
            try
            {
                // ToArray copies the stream's whole buffer, so this works even if the stream
                // Position is at the end after writing.
                if (!dataAccess.insBitacora(this.strFileName, this.strUsuario, this.msFile.ToArray()))
                {
                    strErrorClase = "DataAccess";
                    strErrorMetodo = "insBitacora";
                    strErrorCodigo = "CRP170-1";
                    strResultado = dataAccess.Error;
                    return false;
                }
                return true;
            }
            catch (Exception e)
            {
                strErrorClase = "Conciliacion";
                strErrorMetodo = "insBitacora";
                strErrorCodigo = "CRP170-9001";
                strResultado = "Error al insertar la bitacora.<br>" + e.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                if (e.InnerException != null)
                    strResultado += "<br>" + e.InnerException.Message.ToString().Replace("'", "").Replace("/", "").Replace(Environment.NewLine, " ");
                return false;
            }

        }
    }
}
