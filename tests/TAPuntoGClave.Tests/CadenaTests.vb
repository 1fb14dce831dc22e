' One test a job of the key chain, each message passed on from one class to the next.
Public Class CadenaTests

    <Fact>
    Public Sub CentralGeneraLaClaveServerUnaVez()
        Dim sCarpeta = Limpiar()
        Dim oCentral = Central(sCarpeta)

        Assert.True(oCentral.ValidarClaveServer(), oCentral.MSError)
        ' Calling twice must leave exactly one SERVER row in each central table and one
        ' SERVER_000001.kek, so the second call reuses the key it finds.
        Assert.True(oCentral.ValidarClaveServer(), oCentral.MSError)

        Assert.Equal(1L, Valor("central", "Select Count(*) From ClaveCliente Where EmpId = 'SERVER'"))
        Assert.Equal(1L, Valor("central", "Select Count(*) From ClaveClienteDato Where CldEmpId = 'SERVER'"))
        Assert.Equal(1L, Valor("central", "Select Count(*) From ClaveTAPunto Where ClaTAPEmpId = 'SERVER'"))
        Assert.True(IO.File.Exists(sCarpeta & "/central/SERVER_000001.kek"))
    End Sub

    <Fact>
    Public Sub CentralRespondeLaSiguienteClaveOLaActual()
        Dim oCentral = Central(Limpiar())
        Dim sRespuesta = ""

        ' Sequence 0 asks for a first key. The 128-char answer holds 01 and the sequence 000001 at
        ' chars 1-8, the version at 9-14, 03 at 15-16, 96 letters and digits at 17-112, and
        ' today's date at 113-120.
        Dim sClave = ClaveEmpresa(oCentral, "000001", 0)
        Assert.Equal(128, Len(sClave))
        Assert.Equal("01000001" & VersionActual("") & "03", Left(sClave, 16))
        Assert.Matches("^[A-Za-z0-9]{96}$", Mid(sClave, 17, 96))
        Assert.Equal(Format(Now, "yyyyMMdd"), Mid(sClave, 113, 8))

        ' A company already at the current sequence gets back only the 8-char header, with no key.
        Assert.True(oCentral.ValidarClave(SesionEmpresa("000001", 1), sRespuesta))
        Assert.Equal("01000001", sRespuesta)
    End Sub

    <Fact>
    Public Sub ServidorAbreSuConexion()
        Dim oServer = Servidor(Limpiar(), "000001")

        ' The row lands in the database named by the server's connection file, which shows that
        ' IniciarConexionBD opened it.
        oServer.GuardarLogEventos("Prueba de Conexion")

        Assert.Equal(1L, Valor("servidor", "Select Count(*) From LogEventos Where LogMensaje = 'Prueba de Conexion'"))
    End Sub

    <Fact>
    Public Sub ServidorGrabaYCargaLaClave()
        Dim sCarpeta = Limpiar()
        Dim sClave = ClaveEmpresa(Central(sCarpeta), "000001", 0)
        Dim oServer = Servidor(sCarpeta, "000001")

        ' ClaveK is chars 17-32 of the central's answer, the first 16 of its 96 key chars.
        Assert.True(oServer.GrabarClave(sClave), oServer.MSError)
        Assert.Equal(Mid(sClave, 17, 16), oServer.ClaveK())

        ' A fresh instance reads the same key back, so GrabarClave persisted it beyond the object.
        Dim oOtro = Servidor(sCarpeta, "000001")
        Assert.True(oOtro.CargarClave(), oOtro.MSError)
        Assert.Equal(Mid(sClave, 17, 16), oOtro.ClaveK())
        Assert.Equal(1L, oOtro.ClaveID())
        Assert.Equal(Mid(sClave, 17, 16), oOtro.ClaveKID(1))
        Assert.Contains("Fin Grabar Archivo Clave - 000001-1", IO.File.ReadAllText(sCarpeta & "/servidor/TAPuntoGClave.log"))

        'La clave 2 sin su archivo no se puede leer: la 1, aun en uso, sigue vigente
        Conexion("servidor").Ejecutar("Insert Into TransPunto (TpoIDClave,TpoAprobado,TpoReverso,TpoLote) Values (1,1,0,0)", False)
        Assert.True(oOtro.GrabarClave("01000002" & Mid(sClave, 9)), oOtro.MSError)
        IO.File.Delete(sCarpeta & "/servidor/000001_000002.kek")
        oOtro = Servidor(sCarpeta, "000001")
        Assert.True(oOtro.CargarClave(), oOtro.MSError)
        Assert.Equal(1L, oOtro.ClaveID())
        Assert.Equal(Mid(sClave, 17, 16), oOtro.ClaveK())

        'Dos claves seguidas con 02 (sigue otro mensaje): la primera sigue a mano
        Assert.True(oOtro.GrabarClave("02000003" & Mid(sClave, 9)), oOtro.MSError)
        Assert.True(oOtro.GrabarClave("02000004" & Mid(sClave, 9)), oOtro.MSError)
        Assert.Equal(Mid(sClave, 17, 16), oOtro.ClaveKID(3))
    End Sub

    <Fact>
    Public Sub ServidorRespondeAlTerminal()
        Dim sClave = ""
        Dim oServer = ServidorConClave(Limpiar(), sClave)
        Dim sRespuesta = ""

        Assert.True(oServer.ValidarClave(SesionTerminal(0), sRespuesta), oServer.MSError)
        ' The terminal gets the 16-char header plus chars 65-112 and 113-128 of the company key,
        ' 80 chars in all, without chars 17-64.
        Assert.Equal(Left(sClave, 16) & Mid(sClave, 65, 48) & Mid(sClave, 113, 16), sRespuesta)

        ' At the current sequence the answer is the header only. For an unknown 999999, only the
        ' first 8 chars, which echo that sequence, are checked.
        Assert.True(oServer.ValidarClave(SesionTerminal(1), sRespuesta))
        Assert.Equal("01000001", sRespuesta)
        Assert.True(oServer.ValidarClave(SesionTerminal(999999), sRespuesta))
        Assert.StartsWith("01999999", sRespuesta)
    End Sub

    <Fact>
    Public Sub TerminalGrabaYCargaLaClaveEnLaCarpetaDelUsuario()
        Dim sClave = ""
        Dim oServer = ServidorConClave(Limpiar(), sClave)
        Dim sRespuesta = ""
        Assert.True(oServer.ValidarClave(SesionTerminal(0), sRespuesta), oServer.MSError)
        Try
            ' An empty Carpeta makes the terminal use CarpetaUsuario(). The Finally removes that
            ' file so no run leaves it behind for the next.
            Dim oTerminal = Terminal("")
            Assert.True(oTerminal.GrabarClave(sRespuesta), oTerminal.MSError)
            ' The terminal's key is chars 65-80 of the company key, which the server's answer
            ' carries at chars 17-32.
            Assert.Equal(Mid(sClave, 65, 16), oTerminal.ClaveK())

            Dim oOtro = Terminal("")
            Assert.True(oOtro.CargarClave(), oOtro.MSError)
            Assert.Equal(Mid(sClave, 65, 16), oOtro.ClaveK())
            Assert.Equal(1L, oOtro.ClaveID())
            Assert.Equal(Mid(sClave, 65, 16), oOtro.ClaveKID(1))
            Assert.True(IO.File.Exists(CarpetaUsuario() & "TSCLIE_000001.kek"))
        Finally
            IO.File.Delete(CarpetaUsuario() & "TSCLIE_000001.kek")
        End Try

        'Dos claves seguidas con 02 (sigue otro mensaje): la primera sigue a mano
        Dim sCarpeta = Limpiar()
        Dim oTerm = Terminal(sCarpeta & "/terminal")
        ' "02" plus the first answer from char 3 on is the same key 1, flagged as followed by
        ' another message.
        Assert.True(oTerm.GrabarClave("02" & Mid(sRespuesta, 3)), oTerm.MSError)
        Assert.True(oTerm.GrabarClave("02000002" & Mid(sRespuesta, 9)), oTerm.MSError)
        Assert.Equal(Mid(sClave, 65, 16), oTerm.ClaveKID(1))

        'La clave 2 sin su archivo no se puede leer: la 1, aun en uso, sigue vigente
        Conexion("cliente").Ejecutar("Insert Into TransPuntoOff (TpfIDClave) Values (1)", False)
        IO.File.Delete(sCarpeta & "/terminal/TSCLIE_000002.kek")
        oTerm = Terminal(sCarpeta & "/terminal")
        Assert.True(oTerm.CargarClave(), oTerm.MSError)
        Assert.Equal(1L, oTerm.ClaveID())
        Assert.Equal(Mid(sClave, 65, 16), oTerm.ClaveK())
    End Sub

    <Fact>
    Public Sub ControlDiarioRenuevaVencidasYDejaTresClaves()
        Dim sCarpeta = Limpiar()
        Dim oCentral = Central(sCarpeta)
        ' tmrControl and ControlClave are not public, so reflection reaches them; ControlClave is
        ' run directly instead of waiting for the timer.
        Dim tmrControl As Timers.Timer = GetType(cTGestionClave).GetProperty("tmrControl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oCentral)
        Dim sRespuesta = ""

        ' Company 000001 gets key 1 and then has it expired; company 000002 gets five valid rows,
        ' sequences 1 to 5.
        ClaveEmpresa(oCentral, "000001", 0)
        Conexion("central").Ejecutar("UpDate ClaveCliente Set ClaFechaVence = '2020-01-01' Where EmpId = '000001'", False)
        For nSec = 1 To 5
            Conexion("central").Ejecutar("Insert Into ClaveCliente (EmpId,ClaIDSecuencia,ClaFechaCreado,ClaFechaVence,ClaVersion,ClaIDAlgoritmo,ClaActiva,ClaIDEstado) " &
                                         "Values ('000002'," & nSec & ",'2026-01-01','2099-01-01','010000',3,1,1)", False)
        Next

        oCentral.Enabled = True
        Assert.True(tmrControl.Enabled)
        Assert.True(GetType(cTGestionClave).GetMethod("ControlClave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oCentral, Nothing))
        oCentral.Enabled = False
        Assert.False(tmrControl.Enabled)

        ' The expired key is replaced, so asking with sequence 1 now returns the full 128-char key
        ' 2.
        Assert.True(oCentral.ValidarClave(SesionEmpresa("000001", 1), sRespuesta), oCentral.MSError)
        Assert.StartsWith("01000002", sRespuesta)
        Assert.Equal(128, Len(sRespuesta))
        ' No company keeps more than three rows. For 000002 the two oldest go and sequences 3 to 5
        ' stay.
        Assert.Equal(0L, Valor("central", "Select Count(*) From (Select EmpId From ClaveCliente Group By EmpId Having Count(*) > 3) Mas"))
        Assert.Equal(3L, Valor("central", "Select Min(ClaIDSecuencia) From ClaveCliente Where EmpId = '000002'"))
    End Sub

End Class
