' Stand-in for SQL Server: serves a folder of CSV/TXT exports as the text driver did. Each file is a
' table named by its file name, written [name.csv] or bare name.csv. The first line holds the column
' names unless schema.ini has a section for the file, whose ColNameHeader, Format and ColN entries
' then rule. A column whose values are all whole numbers is numeric, else text; an empty value is
' NULL. A file is read again each time a statement names it.

Public Module TextTables

    ''' <summary>
    ''' Every value in the column is scanned, and only whole numbers of up to 18 digits make it
    ''' numeric, so a decimal column stays text here. The Jet text driver instead guesses from the
    ''' first MaxScanRows rows and can also give Double, Currency or DateTime.
    ''' </summary>
    Private Const FILE_PATTERN As String = "[\w\-.]+\.(?:csv|txt)"

    ''' <summary>Loads each file the SQL names into a table and returns the SQL with every name bracketed.</summary>
    Public Function Load(ByVal conMemory As SqliteConnection, ByVal strFolder As String, ByVal strSql As String) As String
        Dim lstFiles As New List(Of String)
        strSql = OutsideLiterals(strSql,
            Function(strPart As String) As String
                Return Regex.Replace(strPart, "\[(" & FILE_PATTERN & ")\]|(?<![\w\-.\[])(" & FILE_PATTERN & ")(?![\w\-.\]])",
                    Function(m As Match) As String
                        Dim strName As String = m.Groups(1).Value & m.Groups(2).Value
                        If Not lstFiles.Contains(strName, StringComparer.OrdinalIgnoreCase) Then lstFiles.Add(strName)
                        Return "[" & strName & "]"
                    End Function, RegexOptions.IgnoreCase)
            End Function)
        For Each strName As String In lstFiles
            LoadFile(conMemory, strFolder, strName)
        Next
        Return strSql
    End Function

    Private Sub LoadFile(ByVal conMemory As SqliteConnection, ByVal strFolder As String, ByVal strName As String)
        Dim strFile As String = Directory.GetFiles(strFolder).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), strName, StringComparison.OrdinalIgnoreCase))
        If strFile Is Nothing Then Throw New FileNotFoundException("Invalid object name '" & strName & "': no such file in " & strFolder & ".")

        Dim dicSchema As Dictionary(Of String, String) = ReadSchema(strFolder, strName)
        Dim chrDelimiter As Char = ","c
        Dim strFormat As String = If(dicSchema.ContainsKey("Format"), dicSchema("Format"), "CSVDelimited")
        If strFormat.Equals("TabDelimited", StringComparison.OrdinalIgnoreCase) Then chrDelimiter = ControlChars.Tab
        Dim mtcDelimiter As Match = Regex.Match(strFormat, "Delimited\((.)\)", RegexOptions.IgnoreCase)
        If mtcDelimiter.Success Then chrDelimiter = mtcDelimiter.Groups(1).Value(0)

        Dim lstRows As List(Of String()) = (From strLine In File.ReadAllLines(strFile) Where strLine.Trim() <> String.Empty
                                            Select SplitLine(strLine, chrDelimiter)).ToList()
        Dim bolHeader As Boolean = Not dicSchema.ContainsKey("ColNameHeader") OrElse Not dicSchema("ColNameHeader").Equals("False", StringComparison.OrdinalIgnoreCase)
        Dim intColumns As Integer = If(lstRows.Count = 0, 0, lstRows.Max(Function(r) r.Length))
        Dim lstNames As New List(Of String)
        Dim lstTypes As New List(Of String)
        For intColumn As Integer = 0 To intColumns - 1
            Dim strColumn As String = "F" & (intColumn + 1)
            Dim strType As String = Nothing
            If dicSchema.ContainsKey("Col" & (intColumn + 1)) Then
                Dim strParts() As String = dicSchema("Col" & (intColumn + 1)).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                strColumn = strParts(0)
                If strParts.Length > 1 Then strType = strParts(1)
            ElseIf bolHeader AndAlso intColumn < lstRows(0).Length AndAlso lstRows(0)(intColumn).Trim() <> String.Empty Then
                strColumn = lstRows(0)(intColumn).Trim()
            End If
            lstNames.Add(strColumn)
            lstTypes.Add(strType)
        Next
        If bolHeader AndAlso lstRows.Count > 0 Then lstRows.RemoveAt(0)

        For intColumn As Integer = 0 To intColumns - 1
            Dim lstValues = (From r In lstRows Where intColumn < r.Length AndAlso r(intColumn).Trim() <> String.Empty Select r(intColumn).Trim()).ToList()
            Dim strType As String = If(lstTypes(intColumn), String.Empty).ToLowerInvariant()
            Dim lngValue As Long
            If {"integer", "long", "short", "byte"}.Contains(strType) OrElse (strType = String.Empty AndAlso lstValues.Count > 0 AndAlso
                lstValues.All(Function(v) Regex.IsMatch(v, "^-?\d{1,18}$"))) Then
                lstTypes(intColumn) = If(lstValues.All(Function(v) Long.TryParse(v, lngValue) AndAlso lngValue <= Integer.MaxValue AndAlso lngValue >= Integer.MinValue), "int", "bigint")
            ElseIf {"double", "single", "currency", "float"}.Contains(strType) Then
                lstTypes(intColumn) = "float"
            ElseIf strType = "datetime" OrElse strType = "date" Then
                lstTypes(intColumn) = "datetime"
            Else
                lstTypes(intColumn) = "nvarchar COLLATE NOCASE"
            End If
        Next

        Using cmdLoad As SqliteCommand = conMemory.CreateCommand()
            cmdLoad.CommandText = "DROP TABLE IF EXISTS [" & strName & "]; CREATE TABLE [" & strName & "] (" &
                String.Join(", ", lstNames.Select(Function(n, i) """" & n.Replace("""", """""") & """ " & lstTypes(i))) & ")"
            cmdLoad.ExecuteNonQuery()
            If intColumns = 0 Then Return
            Using trnLoad As SqliteTransaction = conMemory.BeginTransaction()
                cmdLoad.Transaction = trnLoad
                cmdLoad.CommandText = "INSERT INTO [" & strName & "] VALUES (" & String.Join(", ", lstNames.Select(Function(n, i) "@c" & i)) & ")"
                For Each strRow As String() In lstRows
                    cmdLoad.Parameters.Clear()
                    For intColumn As Integer = 0 To intColumns - 1
                        Dim strValue As String = If(intColumn < strRow.Length, strRow(intColumn).Trim(), String.Empty)
                        Dim objValue As Object = If(strValue = String.Empty, DBNull.Value, CObj(strValue))
                        If lstTypes(intColumn) = "int" OrElse lstTypes(intColumn) = "bigint" Then
                            If strValue <> String.Empty Then objValue = Long.Parse(strValue, CultureInfo.InvariantCulture)
                        End If
                        cmdLoad.Parameters.AddWithValue("@c" & intColumn, objValue)
                    Next
                    cmdLoad.ExecuteNonQuery()
                Next
                trnLoad.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>The entries of the file's section in the folder's schema.ini, if it has one.</summary>
    Private Function ReadSchema(ByVal strFolder As String, ByVal strName As String) As Dictionary(Of String, String)
        Dim dicSchema As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim strIni As String = Directory.GetFiles(strFolder).FirstOrDefault(Function(f) Path.GetFileName(f).Equals("schema.ini", StringComparison.OrdinalIgnoreCase))
        If strIni Is Nothing Then Return dicSchema
        Dim bolInSection As Boolean = False
        For Each strLine As String In File.ReadAllLines(strIni)
            strLine = strLine.Trim()
            If strLine.StartsWith("[") Then
                bolInSection = strLine.Trim("["c, "]"c).Equals(strName, StringComparison.OrdinalIgnoreCase)
            ElseIf bolInSection AndAlso strLine.Contains("=") Then
                dicSchema(strLine.Substring(0, strLine.IndexOf("="c)).Trim()) = strLine.Substring(strLine.IndexOf("="c) + 1).Trim()
            End If
        Next
        Return dicSchema
    End Function

    ''' <summary>One line's fields; a field in double quotes may hold the delimiter and doubled quotes.</summary>
    Private Function SplitLine(ByVal strLine As String, ByVal chrDelimiter As Char) As String()
        Dim lstFields As New List(Of String)
        Dim sbField As New StringBuilder
        Dim bolQuoted As Boolean = False
        For intPos As Integer = 0 To strLine.Length - 1
            Dim chrNext As Char = strLine(intPos)
            If chrNext = """"c Then
                If bolQuoted AndAlso intPos + 1 < strLine.Length AndAlso strLine(intPos + 1) = """"c Then
                    sbField.Append(""""c)
                    intPos += 1
                Else
                    bolQuoted = Not bolQuoted
                End If
            ElseIf chrNext = chrDelimiter AndAlso Not bolQuoted Then
                lstFields.Add(sbField.ToString())
                sbField.Clear()
            Else
                sbField.Append(chrNext)
            End If
        Next
        lstFields.Add(sbField.ToString())
        Return lstFields.ToArray()
    End Function

End Module
