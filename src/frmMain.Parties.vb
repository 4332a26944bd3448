' Reads party rows from the source ODBC table and converts them into Party records, one pass for
' grantors and then one for grantees, storing each batch through DataController.Parties. For each
' row it resolves the destination document ID, builds a "Last, other names" party name, numbers
' the parties within each document and runs the values through PartyTextCleaner before building
' the Party. The department chosen in cboDepartments scopes the document lookup, and txtStartDoc
' optionally limits which document numbers are read. Rows whose document cannot be found are
' logged and left out of the stored lists.
Imports DocuPro.LegalUtil.Extensions
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.Data.SqlClient
Imports System.Data.Odbc

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Class level variables"

    'Class level variables

#End Region

#Region "Convert parties"

    ''' <summary>
    ''' Both passes share cmd, whereClause and its parameter, and previousDocNumber. The grantor
    ''' list is stored before the grantee query runs. The sort-order counters run separately for the
    ''' two passes, so each document's grantors and grantees are each numbered from 1.
    ''' </summary>
    Public Sub ConvertParties(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmd As New OdbcCommand
        Dim cmdInsert As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dt As New DataTable
        Dim partyList As New List(Of Party)
        Dim granteeList As New List(Of Party)
        Dim departmentID As Integer
        Dim departmentName, docNumber, startDoc As String
        Dim SQL, previousDocNumber As String
        Dim previousSortOrder As Integer
        Dim previousGranteeSortOrder As Integer
        ' Stays empty unless a start document is given, so the query then reads every matching
        ' row.
        Dim whereClause As String = String.Empty

        startDoc = txtStartDoc.Text
        cmd.Connection = conSrc
        cmdInsert.Connection = conDest

        ' Cleared at the start and set to True only when no department is selected, which is the
        ' one early exit.
        mWarning = False

        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
            Exit Sub
        Else
            departmentName = cboDepartments.Text
            ' The department ID is passed to every GetDocID call, so the same document number only
            ' matches documents in this department.
            departmentID = modConversion.GetDepartmentID(conDest, departmentName)
        End If

        If Not String.IsNullOrEmpty(startDoc) Then
            ' ODBC binds "?" placeholders by position, not by name. The parameter added here stays
            ' in cmd.Parameters and is bound again by the grantee query, which reuses the same
            ' clause. The comparison is strictly greater, so the start document's own rows are
            ' skipped.
            whereClause = "AND DocNo > ? "
            cmd.Parameters.AddWithValue("DocNo", startDoc)
        End If


        ' Source party types 1, 3 and 5 are all treated as grantors. Ordering by DocNo and then
        ' Seq keeps each document's rows together and in sequence, which the sort-order reset
        ' below depends on.
        SQL = "SELECT * FROM [dmspown01.csv] " & _
              "WHERE PartyType IN('1', '3', '5') " & whereClause & _
              "ORDER BY DocNo, Seq"


        cmd.CommandText = SQL

        Dim dr As OdbcDataReader = cmd.ExecuteReader
        Do While dr.Read

            'Get the document number.
            Dim dirtyFields As New List(Of DirtyFieldData)
            Dim fieldName = "DocNo"
            Dim partyName As String
            Dim otherNames As String
            ' A null DocNo leaves the document number empty rather than failing, and the lookup
            ' below then works with that empty value.
            docNumber = String.Empty

            If Not String.IsNullOrEmpty(fieldName) Then
                If Not IsDBNull(dr(fieldName)) Then
                    docNumber = Trim(CStr(dr(fieldName)))
                End If
            End If
            Dim dirtyField As New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.String
            dirtyField.FieldName = "DocNumber"
            dirtyField.SingleValue = docNumber
            dirtyFields.Add(dirtyField)
            ' A result of zero or less is treated as "not found" further down, and the row is then
            ' logged instead of stored.
            Dim docID As Integer = modConversion.GetDocID(conDest, docNumber, departmentID)

            'Get the LastName. This is the only field that is required for grantor/grantee names
            partyName = String.Empty
            otherNames = String.Empty

            'Start with the LastName
            fieldName = "LastName"
            Dim lastName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                lastName = Trim(CStr(dr(fieldName)))
            End If
            ' A null LastName leaves the name empty here. The other name parts are only joined
            ' after it, behind a comma.
            partyName = partyName & lastName


            'Next, the prefix.
            fieldName = "Prefix"
            Dim prefix As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                prefix = Trim(CStr(dr(fieldName)))
            End If
            ' The prefix is added only when it is present. Each later part gets a separating space
            ' only when something is already in otherNames, so the first part that is present
            ' never starts with a space.
            If Not String.IsNullOrEmpty(prefix) Then
                otherNames = otherNames & prefix
            End If

            'Next, the first name.
            fieldName = "FirstName"
            Dim firstName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                firstName = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & firstName
            Else
                otherNames = otherNames & firstName
            End If

            'Next, the middle name.
            fieldName = "MiddleName"
            Dim middleName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                middleName = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & middleName
            Else
                otherNames = otherNames & middleName
            End If

            'Next, the Suffix.
            fieldName = "Suffix"
            Dim suffix As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                suffix = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & suffix
            Else
                otherNames = otherNames & suffix
            End If

            'Next, the Title.
            fieldName = "Title"
            Dim title As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                title = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & title
            Else
                otherNames = otherNames & title
            End If

            'Place the lastName front and center
            If Not String.IsNullOrEmpty(otherNames) Then partyName = partyName & ", " & otherNames

            ' Worked example: LastName "Smith", no Prefix, FirstName "John", MiddleName "A",
            ' Suffix "Jr" and Title "Trustee" give otherNames "John A Jr Trustee" and partyName
            ' "Smith, John A Jr Trustee".
            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.String
            dirtyField.FieldName = "PartyName"
            dirtyField.SingleValue = partyName
            dirtyFields.Add(dirtyField)

            ' Because rows come ordered by DocNo, a change in document number marks the first
            ' party of the next document. For example, documents A, A, B get sort orders 1, 2 and
            ' 1.
            If docNumber <> previousDocNumber Then
                'Reset the sort order
                previousSortOrder = 0
            End If
            ' The counter goes up before the docID check, so a row that is logged and skipped
            ' still uses up a number in its document's sequence.
            previousSortOrder += 1

            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.Numeric
            dirtyField.FieldName = "SortOrder"
            dirtyField.SingleValue = CStr(previousSortOrder)
            dirtyFields.Add(dirtyField)

            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.Numeric
            dirtyField.FieldName = "PartyType"
            ' Every row in this pass is stored as party type 1, whichever of the three source
            ' types it had.
            dirtyField.SingleValue = "1"
            dirtyFields.Add(dirtyField)

            ' The cleaner returns the values that are actually stored. The raw partyName is still
            ' used in the status text and its docNumber in the log, while the log entry for a
            ' missing document uses the cleaned name.
            Dim partyData = PartyTextCleaner.Clean(dirtyFields)

            Dim party As New Party()

            With party

                .DocumentID = docID
                .PartyName = partyData.PartyName
                .PartyType = partyData.PartyType
                .SortOrder = partyData.SortOrder

            End With

            UpdateStatus("Converting Grantor " & partyName & " for doc " & docNumber, False)

            If docID > 0 Then
                ' Parties are collected and written in one StoreParties call after the loop, not
                ' one at a time.
                partyList.Add(party)
            Else
                WriteLogEntry("No document found for grantor " & party.PartyName)
            End If

            ' The document number is saved after every row, stored or not, so the next row's reset
            ' check compares against this one.
            previousDocNumber = docNumber

        Loop

        ' Grantors are stored before the grantee query runs, so they are written even if the
        ' second pass fails.
        DataController.Parties.StoreParties(partyList)

        ' Write the grantees
        previousDocNumber = String.Empty
        ' The reader is closed before cmd runs its second ExecuteReader. previousDocNumber is set
        ' back to empty just before this, so the first grantee row always starts a new document.
        dr.Close()

        ' Same query shape as the grantor pass, for source party types 2, 4 and 6. It reuses
        ' whereClause and the start-document parameter that is still on cmd.
        SQL = "SELECT * FROM [dmspown01.csv] " & _
                "WHERE PartyType IN('2', '4', '6') " & whereClause & "" & _
                "ORDER BY DocNo, Seq"

        cmd.CommandText = SQL

        dr = cmd.ExecuteReader
        Do While dr.Read

            'Get the document number.
            Dim dirtyFields As New List(Of DirtyFieldData)
            Dim fieldName = "DocNo"
            Dim partyName As String
            Dim otherNames As String
            docNumber = String.Empty

            If Not String.IsNullOrEmpty(fieldName) Then
                If Not IsDBNull(dr(fieldName)) Then
                    docNumber = Trim(CStr(dr(fieldName)))
                End If
            End If
            Dim dirtyField As New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.String
            dirtyField.FieldName = "DocNumber"
            dirtyField.SingleValue = docNumber
            dirtyFields.Add(dirtyField)
            Dim docID As Integer = modConversion.GetDocID(conDest, docNumber, departmentID)

            'Get the LastName. This is the only field that is required for grantor/grantee names
            partyName = String.Empty
            otherNames = String.Empty

            'Start with the LastName
            fieldName = "LastName"
            Dim lastName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                lastName = Trim(CStr(dr(fieldName)))
            End If
            partyName = partyName & lastName


            'Next, the prefix.
            fieldName = "Prefix"
            Dim prefix As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                prefix = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(prefix) Then
                otherNames = otherNames & prefix
            End If

            'Next, the first name.
            fieldName = "FirstName"
            Dim firstName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                firstName = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & firstName
            Else
                otherNames = otherNames & firstName
            End If

            'Next, the middle name.
            fieldName = "MiddleName"
            Dim middleName As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                middleName = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & middleName
            Else
                otherNames = otherNames & middleName
            End If

            'Next, the Suffix.
            fieldName = "Suffix"
            Dim suffix As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                suffix = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & suffix
            Else
                otherNames = otherNames & suffix
            End If

            'Next, the Title.
            fieldName = "Title"
            Dim title As String = String.Empty

            If Not IsDBNull(dr(fieldName)) Then
                title = Trim(CStr(dr(fieldName)))
            End If
            If Not String.IsNullOrEmpty(otherNames) Then
                otherNames = otherNames & " " & title
            Else
                otherNames = otherNames & title
            End If

            'Place the lastName front and center
            If Not String.IsNullOrEmpty(otherNames) Then partyName = partyName & ", " & otherNames

            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.String
            dirtyField.FieldName = "PartyName"
            dirtyField.SingleValue = partyName
            dirtyFields.Add(dirtyField)

            ' Uses its own counter, separate from the grantor counter, so grantee numbering starts
            ' again at 1 for each document.
            If docNumber <> previousDocNumber Then
                'Reset the sort order
                previousGranteeSortOrder = 0
            End If
            previousGranteeSortOrder += 1

            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.Numeric
            dirtyField.FieldName = "SortOrder"
            dirtyField.SingleValue = CStr(previousGranteeSortOrder)
            dirtyFields.Add(dirtyField)

            dirtyField = New DirtyFieldData
            dirtyField.DataType = ConvertedDataType.Numeric
            dirtyField.FieldName = "PartyType"
            ' Every row in this pass is stored as party type 2, whichever of the three source
            ' types it had.
            dirtyField.SingleValue = "2"
            dirtyFields.Add(dirtyField)

            Dim partyData = PartyTextCleaner.Clean(dirtyFields)

            Dim party As New Party()

            With party

                .DocumentID = docID
                .PartyName = partyData.PartyName
                .PartyType = partyData.PartyType
                .SortOrder = partyData.SortOrder

            End With

            UpdateStatus("Converting Grantee " & partyName & " for doc " & docNumber, False)

            If docID > 0 Then
                granteeList.Add(party)
            Else
                WriteLogEntry("No document found for grantee " & party.PartyName)
            End If

            previousDocNumber = docNumber
        Loop

        ' Grantees are stored in one batch, after all grantor rows were already written.
        DataController.Parties.StoreParties(granteeList)

        ' cmdInsert is never used to run anything in this method, but it is still disposed along
        ' with the reader and the query command.
        dr.Close()
        cmd.Dispose()
        cmdInsert.Dispose()

    End Sub

#End Region

End Class
