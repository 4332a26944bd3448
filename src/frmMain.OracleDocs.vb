' Reads iDoc-format document records from an ODBC source and, for each one, resolves its creator
' and last modifier against the destination database, rebuilds its creation and modification
' timestamps, and fetches its content bytes from DOCUMENTDATA or, failing that, DOCUMENTDATA2. The
' destination connection supplies the image resource path, and a separate staging connection is
' opened from DataController and closed at the end. The caller owns conSrc and conDest and they
' are left open. The main reader stays open on conSrc while the content queries run on the same
' connection, so the ODBC driver must allow more than one active statement.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.IO
Imports ConversionStorage
Imports DocuPro.LegalUtil

Partial Public Class frmMain
    Inherits Form

#Region " Documents and Document Data "

    Public Sub ConvertOracleDocs(ByVal conSrc As DbConnection, ByVal conDest As SqlConnection)

        '   Declaring all my variables
        Dim conStagingData As New SqlConnection
        Dim cmdSrcDocuments As New OdbcCommand
        Dim cmdDestDocument As New SqlCommand
        Dim cmdSrcStorage As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim drSrc As OdbcDataReader
        Dim strFileName As String = String.Empty
        Dim strDocTitle, strDocExt, strAuthorID, strLastUser, strDocSubject, strDocAbstract As String
        Dim strExtensionID As String
        Dim decDocTypeID, decEditorDocMapID As Decimal
        Dim dtmCreateTime, dtmModifyTime, dtmDocGUI As DateTime
        Dim strAuthorIDX, strLastUserIDX, strDocID As String
        Dim intDocID, intLength, intPreSpacing, intPostSpacing, intFileSize, intIsTemplate, intAllowTagDelete As Integer
        Dim intAllowTagInsert, intDisplayStyle, intDocLength, intAuthorID, intLastUserID, intDocStorageTypeID As Integer
        Dim intDocStorageID, intDocIDX, intReviewStatusID, intLockedByID, intTranslationFlag, intActiveFlag, intCurrentSize As Integer
        Dim strDocPath, strDescription, strLockedBy, strDocumentStatusName, strDocTemplate As String
        Dim strDocStoragePath, strLongDocID, strSourceFile, strSourceFileTemp, strDestZipFile, strTempDir, strDestDocTable, strDestStorageTable As String
        Dim dtmLockTime, dtmFileDeleteTime, dtmLastProfileUpdate, dtmLastTextUpdate, dtmLastAccessDate As DateTime
        Dim bytTemp() As Byte

        Dim strTypeID As String
        ' The staging connection is opened here and closed at the end of this method, unlike the
        ' two connections passed in.
        Dim strStagingConnection As String = DataController.ConnectionString

        ' Set connection strings  
        cmdSrcDocuments.Connection = conSrc
        conStagingData.ConnectionString = strStagingConnection
        conStagingData.Open()
        cmdDestDocument.Connection = conStagingData
        ' OdbcCommand.Connection takes an OdbcConnection, so conSrc must really be an ODBC
        ' connection even though it is typed as DbConnection.
        cmdSrcStorage.Connection = conSrc
        cmdDest.Connection = conDest

        Dim strSQL As String
        Dim strTable As String
        Dim strDestPath As String
        Dim intCounter As Integer = 1
        Dim lngOldMatterID As Integer = 0
        Dim strLastDocID As String = String.Empty
        Dim strFilter As String = String.Empty
        Dim strDocCount As String = String.Empty
        Dim strLimit As String = String.Empty

        '   Get the document locations from the appropriate tables
        Dim strCases As String = String.Empty
        Dim strSrcPath As String = String.Empty
        Dim strMatter As String = String.Empty
        Dim intCase As Integer = 0


        ' Find image path
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' Concatenating with & turns a Nothing result into an empty string, so a missing
        ' resource_path row gives just "\Images\".
        strDestPath = cmdDest.ExecuteScalar & "\Images\"
        Dim strAuthor As String
        Dim intAuthor As Integer
        Dim strLastModifyUser As String
        Dim intLastModifyUser As Integer
        Dim dtmCreated As DateTime
        Dim dtmModified As DateTime
        Dim strLastSavedContent As String
        Dim dtmLastSaved As DateTime
        Dim strDateLastSaved As String

        ' When a last document ID is set, the query resumes from that ID inclusive, which works
        ' because the results are ordered by DOCUMENTID.
        If strLastDocID <> "" Then
            strFilter = "AND DOCUMENTID >= '" & strLastDocID & "' "
        Else
            strFilter = String.Empty
        End If
        ' Only these three spellings mean no limit; "All" would instead end up as " Top All" and
        ' break the query.
        If strDocCount = "ALL" Or strDocCount = "all" Or strDocCount = "*" Then
            strDocCount = String.Empty
        End If
        If strDocCount <> "" Then
            strLimit = " Top " & strDocCount
        End If
        Dim strSourceTable As String
        Dim strDestTable As String
        Dim strBinaryGUIDs As Byte
        Dim temp2() As String

        ' With strDocCount "500" and no filter, this builds "SELECT Top 500 * FROM DOCUMENT WHERE
        ' ... ORDER BY DOCUMENTID". It excludes titles starting with TN and formats ending in MA.
        strSQL = "SELECT" + strLimit + " * FROM DOCUMENT WHERE DOCUMENTFORMAT LIKE 'application/idoc%' AND DOCUMENTTITLE NOT LIKE 'TN%' AND DOCUMENTFORMAT NOT LIKE '%MA' " & strFilter & "ORDER BY DOCUMENTID"
        cmdSrcDocuments.CommandText = strSQL
        drSrc = cmdSrcDocuments.ExecuteReader
        Do While drSrc.Read
            ' Appending String.Empty turns a DBNull column into "" rather than raising an error.
            strDocID = drSrc("DOCUMENTID") & String.Empty
            strLastUser = drSrc("MODIFIEDBY") & String.Empty
            intLastUserID = GetUserID(conDest, strLastUser)
            strAuthor = drSrc("CREATEDBY") & String.Empty
            intAuthor = GetUserID(conDest, strAuthor)
            ' The date part and the time part are joined into a string and converted back to a
            ' DateTime using the current culture's format.
            dtmCreated = DateValue(drSrc("CREATEDATE")) & " " & TimeValue(drSrc("CREATEDATE"))
            dtmModified = DateValue(drSrc("MODIFICATIONDATE")) & " " & TimeValue(drSrc("MODIFICATIONDATE"))
            strSourceTable = String.Empty
            strSQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "'"
            cmdSrcStorage.CommandText = strSQL
            bytTemp = TryCast(cmdSrcStorage.ExecuteScalar, Byte())
            ' No row in DOCUMENTDATA, or a null content column, gives Nothing, and the content is
            ' then assumed to be in DOCUMENTDATA2.
            If bytTemp Is Nothing Then
                strSourceTable = "DOCUMENTDATA2"
            Else
                strSourceTable = "DOCUMENTDATA"
            End If
            ' This query repeats against whichever table was chosen, so when neither table has
            ' content bytTemp ends up as Nothing.
            strSQL = "SELECT DOCUMENTDATA FROM " & strSourceTable & " WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "'"
            cmdSrcStorage.CommandText = strSQL
            bytTemp = TryCast(cmdSrcStorage.ExecuteScalar, Byte())
            ' These values take the current time for every document rather than any value from the
            ' source.
            dtmLastSaved = Now()
            strDateLastSaved = dtmLastSaved.ToShortDateString
            strLastSavedContent = Now().ToShortDateString
            strLastModifyUser = String.Empty
        Loop
        '   Close readers and connections
        drSrc.Close()
        cmdSrcStorage.Dispose()
        cmdSrcDocuments.Dispose()
        cmdDestDocument.Dispose()
        cmdDest.Dispose()
        conStagingData.Close()
    End Sub
#End Region
End Class
