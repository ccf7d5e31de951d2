''' <summary>
''' Entrada al sitio (loginLic contra CfdLicencias), salida, fin de sesion por credenciales y cambio de password.
''' </summary>
Public Class SesionTests

    <Fact>
    Public Sub Login_ConPasswordCorrecto_Entra_ConOtroONinguno_No()
        Dim n As New Navegador With {.Usuario = Navegador.Alta()}
        Assert.Equal("True|Password incorrecto", Navegador.Json(n.Remote("login", "user", n.Usuario, "pass", "clave123@"))("msg"))
        Assert.Equal("True|Password incorrecto", Navegador.Json(n.Remote("login", "user", n.Usuario, "pass", " "))("msg"))
        Assert.Equal("False|Usuario o password incorrecto", Navegador.Json(n.Remote("login", "user", "nadie" & n.Usuario, "pass", Navegador.Clave))("msg"))
        ' Sin el parametro pass la pagina falla y lleva a la de error (customErrors), sin dar sesion.
        Assert.Contains("Ocurrio un error en la aplicacion", n.Remote("login", "user", n.Usuario))
        Dim r = Navegador.Json(n.Remote("login", "user", n.Usuario, "pass", Navegador.Clave))
        Assert.True(CBool(r("success")))
        Assert.Equal("True|Correcto", r("msg"))
        Assert.Equal("{ success:true}", n.Remote("ValidaUsuario"))
    End Sub

    <Fact>
    Public Sub Logout_LogoutUser_Y_CambioPass_GobiernanLaSesionAbierta()
        Dim n = Navegador.Entrar()
        Dim otro As New Navegador With {.Usuario = n.Usuario}
        ' Con la sesion abierta no se entra de nuevo hasta que logoutUser (desde Start) la termina con las credenciales y el captcha.
        Assert.Contains("ya tiene una sesion activa", otro.Remote("login", "user", n.Usuario, "pass", Navegador.Clave))
        otro.Pagina("Start.aspx")
        Assert.Contains("Caracteres capturados no son iguales", otro.Remote("logoutUser", "user", n.Usuario, "pass", Navegador.Clave, "pass2", "", "captcha", "x"))
        Assert.Contains("credenciales proporcionadas", otro.Remote("logoutUser", "user", n.Usuario, "pass", "", "pass2", "", "captcha", ""))
        Assert.Contains("ha sido finalizada correctamente", otro.Remote("logoutUser", "user", n.Usuario, "pass", Navegador.Clave, "pass2", "", "captcha", ""))
        Assert.Contains("success:true", otro.Remote("login", "user", n.Usuario, "pass", Navegador.Clave))

        Assert.Contains("son diferentes", otro.Remote("cambioPass", "passActual", Navegador.Clave, "passNuevo1", "Nueva123#", "passNuevo2", "Nueva123$"))
        Assert.Contains("estructura del Password es Incorrecta", otro.Remote("cambioPass", "passActual", Navegador.Clave, "passNuevo1", "nueva123#", "passNuevo2", "nueva123#"))
        Assert.Contains("password actual es incorrecto", otro.Remote("cambioPass", "passActual", "Otra123#", "passNuevo1", "Nueva123#", "passNuevo2", "Nueva123#"))
        Assert.Contains("success:true", otro.Remote("cambioPass", "passActual", Navegador.Clave, "passNuevo1", "Nueva123#", "passNuevo2", "Nueva123#"))

        ' logout cierra la sesion: se vuelve a entrar, ya con el password nuevo.
        Assert.Contains("success:true", otro.Remote("logout"))
        Assert.Contains("ha finalizado", otro.Remote("ValidaUsuario"))
        Assert.Contains("Password incorrecto", otro.Remote("login", "user", n.Usuario, "pass", Navegador.Clave))
        Assert.Contains("success:true", otro.Remote("login", "user", n.Usuario, "pass", "Nueva123#"))

        ' Con un captcha mostrado (loadCaptcha) el vacio ya no basta.
        Assert.Contains("success:true, bytes:", otro.Remote("loadCaptcha"))
        Assert.Contains("Caracteres capturados no son iguales", otro.Remote("logoutUser", "user", n.Usuario, "pass", "Nueva123#", "pass2", "", "captcha", ""))
    End Sub

End Class
