' Stand-in for the maker's library Nad2010 (NadFormato): values written as SQL literals.
' Only the members that TAPuntoGClave calls.
Namespace Nad2010
    Public Class NadFormato

        Public Function FechaSQL(ByVal Fecha As Date) As String
            FechaSQL = "'" & Format(Fecha, "yyyy-MM-dd") & "'"
        End Function

        Public Function TextoSQL(ByVal Texto As String) As String
            TextoSQL = "'" & Replace(Texto & "", "'", "''") & "'"
        End Function

    End Class
End Namespace
