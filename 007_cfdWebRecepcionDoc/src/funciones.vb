Imports System.Runtime.InteropServices.Marshal
Imports System.Xml
Imports System.IO


Public Class Funciones

    ''' <summary>
    ''' Parses the XML and removes each Addenda element that sits directly under a top-level element
    ''' named Comprobante (names compared ignoring case and prefix). It returns the re-serialized
    ''' XML, and Addenda elements deeper in the tree are kept.
    ''' </summary>
    Public Shared Function removeAddenda(ByVal xmlDoc As String) As String
        Dim Cn As XmlNode
        Dim ConN As XmlNode

        Dim Doc As New XmlDocument           'Documento xml

        ' With no resolver, the parser does not fetch external DTDs or entities that the input
        ' references.
        Doc.XmlResolver = Nothing
        Doc.LoadXml(xmlDoc)
        If Not xmlDoc.Equals(Nothing) Then
            For Each Cn In Doc.ChildNodes 'Cn.LocalName = Comprobante

                If Cn.LocalName.ToString().ToLower.Equals("comprobante") Then
                    For Each ConN In Cn.ChildNodes
                        'verifica el nodo Addenda
                        Select Case ConN.LocalName.ToString().ToLower
                            Case "addenda"
                                ConN.ParentNode.RemoveChild(ConN)
                        End Select
                    Next
                End If
            Next
        End If

        Return Doc.InnerXml
    End Function

    ''' <summary>
    ''' Replaces each ComplementoConcepto under Comprobante/Conceptos/Concepto with a new empty
    ''' element of the same name and returns the resulting XML. Unlike removeAddenda, names here are
    ''' compared with exact case.
    ''' </summary>
    Public Shared Function removeComplementoConcepto(ByVal xmlDoc As String) As String

        Dim DocXml As New XmlDocument
        Dim xmlNodoNewText As XmlElement
        Dim xmlNListaCom As XmlNodeList
        Dim xmlNListaComp As XmlNodeList
        Dim xmlNListaConp As XmlNodeList
        Dim nodoComprobante As XmlNodeList
        Dim xmlNNode As XmlNode
        Dim xmlNNo As XmlNode
        Dim xmlNN As XmlNode
        Dim nComTmp As XmlNode
        Dim xmlDocCon As String = String.Empty

        DocXml.XmlResolver = Nothing
        DocXml.Load(New StringReader(xmlDoc))

        If DocXml IsNot Nothing Then
            '===================================================================================================
            '
            '   Requerimiento de eliminar ComplementoConcepto de Conceptos
            '
            '===================================================================================================

            ' Obtiene el Comprobante del xml

            nodoComprobante = DocXml.GetElementsByTagName(DocXml.LastChild.Name.ToString)
            ' Elements are gathered by the qualified name of the document's last top-level node,
            ' which is the root element when nothing follows it. A prefixed root such as
            ' cfdi:Comprobante is therefore matched by its full name.
            For Each nComTmp In nodoComprobante
                xmlNListaCom = nComTmp.ChildNodes
                For Each xmlNNode In xmlNListaCom
                    'verifica el nodo Conceptos
                    If xmlNNode.LocalName.Equals("Conceptos") Then
                        xmlNListaComp = xmlNNode.ChildNodes
                        For Each xmlNNo In xmlNListaComp
                            If xmlNNo.LocalName.Equals("Concepto") Then
                                If xmlNNo.HasChildNodes Then
                                    xmlNListaConp = xmlNNo.ChildNodes
                                    For Each xmlNN In xmlNListaConp
                                        If xmlNN.LocalName.Equals("ComplementoConcepto") Then
                                            ' CreateElement without a namespace gives a plain,
                                            ' empty element, so the replacement drops the
                                            ' original's children, attributes and namespace.
                                            xmlNodoNewText = DocXml.CreateElement("ComplementoConcepto")
                                            xmlNNo.ReplaceChild(xmlNodoNewText, xmlNN)
                                        End If
                                    Next
                                End If
                            End If
                        Next
                    End If
                Next
            Next
        End If

        xmlDocCon = DocXml.InnerXml.ToString()

        Return xmlDocCon
    End Function

    ''' <summary>
    ''' Deletes the files directly inside strPath, which must end with a path separator because file
    ''' names are appended to it. A file that cannot be deleted is remembered, and the loop stops
    ''' when Dir$ returns that same file again, so a file that cannot be deleted does not loop
    ''' forever. The result is always True.
    ''' </summary>
    Public Function BorraArchivos(ByVal strPath As String) As Boolean
        '***********************************************************
        Dim strTemp As String = String.Empty
        Dim strText As String = String.Empty

        strTemp = Dir$(strPath & "*.*", FileAttribute.Normal)
        Do While strTemp <> ""
            Try
                If String.Equals(strPath & strTemp, strText) Then
                    Exit Do
                End If
                Kill(strPath & strTemp)
                ' Dir$ with no argument continues the listing started with the pattern above.
                strTemp = Dir$
            Catch ex As Exception
                strText = strPath & strTemp
                strTemp = Dir$
            End Try
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Returns False for null or empty text, or when any character from Path.GetInvalidPathChars is
    ''' present. InStr gives 0 when a character is absent.
    ''' </summary>
    Public Shared Function validarPath(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then
            Return False
        End If
        Dim ch As Char
        For Each ch In Path.GetInvalidPathChars
            If InStr(name, ch) > 0 Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Maps a status name to its code ignoring case, so "No Localizado" gives "2". Surrounding
    ''' spaces are not trimmed, so " presunto" gives "", and a Nothing argument throws.
    ''' </summary>
    Public Shared Function validarEstatusLN(ByVal estatusLN As String) As String

        Select Case estatusLN.ToLower.ToString
            Case "confiable"
                Return "1"

            Case "no localizado"
                Return "2"

            Case "presunto"
                Return "3"

            Case "definitivo"
                Return "4"

            Case "desvirtuado"
                Return "5"

            Case "no consultado"
                Return "6"
            Case Else
                Return ""
        End Select
    End Function

End Class
