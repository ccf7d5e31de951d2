' Imports a spreadsheet of vouchers into the database in one of two modes chosen by the caller:
' loading new voucher records, or updating the payment status of existing ones. Main sets the
' mode. validarFormato then checks the first sheet's header names through getExcelHeaders.
' generarCSV reads the same sheet again and writes a pipe-delimited .txt file next to it. In the
' information mode each non-empty row is inserted as it is written; in the status mode
' actualizaEstatusVoucher rereads the finished file and replaces it with one outcome line per
' voucher. Module-level fields carry the mode, path, process ID and error text between these
' steps, and callers read results through the three properties after Main returns.
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports SpreadsheetGear

Public Module ExcelProcessor


    'Respuestas
    Private da As New DataAccess
    ''' <summary>
    ''' Last error message shown to the caller through ExcelProcessorError; any step that fails
    ''' overwrites it.
    ''' </summary>
    Private _error As String = String.Empty
    ''' <summary>
    ''' Collects voucher numbers whose insert failed on a primary key, so the import reports them as
    ''' duplicates rather than as general insert errors.
    ''' </summary>
    Private _registroErrores As String = String.Empty
    ''' <summary>
    ''' Collects every other insert or processing failure. generarCSV fails the import when this or
    ''' _registroErrores is non-empty.
    ''' </summary>
    Private _registroErrIns As String = String.Empty
    ''' <summary>
    ''' Path of the .txt file generarCSV wrote; actualizaEstatusVoucher reads it and then rewrites
    ''' it.
    ''' </summary>
    Private csvVouchersFile As String = String.Empty

    'General
    Private tipo As TipoArchivo ' Tipo de operacion a realizar del archivo Excel
    Private filePath As String = String.Empty ' Ruta del archivo excel a importar

    ''' <summary>
    ''' Process ID stamped on every voucher touched by one generarCSV run; it stays Nothing until
    ''' generarCSV first runs.
    ''' </summary>
    Private _vouIdProceso As String

    ''' <summary>
    ''' Status written into each row of the information mode, just after the sheet's columns.
    ''' </summary>
    Public EstatusInicial As Integer = 1
    ''' <summary>
    ''' Expected header names, in column order. Their count also sets how many blank cells per row
    ''' still produce an empty field in the output.
    ''' </summary>
    Public headersInfoVouchers() As String = {"VOUCHER", "FACTURA", "FECHA_FACTURA", "IHSUPNO", "RFC", "MONTO_TOTAL", "MONEDA", "TERMINOS_PAGO", "FECHA_VENCIMIENTO", "IHTYPE"}
    Public headersEstatusVouchers() As String = {"VOUCHER", "FECHAPAGO"}

    Public ReadOnly Property ExcelProcessorError() As String
        Get
            ' Single quotes are removed from the message before it is returned.
            Return _error.Replace("'", "")
        End Get
    End Property

    Public ReadOnly Property ID_PROCESO() As String
        Get
            Return _vouIdProceso
        End Get
    End Property

    Public ReadOnly Property TIPO_ARCHIVO() As String
        Get
            Return CInt(tipo)
        End Get
    End Property


    ''' <summary>
    ''' Returns True only when the mode is valid, the headers match, and every row was written and
    ''' processed without a logged error. On False, ExcelProcessorError holds the reason.
    ''' </summary>
    Public Function Main(ByVal _filePath As String, ByVal _tipo As String) As Boolean

        'SEGMENTO PARA LA VALIDACION DE PARAMETROS----------------------------------------------------------------------

        filePath = _filePath

        If Not String.IsNullOrEmpty(_tipo) Then
            ' The mode names are compared exactly, so a different case such as
            ' "informacionvouchers" is rejected as a bad parameter.
            If String.Equals(_tipo, "InformacionVouchers") Then
                tipo = TipoArchivo.InformacionVouchers
            ElseIf String.Equals(_tipo, "EstatusVouchers") Then
                tipo = TipoArchivo.EstatusVouchers
            Else
                _error = "Ocurrio un error en la aplicación. Revisar los parametros enviados."
                Return False
            End If
        Else
            _error = "Ocurrio un error en la aplicación. Revisar los parametros enviados."
            Return False
        End If
        'FIN SEGMENTO PARA LA VALIDACION DE PARAMETROS------------------------------------------------------------------

        _registroErrores = String.Empty
        _registroErrIns = String.Empty

        '---------Valida formato del archivo excel.
        If Not validarFormato() Then
            Return False
        End If

        '----------Generar .csv
        If Not generarCSV() Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Opens the first worksheet, turns each row into a pipe-joined line and writes it to a .txt
    ''' file with the same name. In the information mode each line is also inserted immediately; in
    ''' the status mode the whole file is processed once it is closed. Success depends only on the
    ''' two error logs, not on the return value of procesarVouchers.
    ''' </summary>
    Private Function generarCSV() As Boolean

        ' This ID is 14 digits in the form yyyyMMddHHmmss, and every row of this file shares it.
        ' The date and the time come from a single read.
        _vouIdProceso = Date.Now.ToString("yyyyMMddHHmmss")

        Dim extension As String = IO.Path.GetExtension(filePath)
        ' For example, C:\in\cobranza.xlsx becomes C:\in\cobranza.txt.
        Dim csvFilePath = filePath.Replace(extension, ".txt")

        Dim sb As New StringBuilder
        Dim dt As DataTable
        Dim workbook As IWorkbook
        Dim worksheet As IWorksheet
        Dim workbookSet As IWorkbookSet

        Try

            workbookSet = SpreadsheetGear.Factory.GetWorkbookSet()
            workbook = workbookSet.Workbooks.Open(filePath)
            worksheet = workbook.Worksheets(0)
            ' FormattedText returns each cell as its displayed text, which is why every value
            ' below is handled as a string.
            dt = worksheet.UsedRange.GetDataTable(SpreadsheetGear.Data.GetDataFlags.FormattedText)

            If Not dt Is Nothing Then

                Using sw As New StreamWriter(csvFilePath)

                    ' Ten columns for voucher information, two for payment status.
                    Dim _numCols As Integer = If(tipo = TipoArchivo.InformacionVouchers, headersInfoVouchers.Length, headersEstatusVouchers.Length)

                    For i As Integer = 0 To dt.Rows.Count - 1
                        Dim _texto = ""
                        Dim _tieneValor As Boolean = False
                        For c As Integer = 0 To dt.Columns.Count - 1

                            If Not dt.Rows(i)(c) Is Nothing Then
                                ' A blank cell within the expected columns adds an empty field, so
                                ' later values keep their positions. A row with only blank cells
                                ' writes nothing.
                                If Not (String.IsNullOrEmpty(dt.Rows(i)(c).ToString.Trim)) Then
                                    _tieneValor = True

                                    If tipo = TipoArchivo.InformacionVouchers Then
                                        ' Columns 2 and 8 are FECHA_FACTURA and FECHA_VENCIMIENTO
                                        ' in headersInfoVouchers, so only those cells go through
                                        ' getFormattedDateEltavo.
                                        If c = 2 Or c = 8 Then
                                            Dim _tex As String = getFormattedDateEltavo(dt.Rows(i)(c).ToString(), "mmddyyyy")
                                            _texto = _texto & _tex & "|"
                                        Else
                                            _texto = _texto & dt.Rows(i)(c).ToString.Trim() & "|"
                                        End If
                                    ElseIf tipo = TipoArchivo.EstatusVouchers Then

                                        ' Column 1 is FECHAPAGO in the status layout.
                                        If c = 1 Then
                                            Dim _tex As String = getFormattedDateEltavo(dt.Rows(i)(c).ToString(), "mmddyyyy")
                                            _texto = _texto & _tex & "|"
                                        Else
                                            _texto = _texto & dt.Rows(i)(c).ToString.Trim() & "|"
                                        End If
                                    End If
                                ElseIf c < _numCols Then
                                    _texto = _texto & "|"
                                End If
                            End If

                        Next

                        If Not _tieneValor Then
                            _texto = ""
                        End If


                        ' Every row is written to the file before it is inserted, so the file also
                        ' holds rows whose insert later failed. One row's failure does not stop
                        ' the next row.
                        If tipo = TipoArchivo.InformacionVouchers Then
                            If Not String.IsNullOrEmpty(_texto) Then
                                ' With ten values, _texto is "v0|...|v9|", so the file line is
                                ' "v0|...|v9|1||ID", with an empty field between status and
                                ' process ID. The string passed to procesarVouchers has no empty
                                ' field, so there index 10 is "1" and index 11 is the ID.
                                sw.WriteLine(_texto & EstatusInicial.ToString() & "||" & _vouIdProceso)
                                procesarVouchers(_texto & EstatusInicial.ToString() & "|" & _vouIdProceso)
                            End If
                        Else
                            If Not String.IsNullOrEmpty(_texto) Then
                                sw.WriteLine(_texto)
                            End If
                        End If


                    Next

                End Using
            End If

            csvVouchersFile = csvFilePath


            ' The status file is processed only after the Using block closes it, because
            ' actualizaEstatusVoucher reads, deletes and rewrites that same path.
            If tipo <> TipoArchivo.InformacionVouchers Then
                procesarVouchers()
            End If


            If _registroErrores = String.Empty And _registroErrIns = String.Empty Then
                Return True
            Else
                ' Duplicates come first in the message, followed by the other insert errors,
                ' separated by an HTML line break.
                _error = _registroErrores & "<br>" & _registroErrIns
                Return False
            End If



        Catch ex As Exception
            _error = "Ocurió un error al importar archivo Excel: " & Path.GetFileName(filePath) & " Detalles: " & ex.Message
            escribirLog(_error)
            Return False
        End Try

    End Function


    'Procesar el archivo de  información de cobranzas en el Web Server y base de datos.

    Private Function procesarVouchers(Optional ByVal voucher As String = "") As Boolean

        Try

            If tipo = TipoArchivo.InformacionVouchers Then

                Dim _arrx As String()
                _arrx = voucher.Split("|")

                ' From a string such as "v0|...|v9|1|ID", the arguments are fields 0 to 8 in
                ' header order, then status (10), process ID (11), and last IHTYPE (9). The
                ' positions hold only when the row's values fill the ten header columns in order.
                If da.insVouchersInd(_arrx(0).ToString.Trim(), _arrx(1).ToString.Trim(), _arrx(2).ToString.Trim(), _arrx(3).ToString.Trim(), _arrx(4).ToString.Trim(), _arrx(5).ToString.Trim(), _arrx(6).ToString.Trim(), _arrx(7).ToString.Trim(), _arrx(8).ToString.Trim(), _arrx(10).ToString.Trim(), _arrx(11).ToString.Trim(), _arrx(9).ToString.Trim()) Then
                    Return True
                Else

                    Dim msgErrorIns = da._daError

                    ' A primary-key violation is recognised only by that text in the data layer's
                    ' message. Such a voucher goes to the duplicate list, not to _registroErrIns.
                    If msgErrorIns.Contains("PRIMARY KEY") Then
                        If _registroErrores = String.Empty Then
                            ' The first duplicate adds the heading. For example, duplicates A then
                            ' B give "<br> Voucher duplicado: <br>A<br>B".
                            _registroErrores = (_registroErrores & "<br> Voucher duplicado: <br>" & _arrx(0))
                        Else
                            _registroErrores = (_registroErrores & "<br>" & _arrx(0))
                        End If
                        _error = _registroErrores
                        escribirLog("Ocurió un error el archivo Excel: " & Path.GetFileName(filePath) & " contiene Vouchers duplicados: " & _arrx(0) & "<br>")
                        Return False
                    End If

                    If _registroErrIns = String.Empty Then
                        _registroErrIns = (_registroErrIns & "Error al insertar vouchers: " & _arrx(0))
                    Else
                        _registroErrIns = (_registroErrIns & "<br>" & _arrx(0))
                    End If
                    _error = "Ocurió un error al insertar registros del archivo Excel: " & Path.GetFileName(filePath) & " Detalles Vouchers: " & _arrx(0) & " : " & msgErrorIns
                    escribirLog(_error)

                    Return False
                End If

            Else

                If actualizaEstatusVoucher() Then
                    Return True
                Else
                    _error = "Ocurrió un error al momento de realizar la actualizacion de vouchers: " & Path.GetFileName(csvVouchersFile)
                    escribirLog(_error)
                    Return False
                End If

            End If

        Catch ex As Exception
            _error = "Ocurrió un error al momento procesar el archivo en base de datos: " & Path.GetFileName(csvVouchersFile) & " Detalles: " & ex.Message
            ' Adding the message to _registroErrIns makes generarCSV report failure, even in the
            ' status mode where the return value is not checked.
            _registroErrIns = _registroErrIns & "<br>" & _error
            escribirLog(_error)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Reads each voucher|date line from csvVouchersFile and assigns an outcome code. Code 1 means
    ''' query "1" found the voucher and its process ID was updated. Code 3 means query "2" found it
    ''' and the paid status was saved, or query "3" found it. Code 5 means none of the three queries
    ''' found it. Code 4 means a data call failed. The input file is then replaced by lines of the
    ''' form voucher|date|code.
    ''' </summary>
    Private Function actualizaEstatusVoucher() As Boolean

        Dim _return As Boolean
        Dim _lineaErronea As Boolean
        Dim fields() As String
        Dim currentField As Integer
        Dim updBuilder As StringBuilder
        Dim _numFields As Integer
        Dim MyReader As Microsoft.VisualBasic.FileIO.TextFieldParser
        Dim _tempVoucher As String
        Dim _tempPagado As String


        If Not String.IsNullOrEmpty(csvVouchersFile) Then
            '--VOUCHERS--
            MyReader = New Microsoft.VisualBasic.FileIO.TextFieldParser(csvVouchersFile)
            updBuilder = New StringBuilder()


            MyReader.TextFieldType = FieldType.Delimited
            MyReader.SetDelimiters("|")
            currentField = 0


            ' A malformed line is logged and skipped, and reading continues with the next line.
            While Not MyReader.EndOfData

                Try
                    fields = MyReader.ReadFields()
                    _numFields = fields.GetUpperBound(0)
                    currentField += 1

                    If Not fields Is Nothing Then

                        Dim _dtGetVoucher As New DataTable
                        Dim _dtUpdVoucherFechaPago As New DataTable 'Voucher existente
                        Dim _dtUpdVoucherFechaPago2 As New DataTable 'Voucher no existente

                        ' Each line needs at least two fields. A shorter line raises an exception
                        ' that this Catch does not handle, so it reaches procesarVouchers, which
                        ' logs it.
                        _tempVoucher = fields(0).ToString
                        _tempPagado = fields(1).ToString

                        ' The three lookups run in order and stop at the first one that returns
                        ' rows. A failed lookup call writes code 4 at once.
                        If da.getVouchersByID(_tempVoucher, _dtGetVoucher, "1") Then
                            If _dtGetVoucher.Rows.Count > 0 Then
                                If da.updVoucherIdProceso(_tempVoucher, _vouIdProceso) Then
                                    updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "1")
                                Else
                                    updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "4")
                                End If
                            Else
                                If da.getVouchersByID(_tempVoucher, _dtUpdVoucherFechaPago, "2") Then
                                    If _dtUpdVoucherFechaPago.Rows.Count > 0 Then
                                        If da.updCFDVoucherEstatusPagado(_tempVoucher, _tempPagado, _vouIdProceso) = True Then
                                            updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "3")
                                        Else
                                            ' The result of updVoucherEstatus is not checked; code
                                            ' 4 is written either way.
                                            da.updVoucherEstatus(_tempVoucher, "4", _vouIdProceso)
                                            updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "4")
                                        End If
                                    Else
                                        If da.getVouchersByID(_tempVoucher, _dtUpdVoucherFechaPago2, "3") Then
                                            If _dtUpdVoucherFechaPago2.Rows.Count > 0 Then
                                                updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "3")
                                            Else
                                                updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "5")
                                            End If
                                        Else
                                            updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "4")
                                        End If

                                    End If
                                Else
                                    updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "4")
                                End If

                            End If

                        Else
                            updBuilder.AppendLine(_tempVoucher & "|" & _tempPagado & "|" & "4")
                        End If

                    End If

                    ' _return stays False once any line fails to parse. If the file name is
                    ' empty, the function returns False.
                    _return = Not _lineaErronea

                Catch ex As  _
                    Microsoft.VisualBasic.FileIO.MalformedLineException

                    _lineaErronea = True
                    _return = False
                    _error = "Error de archivo CVS: " + ex.Message
                    escribirLog(_error)

                End Try

            End While


            'Siempre cerrar mis archivos
            MyReader.Dispose()
            ' The input lines are replaced by the outcome lines, so after this the .txt file holds
            ' results, not the uploaded data.
            System.IO.File.Delete(csvVouchersFile)

            Using sw As New StreamWriter(csvVouchersFile)
                sw.Write(updBuilder)
            End Using

            Return _return

        End If

    End Function


    'Realiza la validacion del formato del archivo excel

    Private Function validarFormato() As Boolean

        Try
            ' If getExcelHeaders returned Nothing, ToArray throws. The Catch then returns False
            ' and keeps the message that getExcelHeaders set.
            Dim pHeaders() As String = getExcelHeaders().ToArray()
            Dim formatoCorrecto As Boolean = True
            Dim headersItem() As String = Nothing

            If tipo = TipoArchivo.InformacionVouchers Then
                headersItem = headersInfoVouchers
            Else
                headersItem = headersEstatusVouchers
            End If

            If (Not pHeaders Is Nothing) And (Not headersItem Is Nothing) Then

                For x As Integer = 0 To headersItem.Length - 1
                    ' Only the first headersItem.Length columns are compared, so extra trailing
                    ' columns are accepted. Too few columns throws, which returns False with the
                    ' format message. The comparison ignores case, surrounding spaces and embedded
                    ' line breaks.
                    If Not pHeaders(x) Is Nothing Then
                        ' For example, a header cell "fecha_factura " with a line break inside
                        ' still matches FECHA_FACTURA. A header cell that is Nothing is skipped
                        ' and counts as a match.
                        If Not String.Equals(headersItem(x), pHeaders(x).ToString().ToUpper.Trim.Replace(vbCr, "").Replace(vbLf, "")) Then
                            formatoCorrecto = False
                            _error = "El formato del archivo excel es incorrecto o no coincide con el formato esperado. Favor de validar el archivo."
                        End If
                    End If
                Next
            Else
                formatoCorrecto = False
                _error = "El formato del archivo excel es incorrecto o no coincide con el formato esperado. Favor de validar el archivo."
            End If

            Return formatoCorrecto

        Catch ex As Exception
            ' Only an index error gets the format message. Other exceptions keep whatever _error
            ' already held.
            If TypeOf ex Is IndexOutOfRangeException Then
                _error = "El formato del archivo excel es incorrecto o no coincide con el formato esperado. Favor de validar el archivo."
            End If
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Opens the first worksheet and returns the column names of its data table, which
    ''' validarFormato compares with the expected headers. Returns Nothing, with _error set, if the
    ''' file cannot be read.
    ''' </summary>
    Private Function getExcelHeaders() As List(Of String)
        Dim dt As DataTable
        Dim workbook As IWorkbook
        Dim worksheet As IWorksheet
        Dim workbookSet As IWorkbookSet

        Try
            workbookSet = SpreadsheetGear.Factory.GetWorkbookSet()
            workbook = workbookSet.Workbooks.Open(filePath)
            worksheet = workbook.Worksheets(0)
            dt = worksheet.UsedRange.GetDataTable(SpreadsheetGear.Data.GetDataFlags.FormattedText)

            If Not dt Is Nothing Then

                Dim headers As New List(Of String)

                For i As Integer = 0 To dt.Columns.Count - 1
                    If Not dt.Columns(i) Is Nothing Then
                        headers.Add(dt.Columns(i).ColumnName)
                    End If
                Next

                Return headers

            End If

            Return Nothing

        Catch ex As Exception
            _error = "Ocurió un error al importar archivo Excel: " & Path.GetFileName(filePath) & " Detalles: " & ex.Message
            escribirLog(_error)
            Return Nothing
        End Try

    End Function


End Module
