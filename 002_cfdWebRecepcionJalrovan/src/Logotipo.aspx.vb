' Guards the logo page: on load it reads the app version, sends visitors with no session user to
' Start.aspx and those with a blank user to AccessDenied.aspx, then copies the user's name, RFC
' and admin flag from session into fields and transfers non-admins to AccessDenied.aspx.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Logotipo
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Protected so the page markup, which inherits this class, can read them.
    ''' </summary>
    Protected version As String = String.Empty
    Protected usuario As String = String.Empty
    Protected nombre As String = String.Empty
    Protected usrRfc As String = String.Empty

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ''Obteniendo Version
        Dim vs As New Version
        version = vs.version

        Dim usrAdmin As String = String.Empty

        Dim obj_Inicio As New Start
        If Session("usuario") IsNot Nothing Then
            If Session("usuario").Equals(String.Empty) Then
                Server.Transfer("AccessDenied.aspx?usuario=Sin Usuario&pagina=Logotipo.aspx", True)
            Else
                ' Once usuario is set these keys are expected too; a missing one makes ToString
                ' throw.
                usuario = Session("usuario").ToString.Trim
                nombre = Session("nombre").ToString.Trim
                usrRfc = Session("usrRfc2").ToString.Trim
                usrAdmin = Session("usrAdmin").ToString.Trim.ToLower

                ' Only a stored value equal to "false" in any case, or a Boolean False, denies access;
                ' any other value lets the page render.
                If usrAdmin.Equals("false") Then
                    Server.Transfer("AccessDenied.aspx?usuario=" + usuario + "&pagina=Logotipo.aspx", True)
                End If
            End If
        Else
            Response.Redirect("Start.aspx", True)
        End If
    End Sub
End Class
