Public Class AccessDenied
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected pagina As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Filled from the query string set by the pages that transfer here.
        usuario = Request.Params("usuario").Trim
        pagina = Request.Params("pagina").Trim

    End Sub

End Class
