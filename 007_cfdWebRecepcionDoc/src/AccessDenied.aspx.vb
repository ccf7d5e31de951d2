Public Class AccessDenied
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected pagina As String = String.Empty
    Protected Version As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Both query values must be present: if either is missing, Trim throws before the page
        ' renders.
        usuario = Request.Params("usuario").Trim()
        pagina = Request.Params("pagina").Trim()
        Version = Version.ToString()
    End Sub

End Class
