''' <summary>
''' Lookups on the destination database that the conversions share. Each takes the open destination
''' connection and gives 0 (or Nothing) when nothing matches.
''' </summary>
Public Module modConversion

#Region "Helpers"

    ''' <summary>Doubles single quotes so a value can stand inside a quoted SQL literal.</summary>
    Public Function SqlSafe(ByVal strValue As String) As String
        ' Concatenating with an empty string first turns Nothing into "", so the result is never
        ' Nothing. For example, O'Brien becomes O''Brien.
        Return Replace(strValue & String.Empty, "'", "''")
    End Function

    Public Function GetMachineName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>Runs a query with its parameters given as name, value pairs and returns the first value.</summary>
    Private Function GetScalar(ByVal conDest As SqlConnection, ByVal strSQL As String, ByVal ParamArray objParams() As Object) As Object
        Using cmdLookup As New SqlCommand(strSQL, conDest)
            ' Parameters arrive as name, value pairs, so callers must pass an even number of
            ' items. Index 0 is a name, 1 is its value, 2 is the next name, and so on.
            For intParam As Integer = 0 To objParams.Length - 1 Step 2
                cmdLookup.Parameters.AddWithValue(objParams(intParam), objParams(intParam + 1))
            Next
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the first column is
            ' null. The next line maps DBNull to Nothing, so callers see a single "no value" form.
            Dim objValue As Object = cmdLookup.ExecuteScalar()
            If IsDBNull(objValue) Then Return Nothing
            Return objValue
        End Using
    End Function

    Private Function GetID(ByVal conDest As SqlConnection, ByVal strSQL As String, ByVal ParamArray objParams() As Object) As Integer
        ' A missing value becomes "" after concatenation, and Val("") is 0, which gives every
        ' lookup its 0-on-no-match result. A scalar of 42 comes back as 42.
        Return CInt(Val(GetScalar(conDest, strSQL, objParams) & String.Empty))
    End Function

#End Region

#Region "Lookups"

    Public Function GetDepartmentID(ByVal conDest As SqlConnection, ByVal strDepartment As String) As Integer
        ' If several departments share a name, ExecuteScalar takes the first row returned.
        Return GetID(conDest, "SELECT DepartmentID FROM Departments WHERE [Name] = @Name", "@Name", strDepartment)
    End Function

    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal strDocNumber As String) As Integer
        Return GetID(conDest, "SELECT DocID FROM Documents WHERE DocNumber = @DocNumber", "@DocNumber", strDocNumber)
    End Function

    ''' <summary>
    ''' ConvertParties uses this overload. The same document number in another department does not
    ''' match and gives 0.
    ''' </summary>
    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal strDocNumber As String, ByVal intDeptID As Integer) As Integer
        Return GetID(conDest, "SELECT DocID FROM Documents WHERE DocNumber = @DocNumber AND DepartmentID = @DepartmentID", _
                     "@DocNumber", strDocNumber, "@DepartmentID", intDeptID)
    End Function

    ''' <summary>The document whose instrument was recorded at this book and page.</summary>
    Public Function GetDocID(ByVal conDest As SqlConnection, ByVal strBook As String, ByVal strPage As String) As Integer
        ' A call whose third argument is a String resolves to this book-and-page overload. An
        ' Integer third argument resolves to the department overload above.
        Return GetID(conDest, "SELECT DocID FROM DocInstruments WHERE [Book] = @Book AND [Page] = @Page", "@Book", strBook, "@Page", strPage)
    End Function

    Public Function GetUserID(ByVal conDest As SqlConnection, ByVal strUserName As String) As Integer
        Return GetID(conDest, "SELECT UserID FROM Users WHERE UserName = @UserName", "@UserName", strUserName)
    End Function

    Public Function GetReceiptCount(ByVal conDest As SqlConnection) As Integer
        ' No parameters are passed, so the loop in GetScalar does not run. COUNT(*) always returns
        ' a row.
        Return GetID(conDest, "SELECT COUNT(*) FROM Receipts")
    End Function

    Public Function GetInstID(ByVal conDest As SqlConnection, ByVal strName As String) As Integer
        Return GetID(conDest, "SELECT InstrumentID FROM Instruments WHERE [Name] = @Name", "@Name", strName)
    End Function

    Public Function GetInstIDByCode(ByVal conDest As SqlConnection, ByVal strCode As String) As Integer
        Return GetID(conDest, "SELECT InstrumentID FROM Instruments WHERE [Code] = @Code", "@Code", strCode)
    End Function

    ''' <summary>The highest LegalSort stored for the document; the caller adds 1.</summary>
    Public Function GetNextLegalSort(ByVal conDest As SqlConnection, ByVal intDocID As Integer) As Integer
        ' MAX over no rows is NULL, which GetID turns into 0. For a document with no legals, the
        ' caller's +1 therefore gives 1.
        Return GetID(conDest, "SELECT MAX(LegalSort) FROM Legals WHERE DocID = @DocID", "@DocID", intDocID)
    End Function

    Public Function GetSubIDByCode(ByVal conDest As SqlConnection, ByVal strSubdivision As String) As Integer
        Return GetID(conDest, "SELECT SubdivisionID FROM Subdivisions WHERE [Code] = @Code", "@Code", strSubdivision)
    End Function

    Public Function GetStateID(ByVal conDest As SqlConnection, ByVal strState As String) As Integer
        ' The single value is compared with both Code and Name, so a state can be given as either
        ' one.
        Return GetID(conDest, "SELECT StateID FROM States WHERE [Code] = @State OR [Name] = @State", "@State", strState)
    End Function

    Public Function GetEndReasonID(ByVal conDest As SqlConnection, ByVal strReason As String) As Integer
        Return GetID(conDest, "SELECT EndReasonID FROM MarriageEndReasons WHERE [Reason] = @Reason", "@Reason", strReason)
    End Function

    Public Function GetRaceID(ByVal conDest As SqlConnection, ByVal strRace As String) As Integer
        Return GetID(conDest, "SELECT RaceID FROM MarriageRaces WHERE [Race] = @Race", "@Race", strRace)
    End Function

    ''' <summary>The document's grantee whose sort order is gRec.</summary>
    Public Function GetPartyID(ByVal conDest As SqlConnection, ByVal intDocID As Integer, ByVal intGRec As Integer) As Integer
        ' Party type 2 is the grantee type that ConvertParties stores. Its sort orders start at 1
        ' within each document.
        Return GetID(conDest, "SELECT PartyID FROM Parties WHERE DocID = @DocID AND PartyType = 2 AND SortOrder = @SortOrder", _
                     "@DocID", intDocID, "@SortOrder", intGRec)
    End Function

    Public Function GetRecordDate(ByVal conDest As SqlConnection, ByVal intDocID As Integer) As DateTime
        Dim objValue As Object = GetScalar(conDest, "SELECT RecordDateTime FROM Documents WHERE DocID = @DocID", "@DocID", intDocID)
        ' Returning Nothing from a DateTime function yields DateTime.MinValue. A missing document
        ' or a null record date therefore comes back as MinValue rather than as null.
        If objValue Is Nothing Then Return Nothing
        Return CDate(objValue)
    End Function

    Public Function ImageRecordExists(ByVal conDest As SqlConnection, ByVal intDocID As Integer, ByVal intPage As Integer) As Boolean
        ' The count is compared with zero, so duplicate image rows for a page still give True.
        Return GetID(conDest, "SELECT COUNT(*) FROM Images WHERE DocID = @DocID AND PageNumber = @PageNumber", _
                     "@DocID", intDocID, "@PageNumber", intPage) > 0
    End Function

#End Region

End Module
