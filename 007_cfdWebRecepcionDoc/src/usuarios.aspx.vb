' Guards the user-administration page. Only a logged-in administrator gets through; everyone else
' goes to Start.aspx or AccessDenied.aspx. It relies on the session keys that Start seeds, where
' an empty usuario means nobody is logged in.
Imports System.Web.UI


Public Class Usuarios
    Inherits System.Web.UI.Page
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected Version As String = String.Empty
    Protected listasnegras As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim isAdmin As String = String.Empty
        Dim y As New Start
        ' A missing usuario key means the session was never seeded, so the visitor is sent to
        ' Start.aspx.
        If y.Session("usuario") IsNot Nothing Then
            If y.Session("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Usuarios.aspx", True)
            Else
                usuario = y.Session("usuario").ToString.Trim
                nombre = y.Session("nombre").ToString.Trim
                isAdmin = y.Session("usrAdmin").ToString.Trim.ToLower

                Version = Session("version").ToString.Trim.ToLower

                listasnegras = System.Configuration.ConfigurationManager.AppSettings.Item("listasNegras")

                ' Only the exact text true, after trimming and lowercasing, grants access; an
                ' empty flag is denied.
                If Not isAdmin.Equals("true") Then
                    Server.Transfer("AccessDenied.aspx?usuario=" & usuario & "&pagina=Usuarios.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If
    End Sub
End Class
