Imports System
Imports System.Text

Imports System.Collections

''' <summary>
''' Holds a request body as raw bytes and searches it for byte sequences. elementSeparator and data
''' start as one-byte arrays until replaced.
''' </summary>
Public Class RequestParser
    Private postedFiles As ArrayList = New ArrayList()
    ''' <summary>
    ''' The CR LF pair that ends a line.
    ''' </summary>
    Private lineSeparator As Byte() = New Byte() {13, 10}
    Private elementSeparator As Byte() = New Byte(0) {}
    Private data As Byte() = New Byte(0) {}

    ''' <summary>
    ''' Keeps a reference to the caller's array, not a copy.
    ''' </summary>
    Public Sub SetData(ByVal data As Byte())
        Me.data = data
    End Sub

    ''' <summary>
    ''' Returns the first position at or after index where searchFor occurs, or -1 when either array
    ''' is Nothing, searchFor is longer, or there is no match. Example: {65, 13, 10} searched for CR
    ''' LF from 0 gives 1.
    ''' </summary>
    Private Function IndexOf(ByVal searchIn As Byte(), ByVal searchFor As Byte(), ByVal index As Long) As Long
        Dim i As Long
        Dim found As Boolean
        Dim pos As Long
        Dim j As Long

        If Not (searchIn Is Nothing Or searchFor Is Nothing) Then
            If searchFor.Length > searchIn.Length Then
                Return -1
            End If

            For i = index To searchIn.Length - searchFor.Length
                pos = i
                found = True
                For j = 0 To searchFor.Length - 1
                    If searchIn(CInt(pos)) <> searchFor(CInt(j)) Then
                        found = False
                        Exit For
                    End If
                    ' After a full match pos equals i + searchFor.Length, so the return gives back
                    ' i.
                    If pos < searchIn.Length Then pos += 1
                Next

                If found Then
                    Return pos - searchFor.Length
                End If
            Next
        End If
        Return -1
    End Function

End Class
