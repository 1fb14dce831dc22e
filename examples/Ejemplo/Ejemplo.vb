' Ejemplo: plays the three hosts of the key chain (central, TAPunto server, terminal), each
' message passed on by hand, as the host programs do.
' MONO_IOMAP=all mono Ejemplo.exe <key folder> <company id> <central file> <server file> <terminal file>
Module Ejemplo

    ''' <summary>
    ''' Args holds, in order, the key folder, the company id and the connection files of the
    ''' central, the server and the terminal. One NadCrypAPI object serves all three roles, and each
    ''' message is handed on by hand from one host object to the next.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Dim oCryp As New Nad2010CrypAPI.NadCrypAPI
        Dim sMensaje As String
        Dim sRespuesta As String = ""

        'Central
        Dim oDatosCentral As New Nad2010Dato.NadAccesoDato
        oDatosCentral.ArchivoConexion = Args(2)
        oDatosCentral.Conectar()
        Dim oCentral As New cTGestionClave
        oCentral.SetConexion = oDatosCentral
        oCentral.SetCrypAPI = oCryp
        oCentral.Carpeta = Args(0) & "\central"
        ' Mostrar's arguments are evaluated left to right, so MSError is read after the call it
        ' reports on, and reading it also clears it. The SERVER key is ensured first because the
        ' tests show a company gets no key from the central until that key exists.
        Mostrar("Central ValidarClaveServer", oCentral.ValidarClaveServer(), oCentral.MSError)

        'Servidor TAPunto
        Dim oServer As New cTServerClave
        oServer.SetUdlConexion = Args(3)
        oServer.IniciarConexionBD()
        oServer.IDEmpresa = Args(1)
        oServer.Carpeta = Args(0) & "\servidor"
        oServer.SetCrypAPI = oCryp
        Mostrar("Servidor CargarClave", oServer.CargarClave(), oServer.MSError)
        Do
            ' The company id is cut or padded to 6 chars, then come 30 spaces, then the server's
            ' current key sequence at chars 37-42. For example, company 42 with no key gives "42
            ' ", then 30 spaces, then "000000".
            sMensaje = Left(Args(1).PadRight(6), 6) & Space(30) & Format(oServer.ClaveID(), "000000")
            Mostrar("Central ValidarClave [" & sMensaje & "]", oCentral.ValidarClave(sMensaje, sRespuesta), oCentral.MSError)
            Console.WriteLine("  -> " & sRespuesta)
            ' An answer starting with 02 makes the loop ask again with the sequence just saved.
            ' Any other prefix, including an error answer, ends the loop.
            Mostrar("Servidor GrabarClave", oServer.GrabarClave(sRespuesta), oServer.MSError)
            Console.WriteLine("  Servidor ClaveID : " & oServer.ClaveID())
        Loop While Left(sRespuesta, 2) = "02"

        'Terminal
        Dim oDatosTerminal As New Nad2010Dato.NadAccesoDato
        oDatosTerminal.ArchivoConexion = Args(4)
        oDatosTerminal.Conectar()
        Dim oTerminal As New cTClienteClave
        ' Only the terminal folder is made here; the tests likewise leave the central and server
        ' folders to their classes.
        IO.Directory.CreateDirectory(Args(0) & "\terminal")
        oTerminal.SetConexion = oDatosTerminal
        oTerminal.SetCrypAPI = oCryp
        oTerminal.Carpeta = Args(0) & "\terminal"
        Mostrar("Terminal CargarClave", oTerminal.CargarClave(), oTerminal.MSError)
        Do
            ' The terminal sends only 30 spaces and its key sequence at chars 31-36.
            sMensaje = Space(30) & Format(oTerminal.ClaveID(), "000000")
            Mostrar("Servidor ValidarClave [" & sMensaje & "]", oServer.ValidarClave(sMensaje, sRespuesta), oServer.MSError)
            Console.WriteLine("  -> " & sRespuesta)
            Mostrar("Terminal GrabarClave", oTerminal.GrabarClave(sRespuesta), oTerminal.MSError)
            Console.WriteLine("  Terminal ClaveID : " & oTerminal.ClaveID())
        Loop While Left(sRespuesta, 2) = "02"

        'Control diario de claves, hasta Enter
        oCentral.Enabled = True
        Console.WriteLine("Control diario activo; Enter para terminar")
        Console.ReadLine()
        oCentral.Enabled = False
        oCentral.Liberar()
        oServer.Liberar()
        oTerminal.Liberar()
    End Sub

    Private Sub Mostrar(ByVal Paso As String, ByVal Resultado As Boolean, ByVal sError As String)
        Console.WriteLine(Paso & " : " & Resultado & IIf(Resultado, "", " - " & sError))
    End Sub

End Module
