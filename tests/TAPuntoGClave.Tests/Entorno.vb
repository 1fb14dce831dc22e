' Joins the classes as the host programs do: the connection files of examples/Ejemplo, one
' NadAccesoDato a database, one NadCrypAPI, a new key folder a test, the databases of test.sh.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Entorno

    Public ReadOnly Cryp As New Nad2010CrypAPI.NadCrypAPI
    Private ReadOnly Datos As New Dictionary(Of String, Nad2010Dato.NadAccesoDato)

    Public Function Udl(ByVal Base As String) As String
        Udl = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Base & ".udl")
    End Function

    Public Function Conexion(ByVal Base As String) As Nad2010Dato.NadAccesoDato
        If Not Datos.ContainsKey(Base) Then
            Dim oDatos As New Nad2010Dato.NadAccesoDato With {.ArchivoConexion = Udl(Base)}
            oDatos.Conectar()
            Datos(Base) = oDatos
        End If
        Conexion = Datos(Base)
    End Function

    Public Function Valor(ByVal Base As String, ByVal Sql As String) As Long
        Valor = Conexion(Base).GetTable(Sql).Rows(0)(0)
    End Function

    ' Empties the key tables of the three databases and gives a new key folder.
    Public Function Limpiar() As String
        For Each Base In {"central", "servidor"}
            For Each Tabla In {"ClaveCliente", "ClaveClienteDato", "ClaveTAPunto", "TransPunto", "TransPuntoST", "LogEventos"}
                Conexion(Base).Ejecutar("Delete From " & Tabla, False)
            Next
        Next
        Conexion("cliente").Ejecutar("Delete From ClaveTAPunto", False)
        Conexion("cliente").Ejecutar("Delete From TransPuntoOff", False)
        Limpiar = IO.Path.Combine(IO.Path.GetTempPath(), "TAPuntoGClave-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Limpiar & "/terminal")
    End Function

    Public Function Central(ByVal Carpeta As String) As cTGestionClave
        Central = New cTGestionClave
        Central.SetConexion = Conexion("central")
        Central.SetCrypAPI = Cryp
        Central.Carpeta = Carpeta & "/central"
    End Function

    Public Function Servidor(ByVal Carpeta As String, ByVal Empresa As String) As cTServerClave
        Servidor = New cTServerClave
        Servidor.SetUdlConexion = Udl("servidor")
        Servidor.IniciarConexionBD()
        Servidor.IDEmpresa = Empresa
        Servidor.Carpeta = Carpeta & "/servidor"
        Servidor.SetCrypAPI = Cryp
    End Function

    Public Function Terminal(ByVal Carpeta As String) As cTClienteClave
        Terminal = New cTClienteClave
        Terminal.SetConexion = Conexion("cliente")
        Terminal.SetCrypAPI = Cryp
        Terminal.Carpeta = Carpeta
    End Function

    ' Session start of a company at the central: id at 1-6, its key sequence at 37-42.
    Public Function SesionEmpresa(ByVal Empresa As String, ByVal Secuencia As Long) As String
        SesionEmpresa = Empresa.PadRight(36) & Format(Secuencia, "000000")
    End Function

    ' Session start of a terminal at the server: its key sequence at 31-36.
    Public Function SesionTerminal(ByVal Secuencia As Long) As String
        SesionTerminal = Space(30) & Format(Secuencia, "000000")
    End Function

    ' The central's answer for a company, with the SERVER key ensured first.
    Public Function ClaveEmpresa(ByVal oCentral As cTGestionClave, ByVal Empresa As String, ByVal Secuencia As Long) As String
        ClaveEmpresa = ""
        Assert.True(oCentral.ValidarClaveServer(), oCentral.MSError)
        Assert.True(oCentral.ValidarClave(SesionEmpresa(Empresa, Secuencia), ClaveEmpresa), oCentral.MSError)
    End Function

    ' A server of company 000001 holding the central's first key for it, the 128 chars in Clave.
    Public Function ServidorConClave(ByVal Carpeta As String, ByRef Clave As String) As cTServerClave
        Clave = ClaveEmpresa(Central(Carpeta), "000001", 0)
        ServidorConClave = Servidor(Carpeta, "000001")
        Assert.True(ServidorConClave.GrabarClave(Clave), ServidorConClave.MSError)
    End Function

End Module
