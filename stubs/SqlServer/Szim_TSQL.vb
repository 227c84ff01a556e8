' Stands in for the SQL Server connection: opens MariaDB and rewrites the T-SQL that MariaDB cannot read.
Imports System.Data
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace SqlServer_MariaDB

    Public Module Szim_TSQL

        Private Const Opcje As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ' String literals are set aside first, so that no rule touches their contents.
        Public Function Przetlumacz(sql As String) As String
            Dim literaly As New List(Of String)
            Dim s As String = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m)
                                                                       literaly.Add(m.Value)
                                                                       Return ChrW(1) & (literaly.Count - 1) & ChrW(1)
                                                                   End Function)
            s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", Opcje)
            s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "now()", Opcje)
            If Regex.IsMatch(s, "\b(create|alter)\s+table\b", Opcje) Then
                s = Regex.Replace(s, "\bidentity\s*\(\s*\d+\s*,\s*\d+\s*\)", "AUTO_INCREMENT", Opcje)
                s = Regex.Replace(s, "\b(n?varchar)\s*\(\s*max\s*\)", "longtext", Opcje)
                s = Regex.Replace(s, "\bbit\b", "tinyint(1)", Opcje)
            End If
            ' select top (n) ... -> select ... limit n
            Dim top As Match = Regex.Match(s, "^(\s*select\s+)top\s*\(?\s*(\d+)\s*\)?\s", Opcje)
            If top.Success Then
                s = top.Groups(1).Value & s.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " limit " & top.Groups(2).Value
            End If
            ' select X= expr [from ...] -> select expr as X [from ...]
            s = Regex.Replace(s, "^\s*select\s+(\w+)\s*=\s*(.+?)(\s+from\s.*)?$", "select $2 as $1$3", Opcje)
            ' IF cond begin body end -> BEGIN NOT ATOMIC IF cond THEN body; END IF; END
            Dim warunek As Match = Regex.Match(s, "^\s*if\s+(.+?)\s+begin\s(.*)\send\s*;?\s*$", Opcje)
            If warunek.Success Then
                s = "BEGIN NOT ATOMIC IF " & warunek.Groups(1).Value & " THEN " & warunek.Groups(2).Value.Trim().TrimEnd(";"c) & "; END IF; END"
            End If
            ' INSERT ... VALUES (... subquery ...): MariaDB refuses a subquery on the target table (1093), not in INSERT ... SELECT.
            s = Regex.Replace(s, "^(\s*insert\s+into\s+[^(]+\([^)]*\))\s*values\s*\((.*\bselect\b.*)\)\s*;?\s*$", "$1 select $2", Opcje)
            Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(1), Function(m) literaly(CInt(m.Groups(1).Value)))
        End Function

        Public Function Otworz(polaczenie As String) As MySqlConnection
            ' The server runs with NO_BACKSLASH_ESCAPES, as SQL Server reads a backslash: parameters
            ' must not escape it either.
            Dim cn As New MySqlConnection(New MySqlConnectionStringBuilder(polaczenie) With {.NoBackslashEscapes = True}.ConnectionString)
            cn.Open()
            Return cn
        End Function

        Private Function Polecenie(cn As MySqlConnection, sql As String, parametry() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(Przetlumacz(sql), cn)
            For i As Integer = 0 To parametry.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(parametry(i), DBNull.Value))
            Next
            Return cmd
        End Function

        Public Function Wybierz(cn As MySqlConnection, sql As String, ParamArray parametry() As Object) As DataTable
            Dim tabela As New DataTable
            Using cmd = Polecenie(cn, sql, parametry), da As New MySqlDataAdapter(cmd)
                da.Fill(tabela)
            End Using
            Return tabela
        End Function

        ' Returns LAST_INSERT_ID for an INSERT, otherwise the number of rows affected.
        Public Function Wykonaj(cn As MySqlConnection, sql As String, ParamArray parametry() As Object) As Object
            Using cmd = Polecenie(cn, sql, parametry)
                Dim ile As Integer = cmd.ExecuteNonQuery()
                If Regex.IsMatch(cmd.CommandText, "^\s*insert\b", Opcje) Then Return cmd.LastInsertedId
                Return ile
            End Using
        End Function

    End Module

End Namespace
