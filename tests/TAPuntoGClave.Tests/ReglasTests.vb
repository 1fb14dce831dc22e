' The rules and error paths that the jobs rest on.
Public Class ReglasTests

    <Fact>
    Public Sub MensajesIncompletosSeRechazanYQuedanEnElLog()
        Dim sCarpeta = Limpiar()
        Dim oCentral = Central(sCarpeta)
        Dim oServer = Servidor(sCarpeta, "000001")
        Dim oTerminal = Terminal(sCarpeta & "/terminal")
        Dim sRespuesta = ""

        ' Six chars are too short for a session message. The error is cleared by its first read,
        ' yet the central still logs the rejection with the id 000001 read from those six chars.
        Assert.False(oCentral.ValidarClave("000001", sRespuesta))
        Assert.Contains("Mensaje Inicio Sesion Incompleto", oCentral.MSError)
        Assert.Equal("", oCentral.MSError)
        Assert.Equal(1L, Valor("central", "Select Count(*) From LogEventos Where LogMensaje Like '%IDEmpresa : 000001 - Mensaje Inicio Sesion Incompleto'"))

        ' The server returns False and puts its error in the answer behind 00, so its caller
        ' receives the error text instead of a key.
        Assert.False(oServer.ValidarClave("000001", sRespuesta))
        Assert.Equal("00ERROR al Validar Clave - Mensaje Inicio Sesion Incompleto", sRespuesta)
        ' Sixteen chars fall far short of a key answer, and server and terminal refuse it with the
        ' same exact text.
        Assert.False(oServer.GrabarClave("0100000201000003"))
        Assert.Equal("Mensaje de Intercambio de Claves Incompleto", oServer.MSError)
        Assert.False(oTerminal.GrabarClave("0100000201000003"))
        Assert.Equal("Mensaje de Intercambio de Claves Incompleto", oTerminal.MSError)
    End Sub

    <Fact>
    Public Sub SinCarpetaDeClavesNoHayClave()
        Limpiar()
        Dim oCentral As New cTGestionClave With {.SetConexion = Conexion("central"), .SetCrypAPI = Cryp}
        Dim oServer As New cTServerClave With {.SetUdlConexion = Udl("servidor"), .IDEmpresa = "000001", .SetCrypAPI = Cryp}
        oServer.IniciarConexionBD()
        Dim sRespuesta = ""

        ' Neither object has a Carpeta. Every step fails: the central names the missing folder,
        ' the server's CargarClave gives the exact text, and its ValidarClave answers with the 00
        ' prefix.
        Assert.False(oCentral.ValidarClaveServer())
        Assert.Contains("Falta Especificar Carpeta Claves", oCentral.MSError)
        Assert.False(oCentral.ValidarClave(SesionEmpresa("000001", 0), sRespuesta))
        Assert.Contains("Falta Especificar Carpeta Claves", oCentral.MSError)
        Assert.False(oServer.CargarClave())
        Assert.Equal("Falta Especificar Carpeta Claves", oServer.MSError)
        Assert.False(oServer.ValidarClave(SesionTerminal(0), sRespuesta))
        Assert.StartsWith("00", sRespuesta)
    End Sub

    <Fact>
    Public Sub EmpresaSinClaveServerNoRecibeClave()
        Dim oCentral = Central(Limpiar())
        Dim sRespuesta = ""

        ' No SERVER key exists yet, so the company request fails on the missing key files and
        ' writes no ClaveCliente row; ValidarClaveServer has to come first.
        Assert.False(oCentral.ValidarClave(SesionEmpresa("000001", 0), sRespuesta))
        Assert.Contains("No Existe Archivo/s de Clave en Disco", oCentral.MSError)
        Assert.Equal(0L, Valor("central", "Select Count(*) From ClaveCliente"))
    End Sub

    <Fact>
    Public Sub SinPeriodoDeValidezNoSeGeneraClave()
        Dim oCentral = Central(Limpiar())
        ' Removing ParamSistema row 12 makes key generation reject the validity period. The
        ' Finally puts the row back with '180' so later tests find it.
        Conexion("central").Ejecutar("Delete From ParamSistema Where ParSisId = 12", False)
        Try
            Assert.False(oCentral.ValidarClaveServer())
            Assert.Contains("Periodo de Validez de Clave Incorrecto", oCentral.MSError)
        Finally
            Conexion("central").Ejecutar("Insert Into ParamSistema (ParSisId, ParSisValor) Values (12, '180')", False)
        End Try
    End Sub

    <Fact>
    Public Sub LaDepuracionGuardaLasClavesEnUso()
        Dim sCarpeta = Limpiar()
        Dim oCentral = Central(sCarpeta)
        Dim oServer = Servidor(sCarpeta, "000001")
        Dim oTerminal = Terminal(sCarpeta & "/terminal")
        Dim sRespuesta = ""
        ' Key 1 goes from central to server to terminal, and then each side records a transaction
        ' on it.
        Assert.True(oServer.GrabarClave(ClaveEmpresa(oCentral, "000001", 0)), oServer.MSError)
        Assert.True(oServer.ValidarClave(SesionTerminal(0), sRespuesta))
        Assert.True(oTerminal.GrabarClave(sRespuesta), oTerminal.MSError)
        Conexion("servidor").Ejecutar("Insert Into TransPunto (TpoIDClave,TpoAprobado,TpoReverso,TpoLote) Values (1,1,0,0)", False)
        Conexion("cliente").Ejecutar("Insert Into TransPuntoOff (TpfIDClave) Values (1)", False)

        'La clave 1 vence: la central genera la 2, que pasa al servidor y al terminal
        Conexion("central").Ejecutar("UpDate ClaveCliente Set ClaFechaVence = '2020-01-01' Where EmpId = '000001'", False)
        ' With key 1 expired, a company at sequence 1 receives key 2, and the server passes it on
        ' to a terminal at sequence 1.
        Assert.True(oCentral.ValidarClave(SesionEmpresa("000001", 1), sRespuesta), oCentral.MSError)
        Assert.True(oServer.GrabarClave(sRespuesta), oServer.MSError)
        Assert.True(oServer.ValidarClave(SesionTerminal(1), sRespuesta))
        Assert.True(oTerminal.GrabarClave(sRespuesta), oTerminal.MSError)
        Assert.Equal(2L, oServer.ClaveID())
        Assert.Equal(2L, oTerminal.ClaveID())
        ' Both databases keep two rows while key 1 is still referenced.
        Assert.Equal(2L, Valor("servidor", "Select Count(*) From ClaveTAPunto"))
        Assert.Equal(2L, Valor("cliente", "Select Count(*) From ClaveTAPunto"))

        'Sin operaciones pendientes, al arrancar se borra la clave 1 con su archivo
        Conexion("servidor").Ejecutar("Delete From TransPunto", False)
        Conexion("cliente").Ejecutar("Delete From TransPuntoOff", False)
        ' New instances are needed because the purge runs inside CargarClave. Afterwards only key
        ' 2 is left in each database, and both key 1 files are gone.
        oServer = Servidor(sCarpeta, "000001")
        oTerminal = Terminal(sCarpeta & "/terminal")
        Assert.True(oServer.CargarClave(), oServer.MSError)
        Assert.True(oTerminal.CargarClave(), oTerminal.MSError)
        Assert.Equal(2L, Valor("servidor", "Select Min(ClaTAPIDSecuencia) From ClaveTAPunto"))
        Assert.Equal(2L, Valor("cliente", "Select Min(ClaIDSecuencia) From ClaveTAPunto"))
        Assert.False(IO.File.Exists(sCarpeta & "/servidor/000001_000001.kek"))
        Assert.False(IO.File.Exists(sCarpeta & "/terminal/TSCLIE_000001.kek"))
    End Sub

    <Fact>
    Public Sub UnaKEKEquivocadaDesencriptaAVacio()
        Dim sCampo = EncriptarCampo(Cryp, "ClaveDePrueba123", "KEK1")

        Assert.Equal("ClaveDePrueba123", DesencriptarCampo(Cryp, sCampo, "KEK1"))
        ' With KEK2 the stub's DesencriptarTexto fails its leading-mark check and throws, and
        ' DesencriptarCampo turns that into "". An empty value returns "" without any decryption.
        Assert.Equal("", DesencriptarCampo(Cryp, sCampo, "KEK2"))
        Assert.Equal("", DesencriptarCampo(Cryp, "", "KEK1"))
    End Sub

    <Fact>
    Public Sub ServidorSinCarpetaUtilNombraLaCausaDelArchivo()
        Dim sCarpeta = Limpiar()
        Dim sClave = ClaveEmpresa(Central(sCarpeta), "000001", 0)
        ' The server's key folder is set beneath a plain file, so writing the key file fails, and
        ' GrabarClave reports cTArchivoClave's own error text.
        IO.File.WriteAllText(sCarpeta & "/archivo", "")
        Dim oServer = Servidor(sCarpeta & "/archivo", "000001")

        Assert.False(oServer.GrabarClave(sClave))
        Assert.StartsWith("ERROR al Grabar Archivo Clave - ", oServer.MSError)
    End Sub

End Class
