Imports System.Text.RegularExpressions

''' <summary>
''' Administracion de usuarios, permisos, correos de acceso y creditos de la licencia (CfdLicencias).
''' </summary>
Public Class UsuariosTests

    ''' <summary>
    ''' Finds the user's Id in the full loadUsr list. Single throws when the name is absent or
    ''' appears more than once.
    ''' </summary>
    Private Shared Function IdDe(ByVal n As Navegador, ByVal usuario As String) As String
        Return Navegador.Datos(n.Remote("loadUsr")).Single(Function(u) u("Usuario").Equals(usuario))("Id").ToString()
    End Function

    ' El password que trae el correo de alta o de recuperacion
    Private Shared Function PasswordDe(ByVal correo As String) As String
        ' Group 2 is the text after the Password cell, with or without a closing bold tag. An
        ' email with no such cell gives an empty string.
        Return Regex.Match(correo, "Password(</b>)?</td><td>([^<]+)<").Groups(2).Value
    End Function

    <Fact>
    Public Sub Alta_Consulta_Cambio_Y_Baja()
        Dim n = Navegador.Entrar()
        Dim nuevo = "n" & Navegador.Unico()
        ' All flags are sent as the text "true" or "false", and CC and CCO may be empty.
        Assert.Contains("Usuario Almacenado Correctamente", n.Remote("insUsuario", "usrName", nuevo, "usrNombre", "Ana", "usrApP", "Lopez", "usrApM", "Diaz",
            "usrCorreo", nuevo & "@localhost", "usrCC", "", "usrCCO", "", "usrFRFC", "aaa010101aaa", "usrFRFCR", "", "usrPCarga", "true", "usrPDescarga", "false",
            "usrPVer", "true", "usrPAceptar", "false", "usrCargaPago", "true", "usrBloqueado", "false", "usrAplicarReglaC", "false"))
        ' Reusing the user name hits the database's unique key. The error text comes back on one
        ' line, with no line feeds.
        Dim repetido = n.Remote("insUsuario", "usrName", nuevo, "usrNombre", "Otra", "usrCorreo", "x@localhost")
        Assert.Contains("UNIQUE KEY", repetido)
        Assert.DoesNotContain(vbLf, repetido)

        ' El correo de alta trae el password con el que el usuario entra, con sus permisos.
        Dim ana As New Navegador
        ' The welcome email to the new address carries the generated password, and logging in with
        ' it proves the account works.
        Assert.Contains("success:true", ana.Remote("login", "user", nuevo, "pass", PasswordDe(Navegador.Correo(nuevo & "@localhost"))))
        ' getUsr answers for the session's own user, here the newly created one.
        Dim datos = Navegador.Json(ana.Remote("getUsr"))
        Assert.Equal({nuevo, "Ana", "Lopez", nuevo & "@localhost"}, {datos("usrUsuario"), datos("usrNombre"), datos("usrApP"), datos("usrCorreo")})

        Dim id = IdDe(n, nuevo)
        ' updUsuario addresses the user by the numeric Id from loadUsr, not by user name.
        Assert.Contains("Usuario Actualizado Correctamente", n.Remote("updUsuario", "id", id, "nombre", "Ana Maria", "app", "Lopez", "apm", "Ruiz", "correo", "ana@localhost", "cc", "cc@localhost", "cco", ""))
        Dim fila = Navegador.Datos(n.Remote("loadUsr")).Single(Function(u) u("Id").ToString() = id)
        Assert.Equal({"Ana Maria", "Ruiz", "ana@localhost", "cc@localhost", "Activo"}, {fila("Nombre"), fila("ApellidoM"), fila("Correo"), fila("CC"), fila("Estatus")})
        ' The list never shows the password; the column comes back empty.
        Assert.Equal("", fila("Password"))
        ' Un apellido con apostrofo llega entero a getUsr.
        Assert.Contains("Usuario Actualizado Correctamente", n.Remote("updUsuario", "id", id, "nombre", "Ana Maria", "app", "O'Brien", "apm", "Ruiz", "correo", "ana@localhost", "cc", "cc@localhost", "cco", ""))
        ' The apostrophe survives storage and the JSON reply unchanged.
        Assert.Equal("O'Brien", Navegador.Json(ana.Remote("getUsr"))("usrApP"))

        ' The logged-in user cannot delete their own account while their session is active.
        Assert.Contains("sesión activa", n.Remote("delUsuario", "usrId", IdDe(n, n.Usuario)))
        Assert.Contains("Usuario Eliminado Correctamente", n.Remote("delUsuario", "usrId", id))
        ' Checks the name as a quoted JSON value, so it is no longer in the list.
        Assert.DoesNotContain("""" & nuevo & """", n.Remote("loadUsr"))
    End Sub

    <Fact>
    Public Sub Permisos_SeLeenYSeGuardan()
        Dim n = Navegador.Entrar()
        Dim id = IdDe(n, n.Usuario)
        Dim p = Navegador.Json(n.Remote("permisosUsr", "usrId", id))
        ' A user created for the test starts with every permission on except blocked.
        Assert.Equal({True, True, True, True, True, False}, {p("usrCargar"), p("usrDescargar"), p("usrVer"), p("usrAceptar"), p("usrCargaPago"), p("usrBloqueado")})
        ' Flag parsing ignores case ("FALSE" counts as false), and the RFC filter is stored
        ' upper-cased.
        Assert.Contains("Permisos Actualizados", n.Remote("updPermisosUsr", "usrId", id, "usrFRFC", "bbb010101bbb", "usrPCarga", "FALSE", "usrPDescarga", "true",
            "usrPVer", "false", "usrPAceptar", "true", "usrCargaPago", "false", "usrBloqueado", "true", "usrAplicarReglaC", "true"))
        p = Navegador.Json(n.Remote("permisosUsr", "usrId", id))
        Assert.Equal({False, True, False, True, "BBB010101BBB", False, True, True},
                     {p("usrCargar"), p("usrDescargar"), p("usrVer"), p("usrAceptar"), p("usrFRFC"), p("usrCargaPago"), p("usrBloqueado"), p("usrAplicarReglaC")})

        ' Sin renglon de permisos, permisosUsr da los valores vacios y updPermisosUsr lo crea.
        Navegador.Sql("CfdLicencias", "DELETE FROM T204_UsuarioPermisoRecepcion WHERE [204usuarioId] = @p0", id)
        ' With the permission row deleted, permisosUsr answers default values whose RFC filter is
        ' the literal "filtro".
        Assert.Equal("filtro", Navegador.Json(n.Remote("permisosUsr", "usrId", id))("usrFRFC"))
        ' updPermisosUsr creates the missing row again rather than failing.
        Assert.Contains("Permisos Actualizados", n.Remote("updPermisosUsr", "usrId", id, "usrFRFC", "CCC010101CCC", "usrPCarga", "true", "usrPDescarga", "false",
            "usrPVer", "false", "usrPAceptar", "false", "usrCargaPago", "true", "usrBloqueado", "false", "usrAplicarReglaC", "false"))
        p = Navegador.Json(n.Remote("permisosUsr", "usrId", id))
        Assert.Equal({True, False, "CCC010101CCC", True}, {p("usrCargar"), p("usrDescargar"), p("usrFRFC"), p("usrCargaPago")})
    End Sub

    <Fact>
    Public Sub SendUsuario_Y_RecuperacionPass_EnvianElAcceso()
        Dim n = Navegador.Entrar()
        ' The name and password sent here, not the account's own, go into the email to the given
        ' address.
        Assert.Contains("enviados por correo", n.Remote("sendUsuario", "usrName", "pepe", "usrPass", "Secreto9", "usrCorreo", n.Usuario & "@localhost"))
        ' The email to that address carries exactly the password that was sent.
        Assert.Equal("Secreto9", PasswordDe(Navegador.Correo(n.Usuario & "@localhost")))

        ' La recuperacion se pide desde Start (el captcha de la sesion esta vacio) con el correo registrado.
        Dim otro As New Navegador
        ' Visiting Start.aspx first sets up a session whose captcha is still empty, so an empty
        ' valorCaptcha passes.
        otro.Pagina("Start.aspx")
        Assert.Contains("No existe el usuario", otro.Remote("recuperacionPass", "valorUser", "nadie" & n.Usuario, "valorCorreo", "x@localhost", "valorCaptcha", ""))
        ' The user exists, but the email differs from the registered one.
        Assert.Contains("Correo capturado incorrecto", otro.Remote("recuperacionPass", "valorUser", n.Usuario, "valorCorreo", "x@localhost", "valorCaptcha", ""))
        ' The email comparison ignores case.
        Assert.Contains("Envio de Contraseña Exitoso", otro.Remote("recuperacionPass", "valorUser", n.Usuario, "valorCorreo", n.Usuario.ToUpper() & "@LOCALHOST", "valorCaptcha", ""))
        Dim generico = PasswordDe(Navegador.Correo(n.Usuario & "@localhost"))
        ' Recovery generates a new password, different from the one mailed before.
        Assert.NotEqual("Secreto9", generico)
        ' The first session is closed before logging in, since login is refused while the user has
        ' an active session.
        Assert.Contains("success:true", n.Remote("logout"))
        Assert.Contains("success:true", otro.Remote("login", "user", n.Usuario, "pass", generico))
    End Sub

    <Fact>
    Public Sub UsuarioPersonalizado_FormularioAltaYCambio()
        Dim n = Navegador.Entrar()
        Dim alta = Navegador.Json(n.Remote("loadPermisosUsrRecepcionServicioPersonalizadas", "usrId", ""))
        ' Controls are listed in the same order the pipe-separated values below must follow.
        Dim controles = Navegador.Lista(alta("usrJsonPermisosExtra"))
        ' Las pestañas ('-') no son controles: quedan los 12 campos, en su orden.
        Assert.Equal({"usuario", "nombre", "apellidoP", "apellidoM", "correo", "cc", "cco", "rfc", "administrador", "extra1", "extra2", "extra3"}, controles.Select(Function(c) c("idCtrl")))
        ' The user-name field may not be left empty.
        Assert.Equal("false", controles(0)("permitirVacioCtrl"))

        Dim nuevo = "p" & Navegador.Unico()
        ' A leading 1 means insert. The fields then map to the controls in order: usuario, nombre,
        ' apellidoP, apellidoM (empty), correo, cc, cco, rfc, administrador=false, extra1=true,
        ' extra2=false, extra3=true. The payment, blocked and rule flags go as separate
        ' parameters.
        Dim r = n.Remote("insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada", "valoresPermisosUsuarioRecepcionServicionPersonalizada",
                         "1|" & nuevo & "|Luis|Perez||" & nuevo & "@localhost|||DDD010101DDD|false|true|false|true", "usrCargaPago", "true", "usrBloqueado", "false", "usrAplicarReglaC", "true")
        Assert.Contains("Se envio Correo de notificacion", r)
        ' Reads the new user's numeric Id from the reply text.
        Dim id = Regex.Match(r, "con el id: (\d+)").Groups(1).Value
        Dim luis As New Navegador
        Assert.Contains("success:true", luis.Remote("login", "user", nuevo, "pass", PasswordDe(Navegador.Correo(nuevo & "@localhost"))))

        Dim edicion = Navegador.Json(n.Remote("loadPermisosUsrRecepcionServicioPersonalizadas", "usrId", id))
        Assert.Equal({True, False, True}, {edicion("usrCargaPago"), edicion("usrBloqueado"), edicion("usrAplicarReglaC")})
        Dim valores = Navegador.Lista(edicion("usrJsonPermisosExtra")).ToDictionary(Function(c) c("idCtrl").ToString(), Function(c) c("valueCtrl"))
        ' Each value comes back on its own control, keyed by idCtrl.
        Assert.Equal({nuevo, "Luis", "DDD010101DDD", "false", "true", "true"}, {valores("usuario"), valores("nombre"), valores("rfc"), valores("administrador"), valores("extra1"), valores("extra3")})

        ' A leading 2 means update: the same field order, with the user Id as the last field. Here
        ' apellidoM becomes Sosa and administrador becomes true.
        Assert.Contains("actualizados correctamente", n.Remote("insUpdUsuarioPermisosExtraRecepcionServicioPersonalizada", "valoresPermisosUsuarioRecepcionServicionPersonalizada",
                         "2|" & nuevo & "|Luis|Perez|Sosa|" & nuevo & "@localhost|||DDD010101DDD|true|false|false|false|" & id, "usrCargaPago", "false", "usrBloqueado", "true", "usrAplicarReglaC", "false"))
        edicion = Navegador.Json(n.Remote("loadPermisosUsrRecepcionServicioPersonalizadas", "usrId", id))
        Assert.Equal({False, True, False}, {edicion("usrCargaPago"), edicion("usrBloqueado"), edicion("usrAplicarReglaC")})
        ' The control's whole JSON shape is fixed, including the length of 100 and every flag.
        Assert.Contains("""idCtrl"":""apellidoM"",""nombreCtrl"":""Apellido materno"",""longitudCtrl"":""100"",""permitirVacioCtrl"":""true"",""deshabilitadoCtrl"":""false"",""ocultoCtrl"":""false"",""valueCtrl"":""Sosa""", edicion("usrJsonPermisosExtra").ToString())
        Assert.Contains("""idCtrl"":""administrador""", edicion("usrJsonPermisosExtra").ToString())
        ' Cuts the text after the administrador control up to its first closing brace, so
        ' valueCtrl true is checked on that control alone.
        Assert.Contains("""valueCtrl"":""true""}", edicion("usrJsonPermisosExtra").ToString().Split({"""idCtrl"":""administrador"""}, StringSplitOptions.None)(1).Split("}"c)(0) & "}")
    End Sub

    <Fact>
    Public Sub Creditos_DeLaLicencia()
        Dim n = Navegador.Entrar()
        ' Replaces every credit row with two for the license. The first has status 1, range 1 to
        ' 500 and 120 left. The second has status 2, range 501 to 1000 and 600.
        Navegador.Sql("CfdLicencias", "DELETE FROM T002_Credito; INSERT INTO T002_Credito ([002idLic], [002idAp], [002creditoInicio], [002creditoFin], [002estatusId], [002creditoActual], [002creditoAlerta], [002fechaRegistro], [002usuario]) " &
                      "SELECT [001idLic], 1, 1, 500, 1, 120, 50, '20240101', 'ventas' FROM T001_Licencia WHERE [001grupo] = 'JALROVAN';" &
                      "INSERT INTO T002_Credito ([002idLic], [002idAp], [002creditoInicio], [002creditoFin], [002estatusId], [002creditoActual], [002creditoAlerta], [002fechaRegistro], [002usuario]) " &
                      "SELECT [001idLic], 1, 501, 1000, 2, 600, 50, '20240301', 'ventas' FROM T001_Licencia WHERE [001grupo] = 'JALROVAN'")
        Dim c = Navegador.Datos(n.Remote("loadCreditos"))
        Assert.Equal(2, c.Count)
        ' The first row shows the product name, its range, its current balance and the
        ' registration date as yyyyMMdd. The assertion relies on rows coming back in insertion
        ' order.
        Assert.Equal({"CFD WebRecepcion Servicio Jalrovan", "1", "500", "120", "20240101"}, {c(0)("101nombre"), c(0)("002creditoInicio").ToString(), c(0)("002creditoFin").ToString(), c(0)("002creditoActual"), c(0)("fechaRegistro")})
        ' The second row, inserted with status 2 and a balance of 600, shows "-" where the current
        ' balance would be.
        Assert.Equal("-", c(1)("002creditoActual"))
    End Sub

End Class
