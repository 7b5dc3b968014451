' Part of the SQL Server stand-in (see Program.vb): rewrites only the T-SQL forms that the library's
' SQL uses and MariaDB lacks. Everything else reaches MariaDB as it was written.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module SqlTranslator

    Private ReadOnly MVParamCall As New Regex("(?:\bdbo\.)?\bufnMVParam\s*\(\s*'((?:[^']|'')*)'\s*,\s*'((?:[^']|'')*)'\s*\)", RegexOptions.IgnoreCase)
    Private ReadOnly SelectTop As New Regex("\bSELECT\s+TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
    Private ReadOnly BracketName As New Regex("\[([^\]]*)\]")
    Private ReadOnly DboPrefix As New Regex("\bdbo\.", RegexOptions.IgnoreCase)
    ''' <summary>
    ''' SQL Server's LEN ignores trailing spaces but MariaDB's CHAR_LENGTH counts them, so LEN('ab
    ''' ') gives 2 on SQL Server but 4 after this rewrite.
    ''' </summary>
    Private ReadOnly LenCall As New Regex("\bLEN\s*\(", RegexOptions.IgnoreCase)
    Private ReadOnly DateTimeLiteral As New Regex("^\s*(\d{4})(\d{2})(\d{2}) (\d{2}:\d{2}(:\d{2}(\.\d+)?)?)$")

    Public Function Translate(ByVal Sql As String) As String
        Sql = MVParamCall.Replace(Sql, AddressOf MVParamTable)

        Dim limit As String = Nothing
        Dim result As New StringBuilder()
        Dim i As Integer = 0
        While i < Sql.Length
            Dim quote As Integer = Sql.IndexOf("'"c, i)
            Dim code As String = If(quote < 0, Sql.Substring(i), Sql.Substring(i, quote - i))
            Dim top As Match = SelectTop.Match(code)
            If top.Success Then
                limit = top.Groups(1).Value
                code = SelectTop.Replace(code, "SELECT ", 1)
            End If
            code = BracketName.Replace(code, "`$1`")
            code = DboPrefix.Replace(code, "")
            code = LenCall.Replace(code, "CHAR_LENGTH(")
            result.Append(code)
            If quote < 0 Then Exit While

            ' A string literal, with '' inside it, is copied as it is, except a date-time written yyyyMMdd HH:mm.
            Dim close As Integer = quote + 1
            Do
                close = Sql.IndexOf("'"c, close)
                If close < 0 Then close = Sql.Length : Exit Do
                If close + 1 < Sql.Length AndAlso Sql(close + 1) = "'"c Then close += 2 Else Exit Do
            Loop
            Dim literal As String = Sql.Substring(quote + 1, Math.Max(0, close - quote - 1))
            Dim dt As Match = DateTimeLiteral.Match(literal)
            If dt.Success Then literal = String.Format("{0}-{1}-{2} {3}", dt.Groups(1).Value, dt.Groups(2).Value, dt.Groups(3).Value, dt.Groups(4).Value)
            result.Append("'"c).Append(literal)
            If close < Sql.Length Then result.Append("'"c)
            i = close + 1
        End While

        Dim translated As String = result.ToString()
        If limit IsNot Nothing Then translated = translated.TrimEnd(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) & " LIMIT " & limit
        Return translated
    End Function

    ''' <summary>dbo.ufnMVParam(list, separator): one row per trimmed, non-empty item, in the column param.</summary>
    Private Function MVParamTable(ByVal m As Match) As String
        Dim separator As String = m.Groups(2).Value.Replace("''", "'")
        Dim items As New List(Of String)
        For Each item As String In m.Groups(1).Value.Replace("''", "'").Split(New String() {separator}, StringSplitOptions.None)
            If item.Trim().Length > 0 Then items.Add("SELECT '" & item.Trim().Replace("'", "''") & "' AS param")
        Next
        If items.Count = 0 Then items.Add("SELECT NULL AS param FROM DUAL WHERE 1 = 0")
        Return "(" & String.Join(" UNION ALL ", items) & ") AS ufnMVParam"
    End Function

End Module
