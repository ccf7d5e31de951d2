Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports cleanXml
Imports encrypt
Imports System.Xml
Imports System.Text
Imports Ionic.Zip
Imports SpreadsheetGear
Imports System.Collections.Generic
Imports OfficeOpenXml
Imports OfficeOpenXml.Style
Imports OfficeOpenXml.Drawing.Chart
Imports System.Web.Script.Serialization

''' <summary>
''' Serves a logged-in user's invoice documents and reports from a single page, with the action
''' picked from an encrypted "type|id" request parameter. Page_Load decrypts that parameter and
''' dispatches to one handler. Each handler asks DataAccess for rows and then streams a stored PDF,
''' renders a PDF with Crystal Reports from the invoice XML, returns raw XML, packs files into a
''' per-user ZIP with DotNetZip, or builds an Excel workbook with SpreadsheetGear or EPPlus. Every
''' handler writes a complete response itself. CompleteRequest does not stop the running method, so
''' local flags decide whether later blocks add more output. Failures are logged through the shared
''' logE fields.
''' </summary>
Public Class Viewer
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Every DataAccess call used here returns True on success and fills the DataTable passed to
    ''' it. On False, the error text is read from _daError and copied into the log.
    ''' </summary>
    Private DataAccess As DataAccess
    ''' <summary>
    ''' Each error path sets all five Error* properties before calling logTxt("1"). A new path
    ''' should do the same, or it may log values left over from an earlier failure in the same
    ''' request.
    ''' </summary>
    Private logE As LogError
    ''' <summary>
    ''' Holds the plain-text body for non-file responses. Some handlers set it in one branch and
    ''' write it only in a later block.
    ''' </summary>
    Private _respuesta As String
    ''' <summary>
    ''' Cleans database values before they are spliced into XML attribute values, in loadPdf and
    ''' loadPdfValidacion.
    ''' </summary>
    Private limpieza As limpiezaXml

    ''' <summary>
    ''' ASP.NET builds a new page instance for each request, so these helpers and _respuesta live
    ''' only for one request.
    ''' </summary>
    Public Sub New()
        DataAccess = New DataAccess
        logE = New LogError
        _respuesta = String.Empty
        limpieza = New limpiezaXml
    End Sub

    ''' <summary>
    ''' Routes the request: a session user with an empty name goes to the access-denied page, a
    ''' missing session user gets "Sesion expirada", and otherwise the encrypted "params" value
    ''' picks the handler.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim txtParams As String = String.Empty
        Dim txtDecrypt As String = String.Empty
        Dim tipo As String = String.Empty
        Dim invoice_id As String = String.Empty
        Dim st As New Start

        ' An empty user name and a missing user are handled differently. Empty transfers to
        ' AccessDenied.aspx. Nothing falls to the final Else and returns a short text body.
        If st.Session("usuario") IsNot Nothing AndAlso st.Session("usuario").Equals(String.Empty) Then
            Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
        ElseIf st.Session("usuario") IsNot Nothing Then
            ' The "params" value must be present, because Trim on a missing value throws before
            ' any handler runs.
            txtParams = Request.Params("params").Trim()
            ' Every "-" is turned back into "+" before decryption, so the token is expected to
            ' arrive with "+" written as "-".
            txtParams = txtParams.Replace("-", "+")
            ' The decrypted text must contain a "|". Part 0 is the action and part 1 is the id or
            ' item list passed to the handler.
            txtDecrypt = encrypt.encryption.Decrypt(txtParams, "PASSPHRASE_PLACEHOLDER", "SALT_PLACEHOLDER", "SHA1", 2, "IV16_PLACEHOLDER", 256)
            ' For example, a decrypted value of "xml|57" gives tipo "xml" and invoice_id "57", and
            ' loadXml("57") runs. The split is repeated for each part.
            tipo = txtDecrypt.Split("|")(0).Trim()
            invoice_id = txtDecrypt.Split("|")(1).Trim()

            ' The action names are compared exactly and are case-sensitive. A value matching no
            ' Case writes nothing, and the page renders its normal output.
            Select Case tipo
                Case "pdf"
                    loadPdf(invoice_id)
                Case "xml"
                    loadXml(invoice_id)
                Case "oc"
                    loadOcFile(invoice_id)
                Case "downloadPdf"
                    downloadPdf(invoice_id)
                Case "downloadXml"
                    downloadXml(invoice_id)
                Case "generarXLS"
                    generarXLS(invoice_id)
                Case "pdfValidacion"
                    loadPdfValidacion(invoice_id)
                Case "generarXLSUsuarios"
                    generarXLSUsuarios(invoice_id)
            End Select
        Else
            ' Content-Length is the character count, which equals the byte count only because this
            ' message is plain ASCII.
            _respuesta = "Sesion expirada"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If

    End Sub

    ''' <summary>
    ''' Sends the invoice PDF. A stored PDF is streamed as-is. If none is stored, the PDF is
    ''' rendered from the invoice XML with a Crystal report, and the report file depends on the CFD
    ''' version.
    ''' </summary>
    Public Sub loadPdf(ByVal id As String)
        Dim continuar As Boolean = False
        Dim xmlPdf As String = String.Empty
        Dim qrString As String = String.Empty
        Dim sello_sat As String = String.Empty
        Dim version As String = String.Empty
        Dim miPdf As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim no_archivo_pdf As Boolean = False
        Dim dt As New DataTable
        Try

            ' The first column of the first row holds the stored PDF bytes.
            If DataAccess.getPdfFile(id, dt) Then
                If dt.Rows.Count > 0 Then
                    Dim myByteArray As Byte() = CType(dt.Rows(0)(0), Byte())
                    ' A one-byte value marks "no PDF stored" and sends the method to the rendering
                    ' path below. An empty result table does the same.
                    If myByteArray.Length = 1 Then
                        no_archivo_pdf = True
                    End If

                    If Not no_archivo_pdf Then
                        Response.ClearContent()
                        Response.ClearHeaders()
                        miPdf.Write(myByteArray, 0, myByteArray.Length)
                        Response.AddHeader("Content-Length", myByteArray.Length)
                        Response.ContentType = "application/pdf; charset=utf-8"
                        Response.BinaryWrite(myByteArray)
                        ' CompleteRequest does not end this method. no_archivo_pdf stays False, so
                        ' the rendering block below is skipped and nothing else is written.
                        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                    End If

                Else
                    ' No row for this id also means "render from XML".
                    no_archivo_pdf = True
                End If
            Else
                ' On a data-access failure the flag stays False. The error text is the whole
                ' response, and no rendering is tried.
                logE.ErrorProceso = "Load Pdf"
                logE.ErrorModulo = "DataAccess"
                logE.ErrorMetodo = "getPdfFile"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
                _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
                Response.AddHeader("Content-Length", _respuesta.Length)
                Response.ContentType = "text/html; charset=utf-8"
                Response.Write("Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico")
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If
            '######################################################################################
            If no_archivo_pdf Then
                ' Rendering path: reads the invoice XML, the string used as the cadena attribute
                ' (coDetalle) and the version. For version 3.0 it also reads the SAT seal
                ' (sesatDetalle).
                If DataAccess.getPdf(id, dt) Then
                    If dt.Rows.Count > 0 Then
                        continuar = True

                        ' The three columns are read by name, so the getPdf query must return
                        ' xmlDoc, coDetalle and cfdVersion, plus sesatDetalle for version 3.0.
                        xmlPdf = dt.Rows(0)("xmlDoc").ToString().Trim()
                        qrString = limpieza.limpiarAtributo(dt.Rows(0)("coDetalle").ToString().Trim())
                        version = dt.Rows(0)("cfdVersion").ToString().Trim()

                        If version.Equals("3.0") Then
                            sello_sat = dt.Rows(0)("sesatDetalle").ToString().Trim()
                        End If

                        ' Version 3.3 documents are searched for "Sello" with a capital S, and all
                        ' others for "sello". IndexOf is case-sensitive, so the wrong case would
                        ' not match.
                        If version.Equals("3.3") Then
                            xmlPdf = xmlPdf.Replace(vbTab, "")
                            xmlPdf = xmlPdf.Replace(vbLf, "")
                            xmlPdf = xmlPdf.Replace(vbCr, "")
                            ' Addenda and concept complements are removed before the extra
                            ' attributes are inserted, so the DataSet built later does not hold
                            ' those sections.
                            xmlPdf = Funciones.removeAddenda(xmlPdf)
                            xmlPdf = Funciones.removeComplementoConcepto(xmlPdf)
                            ' IndexOf finds the first "Sello", and minus one points at the space
                            ' before it. Example: in ` Total="5" Sello="X"` the text `
                            ' cadena="..."` goes in just before ` Sello`. If the word is missing,
                            ' Insert gets index -2, throws, and the Catch returns the generic
                            ' error.
                            xmlPdf = xmlPdf.Insert(xmlPdf.IndexOf("Sello") - 1, " cadena=""" & qrString.Replace("""", "&quot;") & """")
                        Else
                            xmlPdf = xmlPdf.Replace(vbTab, "")
                            xmlPdf = xmlPdf.Replace(vbLf, "")
                            xmlPdf = xmlPdf.Replace(vbCr, "")
                            xmlPdf = Funciones.removeAddenda(xmlPdf)
                            xmlPdf = Funciones.removeComplementoConcepto(xmlPdf)
                            ' Quotes inside the cadena value become &quot; so the new attribute
                            ' stays well-formed XML.
                            xmlPdf = xmlPdf.Insert(xmlPdf.IndexOf("sello") - 1, " cadena=""" & qrString.Replace("""", "&quot;") & """")
                            If version.Equals("3.0") Then
                                ' The seal goes in at the same spot after cadena has been added,
                                ' so the order becomes ` cadena="..." selloSat="..." sello="..."`.
                                xmlPdf = xmlPdf.Insert(xmlPdf.IndexOf("sello") - 1, " selloSat=""" & sello_sat & """")
                            End If
                        End If
                    Else
                        ' continuar stays False here, so the Else of the block below writes this
                        ' message instead of a PDF.
                        _respuesta = "No se encontro el documento"
                    End If
                Else
                    _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"

                    logE.ErrorProceso = "Load Pdf"
                    logE.ErrorModulo = "loadPdf"
                    logE.ErrorMetodo = "getPdf"
                    logE.ErrorCodigo = ""
                    logE.ErrorDesc = DataAccess._daError
                    logE.logTxt("1")
                End If
                '######################################################################################
                If continuar Then
                    ' Runs only when a row was found and the XML was prepared, which is the one
                    ' path that sets continuar.
                    Dim dsDatos As New DataSet
                    Dim myReportDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                    Dim xmlReaderDatos As XmlReader = XmlReader.Create(New StringReader(xmlPdf))

                    ' Versions 3.0, 3.2 and 3.3 use the report in the RptCfdi setting. Any other
                    ' version, including an empty one, uses RptCfd.
                    If version.Equals("3.0") Or version.Equals("3.2") Or version.Equals("3.3") Then
                        myReportDocument.Load(ConfigurationManager.AppSettings("RptCfdi"))
                    Else
                        myReportDocument.Load(ConfigurationManager.AppSettings("RptCfd"))
                    End If

                    ' ReadXml infers one DataTable per repeated element from the flattened XML.
                    ' The report's fields must match those element and attribute names, including
                    ' the inserted cadena and selloSat.
                    dsDatos.ReadXml(xmlReaderDatos)
                    myReportDocument.SetDataSource(dsDatos)
                    ' The PDF is produced in memory. The report is closed and disposed right
                    ' after, before the response is written.
                    miPdf = myReportDocument.ExportToStream(ExportFormatType.PortableDocFormat)
                    myReportDocument.Close()
                    myReportDocument.Dispose()

                    Response.ClearContent()
                    Response.ClearHeaders()
                    ' ToArray copies the whole stream, so Content-Length is the exact byte size of
                    ' the PDF body.
                    Response.AddHeader("Content-Length", miPdf.ToArray().Length)
                    Response.ContentType = "application/pdf; charset=utf-8"
                    Response.BinaryWrite(miPdf.ToArray())
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                Else
                    ' Writes either "not found" or the generic error, whichever the earlier branch
                    ' stored in _respuesta.
                    Response.AddHeader("Content-Length", _respuesta.Length)
                    Response.ContentType = "text/html; charset=utf-8"
                    Response.Write(_respuesta)
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If

            End If

        Catch ex As Exception
            ' Catches any failure in this method, such as a missing seal attribute, XML the reader
            ' rejects, or a report load or export error, and reports it as an internal error.
            logE.ErrorProceso = "Load Pdf"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "loadPdf"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try
    End Sub

    ''' <summary>
    ''' Streams the extra PDF stored for the document. Unlike loadPdf there is no rendering
    ''' fallback: a missing or one-byte value ends with a "not stored" message.
    ''' </summary>
    Public Sub loadOcFile(ByVal id As String)
        Dim continuar As Boolean = False
        Dim xmlPdf As String = String.Empty
        Dim qrString As String = String.Empty
        Dim sello_sat As String = String.Empty
        Dim version As String = String.Empty
        Dim miPdf As System.IO.MemoryStream = New System.IO.MemoryStream()
        Dim no_archivo_pdf As Boolean = False
        Dim dt As New DataTable
        Try
            If DataAccess.getOcFile(id, dt) Then
                If dt.Rows.Count > 0 Then
                    Dim myByteArray As Byte() = CType(dt.Rows(0)(0), Byte())
                    ' A one-byte value is the same "nothing stored" marker that loadPdf uses.
                    If myByteArray.Length = 1 Then
                        no_archivo_pdf = True
                    End If

                    If Not no_archivo_pdf Then
                        miPdf.Write(myByteArray, 0, myByteArray.Length)
                        Response.ClearContent()
                        Response.ClearHeaders()
                        Response.AddHeader("Content-Length", myByteArray.Length)
                        Response.ContentType = "application/pdf; charset=utf-8"
                        Response.BinaryWrite(myByteArray)
                        System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                    End If
                Else
                    no_archivo_pdf = True
                End If

                ' Reached for the one-byte marker or an empty result, never after a stored file
                ' was sent, because the flag is only True in those two cases.
                If no_archivo_pdf Then
                    _respuesta = "El Archivo PDF Extra no ha sido Almacenado en la Aplicacion"
                    Response.AddHeader("Content-Length", _respuesta.Length)
                    Response.ContentType = "text/html; charset=utf-8"
                    Response.Write(_respuesta)
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If

            Else
                ' getOcFile failed, so the log and generic message are written and the "not
                ' stored" branch is not reached.
                logE.ErrorProceso = "Load Pdf"
                logE.ErrorModulo = "loadOcFile"
                logE.ErrorMetodo = "getOcFile"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
                _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
                Response.AddHeader("Content-Length", _respuesta.Length)
                Response.ContentType = "text/html; charset=utf-8"
                Response.Write(_respuesta)
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If

            no_archivo_pdf = False

        Catch ex As Exception
            logE.ErrorProceso = "Load Pdf"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "loadOcFile"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the stored invoice XML as text/xml. A missing row or an error returns an HTML text
    ''' message instead. All paths share one response block after the Try.
    ''' </summary>
    Public Sub loadXml(ByVal id As String)

        Dim continuar As Boolean = False
        Dim xmlString As String = String.Empty

        Dim dt As New DataTable
        Try

            If DataAccess.getXml(id, dt) Then
                If dt.Rows.Count > 0 Then
                    continuar = True

                    ' The value is trimmed and then given a trailing CRLF, so the body always ends
                    ' with exactly one line break.
                    xmlString = dt.Rows(0)("xmlDoc").ToString().Trim()
                    xmlString += vbCrLf

                Else
                    ' The message goes out through the same block below. Because continuar is
                    ' False, it is labelled text/html.
                    xmlString = "No se encontro el documento"
                End If
            Else
                xmlString = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
                logE.ErrorProceso = "Load Xml"
                logE.ErrorModulo = "Viewer"
                logE.ErrorMetodo = "getXml"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
            End If

        Catch ex As Exception

            logE.ErrorProceso = "Load Xml"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "loadXml"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            xmlString = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
        End Try

        Response.ClearContent()
        Response.ClearHeaders()
        ' Content-Length counts encoded bytes rather than characters. For example, "Año" is 3
        ' characters but 4 UTF-8 bytes, so a character count would cut off the end of non-ASCII
        ' XML.
        Response.AddHeader("Content-Length", Response.ContentEncoding.GetByteCount(xmlString).ToString())
        ' Only a found document is sent as XML. Both error messages go out as text/html.
        If continuar Then
            Response.ContentType = "text/xml; charset=utf-8"
        Else
            Response.ContentType = "text/html; charset=utf-8"
        End If
        Response.Write(xmlString)
        ' Response.End stops the request by aborting the thread. It sits outside the Try, so the
        ' abort is not caught and logged as an error.
        Response.End()

    End Sub

    ''' <summary>
    ''' Builds a ZIP of PDFs for an "&amp;"-separated id list. Each PDF is either the stored copy or
    ''' one rendered to disk. The PDFs are written to the user's download folder, zipped, deleted,
    ''' and the ZIP is streamed as PDF.zip.
    ''' </summary>
    Public Sub downloadPdf(ByVal items As String)
        Dim st As New Start
        Dim totalFiles As Integer = 0
        Dim pathZip As String = String.Empty
        Dim pathFiles As String = String.Empty
        Dim pathActual As String = String.Empty
        Dim mistakes As Boolean = False

        ' This check runs before the Try, so an invalid Descarga path throws out of the method
        ' without being logged or answered by this handler.
        If Not Funciones.validarPath(ConfigurationManager.AppSettings("Descarga")) Then
            Throw New Exception("Path ""Descarga"" invalido. Contacte al equipo de soporte tecnico")
        End If

        ' ".." is stripped from the setting, and the session user name becomes a subfolder. With
        ' Descarga "D:\Down\" and user "ana", the ZIP is D:\Down\ana\Pdf.zip.
        pathZip = ConfigurationManager.AppSettings("Descarga").Replace("..", "") + Session("usuario") + "\Pdf.zip"
        pathFiles = ConfigurationManager.AppSettings("Descarga").Replace("..", "") + Session("usuario") + "\"

        Try
            Dim RfcEmisor As String = String.Empty
            Dim serie As String = String.Empty
            Dim folio As String = String.Empty
            Dim xmlDoc As String = String.Empty
            Dim pdfRaw As String = String.Empty
            Dim sello_sat As String = String.Empty
            Dim version As String = String.Empty

            Dim dt As New DataTable
            Dim dt_file As New DataTable
            ' One slot per id. For example, "101&102&103" gives three slots, which may stay
            ' Nothing when no file is produced.
            Dim arrayFilesPdf() As String = New String(items.Split("&").Length - 1) {}

            If Not Directory.Exists(pathFiles) Then
                Directory.CreateDirectory(pathFiles)
            End If

            For i = 0 To items.Split("&").Length - 1
                ' Cleared for each id, so an id that yields no file leaves its slot empty instead
                ' of repeating the previous path.
                pathActual = Nothing
                If DataAccess.getPdfFile(items.Split("&")(i), dt_file) Then
                    ' Uses the stored bytes only when a row exists and is not the one-byte
                    ' "nothing stored" marker. Otherwise rendering is requested through mistakes.
                    If dt_file.Rows.Count > 0 AndAlso CType(dt_file.Rows(0)(0), Byte()).Length <> 1 Then
                        Dim myByteArray As Byte() = CType(dt_file.Rows(0)(0), Byte())
                        RfcEmisor = dt_file.Rows(0)("cfdEmisorRfc").ToString().Trim()
                        ' Files are named by issuer RFC and id, for example
                        ' "AAA010101AAA_101.pdf". Ids are unique within a request, which keeps
                        ' names apart.
                        pathActual = pathFiles + RfcEmisor & "_" & items.Split("&")(i).ToString().Trim() & ".pdf"
                        File.WriteAllBytes(pathActual, myByteArray)
                        mistakes = False
                    Else
                        mistakes = True
                    End If
                End If

                ' Rendering path: the same XML preparation as loadPdf, but the PDF is exported
                ' straight to a file in the user's folder.
                If mistakes Then
                    If DataAccess.getPdf(items.Split("&")(i), dt) Then
                        If dt.Rows.Count > 0 Then
                            RfcEmisor = dt.Rows(0)("cfdEmisorRfc").ToString().Trim()
                            serie = dt.Rows(0)("cfdSerie").ToString().Trim()
                            folio = dt.Rows(0)("cfdFolio").ToString().Trim()

                            xmlDoc = dt.Rows(0)("xmlDoc").ToString().Trim()
                            pdfRaw = dt.Rows(0)("coDetalle").ToString().Trim()
                            version = dt.Rows(0)("cfdVersion").ToString().Trim()

                            ' The SAT seal is read for 3.0, 3.2 and 3.3, but only 3.0 inserts it
                            ' into the XML below.
                            If String.Equals(version, "3.0") Or String.Equals(version, "3.2") Or String.Equals(version, "3.3") Then
                                sello_sat = dt.Rows(0)("sesatDetalle").ToString().Trim()
                            End If

                            If version.Equals("3.3") Then
                                xmlDoc = xmlDoc.Replace(vbTab, "")
                                xmlDoc = xmlDoc.Replace(vbLf, "")
                                xmlDoc = xmlDoc.Replace(vbCr, "")
                                xmlDoc = Funciones.removeAddenda(xmlDoc)
                                xmlDoc = Funciones.removeComplementoConcepto(xmlDoc)
                                ' Version 3.3 uses capitalised "Sello", with the same
                                ' insert-before-the-space rule and the same exception when the
                                ' word is missing.
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("Sello") - 1, " cadena=""" & pdfRaw.Replace("""", "&quot;") & """")
                            Else
                                xmlDoc = xmlDoc.Replace(vbTab, "")
                                xmlDoc = xmlDoc.Replace(vbLf, "")
                                xmlDoc = xmlDoc.Replace(vbCr, "")
                                xmlDoc = Funciones.removeAddenda(xmlDoc)
                                xmlDoc = Funciones.removeComplementoConcepto(xmlDoc)
                                xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " cadena=""" & pdfRaw.Replace("""", "&quot;") & """")

                                If version.Equals("3.0") Then
                                    ' Inserted at the same position after cadena, which gives the
                                    ' order cadena, selloSat, sello.
                                    xmlDoc = xmlDoc.Insert(xmlDoc.IndexOf("sello") - 1, " selloSat=""" & sello_sat & """")
                                End If

                            End If

                            pathActual = pathFiles + RfcEmisor & "_" & items.Split("&")(i).ToString().Trim() & ".pdf"
                            Dim myPathPDF As String = pathActual

                            Dim myDs As New DataSet
                            Dim myPdf As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                            Dim xmlReaderDatos As XmlReader = XmlReader.Create(New StringReader(xmlDoc))

                            ' Finally closes and disposes the report even when loading or export
                            ' throws. The exception still reaches the outer Catch, which stops the
                            ' whole download.
                            Try
                                If String.Equals(version, "3.0") Or String.Equals(version, "3.2") Or String.Equals(version, "3.3") Then
                                    If Not Funciones.validarPath(ConfigurationManager.AppSettings("RptCfdi")) Then
                                        Throw New Exception("Path ""RptCfdi"" invalido. Contacte al equipo de soporte tecnico")
                                    End If
                                    ' The report path is checked by validarPath and stripped of
                                    ' ".." before loading.
                                    myPdf.Load(ConfigurationManager.AppSettings("RptCfdi").Replace("..", ""))
                                Else
                                    If Not Funciones.validarPath(ConfigurationManager.AppSettings("RptCfd")) Then
                                        Throw New Exception("Path ""RptCfd"" invalido. Contacte al equipo de soporte tecnico")
                                    End If
                                    myPdf.Load(ConfigurationManager.AppSettings("RptCfd").Replace("..", ""))
                                End If

                                myDs.ReadXml(xmlReaderDatos)
                                myPdf.SetDataSource(myDs)
                                myPdf.ExportToDisk(ExportFormatType.PortableDocFormat, myPathPDF)
                            Finally
                                myPdf.Close()
                                myPdf.Dispose()
                            End Try
                        End If

                    End If

                End If

                ' Records the file for this id, or Nothing when neither source produced one.
                arrayFilesPdf(i) = pathActual
            Next

            ' A ZIP left from an earlier request by this user is removed first, so the archive
            ' holds only this request's files.
            If File.Exists(pathZip) Then
                File.Delete(pathZip)
            End If

            ' AddFile with an empty directory puts each PDF at the archive root. The using block
            ' disposes the archive after Save.
            Using myZip = New ZipFile(pathZip)
                For m = 0 To arrayFilesPdf.Length - 1
                    ' In VB, comparing a String to Nothing treats Nothing as "", so both unset and
                    ' empty slots are skipped.
                    If arrayFilesPdf(m) <> Nothing Then
                        myZip.AddFile(arrayFilesPdf(m), "")
                    End If
                Next
                myZip.Save()
            End Using

            ' The loose PDFs are deleted once zipped. The ZIP stays on disk because TransmitFile
            ' reads it while the response is sent.
            For m = 0 To arrayFilesPdf.Length - 1
                If arrayFilesPdf(m) <> Nothing Then
                    If File.Exists(arrayFilesPdf(m)) Then
                        File.Delete(arrayFilesPdf(m))
                    End If
                End If
            Next

            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/zip; charset=utf-8"
            Response.AddHeader("Content-disposition", "attachment; filename=PDF.zip")
            Response.TransmitFile(pathZip)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        Catch ex As Exception
            logE.ErrorProceso = "Download Pdf"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "downloadPdf"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try

    End Sub

    ''' <summary>
    ''' Builds a ZIP of the stored XML for an "&amp;"-separated id list. It follows the same folder,
    ''' naming, zip and clean-up steps as downloadPdf, but sends XML.zip.
    ''' </summary>
    Public Sub downloadXml(ByVal items As String)
        Dim st As New Start
        Dim totalFiles As Integer = 0
        Dim pathZip As String = String.Empty
        Dim pathFiles As String = String.Empty

        Try

            ' Unlike downloadPdf, this check is inside the Try, so a bad Descarga path is logged
            ' and answered with the generic message.
            If Not Funciones.validarPath(ConfigurationManager.AppSettings("Descarga")) Then
                Throw New Exception("Path ""Descarga"" invalido. Contacte al equipo de soporte tecnico")
            End If

            pathZip = ConfigurationManager.AppSettings("Descarga").Replace("..", "") + Session("usuario") + "\Xml.zip"
            pathFiles = ConfigurationManager.AppSettings("Descarga").Replace("..", "") + Session("usuario") + "\"

            Dim RfcEmisor As String = String.Empty
            Dim serie As String = String.Empty
            Dim folio As String = String.Empty
            Dim xmlDoc As String = String.Empty

            Dim dt As New DataTable
            Dim arrayFilesXml() As String = New String(items.Split("&").Length - 1) {}

            ' An id whose lookup fails or finds no row leaves its slot Nothing and is skipped when
            ' zipping.
            For i = 0 To items.Split("&").Length - 1

                If DataAccess.getXml(items.Split("&")(i), dt) Then
                    If dt.Rows.Count > 0 Then
                        RfcEmisor = dt.Rows(0)("cfdEmisorRfc").ToString().Trim()
                        serie = dt.Rows(0)("cfdSerie").ToString().Trim()
                        folio = dt.Rows(0)("cfdFolio").ToString().Trim()

                        xmlDoc = dt.Rows(0)("xmlDoc").ToString().Trim()

                        ' The user folder is created only once a document is found.
                        If Not Directory.Exists(pathFiles) Then
                            Directory.CreateDirectory(pathFiles)
                        End If

                        Dim pathActual As String = pathFiles + RfcEmisor & "_" & items.Split("&")(i).ToString().Trim() & ".xml"
                        ' Encoding.UTF8 writes a byte-order mark at the start of each XML file.
                        ' False overwrites any file with the same name.
                        Dim xWriter As New IO.StreamWriter(pathActual, False, System.Text.Encoding.UTF8)
                        xWriter.Write(xmlDoc)
                        xWriter.Flush()
                        xWriter.Close()

                        arrayFilesXml(i) = pathActual
                    End If
                End If

            Next

            ' Removing the old ZIP first keeps entries from an earlier download out of this
            ' archive.
            If File.Exists(pathZip) Then
                File.Delete(pathZip)
            End If

            ' Each file goes to the archive root under its RFC_id.xml name.
            Using myZip = New ZipFile(pathZip)
                For m = 0 To arrayFilesXml.Length - 1
                    If arrayFilesXml(m) <> Nothing Then
                        myZip.AddFile(arrayFilesXml(m), "")
                    End If
                Next
                myZip.Save()
            End Using

            For m = 0 To arrayFilesXml.Length - 1
                If arrayFilesXml(m) <> Nothing Then
                    If File.Exists(arrayFilesXml(m)) Then
                        File.Delete(arrayFilesXml(m))
                    End If
                End If
            Next

            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "application/zip; charset=utf-8"
            Response.AddHeader("Content-disposition", "attachment; filename=XML.zip")
            Response.TransmitFile(pathZip)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()

        Catch ex As Exception
            logE.ErrorProceso = "Load Xml"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "downloadXml"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try

    End Sub

#Region "Reportes General Excel"

    ''' <summary>
    ''' Exports the invoices for a period as an .xls file. It fills a copy of the "Format Sheet"
    ''' template and streams the workbook as an attachment.
    ''' </summary>
    Public Sub generarXLS(ByVal items As String)

        Dim objFunciones As New Funciones
        Dim document As String = String.Empty
        document = "Facturas Seleccionadas"

        Try
            Dim dt As New DataTable

            'parametros preparar reporte
            Dim fec_ini As String = items.Split(",")(2)
            ' items is comma-separated as year, month, start, end, id_acepta, id_empresa, indexes
            ' 0 to 5. Fewer than six fields throws IndexOutOfRangeException, which the Catch
            ' reports as an internal error.
            Dim fec_fin As String = items.Split(",")(3)
            Dim id_acepta As String = items.Split(",")(4)
            Dim id_empresa As String = items.Split(",")(5)
            ' Year and month lose any "/" and are reused for the query, the sheet name and the
            ' download file name.
            Dim anio As String = items.Split(",")(0).ToString().Trim().Replace("/", "")
            Dim mes As String = items.Split(",")(1).ToString().Trim().Replace("/", "")

            If DataAccess.getFacturas(anio, mes, fec_ini, fec_fin, id_acepta, id_empresa, dt) Then
                If dt.Rows.Count > 0 Then

                    'Reporte Excel
                    Dim serverPath As String
                    Dim workbookSet As IWorkbookSet = SpreadsheetGear.Factory.GetWorkbookSet()
                    ' The template is read from the images folder one level above this page.
                    serverPath = Server.MapPath("../images/reporteComprobantes.xls")

                    Dim workbook As IWorkbook = workbookSet.Workbooks.Open(serverPath)
                    Dim worksheetTemplate As IWorksheet = workbook.Worksheets("Format Sheet")

                    ' The table name becomes the new sheet's name in AddReportWorksheet.
                    dt.TableName = anio & "_" & mes

                    ' A new workbook starts with one default sheet, "Sheet1". The template copy is
                    ' placed after it.
                    Dim workbookReport As IWorkbook = workbookSet.Workbooks.Add()
                    AddReportWorksheet(workbookReport, worksheetTemplate, dt)
                    ' The default sheet is deleted only after the copy exists, so the workbook is
                    ' never left without a sheet.
                    workbookReport.Worksheets("Sheet1").Delete()

                    ' Render the workbook into the Response stream as a XLS file
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "application/vnd.ms-excel; charset=utf-8"
                    Response.AddHeader("Content-Disposition", "attachment; filename=ReporteComprobantes_" & anio & "_" & mes & ".xls")
                    ' Excel8 writes the binary .xls format straight to the output stream, so no
                    ' Content-Length header is set.
                    workbookReport.SaveToStream(Response.OutputStream, FileFormat.Excel8)
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                Else
                    ' An empty result for the period is told apart from a data-access failure,
                    ' which is logged in the Else below.
                    _respuesta = "No se encontro Informacion en el Periodo Indicado.Favor de Verificar"
                    Response.AddHeader("Content-Length", _respuesta.Length)
                    Response.ContentType = "text/html; charset=utf-8"
                    Response.Write(_respuesta)
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If
            Else
                logE.ErrorProceso = "Exportacion Excel"
                logE.ErrorModulo = "DataAccess"
                logE.ErrorMetodo = "getFacturas"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
                _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
                Response.AddHeader("Content-Length", _respuesta.Length)
                Response.ContentType = "text/html; charset=utf-8"
                Response.Write(_respuesta)
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If
        Catch ex As Exception

            logE.ErrorProceso = "Exportacion Excel"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "generarXLS"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try

    End Sub

#End Region

#Region "Creacion Reporte Excel"

    ''' <summary>
    ''' Copies the template sheet to the end of the report workbook, renames it after the table and
    ''' writes the table's rows into it starting at A1, without headers.
    ''' </summary>
    Private Sub AddReportWorksheet(ByRef reportWorkbook As IWorkbook, ByVal templateWorksheet As IWorksheet, ByVal sourceTable As DataTable)
        ' Get the last available worksheet
        Dim lastSheet As IWorksheet = reportWorkbook.Worksheets(reportWorkbook.Worksheets.Count - 1)

        ' Copy the template worksheet to the end of the report workbook
        Dim worksheet As IWorksheet = templateWorksheet.CopyAfter(lastSheet)

        ' Set the name of the worksheet to be the same as the data table
        worksheet.Name = sourceTable.TableName

        ' Get a range to represent the cells that will be filled with data (A1 through A3)
        Dim dataRange As SpreadsheetGear.IRange = worksheet.Cells(0, 0, 2, 0)

        ' Fill the report range with data from the DataTable
        dataRange.CopyFromDataTable(sourceTable, SpreadsheetGear.Data.SetDataFlags.NoColumnHeaders)

        ' Cause the sheet to auto-size it's columns to fit the data
        worksheet.UsedRange.Columns.AutoFit()
    End Sub

#End Region

    ''' <summary>
    ''' Builds an .xlsx list of users from JSON stored earlier under a one-time key. The file is
    ''' written to a per-user folder and streamed, and the folder and key are removed afterwards.
    ''' </summary>
    Public Sub generarXLSUsuarios(ByVal items As String)
        Dim id_archivo As String = items
        ' items is the lookup key, not the data. The JSON is looked up in the shared
        ' idExcelUsusarios dictionary.
        If descargaExcelUsuarios.idExcelUsusarios.ContainsKey(id_archivo) Then
            items = descargaExcelUsuarios.idExcelUsusarios(id_archivo)
            Dim objects As JavaScriptSerializer = New JavaScriptSerializer()
            ' The JSON must match Usuarios: an object with a listUsuarios array of user objects.
            Dim listUsuarios As Usuarios = objects.Deserialize(Of Usuarios)(items)

            ' An empty list removes the key and answers with a message. A missing listUsuarios
            ' property would throw here, and this method has no Try.
            If listUsuarios.listUsuarios.Count > 0 Then
                Dim xlWorkSheet1 As ExcelWorksheet
                Dim dt As New DataTable
                Dim directorio As String
                directorio = String.Empty
                ' The folder is Descarga + "XLSX\" + user name, and ".." is not stripped here. It
                ' is deleted entirely after a successful send.
                directorio = ConfigurationManager.AppSettings("Descarga") & "XLSX\" & Session("usuario") & "\"
                ' Columns.Add returns the new column, whose Table adds "Estatus" right after "Id".
                ' Estatus is never filled below, so it exports blank.
                dt.Columns.Add("Id").Table.Columns.Add("Estatus")
                dt.Columns.Add("Usuario")
                dt.Columns.Add("Nombre")
                dt.Columns.Add("Correo")
                dt.Columns.Add("CC")
                dt.Columns.Add("CCO")
                dt.Columns.Add("Estatus Listas Negras")
                If Not Directory.Exists(directorio) Then
                    Directory.CreateDirectory(directorio)
                End If

                ' The "s" format is "yyyy-MM-ddTHH:mm:ss". Colons are removed because Windows file
                ' names cannot contain them.
                Dim archivoXLS As String = "Reporte_Usuarios_" + DateTime.Now.ToString("s").Replace(":", "") + ".xlsx"

                ' Rows are added empty and then filled by index, so row index matches list index.
                ' Each property must be non-null, because ToString on Nothing throws.
                For index As Integer = 0 To listUsuarios.listUsuarios.Count - 1
                    dt.Rows.Add()
                    dt.Rows(index)("Id") = listUsuarios.listUsuarios(index).usrId.ToString()
                    dt.Rows(index)("Usuario") = listUsuarios.listUsuarios(index).usrUsuario.ToString()
                    dt.Rows(index)("Nombre") = listUsuarios.listUsuarios(index).usrNombre.ToString()
                    dt.Rows(index)("Correo") = listUsuarios.listUsuarios(index).usrCorreo.ToString()
                    dt.Rows(index)("CC") = listUsuarios.listUsuarios(index).usrCc.ToString()
                    dt.Rows(index)("CCO") = listUsuarios.listUsuarios(index).usrCco.ToString()
                    dt.Rows(index)("Estatus Listas Negras") = listUsuarios.listUsuarios(index).EstatusLN.ToString()
                Next

                Dim xlPackage As New ExcelPackage
                xlWorkSheet1 = xlPackage.Workbook.Worksheets.Add("Usuarios")
                ' True writes the column names as the header row, so the data starts on row 2.
                xlWorkSheet1.Cells("A1").LoadFromDataTable(dt, True)
                xlWorkSheet1.Cells.AutoFitColumns()
                ' The package is saved and disposed before the file is checked and sent.
                xlPackage.SaveAs(New FileInfo(directorio & archivoXLS))
                xlPackage.Dispose()

                Dim ArchivoInformación As FileInfo = New FileInfo(directorio & archivoXLS)
                If ArchivoInformación.Exists Then
                    Response.Clear()
                    Response.ClearHeaders()
                    Response.ClearContent()


                    Response.AddHeader("Content-Disposition", "attachment; filename=" + ArchivoInformación.Name)
                    Response.ContentType = "text/plain"
                    Response.AddHeader("Content-Length", ArchivoInformación.Length.ToString())
                    Response.TransmitFile(ArchivoInformación.FullName)
                    ' Flush pushes the file to the client before its folder is deleted on the next
                    ' lines.
                    Response.Flush()
                    If System.IO.Directory.Exists(directorio) Then
                        System.IO.Directory.Delete(directorio, True)
                    End If
                    ' The key is removed on every path, so each key works for one request only.
                    descargaExcelUsuarios.idExcelUsusarios.Remove(id_archivo)
                    ' Response.End stops the request with a thread abort. No Try surrounds it in
                    ' this method.
                    Response.End()
                Else
                    ' The file was not found after saving, so the key is removed and a message is
                    ' sent.
                    descargaExcelUsuarios.idExcelUsusarios.Remove(id_archivo)
                    Response.ClearContent()
                    Response.ClearHeaders()
                    Response.ContentType = "text/html"
                    Response.Write("Archivo no se puede descargar")
                    Response.Flush()
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If
            Else
                ' An empty list gets the same text as a missing key.
                descargaExcelUsuarios.idExcelUsusarios.Remove(id_archivo)
                Response.ClearContent()
                Response.ClearHeaders()
                Response.ContentType = "text/html"
                Response.Write("No existen Ususarios con ese Estatus")
                Response.Flush()
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If
        Else
            ' Remove on a missing key just returns False, so this branch is harmless when the key
            ' was never stored.
            descargaExcelUsuarios.idExcelUsusarios.Remove(id_archivo)
            Response.ClearContent()
            Response.ClearHeaders()
            Response.ContentType = "text/html"
            Response.Write("No existen Ususarios con ese Estatus")
            Response.Flush()
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If
    End Sub

    ''' <summary>
    ''' Shape of the JSON read in generarXLSUsuarios. The JSON keys map onto these property names.
    ''' </summary>
    Public Class Usuarios
        Public Property listUsuarios As List(Of ListasUsusarios)
    End Class

    ''' <summary>
    ''' One user row. Each string property fills one column of the exported sheet, by name.
    ''' </summary>
    Public Class ListasUsusarios
        Public Property usrId As String
        Public Property usrUsuario As String
        Public Property usrNombre As String
        Public Property usrCorreo As String
        Public Property usrCc As String
        Public Property usrCco As String
        Public Property EstatusLN As String
    End Class

    ''' <summary>
    ''' Renders a receipt-validation PDF for a document. A fixed-position query row is turned into a
    ''' small &lt;Correo&gt; XML document, which feeds the Crystal report named by the RptMail
    ''' setting.
    ''' </summary>
    Public Sub loadPdfValidacion(ByVal id As String)
        Dim continuar As Boolean = False

        Dim fechaRecibido As String = String.Empty
        Dim horaRecibido As String = String.Empty
        Dim xmlContent As String = String.Empty
        Dim fechaEmision As String = String.Empty
        Dim fechaRecepcion As String = String.Empty
        Dim EmisorRFC As String = String.Empty
        Dim EmisorNombre As String = String.Empty
        Dim ReceptorRFC As String = String.Empty
        Dim ReceptorNombre As String = String.Empty
        Dim serie As String = String.Empty
        Dim folio As String = String.Empty
        Dim cadenaOrignal As String = String.Empty
        Dim noCertificado As String = String.Empty
        Dim sello As String = String.Empty
        Dim noCertificadoSat As String = String.Empty
        Dim uuid As String = String.Empty
        Dim fechaTimbrado As String = String.Empty
        Dim selloSat As String = String.Empty
        Dim versionTimbrado As String = String.Empty
        Dim version_cfd As String = String.Empty
        Dim xmlDoc As New XmlDocument
        Dim xmlString As New StringBuilder
        Dim xmlPdf As New DataTable
        Dim dtEstadoDoc As New DataTable

        Dim miPdf As System.IO.MemoryStream
        Dim Pdf_existe As Boolean = False
        Try

            ' The query result is read by column position, not name, so the query's column order
            ' must match the indexes below.
            If DataAccess.getQueryxmlcorreo(id, xmlPdf) Then
                If xmlPdf.Rows.Count > 0 Then
                    continuar = True

                    fechaRecibido = xmlPdf.Rows(0)(0).ToString().Trim()              'Fecha de recepcion
                    horaRecibido = xmlPdf.Rows(0)(1).ToString().Trim()               'Hora de recepcion
                    EmisorRFC = xmlPdf.Rows(0)(2).ToString().Trim()                  'RFC emisor
                    EmisorNombre = xmlPdf.Rows(0)(3).ToString().Trim()               'Nombre Emisor
                    ReceptorRFC = xmlPdf.Rows(0)(4).ToString().Trim()                'RFC receptor
                    ReceptorNombre = xmlPdf.Rows(0)(5).ToString().Trim()             'Nombre Receptor
                    serie = xmlPdf.Rows(0)(6).ToString().Trim()                      'Serie
                    folio = xmlPdf.Rows(0)(7).ToString().Trim()                      'Folio 
                    version_cfd = xmlPdf.Rows(0)(8).ToString().Trim()                'Version CFD
                    noCertificado = xmlPdf.Rows(0)(9).ToString().Trim()              'No. de Certificado
                    cadenaOrignal = xmlPdf.Rows(0)(10).ToString().Trim()             'cadena original
                    sello = xmlPdf.Rows(0)(11).ToString().Trim()                     'sello
                    noCertificadoSat = xmlPdf.Rows(0)(12).ToString().Trim()          'No Certificado SAT
                    uuid = xmlPdf.Rows(0)(13).ToString().Trim()                      'Uuid
                    fechaTimbrado = xmlPdf.Rows(0)(14).ToString().Trim()             'fecha de timbrado
                    selloSat = xmlPdf.Rows(0)(15).ToString().Trim()                  'Sello SAT
                    fechaEmision = xmlPdf.Rows(0)(16).ToString().Trim()              'Fecha emision

                    ' Time is expected as HHMMSS. A 5-digit value gets a leading zero (for example
                    ' "93015" becomes "093015"), and anything shorter becomes "000000".
                    If horaRecibido.Length = 5 Then
                        horaRecibido = "0" + horaRecibido
                    ElseIf horaRecibido.Length < 5 Then
                        horaRecibido = "000000"
                    End If

                    ' Date must be at least 8 characters, as YYYYMMDD. With time "093015" the
                    ' result is "YYYY/MM/DD 09:30:15". A shorter date throws, and the Catch
                    ' reports it.
                    fechaRecepcion = fechaRecibido.Substring(0, 4) + "/" + fechaRecibido.Substring(4, 2) + "/" + fechaRecibido.Substring(6, 2) & " " & horaRecibido.Substring(0, 2) & ":" & horaRecibido.Substring(2, 2) & ":" & horaRecibido.Substring(4, 2)

                    ' The XML is built by concatenation. Values that can contain quotes or markup
                    ' go through limpiarAtributo first.
                    xmlString.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
                    xmlString.Append("<Correo>")
                    ' The file name is the UUID plus ".xml", and the result is always written as
                    ' "Comprobante Valido".
                    xmlString.Append("<Archivo nombre=""" + uuid + ".xml"" fechaRecepcion=""" + fechaRecepcion + """ resultado=""Comprobante Valido""/>")
                    xmlString.Append("<Emisor rfc=""" + limpieza.limpiarAtributo(EmisorRFC) + """ nombre=""" + limpieza.limpiarAtributo(EmisorNombre) + """/>")
                    xmlString.Append("<Receptor rfc=""" + limpieza.limpiarAtributo(ReceptorRFC) + """ nombre=""" + limpieza.limpiarAtributo(ReceptorNombre) + """/>")
                    xmlString.Append("<Comprobante serie=""" + limpieza.limpiarAtributo(serie) + """ folio=""" + limpieza.limpiarAtributo(folio) + """ fecha=""" + fechaEmision + """")

                    ' The digestion attribute is always written as "SHA1", whatever the version.
                    xmlString.Append(" version=""" & version_cfd & """ digestion=""SHA1""")
                    xmlString.Append(" noCertificado=""" + noCertificado + """ cadenaOriginal=""" + limpieza.limpiarAtributo(cadenaOrignal) + """" + "  sello=""" + limpieza.limpiarAtributo(sello) + """")
                    ' Stamp attributes are added only for versions 3.0, 3.2 and 3.3. Other
                    ' versions get only the seal and certificate fields.
                    If String.Equals(version_cfd, "3.2") Or String.Equals(version_cfd, "3.0") Or String.Equals(version_cfd, "3.3") Then
                        ' versionTimbrado is never assigned in this method, so it is always
                        ' written as an empty attribute.
                        xmlString.Append(" noCertificadoSat=""" + noCertificadoSat + """ uuid=""" + uuid + """ fechaTimbrado=""" + fechaTimbrado + """ selloSat=""" + selloSat + """ versionTimbrado=""" + versionTimbrado + """")
                    End If
                    xmlString.Append(" />")


                    xmlString.Append("</Correo>")
                Else
                    ' continuar stays False, so only this message is written and no PDF follows.
                    _respuesta = "no se encontro documento para mostrar"
                    Response.AddHeader("Content-Length", _respuesta.Length)
                    Response.ContentType = "text/html; charset=utf-8"
                    Response.Write(_respuesta)
                    System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
                End If
            Else
                ' On a data-access failure the log is written with the DataAccess error text, and
                ' the generic message is sent.
                logE.ErrorProceso = "Load Pdf Validacion"
                logE.ErrorModulo = "DataAccess"
                logE.ErrorMetodo = "getQueryxmlcorreo"
                logE.ErrorCodigo = ""
                logE.ErrorDesc = DataAccess._daError
                logE.logTxt("1")
                _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
                Response.AddHeader("Content-Length", _respuesta.Length)
                Response.ContentType = "text/html; charset=utf-8"
                Response.Write(_respuesta)
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If

            '##########################################################################################################################################################################################

            If continuar Then

                ' Runs only when a row was found and the XML was fully built.
                Dim dsDatos As New DataSet
                Dim myReportDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument
                Dim xmlReaderDatos As XmlReader = XmlReader.Create(New StringReader(xmlString.ToString()))

                ' The RptMail setting is loaded as it stands, without the validarPath check used
                ' in downloadPdf.
                myReportDocument.Load(ConfigurationManager.AppSettings("RptMail"))
                dsDatos.ReadXml(xmlReaderDatos)
                myReportDocument.SetDataSource(dsDatos)
                miPdf = myReportDocument.ExportToStream(ExportFormatType.PortableDocFormat)
                myReportDocument.Close()
                myReportDocument.Dispose()

                Response.ClearContent()
                Response.ClearHeaders()
                ' The exported stream is copied once for the length and once for the body. Both
                ' copies hold the same bytes.
                Response.AddHeader("Content-Length", miPdf.ToArray().Length)
                Response.ContentType = "application/pdf; charset=utf-8"
                Response.BinaryWrite(miPdf.ToArray())
                System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
            End If

            '##########################################################################################################################################################################################

        Catch ex As Exception

            ' Catches a malformed date, a bad report path, an XML parse error or an export
            ' failure, and returns the generic internal error.
            logE.ErrorProceso = "Load Pdf Validacion"
            logE.ErrorModulo = "Viewer"
            logE.ErrorMetodo = "loadPdfValidacion"
            logE.ErrorCodigo = ""
            logE.ErrorDesc = ex.Message
            logE.logTxt("1")

            _respuesta = "Error Interno de sistema, Favor de intentar mas tarde y/o contacte al equipo de soporte tecnico"
            Response.AddHeader("Content-Length", _respuesta.Length)
            Response.ContentType = "text/html; charset=utf-8"
            Response.Write(_respuesta)
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End Try
    End Sub

End Class
