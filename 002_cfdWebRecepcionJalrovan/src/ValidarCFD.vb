''' <summary>
''' Valida un comprobante cargado con el componente CfdiEltavo (parte 005), lo guarda en la base de
''' datos con su estatus y envia por correo el resultado. Una instancia atiende un archivo a la vez.
''' </summary>
Public Class ValidarCFD

#Region " Atributos "

    Dim Mail As New Mail()
    Dim DataAccess As New DataAccess()
    Dim c As New Start

    ' El Eltavo de este sitio (eltavo.vb) solo guarda la version; el validador es el de CfdiEltavo.
    Private _dllValidacion As New Global.CfdiEltavo.Clases.Eltavo()
    Private limpieza As New cleanXml.limpiezaXml
    'El xml cargado; el componente libera el suyo al terminar de validar
    Private xmlDoc As System.Xml.XmlDocument

    'Datos de la sesion que remote asigna antes de validar
    Public Property Rfc2 As String = String.Empty
    Public Property usuario As String = String.Empty
    Public Property Correo As String = String.Empty
    Public Property Cc As String = String.Empty
    Public Property Cco As String = String.Empty
    Public Property Voucher As String = String.Empty

    Public _resultado As String = String.Empty
    Public _strFileName As String = String.Empty
    Public _strXMLo As String = String.Empty
    Public _strXMLCorreo As String = String.Empty
    Public _strEstatus As String = String.Empty
    Public _strRfcEmisor As String = String.Empty
    Public _arrValidacion(,) As String
    Public _boolProceso As Boolean = True
    Public _dbError As String = String.Empty

    'Notas de credito (egresos): CFDI relacionados a los que se asignan montos
    Public _boolCapturaMontosE As Boolean = False
    Public intTotalE As String = "0"
    Public listEgresos As New List(Of CfdiConciliacion.Clases.ClassCfdiRelacionados)

    Public _strAppId As String = System.Configuration.ConfigurationManager.AppSettings("idAp").ToString.Trim()
    Public _strPathEsquema As String = System.Configuration.ConfigurationManager.AppSettings("PathEsquema").ToString.Trim()
    Public _strPathEstilos As String = System.Configuration.ConfigurationManager.AppSettings("PathEstilos").ToString.Trim()
    Public _strSqlTimeOut As String = System.Configuration.ConfigurationManager.AppSettings("TimeOut").ToString.Trim()

#End Region

