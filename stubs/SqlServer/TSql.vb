' Part of the SQL Server stand-in: rewrites the T-SQL that the library's statements use and SQLite
' lacks. Everything else goes to SQLite as it is.
Imports System.Text.RegularExpressions

Public Module TSql

    Public Function Traducir(ByVal sql As String) As String
        sql = Declaracion(sql)
        ' Table hints such as WITH (UPDLOCK, HOLDLOCK): SQLite's write transactions lock the whole database.
        sql = Regex.Replace(sql, "\bWITH\s*\(\s*\w+(\s*,\s*\w+)*\s*\)", "", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)
        ' CONVERT(VARCHAR(n), x, 103) gives the date as dd/mm/yyyy.
        sql = Regex.Replace(sql, "\bCONVERT\s*\(\s*VARCHAR\s*\(\s*\d+\s*\)\s*,\s*([\w.]+)\s*,\s*103\s*\)", "strftime('%d/%m/%Y', $1)", RegexOptions.IgnoreCase)
        ' + beside a string literal joins strings.
        Return Regex.Replace(sql, "(?<='\s*)\+|\+(?=\s*')", "||")
    End Function

    ' DECLARE @v type SET @v = (SELECT ...) ahead of a statement: the subquery takes @v's place in it.
    Private Function Declaracion(ByVal sql As String) As String
        Dim m = Regex.Match(sql, "^\s*DECLARE\s+(@\w+)\s+\w+(\s*\([\d\s,]*\))?\s+SET\s+\1\s*=\s*\(", RegexOptions.IgnoreCase)
        If Not m.Success Then Return sql
        Dim nivel = 1
        Dim i = m.Index + m.Length
        While nivel > 0
            If sql(i) = "("c Then nivel += 1
            If sql(i) = ")"c Then nivel -= 1
            i += 1
        End While
        Dim valor = sql.Substring(m.Index + m.Length - 1, i - (m.Index + m.Length - 1))
        Return Regex.Replace(sql.Substring(i), Regex.Escape(m.Groups(1).Value) & "\b", valor, RegexOptions.IgnoreCase)
    End Function
End Module
