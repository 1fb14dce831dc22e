' Stand-in for the maker's library Nad2010CrypAPI (NadCrypAPI): random passwords, field
' encryption keyed by a text key (AES, base64 text) and key files protected for the current
' user (ProtectedData). Only the members that TAPuntoGClave calls.
Namespace Nad2010CrypAPI
    Public Class NadCrypAPI

        ' Leads every encrypted value, so that a wrong key is told from a right one.
        Private Const Marca As String = "NAD:"

        Public Function GenPassword(ByVal Longitud As Integer, ByVal Simbolos As Boolean) As String
            Dim Letras As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789" & IIf(Simbolos, "!#$%&*+-=?@", "")
            Dim Azar(Longitud - 1) As Byte

            Using Generador As New RNGCryptoServiceProvider
                Generador.GetBytes(Azar)
            End Using
            GenPassword = New String(Azar.Select(Function(b) Letras(b Mod Letras.Length)).ToArray())
        End Function

        Public Function EncriptarTexto(ByVal Texto As String, ByVal Clave As String) As String
            Dim Datos As Byte() = Text.Encoding.UTF8.GetBytes(Marca & Texto)

            Using oAes As Aes = Aes.Create()
                oAes.Key = ClaveAes(Clave)
                EncriptarTexto = Convert.ToBase64String(oAes.IV.Concat(oAes.CreateEncryptor().TransformFinalBlock(Datos, 0, Datos.Length)).ToArray())
            End Using
        End Function

        Public Function DesencriptarTexto(ByVal Texto As String, ByVal Clave As String) As String
            Dim Datos As Byte() = Convert.FromBase64String(Texto)

            Using oAes As Aes = Aes.Create()
                oAes.Key = ClaveAes(Clave)
                oAes.IV = Datos.Take(16).ToArray()
                DesencriptarTexto = Text.Encoding.UTF8.GetString(oAes.CreateDecryptor().TransformFinalBlock(Datos, 16, Datos.Length - 16))
            End Using
            If Not DesencriptarTexto.StartsWith(Marca) Then Throw New CryptographicException("Clave Incorrecta")
            DesencriptarTexto = DesencriptarTexto.Substring(Marca.Length)
        End Function

        Public Sub EncriptarArchivo(ByVal Archivo As String, ByVal Texto As String)
            IO.File.WriteAllBytes(Archivo, ProtectedData.Protect(Text.Encoding.UTF8.GetBytes(Texto), Nothing, DataProtectionScope.CurrentUser))
        End Sub

        Public Function DesencriptarArchivo(ByVal Archivo As String) As String
            DesencriptarArchivo = Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(IO.File.ReadAllBytes(Archivo), Nothing, DataProtectionScope.CurrentUser))
        End Function

        Private Function ClaveAes(ByVal Clave As String) As Byte()
            Using Resumen As SHA256 = SHA256.Create()
                ClaveAes = Resumen.ComputeHash(Text.Encoding.UTF8.GetBytes(Clave))
            End Using
        End Function

    End Class
End Namespace
