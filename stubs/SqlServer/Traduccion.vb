' Part of the SQL Server stand-in: translates only the T-SQL that the program writes and MariaDB
' lacks. Everything else goes to MariaDB as it is.
Imports System.Text.RegularExpressions

Module Traduccion
    Function Traduce(aSQL As String) As String
        Dim sSQL As String = aSQL.Trim()
        Const Opciones As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ' EXEC name arg, ... -> CALL name(arg, ...)
        Dim m As Match = Regex.Match(sSQL, "^EXEC(?:UTE)?\s+([\w.\[\]]+)\s*(.*)$", Opciones)
        If m.Success Then
            Dim lArgumentos = If(m.Groups(2).Value.Trim() = "", New String() {}, m.Groups(2).Value.Split(","c).Select(Function(a) Argumento(a.Trim())).ToArray())
            sSQL = "CALL " & Nombre(m.Groups(1).Value) & "(" & String.Join(", ", lArgumentos) & ")"
        End If

        ' SELECT TOP n ... -> SELECT ... LIMIT n
        m = Regex.Match(sSQL, "^SELECT\s+TOP\s+(\d+)\s+(.*)$", Opciones)
        If m.Success Then sSQL = "SELECT " & m.Groups(2).Value & " LIMIT " & m.Groups(1).Value

        ' ISNULL(a, b) -> IFNULL(a, b)
        Return Regex.Replace(sSQL, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
    End Function

    ' To T-SQL a bare word given to EXEC is a string.
    Private Function Argumento(aArgumento As String) As String
        If Regex.IsMatch(aArgumento, "^(-?[\d.]+|'.*'|@\w+|NULL)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline) Then Return aArgumento
        Return "'" & aArgumento.Replace("'", "''") & "'"
    End Function

    ' dbo.[name] -> name
    Function Nombre(aNombre As String) As String
        Return aNombre.Split("."c).Last().Trim("["c, "]"c)
    End Function
End Module
