''' <summary>
''' Backs the access-denied page: on load, it reads the user and page from the request, trimmed and
''' empty when absent, into protected fields.
''' </summary>
Public Class AccessDenied
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected pagina As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        usuario = If(Request.Params("usuario"), String.Empty).Trim
        pagina = If(Request.Params("pagina"), String.Empty).Trim

    End Sub

End Class
