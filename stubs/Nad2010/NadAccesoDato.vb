' Stand-in for the maker's library Nad2010Dato (NadAccesoDato): one connection, named by a
' connection file in UDL style, handed on to MariaDB through MySqlConnector.
' Only the members that TAPuntoGClave calls.
Namespace Nad2010Dato
    Public Class NadAccesoDato

        Private oConexion As MySqlConnector.MySqlConnection

        Public Property AplicacionNombre As String = ""
        Public Property PassConexion As String = ""
        Public Property ArchivoConexion As String = ""
        ' SQL Server options that the callers set; MariaDB needs neither.
        Public Property MultipleActiveDataReader As Boolean
        Public Property ControlConcurrencia As Boolean

        Public Sub Conectar()
            Dim Cadena As New MySqlConnector.MySqlConnectionStringBuilder(String.Join(";",
                IO.File.ReadAllLines(ArchivoConexion).Where(Function(Linea) Linea.Trim() <> "" AndAlso Not Linea.StartsWith("[") AndAlso Not Linea.StartsWith(";"))))

            If Cadena.Password = "" Then Cadena.Password = PassConexion
            If AplicacionNombre <> "" Then Cadena.ApplicationName = AplicacionNombre
            oConexion = New MySqlConnector.MySqlConnection(Cadena.ConnectionString)
            oConexion.Open()
            ' The callers' literals follow SQL Server: a backslash is an ordinary character.
            Ejecutar("Set Session sql_mode = Concat(@@sql_mode, ',NO_BACKSLASH_ESCAPES')", False)
        End Sub

        Public Function GetTable(ByVal Sql As String) As DataTable
            GetTable = New DataTable
            Using Adaptador As New MySqlConnector.MySqlDataAdapter(Sql, oConexion)
                Adaptador.Fill(GetTable)
            End Using
        End Function

        ' The callers always pass False: no transaction of its own.
        Public Function Ejecutar(ByVal Sql As String, ByVal Transaccion As Boolean) As Integer
            Using Comando As New MySqlConnector.MySqlCommand(Sql, oConexion)
                Ejecutar = Comando.ExecuteNonQuery()
            End Using
        End Function

        Public Sub CerrarConexion()
            If oConexion IsNot Nothing Then oConexion.Close()
        End Sub

    End Class
End Namespace
