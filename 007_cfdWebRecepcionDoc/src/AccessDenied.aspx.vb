Public Class AccessDenied
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected pagina As String = String.Empty
    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A missing query value is read as empty, so the page still renders.
        usuario = If(Request.Params("usuario"), String.Empty).Trim()
        pagina = If(Request.Params("pagina"), String.Empty).Trim()
        Version = Version.ToString()
    End Sub

End Class
