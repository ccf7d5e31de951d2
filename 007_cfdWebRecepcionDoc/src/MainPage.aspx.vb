''' <summary>
''' Loads the signed-in user's identity and permission flags into protected fields for the markup.
''' Most entries are read through a new Start instance, but version is read from the page's own
''' session. A missing usuario entry redirects to Start.aspx, and an empty one transfers to
''' AccessDenied.aspx as Sin Usuario with MainPage.aspx as the page. Otherwise each flag, such as
''' usrBuscar or usrAdmin, is trimmed and lowercased, so a stored True reads as true, while usuario
''' and nombre keep their case. No administrator check is made here. listasnegras comes from the
''' listasNegras app setting and is Nothing when that key is absent.
''' </summary>
Public Class MainPage
    Inherits System.Web.UI.Page

    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected usrBuscar As String = String.Empty
    Protected usrCargar As String = String.Empty
    Protected usrVpdf As String = String.Empty
    Protected usrVxml As String = String.Empty
    Protected usrDpdf As String = String.Empty
    Protected usrDxml As String = String.Empty
    Protected usrAdmin As String = String.Empty
    Protected Version As String = String.Empty
    Protected usrBuscarT As String = String.Empty
    Protected listasnegras As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim inicio As New Start()
        If inicio.Session().Item("usuario") IsNot Nothing Then
            If inicio.Session().Item("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=MainPage.aspx", True)
            Else
                usuario = inicio.Session.Item("usuario").ToString().Trim()
                nombre = inicio.Session.Item("nombre").ToString().Trim()
                usrBuscar = inicio.Session.Item("usrBuscar").ToString().Trim().ToLower()
                usrCargar = inicio.Session.Item("usrCargar").ToString().Trim().ToLower()
                usrVpdf = inicio.Session.Item("usrVpdf").ToString().Trim().ToLower()
                usrVxml = inicio.Session.Item("usrVxml").ToString().Trim().ToLower()
                usrDpdf = inicio.Session.Item("usrDpdf").ToString().Trim().ToLower()
                usrDxml = inicio.Session.Item("usrDxml").ToString().Trim().ToLower()
                usrAdmin = inicio.Session.Item("usrAdmin").ToString().Trim().ToLower()
                usrBuscarT = inicio.Session.Item("usrBuscarT").ToString().Trim().ToLower()
                Version = Session().Item("version").ToString().Trim().ToLower()
                listasnegras = System.Configuration.ConfigurationManager.AppSettings("listasNegras")
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If

    End Sub

End Class
