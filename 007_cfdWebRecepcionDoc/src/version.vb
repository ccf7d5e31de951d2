''' <summary>
''' Holds a version string set in the constructor, which callers read or overwrite through Version.
''' </summary>
Public Class version
    Protected _version As String

    Sub New()
        Me._version = "v4.20.01.09"
    End Sub

    Public Property Version
        Get
            Return _version
        End Get
        Set(ByVal value)
            _version = value
        End Set
    End Property


End Class
