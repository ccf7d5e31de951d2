Imports System.Web

Partial Public Class Usuarios
    Inherits System.Web.UI.Page
    Protected version As String = String.Empty
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected usrRfc As String = String.Empty
    Protected usrAdmin As String = String.Empty
    Protected cantUsr As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim objVer As New Version
        version = CStr(objVer.Version)

        Dim objStart As New Start
        ' A Nothing "usuario" means this session never passed through Start, for example a new or
        ' expired session, so it is sent there to seed the keys.
        If Not (Session("usuario") Is Nothing) Then
            If Session("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Usuarios.aspx", True)
            Else
                ' These reads assume Start already added each key; ToString on a missing key would
                ' throw.
                usuario = Session("usuario").ToString.Trim
                nombre = Session("nombre").ToString.Trim
                usrRfc = Session("usrRfc2").ToString.Trim
                usrAdmin = Session("usrAdmin").ToString.Trim
                cantUsr = Session("strCantUsr").ToString.Trim.ToLower

                ' Only a stored value of "false", in any letter case, is refused. An empty or any
                ' other value falls through and the page loads.
                If usrAdmin.ToLower.Equals("false") Then
                    Server.Transfer("AccessDenied.aspx?usuario=" + usuario + "&pagina=Usuarios.aspx", True)


                End If


            End If
        Else

            ' Passing True ends the response here, so nothing after the redirect runs.
            Response.Redirect("Start.aspx", True)

        End If
    End Sub

End Class
