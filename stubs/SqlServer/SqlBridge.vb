' Stand-in for SQL Server: rewrites the T-SQL that MelbeLix, its libraries and its schema script send
' into SQLite's dialect. String literals are left as they are.

Public Module SqlBridge

    Public Function Translate(ByVal strSql As String) As String
        ' IDENT_CURRENT('Table'): the last identity made for the table on any connection.
        strSql = Regex.Replace(strSql, "IDENT_CURRENT\s*\(\s*N?'([^']+)'\s*\)", _
                               "(SELECT seq FROM sqlite_sequence WHERE name = '$1' COLLATE NOCASE)", RegexOptions.IgnoreCase)
        Dim intLimit As Integer = -1
        Dim bolCreate As Boolean = Regex.IsMatch(strSql, "\bCREATE\s+TABLE\b", RegexOptions.IgnoreCase)
        strSql = OutsideLiterals(strSql,
            Function(strPart As String) As String
                ' N'text' literals are plain literals.
                strPart = Regex.Replace(strPart, "(?<![\w@#\]])N$", String.Empty)
                strPart = Regex.Replace(strPart, "(\[dbo\]|\bdbo)\.", String.Empty, RegexOptions.IgnoreCase)
                strPart = Regex.Replace(strPart, "\b0x([0-9A-Fa-f]+)\b", "X'$1'")
                strPart = Regex.Replace(strPart, "\bSELECT\s+TOP\s+\(?\s*(\d+)\s*\)?\s+",
                    Function(m As Match) As String
                        intLimit = CInt(m.Groups(1).Value)
                        Return "SELECT "
                    End Function, RegexOptions.IgnoreCase)
                If bolCreate Then
                    strPart = Regex.Replace(strPart, "\b(big)?int\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?", _
                                            "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
                    strPart = Regex.Replace(strPart, "\(\s*max\s*\)", String.Empty, RegexOptions.IgnoreCase)
                    ' Text compares as SQL Server's default collation does, without regard to case.
                    strPart = Regex.Replace(strPart, "(?<=[\s(])(n?varchar|n?char|n?text)\b(\s*\(\s*\d+\s*\))?(?!\])", "$0 COLLATE NOCASE", RegexOptions.IgnoreCase)
                End If
                Return strPart
            End Function)
        If intLimit >= 0 Then strSql = strSql.TrimEnd().TrimEnd(";"c) & " LIMIT " & intLimit
        Return strSql
    End Function

    ''' <summary>Applies fncRewrite to each stretch of the SQL that lies outside '...' literals.</summary>
    Public Function OutsideLiterals(ByVal strSql As String, ByVal fncRewrite As Func(Of String, String)) As String
        Dim sbResult As New StringBuilder
        Dim intPos As Integer = 0
        For Each mtcLiteral As Match In Regex.Matches(strSql, "'(?:[^']|'')*'")
            sbResult.Append(fncRewrite(strSql.Substring(intPos, mtcLiteral.Index - intPos)))
            sbResult.Append(mtcLiteral.Value)
            intPos = mtcLiteral.Index + mtcLiteral.Length
        Next
        sbResult.Append(fncRewrite(strSql.Substring(intPos)))
        Return sbResult.ToString()
    End Function

End Module
