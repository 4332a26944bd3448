Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Class Level Variables"

    ' The conversion log, open while a conversion runs.
    Friend mLogWriter As IO.StreamWriter

#End Region

#Region "Status and Log"

    ''' <summary>Shows progress in the status line. Every conversion passes False for bolLog.</summary>
    Friend Sub UpdateStatus(ByVal strStatus As String, ByVal bolLog As Boolean)
        lblStatus.Text = strStatus
        lblStatus.Refresh()
    End Sub

    Friend Sub WriteLogEntry(ByVal strEntry As String)
        mLogWriter.WriteLine(Now.ToString() & " " & strEntry)
    End Sub

    ''' <summary>Opens MelbeLix.log beside the program, adding to what earlier runs wrote.</summary>
    Private Sub OpenLog()
        mLogWriter = New IO.StreamWriter(IO.Path.Combine(Application.StartupPath, "MelbeLix.log"), True)
    End Sub

#End Region

#Region "Connections"

    ''' <summary>The destination connection string built from the server, database, user and password boxes.</summary>
    Private Function GetDestConnectionString() As String
        Dim bldDest As New SqlConnectionStringBuilder
        bldDest.DataSource = txtDestServer.Text
        bldDest.InitialCatalog = txtDestDatabase.Text
        bldDest.UserID = txtDestUser.Text
        bldDest.Password = txtDestPassword.Text
        Return bldDest.ConnectionString
    End Function

    ''' <summary>Fills the department list from the destination database named by the boxes.</summary>
    Friend Sub LoadDepartments()
        Using conDest As New SqlConnection(GetDestConnectionString())
            conDest.Open()
            Using cmdDepartments As New SqlCommand("SELECT [Name] FROM Departments ORDER BY [Name]", conDest)
                Using drDepartments As SqlDataReader = cmdDepartments.ExecuteReader()
                    cboDepartments.Items.Clear()
                    Do While drDepartments.Read()
                        cboDepartments.Items.Add(drDepartments("Name") & String.Empty)
                    Loop
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Opens the destination and the source that the chosen conversion reads, runs it, then
    ''' closes both connections and the log.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click
        Dim strConversion As String = lstConversions.Text
        Dim strDestConnection As String = GetDestConnectionString()
        Dim conDest As New SqlConnection(strDestConnection)
        Dim conSrc As DbConnection

        If String.IsNullOrEmpty(strConversion) Then
            MessageBox.Show("Please select a conversion from the list.", "No Conversion Selected")
            Exit Sub
        End If

        Try
            ' Marriage licenses and Ralvonix images come from OleDb sources; every other
            ' conversion reads through ODBC.
            If strConversion = "Marriage Licenses" Or strConversion = "Images (Ralvonix)" Then
                conSrc = New OleDbConnection(txtSource.Text)
            Else
                conSrc = New OdbcConnection(txtSource.Text)
            End If
            conDest.Open()
            conSrc.Open()
        Catch ex As Exception
            MessageBox.Show("A connection could not be opened: " & ex.Message, "Connection Failed")
            conDest.Close()
            Exit Sub
        End Try

        ConversionStorage.DataController.ConnectionString = strDestConnection
        OpenLog()
        mStartTime = Now
        mWarning = False
        UpdateStatus("Converting " & strConversion, False)

        Try
            Select Case strConversion
                Case "Documents" : ConvertDocs(conSrc, conDest)
                Case "Oracle Documents" : ConvertOracleDocs(conSrc, conDest)
                Case "Legals" : ConvertLegals(conSrc, conDest)
                Case "Parties" : ConvertParties(conSrc, conDest)
                Case "Marriage Licenses" : ConvertMarriageLicenses(conSrc, conDest)
                Case "Customers" : ConvertCustomers(conSrc, conDest)
                Case "Party Addresses" : ConvertPartyAddresses(conSrc, conDest)
                Case "Related Documents" : ConvertRelatedDocs(conSrc, conDest)
                Case "Assessor Numbers" : ConvertAssessorNumbers(conSrc, conDest)
                Case "Images (Cyririo WY)" : ConvertImagesCyririoWY(conSrc, conDest)
                Case "Images (Ralvonix)" : ConvertImagesRalvonix(conSrc, conDest)
                Case "Images (Syvarel)" : ConvertImagesSyvarel(conSrc, conDest)
                Case "Images" : ConvertImages(conSrc, conDest)
            End Select
        Finally
            conSrc.Close()
            conDest.Close()
            mLogWriter.Close()
        End Try

        If Not mWarning Then
            UpdateStatus(strConversion & " finished in " & Now.Subtract(mStartTime).ToString("hh\:mm\:ss"), False)
        End If
    End Sub

#End Region

End Class
