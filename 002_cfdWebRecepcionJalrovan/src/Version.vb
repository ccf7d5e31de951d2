''' <summary>
''' Version y copyright que muestran las paginas; el numero de version es el que guarda Eltavo.
''' </summary>
Public Class Version
    Inherits Eltavo

    Public ReadOnly Property Copyright() As String
        Get
            Return "Copyright © " & DateTime.Now.Year.ToString()
        End Get
    End Property

End Class
