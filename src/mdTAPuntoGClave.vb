''' <summary>
''' Funciones comunes de las clases de clave: encriptacion de campos, log en archivo, carpeta
''' del usuario y version de la libreria.
''' </summary>
Public Module mdTAPuntoGClave

    ' Devuelve "" ante cualquier falla: los llamadores la reconocen asi.
    Public Function EncriptarCampo(ByVal oCryp As Nad2010CrypAPI.NadCrypAPI, ByVal Valor As Object, ByVal Clave As Object) As String
        EncriptarCampo = ""
        On Error GoTo Salir
        ' A blank value or key returns "" without calling oCryp; & "" first turns Nothing into "".
        If Trim(Valor & "") = "" Or Trim(Clave & "") = "" Then Exit Function
        EncriptarCampo = oCryp.EncriptarTexto(Valor & "", Clave & "")
Salir:
        On Error GoTo 0
    End Function

    Public Function DesencriptarCampo(ByVal oCryp As Nad2010CrypAPI.NadCrypAPI, ByVal Valor As Object, ByVal Clave As Object) As String
        DesencriptarCampo = ""
        On Error GoTo Salir
        If Trim(Valor & "") = "" Or Trim(Clave & "") = "" Then Exit Function
        ' A wrong key also ends in "", as the tests show for KEK2, so callers cannot tell a wrong
        ' KEK from an empty field.
        DesencriptarCampo = oCryp.DesencriptarTexto(Valor & "", Clave & "")
Salir:
        On Error GoTo 0
    End Function

    Public Sub GuardarLog(ByVal Carpeta As String, ByVal Mensaje As String)
        ' Any write error is ignored, so a log failure never interrupts the caller. Carpeta must
        ' end in a separator.
        On Error Resume Next
        IO.File.AppendAllText(Carpeta & "TAPuntoGClave.log", Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Mensaje & vbCrLf)
        On Error GoTo 0
    End Sub

    Public Function CarpetaUsuario() As String
        CarpetaUsuario = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\TAPuntoGClave\"
        ' The folder is made on each call; CreateDirectory does nothing when it already exists.
        IO.Directory.CreateDirectory(CarpetaUsuario)
    End Function

    Public Function VersionActual(ByVal Separador As String) As String
        With Reflection.Assembly.GetExecutingAssembly().GetName().Version
            ' Each part is padded to two digits: version 1.0.0 with separator "" gives 010000. The
            ' tests find this form at chars 9-14 of a key message.
            VersionActual = Format(.Major, "00") & Separador & Format(.Minor, "00") & Separador & Format(.Build, "00")
        End With
    End Function

End Module
