''' <summary>
''' A fresh destination database on the SQL Server stand-in, made from the schema script, with the
''' seed rows the conversions need: departments Land and Records, the docupro user and resource_path.
''' MELBELIX_SQL_PORT names the stand-in's port on this machine (14330 unless set).
''' </summary>
Public Class Destination

    Public Shared ReadOnly Port As String = If(Environment.GetEnvironmentVariable("MELBELIX_SQL_PORT"), "14330")

    Public ReadOnly Name As String = "test" & Guid.NewGuid().ToString("N")
    Public ReadOnly ResourcePath As String = IO.Path.Combine(IO.Path.GetTempPath(), Name)
    Public ReadOnly ConnectionString As String = "Data Source=localhost," & Port & ";Initial Catalog=" & Name & ";User ID=sa;Password=x"

    Public Sub New()
        Dim strScript As String = IO.File.ReadAllText(IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "DocumentPro.sql"))
        For Each strBatch As String In Text.RegularExpressions.Regex.Split(strScript, "^GO\s*$", Text.RegularExpressions.RegexOptions.Multiline)
            If strBatch.Trim() <> String.Empty Then Execute(strBatch)
        Next
        Execute("INSERT INTO Departments ([Name]) VALUES ('Land'); INSERT INTO Departments ([Name]) VALUES ('Records'); " & _
                "INSERT INTO Users (UserName) VALUES ('docupro'); INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', @Path)", _
                "@Path", ResourcePath)
    End Sub

    ''' <summary>An ODBC connection, opened as the program opens it, on a stand-in database or a folder of text files.</summary>
    Public Shared Function OpenSource(ByVal strDatabase As String) As OdbcConnection
        Dim conSource As New OdbcConnection("Driver=FreeTDS;Server=localhost;Port=" & Port & ";Database=" & strDatabase & _
                                            ";TDS_Version=7.4;MARS_Connection=Yes;UID=sa;PWD=x")
        conSource.Open()
        Return conSource
    End Function

    ''' <summary>A document already converted: department Land, its record date and its instrument's book and page.</summary>
    Public Sub AddDocument(ByVal strDocNumber As String, ByVal datRecorded As Date, ByVal strBook As String, ByVal strPage As String)
        Execute("INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES (@Number, 1, @Recorded); " & _
                "INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (IDENT_CURRENT('Documents'), 1, @Book, @Page)", _
                "@Number", strDocNumber, "@Recorded", datRecorded, "@Book", strBook, "@Page", strPage)
    End Sub

    Public Function Open() As SqlConnection
        Dim conDest As New SqlConnection(ConnectionString)
        conDest.Open()
        Return conDest
    End Function

    Public Sub Execute(ByVal strSql As String, ByVal ParamArray objParams() As Object)
        Using conDest As SqlConnection = Open(), cmdExecute As New SqlCommand(strSql, conDest)
            For intParam As Integer = 0 To objParams.Length - 1 Step 2
                cmdExecute.Parameters.AddWithValue(CStr(objParams(intParam)), objParams(intParam + 1))
            Next
            cmdExecute.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows a query gives, each row's values joined by "|".</summary>
    Public Function Rows(ByVal strSql As String) As List(Of String)
        Dim lstRows As New List(Of String)
        Using conDest As SqlConnection = Open(), cmdQuery As New SqlCommand(strSql, conDest), drRows As SqlDataReader = cmdQuery.ExecuteReader()
            Do While drRows.Read()
                lstRows.Add(String.Join("|", Enumerable.Range(0, drRows.FieldCount).Select(Function(i) Convert.ToString(drRows(i), Globalization.CultureInfo.InvariantCulture))))
            Loop
        End Using
        Return lstRows
    End Function

End Class
