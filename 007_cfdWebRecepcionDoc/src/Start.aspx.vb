' Serves as the entry page. Each load reads the application version, then seeds every session key
' the other pages check with an empty string, so the visitor counts as not logged in until a login
' fills those keys.
Imports System.Web.UI


Public Class Start
    Inherits System.Web.UI.Page
    Protected Version As String = String.Empty
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim v As New version
        Version = CStr(v.Version)


        ' Session.Add replaces the value of an existing key, so returning to this page clears any
        ' earlier login.
        Session.Add("id", String.Empty)
        Session.Add("usuario", String.Empty)
        Session.Add("nombre", String.Empty)
        Session.Add("correo", String.Empty)
        Session.Add("cc", String.Empty)
        Session.Add("cco", String.Empty)
        Session.Add("estatus", String.Empty)
        Session.Add("usrBuscar", String.Empty)
        Session.Add("usrCargar", String.Empty)
        Session.Add("usrVpdf", String.Empty)
        Session.Add("usrVxml", String.Empty)
        Session.Add("usrDpdf", String.Empty)
        Session.Add("usrDxml", String.Empty)
        Session.Add("usrAdmin", String.Empty)
        Session.Add("usrRfc", String.Empty)
        Session.Add("usrRfc2", String.Empty)
        Session.Add("usrBuscarT", String.Empty)
        
    End Sub

End Class