#Region " Metodos "

    ''' <summary>
    ''' Valida el xml y, si es valido, lo guarda (table recibe el registro guardado; columna 2 = cfdId).
    ''' En una carga individual (multiple False) una nota de credito con CFDI relacionados pide la
    ''' captura de montos.
    ''' </summary>
    Public Function validarXML(ByVal xml As String, ByVal fileName As String, ByVal multiple As Boolean, ByRef table As DataTable, ByVal tipoComprobante As String) As Boolean
        Try
            _arrValidacion = Nothing
            _dbError = String.Empty
            _boolProceso = True
            _boolCapturaMontosE = False
            listEgresos.Clear()
            _strFileName = fileName.Trim()
            _strXMLo = xml
            _resultado = "Comprobante Valido<br><br>Comprobante guardado correctamente<br><br>" + _dllValidacion.VersionDll

            If Not CargaVariables() Then
                _boolProceso = False
                Funciones.escribirLog(_resultado)
            End If

            If _boolProceso Then
                If Not _dllValidacion.Comprobante_Validar() Then
                    _resultado = _dllValidacion.Resultado().Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ") + "<br><br>" + _dllValidacion.VersionDll() + "<br>" + _dllValidacion.ErrorCode + "<br>" + _dllValidacion.ErrorMetodo + "<br>" + _dllValidacion.RechazoId()
                    _boolProceso = False
                    Funciones.escribirLog(_resultado)
                End If
            End If

            _strRfcEmisor = _dllValidacion.RfcEmisor
            CargaArrayValidacion()

            If _boolProceso Then
                If Not multiple AndAlso tipoComprobante = "E" Then CargaEgresos()

                If Not insCfd(table) Then
                    Funciones.escribirLog(_resultado)
                    _resultado = "Comprobante Valido<br>No se pudo guardar el comprobante<br>" + _dbError + "<br><br>" + _dllValidacion.VersionDll()
                    _boolProceso = False
                End If
            End If

            Return _boolProceso

        Catch ex As Exception
            _resultado = "Modulo:Valida XML<br><br>Descripcion:<br>" + ex.Message.Replace("'", "") + "<br><br>" + _dllValidacion.VersionDll()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Carga en el componente el xml, los filtros de RFC, la licencia y las banderas de validacion.
    ''' </summary>
    Public Function CargaVariables() As Boolean
        xmlDoc = New System.Xml.XmlDocument

        Try
            _strEstatus = "1"

            xmlDoc.Load(New System.IO.StringReader(_strXMLo))
            _dllValidacion.Xml = xmlDoc
            _dllValidacion.FiltrorfcReceptor = Rfc2.Trim
            _dllValidacion.FiltrorfcEmisor = c.Session("usrRfc").ToString.Trim
            _dllValidacion.Licencia = c.Session("idLic").ToString.Trim

            If String.IsNullOrEmpty(_strAppId) Then
                _resultado = "no se tiene un appId asignado a esta aplicacion favor de revisar"
                Return False
            End If
            _dllValidacion.AppId = _strAppId

            ' Los administradores no validan emisor ni receptor.
            If c.Session("usrAdmin").ToString.ToLower.Equals("true") Then
                _dllValidacion.ValidaEmisor = False
                _dllValidacion.ValidaReceptor = False
            Else
                _dllValidacion.ValidaReceptor = True
                _dllValidacion.ValidaEmisor = System.Configuration.ConfigurationManager.AppSettings("validaEmisor").ToString.Trim.ToLower.Equals("true")
            End If

            _dllValidacion.ValidaDuplicados = System.Configuration.ConfigurationManager.AppSettings("validaDuplicados").ToString.Trim.ToLower.Equals("true")
            _dllValidacion.ValidaCertificados = System.Configuration.ConfigurationManager.AppSettings("validaCertificados").ToString.Trim.ToLower.Equals("true")
            _dllValidacion.ValidaWsSat = System.Configuration.ConfigurationManager.AppSettings("validaWsSat").ToString.Trim.ToLower.Equals("true")
            _dllValidacion.ValidaListaNegraSat = System.Configuration.ConfigurationManager.AppSettings("validaListasNegras").ToString.Trim.ToLower.Equals("true")
            _dllValidacion.PathEsquema = _strPathEsquema
            _dllValidacion.PathEstilos = _strPathEstilos
            ' Duplicados, certificados y catalogos del SAT: sp_dllValidacion de la base de comprobantes.
            _dllValidacion.SqlConexion = DataAccess._sqlConexion
            _dllValidacion.SqlTimeout = _strSqlTimeOut

            Return True

        Catch ex As Exception
            _resultado = ex.Message.Replace("'", "").Replace(vbLf, " ").Replace(vbCr, " ")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista los CFDI relacionados de la nota de credito; con alguno se piden sus montos.
    ''' </summary>
    Private Sub CargaEgresos()
        Dim rel As CfdiConciliacion.Clases.ClassCfdiRelacionados

        For Each nodo As System.Xml.XmlNode In xmlDoc.SelectNodes("//*[local-name()='CfdiRelacionado']/@UUID")
            rel = New CfdiConciliacion.Clases.ClassCfdiRelacionados
            rel.CfdiRelacionado = nodo.Value
            listEgresos.Add(rel)
        Next

        If listEgresos.Count > 0 Then
            _boolCapturaMontosE = True
            intTotalE = _dllValidacion.Total
        End If
    End Sub

    ''' <summary>
    ''' Guarda el comprobante con _strEstatus; table recibe el registro guardado.
    ''' </summary>
    Public Function insCfd(ByRef table As DataTable) As Boolean
        Try
            _dbError = String.Empty
            _strXMLo = limpieza.limpiarXml(_strXMLo)

            If Not DataAccess.insCfd(_dllValidacion, _strXMLo, _strEstatus, Voucher, usuario, _strFileName, table) Then
                _resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" + DataAccess._daError.Replace("'", "")
                _dbError = _resultado
                Return False
            End If

            Return True
        Catch ex As Exception
            _resultado = "Modulo:Guardar CFD<br><br>Descripcion:<br>" + ex.Message.Replace("'", "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Arma el xml de validacion (_strXMLCorreo, el que se guarda y muestra el reporte RptMail) y
    ''' envia el resultado al correo del usuario con ese reporte en PDF.
    ''' </summary>
    Public Function enviaCorreo(ByVal resultado As String) As Boolean
        Dim strMensaje As String = "CFD WebRecepcion " + _dllValidacion.RfcEmisor + " " + _dllValidacion.Uuid
        Dim strMensajeCorreo As New StringBuilder()
        Dim xmlCorreo As New StringBuilder()

        Try
            strMensajeCorreo.Append("<table style='FONT-SIZE: 8pt; WIDTH: 850px; FONT-FAMILY: Tahoma' cellpadding='1' cellspacing='1' border='0'>")
            strMensajeCorreo.Append("<tr><td width='150'><b>Nombre del Archivo</b></td><td>" + _strFileName + "</td></tr>")
            strMensajeCorreo.Append("<tr><td width='150'><b>Fecha Recepcion</b></td><td>" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + "</td></tr>")
            strMensajeCorreo.Append("<tr><td width='150'><b>Resultado</b></td><td>" + resultado + "</td></tr>")
            strMensajeCorreo.Append("</table>")

            xmlCorreo.Append("<?xml version=""1.0"" encoding=""UTF-8""?>")
            xmlCorreo.Append("<Correo>")
            xmlCorreo.Append("<Archivo nombre=""" + limpieza.limpiarAtributo(_strFileName) + """ fechaRecepcion=""" + DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") + """ resultado=""" + limpieza.limpiarAtributo(resultado.Replace("<br>", "|")) + """/>")
            xmlCorreo.Append("<Emisor rfc=""" + limpieza.limpiarAtributo(_dllValidacion.RfcEmisor) + """ nombre=""" + limpieza.limpiarAtributo(_dllValidacion.NombreEmisor) + """/>")
            xmlCorreo.Append("<Receptor rfc=""" + limpieza.limpiarAtributo(_dllValidacion.RfcReceptor) + """ nombre=""" + limpieza.limpiarAtributo(_dllValidacion.NombreReceptor) + """/>")
            xmlCorreo.Append("<Comprobante serie=""" + limpieza.limpiarAtributo(_dllValidacion.Serie) + """ folio=""" + limpieza.limpiarAtributo(_dllValidacion.Folio) + """ fecha=""" + _dllValidacion.Fecha.ToString("yyyy-MM-ddTHH:mm:ss") + """ version=""" + limpieza.limpiarAtributo(_dllValidacion.Version) + """ uuid=""" + limpieza.limpiarAtributo(_dllValidacion.Uuid) + """ total=""" + limpieza.limpiarAtributo(_dllValidacion.Total) + """/>")
            xmlCorreo.Append("</Correo>")
            _strXMLCorreo = xmlCorreo.ToString()

            Dim dtsReporte As New DataSet()
            Dim objRptDoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
            Dim docPath As String = System.Configuration.ConfigurationManager.AppSettings("PathTemporal") + System.IO.Path.GetFileNameWithoutExtension(_strFileName) + "_correo.pdf"

            Try
                objRptDoc.Load(System.Configuration.ConfigurationManager.AppSettings("RptMail"))
                dtsReporte.ReadXml(New System.IO.StringReader(_strXMLCorreo))
                objRptDoc.SetDataSource(dtsReporte)
                objRptDoc.ExportToDisk(CrystalDecisions.Shared.ExportFormatType.PortableDocFormat, docPath)
            Finally
                objRptDoc.Close()
                objRptDoc.Dispose()
                dtsReporte.Dispose()
            End Try

            If Not Mail.sendMail(strMensajeCorreo.ToString(), strMensaje, Correo, Cc, Cco, docPath, "", "", True) Then
                _resultado = "Clase Correo Modulo:Envia Correo<br><br>Descripcion:<br>" + Mail._mailError + "<br>"
                Funciones.escribirLog(_resultado)
            End If

            Return True

        Catch ex As Exception
            _resultado = "Valida CFD " + ex.Message.Replace("'", "")
            Funciones.escribirLog(_resultado)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Toma del componente el arreglo de validaciones (id, validacion, resultado).
    ''' </summary>
    Public Sub CargaArrayValidacion()
        If _dllValidacion.ArrValidacion Is Nothing Then _dllValidacion.ArregloValidaciones()
        _arrValidacion = _dllValidacion.ArrValidacion
    End Sub

#End Region

End Class
