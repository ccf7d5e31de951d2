/*
 * Sends one acceptance-or-rejection request to the PAC web service and turns the reply into a
 * Respuesta. Callers fill _AceptacionRechazo with the PAC user, password and request XML, call
 * enviaPeticion, then read Respuesta. The same Respuesta instance lasts for the object's lifetime,
 * so each call changes only the fields set on the path it takes.
 */
using cfdiEltavoCancelacion.Modelos;
using cfdiEltavoCancelacion.wcfAceptacionRechazo;
using System;

namespace cfdiEltavoCancelacion.Clases
{
    public class ConsumeWcfPac
    {

        private AceptacionRechazo _aceptacionRechazo = new AceptacionRechazo();
        public AceptacionRechazo _AceptacionRechazo
        {
            get { return _aceptacionRechazo; }
            set { _aceptacionRechazo = value; }
        }

        /// <summary>
        /// Created once and never replaced, so a second enviaPeticion call overwrites only what its
        /// path sets, and Error or Acuse from an earlier call can remain.
        /// </summary>
        private Respuesta respuesta = new Respuesta();
        public Respuesta Respuesta
        {
            get { return respuesta; }
        }

        public bool enviaPeticion()
        {
            try
            {
                AceptacionRechazoClient proxyAr = new AceptacionRechazoClient();

                UserInfo acceso = new UserInfo();
                RequestInfo peticion = new RequestInfo();
                Resultado result = new Resultado();
                acceso.Usuario = _aceptacionRechazo.UsuarioPac;
                acceso.Contrasena = _aceptacionRechazo.ContrasenaPac;
                peticion.XmlSolicitud = _aceptacionRechazo.XmlCancelacion;

                Resultado resPeticion = new Resultado();
                resPeticion = proxyAr.AceptarRechazar(acceso, peticion);
                // Success means the service answered, so the method returns true even when the
                // folio status says the request itself was rejected.
                if (resPeticion.Success)
                {
                    // Only the first folio of the reply is read; an empty list throws, and the
                    // catch records it as EstatusId 1.
                    respuesta.CanRespuesta = resPeticion.Respuesta.Folios[0].Respuesta;
                    respuesta.EstatusDesc = resPeticion.Respuesta.Folios[0].EstatusDesc;
                    respuesta.EstatusUuid = resPeticion.Respuesta.Folios[0].EstatusUUID;
                    // Status "1000" with answer "Aceptacion" gives EstatusId 2 and with "Rechazo"
                    // gives 3; any other answer leaves EstatusId unchanged and stores no acuse.
                    if (respuesta.EstatusUuid.Equals("1000"))
                    {
                        if (respuesta.CanRespuesta.Equals("Aceptacion"))
                        {
                            respuesta.EstatusId = 2;
                            respuesta.EstatusDesc += "<br><br>Estatus: Cancelación aceptada";
                            respuesta.Acuse = resPeticion.AcuseSat;
                        }
                        else if (respuesta.CanRespuesta.Equals("Rechazo"))
                        {
                            respuesta.EstatusId = 3;
                            respuesta.EstatusDesc += "<br><br>Estatus: Cancelación rechazada";
                            respuesta.Acuse = resPeticion.AcuseSat;
                        }
                    }
                    else
                    {
                        // Any folio status other than "1000" is recorded as 5, and the method
                        // still returns true.
                        respuesta.EstatusId = 5;
                        respuesta.EstatusDesc += "<br><br>Estatus: Petición rechazada.";
                    }
                    return true;
                }
                else
                {
                    // A service-level failure and any exception both end as EstatusId 1, with the
                    // message in Error and a false return.
                    respuesta.EstatusId = 1;
                    respuesta.Error = resPeticion.ErrDesc;
                    return false;
                }
            }
            catch (Exception ex)
            {
                respuesta.EstatusId = 1;
                respuesta.Error = ex.Message;
                return false;
            }


        }

       
    }
}
