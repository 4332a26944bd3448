' Stand-in for SQL Server: a database. A name that is an existing folder is a read-only text
' database of the CSV/TXT files there, read when queried into an in-memory SQLite database; any other
' name is a SQLite file in the data folder, made on first use. SQLite runs every statement, after
' SqlBridge has rewritten the T-SQL that SQLite does not understand.

Public Class SqlResultSet
    Public Names As New List(Of String)
    Public Kinds As New List(Of ColumnKind)
    Public Rows As New List(Of Object())
End Class

Public Class SqlBatchResult
    Public ResultSets As New List(Of SqlResultSet)
    Public RecordsAffected As Integer
End Class

Public Class SqlDatabase
    Implements IDisposable

    Private mConnection As SqliteConnection
    Private mTextFolder As String

    Public Shared Function Open(ByVal strDataFolder As String, ByVal strName As String) As SqlDatabase
        Dim objDatabase As New SqlDatabase
        If Directory.Exists(strName) Then
            objDatabase.mTextFolder = strName
            objDatabase.mConnection = New SqliteConnection("Data Source=:memory:")
        Else
            If Not Regex.IsMatch(strName, "^[\w\-. ]+$") Then Throw New ArgumentException("Invalid database name.")
            ' A name that is not a folder opens or creates a SQLite file of that name, so an
            ' unknown database is made on first use, unlike SQL Server, which refuses a connection
            ' to a database that does not exist.
            objDatabase.mConnection = New SqliteConnection("Data Source=" & Path.Combine(strDataFolder, strName & ".db") & ";Default Timeout=60")
        End If
        objDatabase.mConnection.Open()
        Return objDatabase
    End Function

    Public Function Execute(ByVal strSql As String, ByVal dicParams As Dictionary(Of String, Object)) As SqlBatchResult
        Dim strSqlite As String = SqlBridge.Translate(strSql)
        If mTextFolder IsNot Nothing Then
            If Not Regex.IsMatch(strSqlite, "^\s*(SELECT|WITH)\b", RegexOptions.IgnoreCase) Then
                Throw New InvalidOperationException("The text database " & mTextFolder & " is read-only.")
            End If
            strSqlite = TextTables.Load(mConnection, mTextFolder, strSqlite)
        End If

        Dim objResult As New SqlBatchResult
        Using cmdSqlite As SqliteCommand = mConnection.CreateCommand()
            cmdSqlite.CommandText = strSqlite
            For Each kvpParam As KeyValuePair(Of String, Object) In dicParams
                If strSqlite.IndexOf(kvpParam.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    cmdSqlite.Parameters.AddWithValue(kvpParam.Key, ToSqlite(kvpParam.Value))
                End If
            Next
            Using rdrSqlite As SqliteDataReader = cmdSqlite.ExecuteReader()
                Do
                    If rdrSqlite.FieldCount > 0 Then objResult.ResultSets.Add(ReadSet(rdrSqlite))
                Loop While rdrSqlite.NextResult()
                objResult.RecordsAffected = rdrSqlite.RecordsAffected
            End Using
        End Using
        Return objResult
    End Function

    ''' <summary>SQLite has no dates, decimals or booleans: they are stored as text, reals and 0/1.</summary>
    Private Shared Function ToSqlite(ByVal objValue As Object) As Object
        If TypeOf objValue Is Date Then Return CDate(objValue).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        ' Decimals reach SQLite as doubles, so digits beyond a double's precision are lost, unlike
        ' SQL Server, whose decimal and money columns keep the exact value.
        If TypeOf objValue Is Decimal Then Return CDbl(objValue)
        If TypeOf objValue Is Boolean Then Return If(CBool(objValue), 1, 0)
        If TypeOf objValue Is Guid OrElse TypeOf objValue Is TimeSpan Then Return objValue.ToString()
        Return objValue
    End Function

    ''' <summary>
    ''' All rows of one result set. A column's declared type decides how it is sent; a column with
    ''' none, such as COUNT(*), goes by the values it holds.
    ''' </summary>
    Private Shared Function ReadSet(ByVal rdrSqlite As SqliteDataReader) As SqlResultSet
        Dim objSet As New SqlResultSet
        Dim strDeclared(rdrSqlite.FieldCount - 1) As String
        For intColumn As Integer = 0 To rdrSqlite.FieldCount - 1
            objSet.Names.Add(rdrSqlite.GetName(intColumn))
            Try
                strDeclared(intColumn) = rdrSqlite.GetDataTypeName(intColumn).ToLowerInvariant()
            Catch ex As InvalidOperationException
                strDeclared(intColumn) = String.Empty
            End Try
        Next
        Do While rdrSqlite.Read()
            Dim objValues(rdrSqlite.FieldCount - 1) As Object
            rdrSqlite.GetValues(objValues)
            objSet.Rows.Add(objValues)
        Loop
        For intColumn As Integer = 0 To rdrSqlite.FieldCount - 1
            Dim lstValues As List(Of Object) = (From objRow In objSet.Rows Where Not IsDBNull(objRow(intColumn)) Select objRow(intColumn)).ToList()
            Dim strType As String = strDeclared(intColumn)
            Dim kndColumn As ColumnKind
            If strType.Contains("date") OrElse strType.Contains("time") Then
                kndColumn = ColumnKind.DateTime
                For intRow As Integer = 0 To objSet.Rows.Count - 1
                    objSet.Rows(intRow)(intColumn) = ToDate(objSet.Rows(intRow)(intColumn))
                Next
            ElseIf strType = "bit" Then
                kndColumn = ColumnKind.Bit
            ElseIf {"money", "dec", "numeric", "float", "real", "double"}.Any(Function(s) strType.Contains(s)) Then
                ' Money and decimal columns are sent back as floating-point values, unlike SQL
                ' Server, which returns them as decimal or money.
                kndColumn = ColumnKind.Float
            ElseIf strType.Contains("char") OrElse strType.Contains("text") Then
                kndColumn = ColumnKind.NVarChar
            ElseIf strType.Contains("int") OrElse (lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is Long)) Then
                kndColumn = If(strType = "bigint" OrElse lstValues.Any(Function(v) CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue), ColumnKind.Int8, ColumnKind.Int4)
            ElseIf lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                kndColumn = ColumnKind.Float
            ElseIf lstValues.Count > 0 AndAlso lstValues.All(Function(v) TypeOf v Is Byte()) OrElse strType.Contains("binary") OrElse strType = "image" Then
                kndColumn = ColumnKind.Binary
            Else
                kndColumn = ColumnKind.NVarChar
            End If
            objSet.Kinds.Add(kndColumn)
        Next
        Return objSet
    End Function

    ''' <summary>A stored date: text in any form SQL Server takes, such as "1/1/1900" or "2012-03-05 08:47:00".</summary>
    Private Shared Function ToDate(ByVal objValue As Object) As Object
        Dim datValue As Date
        If TypeOf objValue Is String AndAlso (Date.TryParse(CStr(objValue), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, datValue) _
            OrElse Date.TryParse(CStr(objValue), New CultureInfo("en-US"), DateTimeStyles.AllowWhiteSpaces, datValue)) Then Return datValue
        ' Stored text that parses as no date is read back as NULL, unlike SQL Server, which
        ' refuses such a value when it is stored.
        Return DBNull.Value
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mConnection.Dispose()
    End Sub

End Class
