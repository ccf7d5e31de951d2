#Region " Imports "

Imports System.IO
Imports System.Data
Imports cfdWebRecepcionDoc.digitalSign
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Text
Imports Control
Imports System.Xml
Imports CfdiEltavo.Clases
Imports System.Configuration
Imports cleanXml

#End Region

''' <summary>
''' Validates one uploaded invoice through the Eltavo component, stores it, updates the issuer's
''' blacklist status, and can log and email the result. validarXML resets the per-file state on each
''' call, so an instance handles one file at a time.
''' </summary>
Public Class ValidarCFD

#Region " Atributos "

    'CLASES
    Dim Mail As New Mail()
    Dim DataAccess As New DataAccess()

    'STRINGS

    Private _cfdid As String = String.Empty
    ''' <summary>
    ''' After validation this object holds the parsed invoice; its RfcEmisor, Serie, Folio and Uuid
    ''' feed the log names, the email and the PDF.
    ''' </summary>
    Private _dllValidacion As New Eltavo()
    Private limpieza As New limpiezaXml
    Private strError As String = String.Empty
    Private _EstatusLN As String = String.Empty


    Dim c As New Start
    Dim xmlDoc As New XmlDocument

    'VARIABLES PUBLICAS (GET/SET)
    Public _resultado As String = String.Empty
    Public _strFileName As String = String.Empty
    Public _strXMLo As String = String.Empty
    Public _strEstatus As String = String.Empty
    Public _strRfcReceptor As String = String.Empty
    Public _arrValidacion(,) As String
    Public _boolCfdi As Boolean = False
    Public _boolProceso As Boolean = True
    'variable de error de la DB
    Public _dbError As String = String.Empty
    ''' <summary>
    ''' These keys are read when the object is built; a missing key makes ToString run on Nothing,
    ''' so construction throws.
    ''' </summary>
    Public _strAppId = System.Configuration.ConfigurationManager.AppSettings("idAp").toString.trim()
    Public _strPathEsquema = System.Configuration.ConfigurationManager.AppSettings("PathEsquema").toString.trim()
    Public _strPathEstilos = System.Configuration.ConfigurationManager.AppSettings("PathEstilos").toString.trim()
    Public _strSqlConexion = System.Configuration.ConfigurationManager.AppSettings("cadena").toString.trim()
    Public _strSqlTimeOut = System.Configuration.ConfigurationManager.AppSettings("TimeOut").toString.trim()
    ''' <summary>
    ''' Kept as text and used directly in If, where VB converts it to Boolean, so it must read
    ''' True/False or a number, or validarXML ends in its Catch.
    ''' </summary>
    Public strListasNegras = System.Configuration.ConfigurationManager.AppSettings("listasNegras").toString.trim()
    Public _strRfcEmisor As String = String.Empty


    ''' <summary>
    ''' Almacen del estatus de listas negras que nos lanzan como salida la dll.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EstatusLN As String
        Get
            Return _EstatusLN
        End Get
        Set(value As String)
            _EstatusLN = value
        End Set
    End Property

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Funcion que permite guardar los cfd 
    ''' en la base de datos y detectar 
    ''' si exite un Cfdi depositado o no
    ''' </summary>
    ''' <param name="xml">Contenido del cfd </param>
    ''' <param name="fileName">nombre del Archivo</param>
    ''' <returns>Boleano</returns>
    ''' <remarks></remarks>
    Public Function validarXML(ByVal xml As String, ByVal fileName As String) As Boolean
        Try
            Dim table As New DataTable()

            'limpia las variables
            Me.limpiarVariables()

            Me._strFileName = fileName.Trim()
            Me._strXMLo = xml
            ' Success text is assumed up front and replaced by whichever step fails.
            Me._resultado = "Comprobante Valido<br><br>Comprobante guardado correctamente" + "<br><br>" + _dllValidacion.VersionDll

            'CARGA LAS VARIABLES PARA VALIDAR LOS XML
            If Not Me.CargaVariables() Then
                Me._boolProceso = False
                Me.escribirLog()
            End If

            If Me._boolProceso Then
                ' Runs only when CargaVariables loaded the XML, filters, licence and flags the
                ' component needs.
                If Not _dllValidacion.Comprobante_Validar() Then

                    ' Apostrophes and line breaks are stripped and the parts joined with <br>,
                    ' which escribirLog turns back into line breaks.
                    Me._resultado = _dllValidacion.Resultado().Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ") + "<br><br>" + _dllValidacion.VersionDll() + "<br>" + _dllValidacion.ErrorCode + "<br>" + _dllValidacion.ErrorMetodo + "<br>" + _dllValidacion.RechazoId()

                    Me._boolProceso = False
                    Me.escribirLog()
                End If
            End If

            ' Runs even after a failure, so the results page always gets the per-check array.
            Call CargaArrayValidacion()

            'VALIDACION DE LISTAS NEGRAS DEL SAT
            If strListasNegras Then
                validarListasNegras(_dllValidacion.EstatusListasNegras.ToString(), _dllValidacion.RfcEmisor.ToString().Trim())
            End If

            If Me._boolProceso Then
                'INSERTA EL CFD EN LA BASE DE DATOS
                If Not Me.insCfd(table) Then
                    Me.escribirLog()
                    Me._resultado = "Comprobante Valido<br>No se pudo guardar el comprobante<br>" + _dbError + "<br><br>" + _dllValidacion.VersionDll()
                    Me._boolProceso = False
                End If
            End If

            ' True only when settings, validation and the insert all succeeded.
            Return Me._boolProceso

        Catch ex As Exception
            Me._resultado = "Modulo:Valida XML<br><br>Descripcion:<br>" + ex.Message.Replace("'", "") + "<br><br>" + _dllValidacion.VersionDll()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' funcion para crear el arreglo de validacion
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ArregloValidaciones()
        'INICIALIZA LAS VALIDACIONES
        'OBTIENE LAS VALIDACIONES
        ReDim Preserve _arrValidacion(2, 11)
        ' Row 0 is the check number, row 1 its label, row 2 its status, starting at -1 for all
        ' twelve checks.
        _arrValidacion(0, 0) = "1"
        _arrValidacion(0, 1) = "2"
        _arrValidacion(0, 2) = "3"
        _arrValidacion(0, 3) = "4"
        _arrValidacion(0, 4) = "5"
        _arrValidacion(0, 5) = "6"
        _arrValidacion(0, 6) = "7"
        _arrValidacion(0, 7) = "8"
        _arrValidacion(0, 8) = "9"
        _arrValidacion(0, 9) = "10"
        _arrValidacion(0, 10) = "11"
        _arrValidacion(0, 11) = "12"
        _arrValidacion(1, 0) = "XML Valido"
        _arrValidacion(1, 1) = "Fecha Valida"
        _arrValidacion(1, 2) = "Receptor Valido"
        _arrValidacion(1, 3) = "Emisor Valido"
        _arrValidacion(1, 4) = "Normalizacion Valida"
        _arrValidacion(1, 5) = "Estructura XML Valida"
        _arrValidacion(1, 6) = "Folios Validos"
        _arrValidacion(1, 7) = "Certificado Valido"
        _arrValidacion(1, 8) = "Cadena Original Valida"
        _arrValidacion(1, 9) = "Sello Valido"
        _arrValidacion(1, 10) = "Comprobante Nuevo"
        _arrValidacion(1, 11) = "Validacion WS Sat"
        _arrValidacion(2, 0) = "-1"
        _arrValidacion(2, 1) = "-1"
        _arrValidacion(2, 2) = "-1"
        _arrValidacion(2, 3) = "-1"
        _arrValidacion(2, 4) = "-1"
        _arrValidacion(2, 5) = "-1"
        _arrValidacion(2, 6) = "-1"
        _arrValidacion(2, 7) = "-1"
        _arrValidacion(2, 8) = "-1"
        _arrValidacion(2, 9) = "-1"
        _arrValidacion(2, 10) = "-1"
        _arrValidacion(2, 11) = "-1"
    End Sub

    ''' <summary>
    ''' Funcion que permite guardar la informacion
    ''' del cfd | Cfdi en la base de datos
    ''' </summary>
    ''' <param name="table">Tabla con la informacion del emisor</param>
    ''' <returns>Boleano</returns>
    ''' <remarks></remarks>
    Public Function insCfd(ByRef table As DataTable) As Boolean
        Try
            Me._dbError = String.Empty
            ' _strXMLo keeps the cleaned text after this, so later steps see the cleaned XML.
            _strXMLo = limpieza.limpiarXml(_strXMLo)

            ' Stores status "1" from CargaVariables and _EstatusLN from validarListasNegras, so
            ' both must have run first.
            If Not Me.DataAccess.insCfd(Me._dllValidacion.CadenaOriginal, Me._strXMLo, Me._strEstatus, Me._dllValidacion.Version, Me._EstatusLN) Then
                Me._resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" + Me.DataAccess._daError.Replace("'", "")
                ' Kept in _dbError so escribirLog appends it to the log.
                Me._dbError = Me._resultado
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Unlike the failure above, _dbError stays empty on an exception.
            Me._resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" + ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' realiza el envio de la validacion
    ''' de cfd | cfdi al usuario por correo electronico
    ''' </summary>
    ''' <param name="resultado">Resultado de la validacion | Guardado del Cfd</param>
    ''' <returns>Boleano</returns>
    ''' <remarks></remarks>

    Public Function enviaCorreo(ByVal resultado As String) As Boolean
        Dim c As New Start
        Dim correo As String = String.Empty
        Dim strMensaje As String = String.Empty
        Dim cc As String = String.Empty
        Dim cco As String = String.Empty
        Dim strError As New StringBuilder
        Dim strMensajeCorreo As New StringBuilder()
        Dim xmlCorreo As New StringBuilder()

        ' Recipients come from the session values correo, cc and cco.
        correo = c.Session("correo")
        cc = c.Session("cc")
        cco = c.Session("cco")

        ' Subject identifies a CFDI by UUID, an older CFD by seal and folio.
        If Me._boolCfdi Then
            strMensaje = "CFD Manager Recepcion " + Me._dllValidacion.RfcEmisor + " " + _dllValidacion.Uuid
        Else
            strMensaje = "CFD Manager Recepcion " + Me._dllValidacion.RfcEmisor + " " + _dllValidacion.Sello + " " + _dllValidacion.Folio
        End If

        Try
            'mensaje de la vizualizacion
            strMensajeCorreo.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
            strMensajeCorreo.Append("<tr><td width='150'><b>Nombre del Archivo</b></td><td>" + Me._strFileName + "</td></tr>")
            strMensajeCorreo.Append("<tr><td width='150'><b>Fecha Recepcion</b></td><td>" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + "</td></tr>")
            strMensajeCorreo.Append("</table>")
            strMensajeCorreo.Append("<br />")

            strMensajeCorreo.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
            strMensajeCorreo.Append("<tr><td align='center' style='FONT-WEIGHT: bold; FONT-SIZE: 11px; COLOR: white; BACKGROUND-COLOR: brown; TEXT-ALIGN: left'><b>Resultado</b></td></tr>")
            ' resultado already carries <br> markup, so it goes into the cell as HTML.
            strMensajeCorreo.Append("<tr><td>" + resultado + "</td></tr>")
            strMensajeCorreo.Append("</table>")
            strMensajeCorreo.Append("<br />")

            ' This XML is the data source of the PDF report, not the mail body.
            xmlCorreo.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            xmlCorreo.Append("<Correo>")
            ' Inside the attribute the <br> separators become |.
            xmlCorreo.Append("<Archivo nombre=""" + limpieza.limpiarAtributo(Me._strFileName) + """" + " fechaRecepcion=""" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + """ resultado=""" + limpieza.limpiarAtributo(resultado.Replace("<br>", "|")) + """" + "/>")
            xmlCorreo.Append("<Emisor rfc=""" + limpieza.limpiarAtributo(Me._dllValidacion.RfcEmisor) + """ nombre=""" + limpieza.limpiarAtributo(Me._dllValidacion.NombreEmisor) + """" + "/>")
            xmlCorreo.Append("<Receptor rfc=""" + limpieza.limpiarAtributo(Me._strRfcReceptor) + """ nombre=""" + limpieza.limpiarAtributo(Me._dllValidacion.NombreReceptor) + """" + "/>")
            xmlCorreo.Append("<Comprobante serie=""" + limpieza.limpiarAtributo(Me._dllValidacion.Serie) + """ folio=""" + limpieza.limpiarAtributo(_dllValidacion.Folio) + """ fecha=""" + CStr(_dllValidacion.Fecha) + """")
            xmlCorreo.Append(" version=""" + Me._dllValidacion.Version + """ digestion=""" + Me._dllValidacion.TipoEncriptacion + """")
            xmlCorreo.Append(" noCertificado=""" + Me._dllValidacion.NoCertificado + """ cadenaOriginal=""" + limpieza.limpiarAtributo(Me._dllValidacion.CadenaOriginal) + """" + "  sello=""" + limpieza.limpiarAtributo(Me._dllValidacion.Sello) + """")

            ' Stamp attributes are added only for a CFDI.
            If Me._boolCfdi Then
                xmlCorreo.Append(" noCertificadoSat=""" + limpieza.limpiarAtributo(_dllValidacion.NoCertificadoSat) + """ uuid=""" + limpieza.limpiarAtributo(_dllValidacion.Uuid) + """ fechaTimbrado=""" + CStr(_dllValidacion.FechaTimbrado) + """ selloSat=""" + limpieza.limpiarAtributo(Me._dllValidacion.SelloSat) + """")
            End If

            xmlCorreo.Append(" />")
            xmlCorreo.Append("</Correo>")

            'crea la instacia de dataset y reportDocument
            Dim _dtsReporte As New DataSet()
            Dim _objRptDoc As New ReportDocument()
            Dim vistaPrevia As String = xmlCorreo.ToString()

            ' Definimos el reader que contendra el comprobante en XML
            Dim r As XmlReader = XmlReader.Create(New System.IO.StringReader(xmlCorreo.ToString()))

            'SE DECLARA EL PATH DEL PDF
            Dim docPath As String = String.Empty

            If Me._boolCfdi Then
                ' Each part goes through nombreArchivo, so a folio "A/B" becomes "A_B";
                ' PathTemporal is prefixed as is and needs its trailing separator.
                docPath = ConfigurationManager.AppSettings("PathTemporal") + nombreArchivo(Me._dllValidacion.RfcEmisor) + "_" + nombreArchivo(Me._dllValidacion.Uuid) + "_correo.pdf"
            Else
                docPath = ConfigurationManager.AppSettings("PathTemporal") + nombreArchivo(Me._dllValidacion.RfcEmisor) + "_" + nombreArchivo(_dllValidacion.Serie) + "_" + nombreArchivo(_dllValidacion.Folio) + "_correo.pdf"
            End If

            Try
                ' Cargamos el reporte y lo llenamos
                _objRptDoc.Load(System.Configuration.ConfigurationManager.AppSettings("RptMail"))
                ' ReadXml infers one table per element (Archivo, Emisor, Receptor, Comprobante) with
                ' attributes as columns; renaming either changes what the report in RptMail receives.
                _dtsReporte.ReadXml(r)

                ' Configuramos el datasource del documento usando el DataSet
                _objRptDoc.SetDataSource(_dtsReporte)

                ' Exportamos nuestro reporte
                _objRptDoc.ExportToDisk(ExportFormatType.PortableDocFormat, docPath)

            Finally
                'libera los recursos del reporte
                _objRptDoc.Close()
                ' The exported PDF stays at docPath for the mail attachment.
                _objRptDoc.Dispose()
                _dtsReporte.Dispose()
            End Try

            If Not Me.Mail.sendMail(_strRfcReceptor, strMensajeCorreo.ToString(), strMensaje, correo, cc, cco, docPath, True) Then
                strError.Append("Modulo:Envia Correo<br><br>")
                strError.Append("Descripcion:<br>" + Me.Mail._mailError + "<br>")

                Me._resultado = "Clase Correo " + strError.ToString()
                ' A mail failure is logged, but the function still returns True; False comes only
                ' from an exception.
                Me.escribirLog("2")
            End If

            Return True

        Catch ex As Exception
            ' ex.ToString includes the stack trace, so the mail log gets full detail.
            Me._resultado = "Valida CFD " + ex.ToString()
            Me.escribirLog("2")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funcion que permite guardar el resultado 
    ''' de la validacion en archivo log
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function escribirLog(Optional ByVal tipo As String = "1") As Boolean
        Dim archivo As String = String.Empty
        Dim strFecha As String = String.Empty
        Dim strHora As String = String.Empty

        Try
            strFecha = Date.Now.ToString("yyyyMMdd")
            strHora = Date.Now.ToString("HHmmss")

            ' "1" writes the validation log, "2" the mail log; any other value leaves archivo
            ' empty, StreamWriter throws, and the Catch returns False.
            If tipo = "1" Then
                ' Names resolve to the second, e.g. RFC_yyyyMMdd_HHmmss.txt; a second log for the
                ' same RFC in the same second overwrites the first.
                archivo = ConfigurationManager.AppSettings("PathLogs") + nombreArchivo(Me._dllValidacion.RfcEmisor) + "_" + strFecha + "_" + strHora + ".txt"
            End If

            If tipo = "2" Then
                archivo = ConfigurationManager.AppSettings("PathLogs") + "correo_" + nombreArchivo(Me._dllValidacion.RfcEmisor) + "_" + strFecha + "_" + strHora + ".txt"
            End If

            Using sw As New StreamWriter(archivo)

                sw.WriteLine(vbLf + "--------------------------------------------------------------------")
                sw.WriteLine(" Emisor:" + vbTab + Me._dllValidacion.RfcEmisor)
                sw.WriteLine(" Serie:" + vbTab + Me._dllValidacion.Serie)
                sw.WriteLine(" Folio:" + vbTab + Me._dllValidacion.Folio)
                sw.WriteLine(" Fecha:" + vbTab + Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
                sw.WriteLine(vbLf + "--------------------------------------------------------------------" + vbCrLf)
                sw.Write(Me._resultado.Replace("<br>", vbCrLf) + vbCrLf)

                If Me._dbError.Trim.Length > 0 Then
                    sw.Write(Me._dbError)
                End If

            End Using

            Return True
        Catch ex As Exception
            ' On failure _resultado is replaced, so the text that was to be logged is lost.
            Me._resultado = "Modulo:Escribir Log" + "<br><br>" + "Descripcion:" + "<br>" + ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funcion que permite guardar el resultado 
    ''' de la validacion en archivo log
    ''' </summary>
    ''' <param name="funcion">funcion donde aparecio la excepcion</param>
    ''' <param name="clase">clase donde aparecio la excepcion</param>
    ''' <param name="metodo">metodo donde aparecio la excepcion</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function escribirLog(ByVal funcion As String, ByVal clase As String, ByVal metodo As String, Optional ByVal archivo As String = "") As Boolean
        Dim strFecha As String = String.Empty
        Dim strHora As String = String.Empty
        Dim docPath As String = String.Empty
        Dim sw As StreamWriter
        Dim objVersion As New version()

        Try
            strFecha = Date.Now.ToString("yyyyMMdd")
            strHora = Date.Now.ToString("HHmmss")

            ' Name is date, time, _strRfcEmisor and the function name, each passed through
            ' nombreArchivo where it can hold invalid characters.
            docPath = ConfigurationManager.AppSettings("PathLogs") + strFecha + "_" + strHora + "_" + nombreArchivo(Me._strRfcEmisor) + "_" + nombreArchivo(funcion) + ".txt"

            sw = New StreamWriter(docPath)

            sw.WriteLine(vbLf + "--------------------------------------------------------------------")
            sw.WriteLine(" Fecha:" + vbTab + Date.Now.ToString("dd/MM/yyyy HH:mm:ss"))
            sw.WriteLine(" Version:" & vbTab & objVersion.Version)
            If Not String.IsNullOrEmpty(archivo) Then sw.WriteLine(" Archivo:" + vbTab + archivo)
            sw.WriteLine(" Clase:" + vbTab + clase)
            sw.WriteLine(" Metodo:" + vbTab + metodo)
            sw.WriteLine(" Descripcion:")
            sw.Write(Me._resultado.Replace("<br>", vbCrLf) + vbCrLf)

            If Me._dbError.Trim.Length > 0 Then
                sw.Write(Me._dbError)
            End If

            ' strError is written only by this overload.
            If Me.strError.Trim.Length > 0 Then
                sw.Write(Me.strError)
            End If

            sw.Flush()
            sw.Close()

            Return True
        Catch ex As Exception
            Me._resultado = "Modulo:Validar XSD" + "<br><br>" + "Descripcion:" + "<br>" + ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Funcion que permite limpiar las variables de el estatus
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub limpiarVariables()
        ' _strAppId and the Eltavo object are not reset here, so their values carry
        ' over until overwritten.
        _arrValidacion = Nothing
        _EstatusLN = String.Empty
        xmlDoc = New XmlDocument()
        _resultado = String.Empty
        _strFileName = String.Empty
        _strXMLo = String.Empty
        _strEstatus = String.Empty
        _strRfcReceptor = String.Empty
        _boolCfdi = False
        _boolProceso = True
        _dbError = String.Empty

    End Sub

    ''' <summary>
    ''' Funcion que permite cargar las variables dentro de la clase Eltavo
    ''' esto nos permite llevar a cabo el proceso de validacion
    ''' </summary>
    Public Function CargaVariables() As Boolean
        Dim table As New DataTable()
        Dim estNames As XmlNamespaceManager

        Try
            'PASO 1: Nos aseguramos que nuestro comprobante este activo en el sistema
            Me._strEstatus = "1"

            ' Receptor and emisor filters come from the session values usrRfc2 and usrRfc.
            _dllValidacion.FiltrorfcReceptor = c.Session("usrRfc2").toString.Trim
            _dllValidacion.FiltrorfcEmisor = c.Session("usrRfc").ToString.Trim
            ' Malformed XML throws here and its message becomes _resultado through the Catch.
            xmlDoc.Load(New StringReader(_strXMLo))
            _dllValidacion.Xml = xmlDoc

            'se agrega el appId a la clase eltavo
            If String.IsNullOrEmpty(Me._strAppId) Then
                Me._resultado = "no se tiene un appId asignado a esta aplicacion favor de revisar"
                Return False
            Else
                Me._dllValidacion.AppId = Me._strAppId
            End If

            'SE CREA EL OBJETO PARA DETERMINAR SI EL COMPROBANTE ES CFDI O NO
            'determinar si el comprobante es CFDI o no
            estNames = New XmlNamespaceManager(xmlDoc.NameTable)
            estNames.AddNamespace("cfdi", "http://www.sat.gob.mx/cfd/3")
            estNames.AddNamespace("ns", "http://www.sat.gob.mx/cfd/2")

            ' version="3.2" splits to "3" and reads the cfd/3 namespace with "rfc"; "2.2" reads
            ' the cfd/2 namespace with "rfc"; a root without lowercase "version" is read in cfd/3 with "Rfc".
            If Me.xmlDoc.DocumentElement.Attributes.GetNamedItem("version") IsNot Nothing Then
                Dim versioncfd As String = Me.xmlDoc.DocumentElement.Attributes.GetNamedItem("version").Value
                Dim versionSplit() As String = versioncfd.Split(New [Char]() {"."c})

                If versionSplit(0).Equals("3") Then
                    Me._boolCfdi = True
                    Me._strRfcReceptor = Me.xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Receptor", estNames).Attributes.GetNamedItem("rfc").Value
                Else
                    Me._strRfcReceptor = Me.xmlDoc.DocumentElement.SelectSingleNode("/ns:Comprobante/ns:Receptor", estNames).Attributes.GetNamedItem("rfc").Value
                End If
            Else
                Me._boolCfdi = True
                Me._strRfcReceptor = Me.xmlDoc.DocumentElement.SelectSingleNode("/cfdi:Comprobante/cfdi:Receptor", estNames).Attributes.GetNamedItem("Rfc").Value
            End If

            ' Only an empty result stops processing; if the lookup itself returns False, no
            ' licence is set and processing goes on.
            If Me.DataAccess.getLiencia(Me._strRfcReceptor, table) Then
                If table.Rows.Count > 0 Then
                    Me._dllValidacion.Licencia = table.Rows(0)("licencia").ToString.Trim()
                Else
                    Me._resultado = "no se encontro liencia valida para este RFC: " + Me._strRfcReceptor + ""
                    Return False
                End If
            End If

            ' Admin sessions skip both the emisor and receptor checks.
            If c.Session("usrAdmin").ToString.ToLower.Equals("true") Then
                Me._dllValidacion.ValidaEmisor = False
                Me._dllValidacion.ValidaReceptor = False
            Else
                Me._dllValidacion.ValidaReceptor = True
                ' Each flag is True only for the text "true" in any case; a missing key throws.
                Me._dllValidacion.ValidaEmisor = System.Configuration.ConfigurationManager.AppSettings("validaEmisor").toString.Trim.ToLower.Equals("true")
            End If

            Me._dllValidacion.ValidaDuplicados = System.Configuration.ConfigurationManager.AppSettings("validaDuplicados").toString.Trim.ToLower.Equals("true")
            Me._dllValidacion.ValidaCertificados = System.Configuration.ConfigurationManager.AppSettings("validaCertificados").toString.Trim.ToLower.Equals("true")
            Me._dllValidacion.ValidaWsSat = System.Configuration.ConfigurationManager.AppSettings("validaWsSat").toString.Trim.ToLower.Equals("true")
            Me._dllValidacion.ValidaListaNegraSat = System.Configuration.ConfigurationManager.AppSettings("validaListasNegras").toString.Trim.ToLower.Equals("true")
            Me._dllValidacion.PathEsquema = Me._strPathEsquema
            Me._dllValidacion.PathEstilos = Me._strPathEstilos
            ' The connection string comes from DataAccess, not from the cadena setting read above.
            Me._dllValidacion.SqlConexion = DataAccess._sqlConexion
            Me._dllValidacion.SqlTimeout = Me._strSqlTimeOut

            Return True

        Catch ex As Exception
            Me._resultado = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Funcion que permite llenar o cargar los valores 
    ''' del arreglo para la pagina de resultados
    ''' </summary>
    Private Shared Function nombreArchivo(ByVal valor As String) As String
        ' Nothing gives an empty string; each character invalid in a file name becomes "_".
        If valor Is Nothing Then Return String.Empty
        For Each ch As Char In Path.GetInvalidFileNameChars()
            valor = valor.Replace(ch, "_"c)
        Next
        Return valor
    End Function

    ''' <summary>
    ''' The array is taken from the component; when it has none, its ArregloValidaciones runs first.
    ''' </summary>
    Public Sub CargaArrayValidacion()
        If _dllValidacion.ArrValidacion Is Nothing Then
            _dllValidacion.ArregloValidaciones()
            _arrValidacion = _dllValidacion.ArrValidacion
        Else
            _arrValidacion = _dllValidacion.ArrValidacion
        End If
    End Sub

    ''' <summary>
    ''' Funcion para actualizar el estatus de listas negras
    ''' solo se actualiza si viene el estatus de la LN
    ''' </summary>
    ''' <param name="estatusListasNegras"></param>
    ''' <param name="rfcEmisor"></param>
    ''' <remarks></remarks>
    Public Sub validarListasNegras(ByVal estatusListasNegras As String, ByVal rfcEmisor As String)

        ''ACTUALIZA EL ESTATUS DE LISTAS NEGRAS EMISOR SI SE PUDO OBTENER EL STATUS DE LA LISTA NEGRA

        If Not String.IsNullOrEmpty(estatusListasNegras) Then
            'valida el estatus de la LN
            Me._EstatusLN = Funciones.validarEstatusLN(estatusListasNegras.ToLower())

            ' The raw status is stored here; the value from validarEstatusLN goes only to
            ' _EstatusLN.
            If Not Me.DataAccess.updateEstatusLN(rfcEmisor, estatusListasNegras.ToString(), _strAppId) Then
                ' _resultado carries the DB error into the log written next.
                Dim resultadoPrevio As String = _resultado
                _resultado = Me.DataAccess._daError
                Me.escribirLog("ValidarCFD", "DataAccess", "updateEstatusLN", _strFileName)
                _resultado = resultadoPrevio
            End If
        End If

    End Sub

#End Region

End Class
