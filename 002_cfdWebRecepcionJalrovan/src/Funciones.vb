' Shared helpers for electronic invoice (CFDI) XML, string escaping, AES decryption, daily log
' files, date normalization and JSON built from control-permission tables, plus instance methods
' that read bulk payment files in XML, pipe-delimited text or Excel into lists of ClassPago. The
' XML helpers parse the string, find the document element by the name of the document's last
' child, and empty or remove Addenda and ComplementoConcepto nodes before returning the
' reserialized markup. Error state lives in two Shared fields: the JSON builders set both the
' number and the description, and the payment readers write only the description. The three
' payment readers follow one pattern: check the file layout, validate each row, append problems to
' an HTML-style error string separated by "<br>", and add each accepted row to the caller's list.
Imports System.Web
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.IO
Imports Jayrock.Json.Conversion
Imports Jayrock.Json
Imports dataBase
Imports OfficeOpenXml
Imports System.Globalization

Public Class Funciones
    ''' <summary>
    ''' Shared, so every caller and every instance of Funciones reads and overwrites the same error
    ''' number; a later failure replaces an earlier one.
    ''' </summary>
    Private Shared strErrorNum As String = String.Empty
    ''' <summary>
    ''' Shared error text, written by the JSON builders and by the payment readers (which write the
    ''' field directly); readers of ErrorDescripcion see whichever method failed last.
    ''' </summary>
    Private Shared strErrorDesc As String = String.Empty

    Public Shared Property ErrorNumero() As String
        Get
            Return strErrorNum
        End Get
        Set(ByVal value As String)
            strErrorNum = value

        End Set
    End Property

    Public Shared Property ErrorDescripcion() As String
        Get
            Return strErrorDesc
        End Get
        Set(ByVal value As String)
            strErrorDesc = value

        End Set
    End Property

    ''' <summary>
    ''' Parses the XML and, for each top-level node whose local name is "comprobante" in any letter
    ''' case (so a "cfdi:" prefix still matches), removes its direct "addenda" children. Returns the
    ''' reserialized document. Malformed input makes LoadXml throw, and the exception is not caught
    ''' here.
    ''' </summary>
    Public Shared Function removeAddenda(ByVal xmlDoc As String) As String
        Dim xmlDocSinAddenda As New XmlDocument
        xmlDocSinAddenda.LoadXml(xmlDoc)
        If Not xmlDoc.Equals(Nothing) Then

            For Each nodoInicial As XmlNode In xmlDocSinAddenda.ChildNodes

                ' LocalName drops the namespace prefix and ToLower makes the match
                ' case-insensitive, so "Comprobante" and "cfdi:Comprobante" are both accepted.
                If nodoInicial.LocalName.ToString.ToLower.Equals("comprobante") Then
                    For Each nodoWork As XmlNode In nodoInicial.ChildNodes
                        Select Case nodoWork.LocalName.ToString.ToLower

                            Case "addenda"
                                'removemos el nodo Addenda
                                nodoWork.ParentNode.RemoveChild(nodoWork)

                        End Select
                    Next
                End If
            Next
        End If
        Return xmlDocSinAddenda.InnerXml
    End Function

    ''' <summary>
    ''' Instead of deleting the Addenda, replaces it with an empty element of the same name, so the
    ''' document keeps an empty Addenda slot. The prefix and namespace chosen depend on the version
    ''' attribute read from the enclosing element.
    ''' </summary>
    Public Shared Function removeAddendaV3(ByVal xmlDoc As String) As String
        Dim xmlDocSinAddenda As New XmlDocument
        Dim newXmlDoc As XmlElement
        Dim listNodosWork As XmlNodeList
        Dim tmpVersion As String = String.Empty
        Dim strNuevoXml As String = String.Empty

        xmlDocSinAddenda.Load(New StringReader(xmlDoc))
        If Not xmlDocSinAddenda Is Nothing Then
            ' The name of the document's last child (normally the root element, e.g.
            ' "cfdi:Comprobante") is used as a tag name, so every element with that qualified name
            ' is processed.
            Dim listNodosTemporales = xmlDocSinAddenda.GetElementsByTagName(xmlDocSinAddenda.LastChild.Name.ToString)

            For Each nodoInicial As XmlNode In listNodosTemporales
                System.Diagnostics.Debug.WriteLine("» Nodo" & vbTab & vbTab & nodoInicial.Name)
                ' "Version" (capitalized) is checked before "version"; if neither attribute is
                ' present, tmpVersion keeps its value from an earlier node or stays empty.
                If nodoInicial.Attributes("Version") IsNot Nothing Then
                    tmpVersion = nodoInicial.Attributes("Version").InnerXml
                ElseIf nodoInicial.Attributes("version") IsNot Nothing Then
                    tmpVersion = nodoInicial.Attributes("version").InnerXml
                End If
                listNodosWork = nodoInicial.ChildNodes
                For Each nodoHijo As XmlNode In listNodosWork
                    System.Diagnostics.Debug.WriteLine("» Nodo hijo" & vbTab & nodoHijo.Name)
                    ' Uses the qualified Name, not LocalName, so only an unprefixed "Addenda" or
                    ' exactly "cfdi:Addenda" is replaced; any other prefix is left alone.
                    If nodoHijo.Name.Equals("Addenda") Or nodoHijo.Name.Equals("cfdi:Addenda") Then
                        ' For versions 3.0, 3.2 and 3.3, the new element is created as
                        ' cfdi:Addenda in the SAT CFD 3 namespace, so it matches the namespace of
                        ' the surrounding elements. Any other version, or no version, falls back
                        ' to an unqualified Addenda.
                        If tmpVersion = "3.0" Or tmpVersion = "3.2" Or tmpVersion = "3.3" Then
                            newXmlDoc = xmlDocSinAddenda.CreateElement("cfdi", "Addenda", "http://www.sat.gob.mx/cfd/3")
                            nodoInicial.ReplaceChild(newXmlDoc, nodoHijo)
                        Else
                            newXmlDoc = xmlDocSinAddenda.CreateElement("Addenda")
                            nodoInicial.ReplaceChild(newXmlDoc, nodoHijo)
                        End If
                    End If
                Next
            Next
        End If
        System.Diagnostics.Debug.WriteLine("» " & xmlDocSinAddenda.InnerXml.ToString)
        strNuevoXml = xmlDocSinAddenda.InnerXml.ToString
        ' Turns the serialized form <Addenda xmlns="" /> into <Addenda/>. The match is literal, so
        ' only that exact spacing and attribute text is changed.
        strNuevoXml = strNuevoXml.Replace("<Addenda xmlns="""" />", "<Addenda/>")
        Return strNuevoXml
    End Function

    ''' <summary>
    ''' Returns True only when the password has at least one digit, one lowercase letter, one
    ''' uppercase letter, one of the symbols @#$%^&amp;+= and no whitespace, and is 8 or more
    ''' characters long. Example: "Abcdef1@" passes, while "abcdef1@" fails because it has no
    ''' uppercase letter. Passing Nothing makes IsMatch throw.
    ''' </summary>
    Public Shared Function validarPass(ByVal password As String) As Boolean
        Dim regex As New System.Text.RegularExpressions.Regex("^(?=.*[0-9])(?=.*[a-z])(?=.*[A-Z])(?=.*[@#$%^&+=])(?=[^\s]+$).{8,}$")
        Return (regex.IsMatch(password))
    End Function

    ''' <summary>
    ''' Appends a message to a per-day, per-assembly text file under the PathLogs app setting. The
    ''' first write of the day creates the file with a header block; later writes append only the
    ''' timestamped message and a separator. Returns False when the setting is missing or when any
    ''' I/O error is thrown, and True otherwise.
    ''' </summary>
    Public Shared Function escribirLog(ByVal message As String) As Boolean
        Try
            Dim strPath = String.Empty
            Dim strVersion As String = "N/A"
            Dim objVersion As New Version()
            ' The executing assembly's file name without extension becomes part of the log file
            ' name and is also printed in the header.
            Dim strAplicacion As String = System.IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().Location)
            Dim extension As String = "txt"
            Dim RUTA_LOGS As String
            Dim separador As String = String.Empty

            ' Builds a separator line of exactly 130 dashes.
            Do While separador.Length < 130
                separador = separador & "-"
            Loop

            RUTA_LOGS = System.Configuration.ConfigurationManager.AppSettings("PathLogs")

            If Not String.IsNullOrEmpty(RUTA_LOGS) Then
                If Not System.IO.Directory.Exists(RUTA_LOGS) Then System.IO.Directory.CreateDirectory(RUTA_LOGS)

                ' The setting is concatenated directly with "Log_", so PathLogs must end with a
                ' path separator. For example, "C:\Logs\" on 2024-03-05 for assembly X gives
                ' "C:\Logs\Log_2024-03-05_X.txt".
                strPath = RUTA_LOGS & "Log_" & Date.Today.ToString("yyyy-MM-dd") & "_" & strAplicacion & "." & extension

                Dim linea As New System.Text.StringBuilder()
                linea.AppendLine("=========================================================")
                linea.AppendLine("* Fecha: " & Date.Today.ToLongDateString)
                linea.AppendLine("* Aplicación: " & strAplicacion)
                linea.AppendLine("* Versión: " & strVersion)
                linea.AppendLine("==========================================================" & Environment.NewLine)

                linea.AppendLine(Date.Now.ToLongTimeString & " : " & message & Environment.NewLine & separador)

                ' The header block is written only when the file does not exist yet, so each daily
                ' file carries one header followed by appended entries.
                If Not IO.File.Exists(strPath) Then
                    Dim writer As New System.IO.StreamWriter(strPath)
                    writer.Write(linea.ToString)
                    writer.Close()

                Else
                    System.IO.File.AppendAllText(strPath, Date.Now.ToLongTimeString & " : " & message & Environment.NewLine & separador & Environment.NewLine)
                End If
            Else
                Return False
            End If
            Return True
        Catch ex As Exception
            Debug.Write(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Splits a date on "/" or "-" and assigns the numeric parts to day, month and year according
    ''' to _formatoOrigen, reading month abbreviations by name. Returns the date as "yyyyMMdd".
    ''' Example: "15/03/2024" with "ddmmyyyy" gives "20240315", and "15-MAR-24" with "ddmmyy" gives
    ''' day 15, month 3 and year "20"+"24", so "20240315".
    ''' </summary>
    Public Shared Function getFormattedDateEltavo(ByVal _date As String, ByVal _formatoOrigen As String)
        ' Nombre  : getFormattedDateEltavo
        ' Objetivo: Recibe una fecha separada en unas partes y convierte en AAAAMMDD para su ingreso en bases de datos

        'variables locales
        Dim finalDay As Integer
        Dim finalMonth As Integer
        Dim finalYear As Integer
        Dim mesesArray() As String = {"ENE", "FEB", "MAR", "ABR", "MAY", "JUN", "JUL", "AGO", "SEP", "OCT", "NOV", "DIC"}
        Dim separatedDate() As String = {}
        Dim finalDate As DateTime
        Dim processDate As Integer
        'evaluar si el delimitador es / o -
        If _date.Contains("/") Then
            ' When the input contains neither "/" nor "-", separatedDate stays empty and all parts
            ' stay 0, so the DateTime constructor at the end throws ArgumentOutOfRangeException.
            ' The same happens when _formatoOrigen matches none of the cases.
            separatedDate = _date.Split("/")
        ElseIf _date.Contains("-") Then
            separatedDate = _date.Split("-")
        End If

        Dim processDateNumeric As Integer
        'hacer un for para eliminar el delimitador y obtener los parcials
        For ipos = 0 To separatedDate.Length - 1
            ' A numeric part is assigned by its position (0, 1 or 2) as dictated by the format.
            ' Positions past 2 are ignored.
            If Integer.TryParse(separatedDate(ipos), processDateNumeric) = True Then
                Select Case _formatoOrigen
                    Case "ddmmyyyy"
                        Select Case ipos
                            Case 0
                                finalDay = separatedDate(ipos)
                            Case 1
                                finalMonth = separatedDate(ipos)
                            Case 2
                                finalYear = separatedDate(ipos)
                        End Select


                    Case "ddmmyy"
                        Select Case ipos
                            Case 0
                                finalDay = separatedDate(ipos)
                            Case 1
                                finalMonth = separatedDate(ipos)
                            Case 2
                                ' Two-digit years are assumed to fall in the 2000s, e.g. "99"
                                ' becomes 2099.
                                finalYear = Integer.Parse("20" + separatedDate(ipos))
                        End Select
                    Case "mmddyyyy"
                        Select Case ipos
                            Case 0
                                finalMonth = separatedDate(ipos)
                            Case 1
                                finalDay = separatedDate(ipos)
                            Case 2
                                finalYear = separatedDate(ipos)
                        End Select
                    Case "yyyymmdd"
                        Select Case ipos
                            Case 0
                                finalYear = separatedDate(ipos)
                            Case 1
                                finalMonth = separatedDate(ipos)
                            Case 2
                                finalDay = separatedDate(ipos)
                        End Select
                    Case "yyyyddmm"
                        Select Case ipos
                            Case 0
                                finalYear = separatedDate(ipos)
                            Case 1
                                finalDay = separatedDate(ipos)
                            Case 2
                                finalMonth = separatedDate(ipos)
                        End Select
                End Select
            Else
                ' A non-numeric part is read as a month abbreviation in Spanish or English, in any
                ' letter case, and overrides whatever the format assigned to the month. An
                ' unrecognized word leaves the month unchanged.
                Select Case separatedDate(ipos).ToUpper
                    Case "ENE"
                        finalMonth = 1
                    Case "JAN"
                        finalMonth = 1
                    Case "FEB"
                        finalMonth = 2
                    Case "MAR"
                        finalMonth = 3
                    Case "ABR"
                        finalMonth = 4
                    Case "APR"
                        finalMonth = 4
                    Case "MAY"
                        finalMonth = 5
                    Case "JUN"
                        finalMonth = 6
                    Case "JUL"
                        finalMonth = 7
                    Case "AGO"
                        finalMonth = 8
                    Case "AUG"
                        finalMonth = 8
                    Case "SEP"
                        finalMonth = 9
                    Case "OCT"
                        finalMonth = 10
                    Case "NOV"
                        finalMonth = 11
                    Case "DIC"
                        finalMonth = 12
                    Case "DEC"
                        finalMonth = 12
                End Select
            End If
        Next
        'hacer la concatenación de los 3 datos sin delimitadores
        finalDate = New DateTime(finalYear, finalMonth, finalDay)


        Return finalDate.ToString("yyyyMMdd")
    End Function

    ''' <summary>
    ''' Replaces each ComplementoConcepto element found under Comprobante/Conceptos/Concepto with an
    ''' empty, unqualified ComplementoConcepto element, keeping its position in the Concepto.
    ''' Elements are matched by LocalName, so any prefix is accepted.
    ''' </summary>
    Public Shared Function removeComplementoConcepto(ByVal xmlDoc As String) As String
        Dim nvoXmlDoc As New XmlDocument
        Dim newXmlDoc As XmlElement
        Dim strNuevoXml As String = String.Empty

        nvoXmlDoc.Load(New StringReader(xmlDoc))
        If Not nvoXmlDoc Is Nothing Then
            ' Same lookup as in removeAddendaV3: the elements processed are those named like the
            ' document's last child.
            Dim listNodosTemporales = nvoXmlDoc.GetElementsByTagName(nvoXmlDoc.LastChild.Name.ToString)

            For Each nodoInicial As XmlNode In listNodosTemporales
                For Each nodoHijo As XmlNode In nodoInicial.ChildNodes
                    If nodoHijo.LocalName.Equals("Conceptos") Then
                        For Each nodoConcepto As XmlNode In nodoHijo.ChildNodes
                            If nodoConcepto.LocalName.Equals("Concepto") Then
                                If nodoConcepto.HasChildNodes Then
                                    For Each nodoComplementoConcepto As XmlNode In nodoConcepto.ChildNodes

                                        If nodoComplementoConcepto.LocalName.Equals("ComplementoConcepto") Then
                                            ' The replacement is created without a namespace, so
                                            ' under a parent with a default namespace it
                                            ' serializes with xmlns="". Unlike removeAddendaV3,
                                            ' this method does not rewrite that text.
                                            newXmlDoc = nvoXmlDoc.CreateElement("ComplementoConcepto")
                                            nodoConcepto.ReplaceChild(newXmlDoc, nodoComplementoConcepto)
                                        End If
                                    Next
                                End If
                            End If

                        Next

                    End If

                Next
            Next
        End If
        System.Diagnostics.Debug.WriteLine("» " & nvoXmlDoc.InnerXml.ToString)
        Return nvoXmlDoc.InnerXml.ToString
    End Function

    ''' <summary>
    ''' Decodes the Base64 input and decrypts it with AES-256 in CBC mode with PKCS7 padding, then
    ''' returns the UTF-8 plaintext. Any failure (bad Base64, wrong key or padding, invalid length)
    ''' is caught and yields the literal string "false", so callers must compare against that string
    ''' instead of catching an exception.
    ''' </summary>
    Public Shared Function desencriptar(ByVal cadena) As String
        Try
            Dim aesEncryption As System.Security.Cryptography.AesCryptoServiceProvider
            Dim iv() As Byte
            Dim objICryptoTransform As System.Security.Cryptography.ICryptoTransform
            Dim key() As Byte
            Dim encryptionKey As String

            Dim encrypted() As Byte = Convert.FromBase64String(cadena)

            encryptionKey = "<ENCRYPTION_KEY>"
            'creamos una función que nos convertirá una clave plana en una clave encriptada
            encryptionKey = encryptionKey.Replace(" ", "")
            encryptionKey = encryptionKey.Replace("CFDWeb", "")
            encryptionKey = encryptionKey.Replace("A", "4")
            encryptionKey = encryptionKey.Replace("E", "3")
            encryptionKey = encryptionKey.Replace("I", "1")
            encryptionKey = encryptionKey.Replace("O", "0")
            encryptionKey = encryptionKey.Replace("a", "4")
            encryptionKey = encryptionKey.Replace("e", "3")
            encryptionKey = encryptionKey.Replace("i", "1")
            encryptionKey = encryptionKey.Replace("o", "0")

            ' Pads the key text with "$" to 32 characters; with single-byte UTF-8 characters this
            ' gives the 32 bytes that the 256-bit KeySize set below requires.
            key = System.Text.Encoding.UTF8.GetBytes(encryptionKey.PadRight(32, "$"))


            'creamos el vector de inicialización ( _iv )  
            iv = toByteArray("8A-82-D9-8B-EC-A5-96-5B-1B-9F-5C-84-4A-BD-A2-CD")

            aesEncryption = New System.Security.Cryptography.AesCryptoServiceProvider
            aesEncryption.Mode = System.Security.Cryptography.CipherMode.CBC
            aesEncryption.Padding = System.Security.Cryptography.PaddingMode.PKCS7
            aesEncryption.KeySize = 256
            aesEncryption.Key = key
            aesEncryption.IV = iv

            objICryptoTransform = aesEncryption.CreateDecryptor
            Dim cipherTexto = objICryptoTransform.TransformFinalBlock(encrypted, 0, encrypted.Length)
            cadena = System.Text.Encoding.UTF8.GetString(cipherTexto)
            Return cadena

        Catch ex As Exception
            cadena = "false"
            Return cadena
        End Try
    End Function

    ''' <summary>
    ''' Converts a dash-separated hex string into bytes, one byte per group. Example: "0A-FF" gives
    ''' {10, 255}. A group that is not valid hex, or that is larger than FF, makes Convert.ToByte
    ''' throw.
    ''' </summary>
    Public Shared Function toByteArray(ByVal hexString As String) As Byte()
        Dim returnBytes(hexString.Split("-").Length - 1) As Byte
        For i As Integer = 0 To hexString.Split("-").Length - 1
            returnBytes(i) = Convert.ToByte(hexString.Split("-")(i), 16)

        Next
        Return returnBytes
    End Function

    ''' <summary>
    ''' Writes one JSON object per row of the permissions table, reading columns 0 to 7 by position,
    ''' into a JSON array returned through the ByRef string. Returns True on success. On any
    ''' exception it returns False, leaves the output empty, and sets ErrorNumero and
    ''' ErrorDescripcion.
    ''' </summary>
    Public Shared Function bool001crearJsonChecksPermisosExtra_Alta(ByVal DTablePermisosAplicacion As DataTable, ByRef outStrJsonControlesPermisosExtra As String) As Boolean
        outStrJsonControlesPermisosExtra = String.Empty

        Try
            Dim stringWriter As New System.IO.StringWriter()
            Using jsonWriter = New JsonTextWriter(stringWriter)
                ' Opens the JSON array.
                jsonWriter.WriteStartArray()
                ' Rows whose tipoCtrl (column 1) is "-" are skipped, so the array may hold fewer
                ' objects than the table has rows.
                For Each rowElementosCtrl As DataRow In DTablePermisosAplicacion.Rows
                    'Validación de tipoCtrl, si es tipo '-' es una pestaña y no debe ser agregado al json
                    If Not rowElementosCtrl(1).ToString.Equals("-") Then
                        ' Opens the JSON element.
                        jsonWriter.WriteStartObject()
                        jsonWriter.WriteMember("ordenCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(0).ToString)
                        jsonWriter.WriteMember("tipoCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(1).ToString)
                        jsonWriter.WriteMember("idCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(2).ToString)
                        jsonWriter.WriteMember("nombreCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(3).ToString)
                        jsonWriter.WriteMember("longitudCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(4).ToString)

                        jsonWriter.WriteMember("permitirVacioCtrl")
                        ' Columns 5 to 7 must hold integer text. 0 becomes "false" and any other
                        ' integer becomes "true", and the result is written as a JSON string, not
                        ' a JSON boolean. Non-numeric or empty text throws, which sends execution
                        ' to the Catch and makes the method return False.
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(5).ToString)).ToString.ToLower)

                        jsonWriter.WriteMember("deshabilitadoCtrl")
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(6).ToString)).ToString.ToLower)

                        jsonWriter.WriteMember("ocultoCtrl")
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(7).ToString)).ToString.ToLower)

                        jsonWriter.WriteEndObject()
                        ' Closes the JSON element.
                    End If
                Next
                jsonWriter.WriteEndArray()
                ' Closes the JSON array.
            End Using

            outStrJsonControlesPermisosExtra = stringWriter.ToString()
            Return True
        Catch ex As Exception
            ErrorNumero = "/001/EXCEP001"
            ' Quotes, apostrophes, CR and LF are stripped, so the message cannot end a quoted
            ' string or break a line where it is later inserted.
            ErrorDescripcion = ex.Message.ToString.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same output as bool001crearJsonChecksPermisosExtra_Alta plus a valueCtrl member taken from
    ''' column 8, so the table must have at least nine columns; on failure it uses error code
    ''' "/002/EXCEP001".
    ''' </summary>
    Public Shared Function bool002crearJsonChecksPermisosExtra_Editar(ByVal DTablePermisosAplicacion As DataTable, ByRef outStrJsonControlesPermisosExtra As String) As Boolean
        outStrJsonControlesPermisosExtra = String.Empty
        Try
            Dim stringWriter As New System.IO.StringWriter()
            Using jsonWriter = New JsonTextWriter(stringWriter)
                ' Opens the JSON array.
                jsonWriter.WriteStartArray()
                For Each rowElementosCtrl As DataRow In DTablePermisosAplicacion.Rows
                    'Validación de tipoCtrl, si es tipo '-' es una pestaña y no debe ser agregado al json
                    If Not rowElementosCtrl(1).ToString.Equals("-") Then
                        ' Opens the JSON element.
                        jsonWriter.WriteStartObject()
                        jsonWriter.WriteMember("ordenCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(0).ToString)
                        jsonWriter.WriteMember("tipoCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(1).ToString)
                        jsonWriter.WriteMember("idCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(2).ToString)
                        jsonWriter.WriteMember("nombreCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(3).ToString)
                        jsonWriter.WriteMember("longitudCtrl")
                        jsonWriter.WriteString(rowElementosCtrl(4).ToString)
                        jsonWriter.WriteMember("permitirVacioCtrl")
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(5).ToString)).ToString.ToLower)
                        jsonWriter.WriteMember("deshabilitadoCtrl")
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(6).ToString)).ToString.ToLower)
                        jsonWriter.WriteMember("ocultoCtrl")
                        jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(7).ToString)).ToString.ToLower)

                        ' For checkbox controls, column 8 is read as an integer flag, and an empty
                        ' value is treated as "0", giving "false". Non-numeric text throws and the
                        ' whole method fails. Other control types copy column 8 as trimmed text.
                        If rowElementosCtrl(1).ToString.ToLower.Equals("checkbox") Then

                            If Not String.IsNullOrEmpty(rowElementosCtrl(8).ToString()) Then
                                jsonWriter.WriteMember("valueCtrl")
                                jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32(rowElementosCtrl(8).ToString)).ToString.ToLower)
                            Else
                                jsonWriter.WriteMember("valueCtrl")
                                jsonWriter.WriteString(Convert.ToBoolean(Convert.ToInt32("0")).ToString.ToLower)
                            End If

                        Else
                            jsonWriter.WriteMember("valueCtrl")
                            jsonWriter.WriteString(rowElementosCtrl(8).ToString().Trim)
                        End If

                        jsonWriter.WriteEndObject()
                        ' Closes the JSON element.
                    End If
                Next
                jsonWriter.WriteEndArray()
                ' Closes the JSON array.
            End Using

            outStrJsonControlesPermisosExtra = stringWriter.ToString()
            Return True
        Catch ex As Exception
            ErrorNumero = "/002/EXCEP001"
            ErrorDescripcion = ex.Message.ToString.Replace("'", "").Replace("""", "").Replace(vbCr, "").Replace(vbLf, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Escapes text for use inside an XML attribute. It removes NUL characters, turns tab, LF and
    ''' CR into spaces, escapes the markup characters, and replaces many Latin-1 and typographic
    ''' characters with numeric character references. Example: Peña "X" becomes Pe&amp;#241;a
    ''' &amp;quot;X&amp;quot;. The result is already escaped, so passing it through again would
    ''' escape its "&amp;" a second time.
    ''' </summary>
    Public Shared Function limpiarAtributo(ByVal cadena As String) As String

        cadena = Replace(cadena, vbNullChar, "")

        ' Line breaks and tabs become single spaces, so a multi-line value ends up on one line and
        ' keeps its word spacing.
        cadena = Replace(cadena, vbTab, " ")
        cadena = Replace(cadena, vbLf, " ")
        cadena = Replace(cadena, vbCr, " ")

        ' The "&" is replaced before any entity is added. Moved later, the "&" inside "&quot;",
        ' "&lt;" and the numeric references would be escaped again, giving "&amp;quot;".
        cadena = Replace(cadena, "&", "&amp;")
        cadena = Replace(cadena, """", "&quot;")
        cadena = Replace(cadena, "'", "&apos;")
        cadena = Replace(cadena, Chr(147), "&#8220;")
        cadena = Replace(cadena, Chr(148), "&#8221;")
        cadena = Replace(cadena, "<", "&lt;")
        cadena = Replace(cadena, ">", "&gt;")
        ' The exclamation mark is also replaced by its numeric reference, even though it is not a
        ' markup character.
        cadena = Replace(cadena, "!", "&#33;")
        cadena = Replace(cadena, Chr(160), "&#160;")
        cadena = Replace(cadena, "¡", "&#161;")
        cadena = Replace(cadena, "¢", "&#162;")
        cadena = Replace(cadena, "£", "&#163;")
        cadena = Replace(cadena, "¤", "&#164;")
        cadena = Replace(cadena, "¥", "&#165;")
        cadena = Replace(cadena, "¦", "&#166;")
        cadena = Replace(cadena, "§", "&#167;")
        cadena = Replace(cadena, "¨", "&#168;")
        cadena = Replace(cadena, "©", "&#169;")
        cadena = Replace(cadena, "ª", "&#170;")
        cadena = Replace(cadena, "«", "&#171;")
        cadena = Replace(cadena, "¬", "&#172;")
        cadena = Replace(cadena, "®", "&#174;")
        cadena = Replace(cadena, "¯", "&#175;")
        cadena = Replace(cadena, "°", "&#176;")
        cadena = Replace(cadena, "±", "&#177;")
        cadena = Replace(cadena, "²", "&#178;")
        cadena = Replace(cadena, "³", "&#179;")
        cadena = Replace(cadena, "´", "&#180;")
        cadena = Replace(cadena, "µ", "&#181;")
        cadena = Replace(cadena, "¶", "&#182;")
        cadena = Replace(cadena, "·", "&#183;")
        cadena = Replace(cadena, "¹", "&#185;")
        cadena = Replace(cadena, "º", "&#186;")
        cadena = Replace(cadena, "»", "&#187;")
        cadena = Replace(cadena, "¼", "&#188;")
        cadena = Replace(cadena, "½", "&#189;")
        cadena = Replace(cadena, "¾", "&#190;")
        cadena = Replace(cadena, "À", "&#192;")
        cadena = Replace(cadena, "Á", "&#193;")
        cadena = Replace(cadena, "Â", "&#194;")
        cadena = Replace(cadena, "Ã", "&#195;")
        cadena = Replace(cadena, "Ä", "&#196;")
        cadena = Replace(cadena, "Å", "&#197;")
        cadena = Replace(cadena, "Æ", "&#198;")
        cadena = Replace(cadena, "Ç", "&#199;")
        cadena = Replace(cadena, "È", "&#200;")
        cadena = Replace(cadena, "É", "&#201;")
        cadena = Replace(cadena, "Ê", "&#202;")
        cadena = Replace(cadena, "Ë", "&#203;")
        cadena = Replace(cadena, "Ì", "&#204;")
        cadena = Replace(cadena, "Í", "&#205;")
        cadena = Replace(cadena, "Î", "&#206;")
        cadena = Replace(cadena, "Ï", "&#207;")
        cadena = Replace(cadena, "Ð", "&#208;")
        cadena = Replace(cadena, "Ñ", "&#209;")
        cadena = Replace(cadena, "Ò", "&#210;")
        cadena = Replace(cadena, "Ó", "&#211;")
        cadena = Replace(cadena, "Ô", "&#212;")
        cadena = Replace(cadena, "Õ", "&#213;")
        cadena = Replace(cadena, "Ö", "&#214;")
        cadena = Replace(cadena, "×", "&#215;")
        cadena = Replace(cadena, "Ø", "&#216;")
        cadena = Replace(cadena, "Ù", "&#217;")
        cadena = Replace(cadena, "Ú", "&#218;")
        cadena = Replace(cadena, "Û", "&#219;")
        cadena = Replace(cadena, "Ü", "&#220;")
        cadena = Replace(cadena, "Ý", "&#221;")
        cadena = Replace(cadena, "Þ", "&#222;")
        cadena = Replace(cadena, "ß", "&#223;")
        cadena = Replace(cadena, "à", "&#224;")
        cadena = Replace(cadena, "á", "&#225;")
        cadena = Replace(cadena, "â", "&#226;")
        cadena = Replace(cadena, "ã", "&#227;")
        cadena = Replace(cadena, "ä", "&#228;")
        cadena = Replace(cadena, "å", "&#229;")
        cadena = Replace(cadena, "æ", "&#230;")
        cadena = Replace(cadena, "ç", "&#231;")
        cadena = Replace(cadena, "è", "&#232;")
        cadena = Replace(cadena, "é", "&#233;")
        cadena = Replace(cadena, "ê", "&#234;")
        cadena = Replace(cadena, "ë", "&#235;")
        cadena = Replace(cadena, "ì", "&#236;")
        cadena = Replace(cadena, "í", "&#237;")
        cadena = Replace(cadena, "î", "&#238;")
        cadena = Replace(cadena, "ï", "&#239;")
        cadena = Replace(cadena, "ð", "&#240;")
        cadena = Replace(cadena, "ñ", "&#241;")
        cadena = Replace(cadena, "ò", "&#242;")
        cadena = Replace(cadena, "ó", "&#243;")
        cadena = Replace(cadena, "ô", "&#244;")
        cadena = Replace(cadena, "õ", "&#245;")
        cadena = Replace(cadena, "ö", "&#246;")
        cadena = Replace(cadena, "÷", "&#247;")
        cadena = Replace(cadena, "ø", "&#248;")
        cadena = Replace(cadena, "ù", "&#249;")
        cadena = Replace(cadena, "ú", "&#250;")
        cadena = Replace(cadena, "û", "&#251;")
        cadena = Replace(cadena, "ü", "&#252;")
        cadena = Replace(cadena, "ý", "&#253;")
        cadena = Replace(cadena, "þ", "&#254;")
        cadena = Replace(cadena, "ÿ", "&#255;")
        cadena = Replace(cadena, "–", "&#8211;")
        cadena = Replace(cadena, "•", "&#8226;")
        cadena = Replace(cadena, "™", "&#8482;")

        Return cadena

    End Function

    ''' <summary>
    ''' Reads the voucher type from the root element's attributes: "tipoDeComprobante" when the
    ''' version is 3.2, and "TipoDeComprobante" for 3.3 and 4.0. Returns True for any non-empty
    ''' version, leaving tipoComprobante unchanged for versions it does not list. It returns False
    ''' on parse errors or when the expected attributes are missing.
    ''' </summary>
    Public Shared Function obtenerTipoCmp(ByVal xml As String, ByRef tipoComprobante As String) As Boolean
        Dim xmlDocument As New XmlDocument()
        Dim strVersion As String = String.Empty

        Try
            xmlDocument.Load(New StringReader(xml))
            If Not IsNothing(xml) Then

                ' Lowercase "version" is preferred. When neither spelling exists, GetNamedItem
                ' returns Nothing, .Value throws, and the Catch returns False.
                If Not xmlDocument.DocumentElement.Attributes.GetNamedItem("version") Is Nothing Then
                    strVersion = xmlDocument.DocumentElement.Attributes.GetNamedItem("version").Value
                Else
                    strVersion = xmlDocument.DocumentElement.Attributes.GetNamedItem("Version").Value
                End If

                If Not String.IsNullOrEmpty(strVersion) Then
                    Select Case strVersion
                        Case "3.2"
                            tipoComprobante = xmlDocument.DocumentElement.Attributes.GetNamedItem("tipoDeComprobante").Value
                        Case "3.3"
                            tipoComprobante = xmlDocument.DocumentElement.Attributes.GetNamedItem("TipoDeComprobante").Value
                        Case "4.0"
                            tipoComprobante = xmlDocument.DocumentElement.Attributes.GetNamedItem("TipoDeComprobante").Value
                    End Select
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Debug.WriteLine(ex.Message)
            Return False
        End Try
    End Function


    ' 1. Funciones para las cargas masivas de pagos

    Public Function LeerXml(ByVal strPagos As String, ByRef strUuidsError As String, ByRef listPagos As List(Of CfdiConciliacion.Clases.ClassPago)) As Boolean
        Dim xmlDoc As New XmlDocument
        strUuidsError = String.Empty
        Dim row As Integer
        Dim xmlNameNodeWork As String
        Try
            xmlDoc.Load(New StringReader(strPagos))
            ' An absolute path from the root, so the root element must be named exactly Pagos and
            ' have at least one Pago child. Otherwise the shared description gets the layout
            ' message and the method returns False.
            If xmlDoc.DocumentElement.SelectSingleNode("/Pagos/Pago") Is Nothing Then
                strErrorDesc = "El archivo xml no tiene la estructura correcta. Favor de descargar el layout de ejemplo."
                Return False
            End If

            Dim cantidadPagos As Integer = xmlDoc.DocumentElement.SelectNodes("/Pagos/Pago").Count()

            ' XPath positions are 1-based, so row runs from 1 to the count and "/Pagos/Pago[1]" is
            ' the first payment. The same number is used in the error messages.
            For row = 1 To cantidadPagos
                Try
                    xmlNameNodeWork = "/Pagos/Pago[" & row.ToString & "]"

                    Dim ppago As New CfdiConciliacion.Clases.ClassPago
                    Dim fecha As DateTime

                    ' FECHA DE PAGO
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("FechaPago") Is Nothing _
                        AndAlso xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("FechaPago").Value <> String.Empty Then

                        ' The date must be exactly dd/MM/yyyy and is stored as yyyyMMdd, e.g.
                        ' "05/01/2024" becomes "20240105". Any other form throws, and the per-row
                        ' Catch reports it.
                        fecha = Date.ParseExact(xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("FechaPago").Value.ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                        ppago.FechaPago = fecha.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    Else
                        strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - No contiene fecha de pago<br>"
                        GoTo Marker
                    End If

                    ' MONTO PAGADO
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("MontoPagado") Is Nothing _
                        AndAlso xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("MontoPagado").Value <> String.Empty Then

                        ppago.MontoPago = xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("MontoPagado").Value.ToString
                    Else
                        strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - No contiene monto pagado<br>"
                        GoTo Marker
                    End If

                    ' PARCIALIDAD
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Parcialidad") Is Nothing _
                        AndAlso xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Parcialidad").Value <> String.Empty Then

                        ppago.Parcialidad = xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Parcialidad").Value.ToString
                    Else
                        ' Unlike the other required fields, there is no GoTo here, so a payment
                        ' without Parcialidad is still added to the list after the message is
                        ' recorded.
                        strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - No contiene parcialidad<br>"
                    End If

                    ' UUID PRINCIPAL
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("UUIDPrincipal") Is Nothing _
                        AndAlso xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("UUIDPrincipal").Value <> String.Empty Then

                        ppago.Uuid = xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("UUIDPrincipal").Value.ToString
                    Else
                        strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - No contiene UUID principal<br>"
                        GoTo Marker
                    End If

                    ' MENSAJE
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Mensaje") Is Nothing Then
                        ppago.Mensaje = xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Mensaje").Value.ToString
                    End If

                    ' FACTORAJE
                    If Not xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Factoraje") Is Nothing Then
                        ppago.Factoraje = xmlDoc.SelectSingleNode(xmlNameNodeWork).Attributes.GetNamedItem("Factoraje").Value.ToString
                    End If

                    ' The caller must pass an existing list; rows are appended to it and it is
                    ' never cleared.
                    listPagos.Add(ppago)
                Catch ex As Exception
                    strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - Error al leer el pago. " & ex.Message & "<br>"
                End Try
' Target of every GoTo in the loop: a rejected row jumps here and moves on to the next payment
' without being added.
Marker:
            Next

            Return True
        Catch ex As Exception

            strErrorDesc = ex.Message.Replace("'", "").Replace("""", "").Replace(vbLf, " ").Replace(vbCr, " ")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parses pipe-delimited lines into ClassPago objects. It skips the exact header line, reports
    ''' empty lines and lines without exactly seven fields, and requires date, amount, parcialidad
    ''' and UUID. Mensaje and Factoraje are optional. Always returns True, so callers must inspect
    ''' strUuidsError to learn whether rows were rejected.
    ''' </summary>
    Public Function LeerTxt(ByVal listPagosTxt As List(Of String), ByRef strUuidsError As String, ByRef listPagos As List(Of CfdiConciliacion.Clases.ClassPago)) As Boolean
        strUuidsError = String.Empty
        Dim row As Integer
        Dim contador As Integer = listPagosTxt.Count
        Dim noLineaReal As Integer = 0

        For row = 0 To listPagosTxt.Count - 1
            Try
                Dim ppago As New CfdiConciliacion.Clases.ClassPago()

                ' Only this exact header text, including the trailing pipe and capitalization, is
                ' recognized and skipped; any other header is treated as data.
                If listPagosTxt.Item(row).ToString = "FECHA DE PAGO|MONTO PAGADO|PARCIALIDAD|UUID PRINCIPAL|MENSAJE|FACTORAJE|" Then
                    GoTo Marker
                End If

                If String.IsNullOrEmpty(listPagosTxt.Item(row).ToString()) Then
                    ' Empty lines are reported with the zero-based list index, while structural
                    ' and field errors below use noLineaReal, which counts only non-header,
                    ' non-empty lines.
                    strUuidsError = strUuidsError & "Pago linea " & row.ToString & ", línea vacía.<br>"
                    GoTo Marker
                End If

                noLineaReal = noLineaReal + 1

                Dim strDatos() As String = listPagosTxt.Item(row).ToString().Split("|")
                ' Each line ends with a pipe, so six fields give seven parts. For example,
                ' "05/01/2024|1500.00|1|ABC|Pago||" splits into 7 parts, the last one empty.
                If strDatos.Length <> 7 Then
                    strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & ", estructura incorrecta, no contiene el número de pipes especificado. Favor de descargar el layout de ejemplo.<br>"
                    GoTo Marker
                End If

                ' FECHA DE PAGO
                If Not String.IsNullOrEmpty(strDatos(0)) Then
                    Dim fecha As DateTime = Date.ParseExact(strDatos(0).ToString.Trim, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    ppago.FechaPago = fecha.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                Else
                    strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene fecha de pago<br>"
                    GoTo Marker
                End If

                ' MONTO PAGADO
                If Not String.IsNullOrEmpty(strDatos(1)) Then
                    ppago.MontoPago = strDatos(1).ToString.Trim
                Else
                    strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene monto pagado<br>"
                    GoTo Marker
                End If

                ' PARCIALIDAD
                If Not String.IsNullOrEmpty(strDatos(2)) Then
                    ppago.Parcialidad = strDatos(2).ToString.Trim
                Else
                    strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene parcialidad<br>"
                    GoTo Marker
                End If

                ' UUID PRINCIPAL
                If Not String.IsNullOrEmpty(strDatos(3)) Then
                    ppago.Uuid = strDatos(3).ToString().Trim
                Else
                    strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene UUID principal<br>"
                    GoTo Marker
                End If

                ' MENSAJE
                If Not String.IsNullOrEmpty(strDatos(4)) Then
                    ppago.Mensaje = strDatos(4).ToString.Trim
                End If

                ' FACTORAJE
                If Not String.IsNullOrEmpty(strDatos(5)) Then
                    ppago.Factoraje = strDatos(5).ToString.Trim
                End If

                listPagos.Add(ppago)

                ' Copies the accumulated errors into the Shared description after each accepted
                ' row, so ErrorDescripcion reflects the errors up to the last row that was added.
                strErrorDesc = strUuidsError
            Catch ex As Exception
                ' Exceptions are reported with the zero-based index, not noLineaReal.
                strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - Error al leer el pago. " & ex.Message & "<br>"
            End Try

Marker:
        Next

        Return True
    End Function

    ''' <summary>
    ''' Reads payments from the worksheet at index 1 of an Excel package. Row 1 must match the
    ''' layout titles; each later row gives the date, amount, parcialidad, UUID, message and
    ''' factoraje in columns 1 to 6. Returns False when the header differs or the workbook cannot be
    ''' read, and True otherwise, with row problems collected in strUuidsError.
    ''' </summary>
    Public Function LeerExcel(ByVal data As IO.MemoryStream, ByRef strUuidsError As String, ByRef listPagos As List(Of CfdiConciliacion.Clases.ClassPago)) As Boolean
        Dim NoHayLineas = 0
        Dim strLayout As String = String.Empty
        Dim row As Integer
        Dim noLineaReal As Integer
        Dim strHeader As String = String.Empty
        strUuidsError = String.Empty
        noLineaReal = 0

        Try
            strLayout = "FECHA DE PAGO,MONTO PAGADO,PARCIALIDAD,UUID PRINCIPAL,MENSAJE,FACTORAJE"

            Using package As New ExcelPackage(data)

                Dim Hoja As ExcelWorksheet = package.Workbook.Worksheets(1)

                ' Counts the used columns and reads header cells from column 1 onward. For six
                ' used columns that means cells (1,1) to (1,6), joined with commas. An empty sheet
                ' has no Dimension, which throws, and the outer Catch returns False.
                For columnIndex As Integer = Hoja.Dimension.Start.Column To Hoja.Dimension.End.Column
                    NoHayLineas = NoHayLineas + 1
                    strHeader += Hoja.Cells(1, NoHayLineas).Value + ","
                Next

                strHeader = strHeader.Trim(",")

                ' The comparison ignores letter case but needs exactly these six titles in order.
                ' An extra used column adds another segment, so the header no longer matches.
                If Not strHeader.ToUpper.Equals(strLayout.ToUpper) Then
                    strErrorDesc = "Archivo excel no tiene la estructura correcta. Favor de descargar el layout de ejemplo."
                    Return False
                End If

                ' Data starts on the row after the sheet's first used row. noLineaReal numbers the
                ' data rows from 1 for the messages.
                For row = Hoja.Dimension.Start.Row + 1 To Hoja.Dimension.End.Row
                    Try
                        Dim ppago As New CfdiConciliacion.Clases.ClassPago
                        Dim fecha As DateTime

                        noLineaReal = noLineaReal + 1

                        ' FECHA DE PAGO
                        If Not Hoja.Cells(row, 1).Value Is Nothing Then
                            ' The cell's text form must be exactly dd/MM/yyyy. Anything else, such
                            ' as a cell whose value renders with time or another order, fails
                            ' ParseExact and the row is reported by the Catch.
                            fecha = Date.ParseExact(Hoja.Cells(row, 1).Value.ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            ppago.FechaPago = fecha.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                        Else
                            strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene fecha de pago<br>"
                            GoTo Marker
                        End If

                        ' MONTO PAGADO
                        If Not Hoja.Cells(row, 2).Value Is Nothing Then
                            ppago.MontoPago = Hoja.Cells(row, 2).Value.ToString
                        Else
                            strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene monto pagado<br>"
                            GoTo Marker
                        End If

                        ' PARCIALIDAD
                        If Not Hoja.Cells(row, 3).Value Is Nothing Then
                            ppago.Parcialidad = Hoja.Cells(row, 3).Value.ToString
                        Else
                            strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene parcialidad<br>"
                            GoTo Marker
                        End If

                        ' UUID PRINCIPAL
                        If Not Hoja.Cells(row, 4).Value Is Nothing Then
                            ppago.Uuid = Hoja.Cells(row, 4).Value.ToString
                        Else
                            strUuidsError = strUuidsError & "Pago linea " & noLineaReal.ToString & " - No contiene UUID principal<br>"
                            GoTo Marker
                        End If

                        ' MENSAJE
                        If Not Hoja.Cells(row, 5).Value Is Nothing Then
                            ppago.Mensaje = Hoja.Cells(row, 5).Value.ToString
                        End If

                        ' FACTORAJE
                        If Not Hoja.Cells(row, 6).Value Is Nothing Then
                            ppago.Factoraje = Hoja.Cells(row, 6).Value.ToString
                        End If

                        listPagos.Add(ppago)
                    Catch ex As Exception
                        ' Exception messages use the worksheet row number, while the validation
                        ' messages above use noLineaReal; on a sheet that starts at row 1 the two
                        ' differ by one.
                        strUuidsError = strUuidsError & "Pago linea " & row.ToString & " - Error al leer el pago. " & ex.Message & "<br>"
                    End Try

Marker:
                Next
            End Using

            Return True

        Catch ex As Exception

            ' Quotes are removed and line breaks become spaces before the message is stored in the
            ' Shared description.
            strErrorDesc = ex.Message.Replace("'", "").Replace("""", "").Replace(vbLf, " ").Replace(vbCr, " ")
            Return False
        End Try
    End Function

End Class
