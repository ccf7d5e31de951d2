''' <summary>
''' Holds a version string behind an Object-typed property, converting each assigned value with
''' CStr.
''' </summary>
Public Class Eltavo
    Protected _version As String = "3.15.0413"

    Public Property Version() As Object
        Get
            Return _version
        End Get
        Set(ByVal value As Object)
            _version = CStr(value)
        End Set
    End Property

End Class
