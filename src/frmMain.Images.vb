' Copies or moves scanned page images from a source folder into the destination store's Images
' folder, and records each page through ConversionStorage.DataController.Images.StoreImage. Three
' conversion routines read page data from different sources: an OLE DB join over FD_Documents and
' FD_Images, or ODBC queries over rvabrep.csv and rvvrnpf.csv. All three share one flow. Each
' reads the resource_path option, requires a department from cboDepartments, resolves each
' document's ID and record date, and then places pages as
' <department>\<year>\<month>\<day>\<DocNo>-<page>.tif. The radCopy and radCopySkip radio buttons
' choose the file mode, and failures inside Try blocks are written with WriteLogEntry while the
' loop continues. The caller supplies open connections, which the routines use but do not close.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Class Level Variables"

    Private mRecordDate As DateTime

    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    ''' <summary>
    ''' In ConvertImages, chkSearch decides whether the source folder is scanned together with its
    ''' subfolders.
    ''' </summary>
    Friend WithEvents chkSearch As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' radCopySkip copies without overwriting existing destination files, and radCopy (below)
    ''' overwrites them; when neither is checked, the conversion routines move the files instead.
    ''' </summary>
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton

#End Region

#Region "Database Conversions"

    ''' <summary>
    ''' Walks every joined document/image row from the OLE DB source in FD_BEE5029A, SourceFileName,
    ''' PageNo order. For each row it finds the matching TIF under that row's revision folder and
    ''' places it as &lt;DocNumber&gt;-&lt;page&gt;.tif in the department's record-date folder. Rows
    ''' without a document number, or whose number has no destination document for the chosen
    ''' department, are logged and skipped. Only rows whose file name matches a TIF in the folder
    ''' get an image record.
    ''' </summary>
    Sub ConvertImagesRalvonix(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim dap As New OleDbDataAdapter
        Dim dt As New DataTable
        Dim i As Integer
        Dim dr As OleDb.OleDbDataReader
        Dim sSQL As String
        Dim iDeptID As Integer
        Dim iDocID As Integer
        Dim sDepartment As String
        Dim sDocNumber As String
        Dim sImageBase As String
        Dim sImageExt As String
        Dim dRecordDate As DateTime
        Dim sImageLoc As String
        Dim sRelativeImageLoc As String
        Dim sPageNo As String
        Dim sImageFolder As String
        Dim sImageFileDest As String
        Dim sSearchableText As String
        Dim sTextFile As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        ' Cleared at the start so a value from an earlier run does not carry over; in this method
        ' it is set True only when the department check below stops the run.
        mWarning = False
        ' get the path to save the documents to
        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        Dim sDestPath As String
        Dim sDocFilePath As String
        Dim sDocFolder As String
        Dim FilePath As String
        cmdDest.CommandText = sSQL
        ' The resource_path value plus \Images\ is the root of every destination path; because it
        ' ends in a backslash, the department folder is appended directly. When no option row
        ' exists, the scalar is Nothing and the root becomes just \Images\.
        sDestPath = cmdDest.ExecuteScalar & "\Images\"
        ' get the department id
        sDepartment = cboDepartments.Text & String.Empty
        ' Appending String.Empty turns a Nothing Text into an empty string, so this check catches
        ' both cases; without a department no destination folder can be built.
        If String.IsNullOrEmpty(sDepartment) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        End If
        ' The department ID scopes each later GetDocID lookup in this method to the chosen
        ' department.
        iDeptID = GetDepartmentID(conDest, sDepartment)
        sSQL = "SELECT FD_BEE5029A, DocGUID, ActRevision, StorageRevLocationSubID,StorageRev, SourceFileName, PageNo, dbo.FD_Images.CreatedOn FROM dbo.FD_Documents INNER JOIN dbo.FD_Images ON dbo.FD_Documents.GUID = dbo.FD_Images.DocGUID AND dbo.FD_Documents.ActRevision = dbo.FD_Images.RevNo " &
        "ORDER BY FD_BEE5029A, SourceFileName, PageNo"
        cmdSrc.CommandText = sSQL
        dr = cmdSrc.ExecuteReader
        Do While dr.Read
            ' The source root is re-read and re-terminated with a backslash on every row, because
            ' the revision subfolders are appended to FilePath further down and change it.
            FilePath = txtSrcImages.Text
            If Not FilePath.EndsWith("\") Then
                FilePath &= "\"
            End If
            ' clear out image variables
            sDocFilePath = String.Empty
            sDocFolder = String.Empty
            sImageBase = String.Empty
            sImageExt = String.Empty
            sPageNo = String.Empty
            ' i starts at 0 for each row, so a row with a null PageNo carries page number 0 into
            ' its image record.
            i = 0

            ' get the page number
            If Not IsDBNull(dr("PageNo")) Then
                sPageNo = dr("PageNo").ToString
                ' add in a check here to remove non-numeric data
                i = Val(sPageNo & "")
                ' Padding makes four-digit names: PageNo 7 becomes 0007 and the file DOC-0007.tif,
                ' so pages sort in order. Values of four or more characters are left unchanged.
                sPageNo = sPageNo.PadLeft(4, "0")
            End If
            ' check for doc id
            sDocNumber = String.Empty
            If Not IsDBNull(dr("FD_BEE5029A")) Then
                sDocNumber = Trim(dr("FD_BEE5029A"))
            End If
            ' get the image file name
            If Not IsDBNull(dr("SourceFileName")) Then
                sImageBase = Trim(dr("SourceFileName"))
            End If

            ' The source store nests files as <StorageRevLocationSubID padded to
            ' 8>\<DocGUID>.FDD\<StorageRev padded to 8>.REV\Files\. For example, sub ID 123 and
            ' revision 5 give 00000123\<guid>.FDD\00000005.REV\Files\.
            sDocFolder = dr("StorageRevLocationSubID").ToString
            sDocFolder = sDocFolder.PadLeft(8, "0")
            sDocFilePath = Trim(dr("DocGUID")) & ".FDD"
            sImageExt = dr("StorageRev").ToString
            sImageExt = sImageExt.PadLeft(8, "0") & ".REV"
            ' get the doc id of the image
            If Not String.IsNullOrEmpty(sDocNumber) Then
                ' GetDocID, given the department ID, finds the destination document by its number;
                ' 0 means not found and sends the row to the logging branch at the end of the
                ' loop.
                iDocID = GetDocID(conDest, sDocNumber, iDeptID)
            Else
                ' A row without a document number cannot be matched to any destination document,
                ' so besides this log entry it also falls through to the not-found branch below.
                iDocID = 0
                sImageFolder = sDepartment & "\Exceptions"
                WriteLogEntry("No Document number accompanying SourceFileName " & dr("SourceFileName") & " PageNo " & dr("PageNo"))
            End If
            ' FilePath now points at this revision's Files folder, which is searched for the row's
            ' TIF below.
            FilePath += sDocFolder & "\" & sDocFilePath & "\" & sImageExt & "\Files\"
            '
            If iDocID > 0 Then
                ' if found then create the folder (if needed) 
                ' and move the image file 
                dRecordDate = GetRecordDate(conDest, iDocID)

                ' Pages go under <department>\<year>\<abbreviated month>\<day>, taken from the
                ' document's record date. In the format string each \\ yields one literal
                ' backslash, so the date produces three folder levels. The month abbreviation
                ' follows the current culture.
                sImageFolder = sDepartment & "\" & Format(dRecordDate, "yyyy\\MMM\\dd")
                sImageFileDest = sDestPath & sImageFolder

                Dim diChildren As IO.DirectoryInfo = New IO.DirectoryInfo(FilePath)
                UpdateStatus("Converting images for doc " & sDocNumber, False)
                ' If the revision's Files folder does not exist, nothing is copied, no image
                ' record is written and no log entry is made for this row.
                If diChildren.Exists Then

                    ' Only top-level *.TIF files are scanned. The one whose name equals
                    ' SourceFileName is handled and the loop then exits, so each source row places
                    ' at most one file.
                    For Each fiNextChild As IO.FileInfo In diChildren.GetFiles("*.TIF", IO.SearchOption.TopDirectoryOnly)

                        ' check to see if the path exists, create if not
                        If Not IO.Directory.Exists(sImageFileDest) Then
                            IO.Directory.CreateDirectory(sImageFileDest)
                        End If
                        ' The new name uses the padded page text, so a row with a null PageNo
                        ' yields DOC-.tif.
                        Dim sNewName As String = sDocNumber & "-" & sPageNo & ".tif"
                        If fiNextChild.Name = sImageBase Then
                            ' check to see if the image file exists
                            If IO.File.Exists(fiNextChild.FullName) Then
                                ' radCopy overwrites an existing destination file. Only the
                                ' overwrite case is wrapped in Try, so an exception while copying
                                ' to a new name leaves this method.
                                If radCopy.Checked Then
                                    ' check to see if the file exists
                                    If IO.File.Exists(sImageFileDest & "\" & sNewName) Then
                                        Try
                                            IO.File.Copy(fiNextChild.FullName, sImageFileDest & "\" & sNewName, True)
                                        Catch ex As Exception
                                            WriteLogEntry("Could not overwrite file " & sNewName & ": " & ex.Message)
                                        End Try

                                    Else
                                        IO.File.Copy(fiNextChild.FullName, sImageFileDest & "\" & sNewName, True)
                                    End If
                                Else
                                    ' radCopySkip copies without overwrite, so an existing
                                    ' destination file throws and is logged as already existing.
                                    If radCopySkip.Checked Then
                                        Try
                                            IO.File.Copy(fiNextChild.FullName, sImageFileDest & "\" & sNewName)
                                        Catch ex As Exception
                                            WriteLogEntry(sNewName & " image file already exists")
                                        End Try
                                    Else
                                        ' With neither copy option checked the file is moved;
                                        ' File.Move throws when the destination exists, and the
                                        ' source file then stays where it is.
                                        Try
                                            IO.File.Move(fiNextChild.FullName, sImageFileDest & "\" & sNewName)
                                        Catch ex As Exception
                                            WriteLogEntry(sNewName & " image file already exists")
                                        End Try

                                    End If
                                End If
                            Else

                                WriteLogEntry(sDocNumber & "> File not found: " & fiNextChild.FullName)
                            End If
                            ' add a new image record
                            ' OCR handled in the viewer
                            Try
                                Dim oImage As ConversionStorage.Domain.Image

                                ' The image record is stored once the names match, whether or not
                                ' the copy or move succeeded; a StoreImage failure is logged and
                                ' the row loop goes on.
                                oImage = New ConversionStorage.Domain.Image() With {.DocID = iDocID, .RelativePath = sImageFolder, .FileName = sNewName, .PageNumber = i}
                                ConversionStorage.DataController.Images.StoreImage(oImage)

                            Catch ex As Exception
                                WriteLogEntry(sNewName & " exception occurred working with image: " & ex.Message)
                            End Try

                            Exit For
                        End If
                    Next
                End If
            Else
                ' Reached both by rows without a document number and by numbers with no
                ' destination document.
                WriteLogEntry(sDocNumber & " no document found for image file " & dr("SourceFileName") & " PageNo " & dr("PageNo"))
            End If
        Loop
        If chkSearch.Checked Then
            sSearchableText = 1
        Else
            sSearchableText = 0
        End If

        ' Only the reader and commands created here are released; both connections belong to the
        ' caller and stay open.
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Drives the conversion from rvabrep.csv rows (DocNo, TotalPages, ImageFile) in DocNo order. A
    ''' document missing from the destination is first created together with its instrument link and
    ''' event log row. Each numbered page file is then placed, replaced by its redacted version when
    ''' rvvrnpf.csv lists one, and recorded.
    ''' </summary>
    Sub ConvertImagesSyvarel(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim sWhereClause As String = String.Empty
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdRedaction As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim diChildren As IO.DirectoryInfo
        Dim dap As Odbc.OdbcDataAdapter
        Dim dt As DataTable
        Dim i, iDeptID As Integer
        Dim sDocNo As String
        Dim dr As Odbc.OdbcDataReader
        Dim sSQL As String
        Dim iDocID As Integer
        Dim sDepartment As String
        Dim sDocNumber As String
        Dim sImageBase As String
        Dim sImageExt As String
        Dim dRecordDate As DateTime
        Dim sRelativeImageLoc As String

        Dim sNewName As String
        Dim sImageFolder As String
        Dim sImageFileDest As String
        Dim sSearchableText As String
        Dim sRedacName As String
        Dim sTextFile As String

        ' get the sql where clause
        Dim Fromdoc As String = txtStartDoc.Text
        ' A start document number lets a rerun resume, because only rows whose DocNo is greater
        ' than it are read; quotes are doubled so the value stays a single literal.
        If Not String.IsNullOrEmpty(Fromdoc) Then
            sWhereClause = "WHERE DocNo > '" & Replace(Fromdoc, "'", "''") & "' "
        End If

        Dim totPages As Integer, sImageFile As String
        Dim iTotalPages As Integer
        Dim vPageCount As Integer
        Dim AlternatePath As String
        Dim sDocPath As String
        Dim strNum As String
        Dim iPageNo As Integer
        Dim iFileNo As Integer
        Dim iInstrumentID As Integer
        Dim sEventDetails As String
        Dim i3 As Integer
        Dim myimgfrom As String
        Dim mybook, theimageleft As String, myimgto As String
        Dim sFileNo As String

        ' set up the data adapters
        dap = New Odbc.OdbcDataAdapter
        dt = New DataTable
        cmdSrc.Connection = conSrc
        cmdRedaction.Connection = conSrc
        cmdDest.Connection = conDest
        mWarning = False
        ' get source path of the images
        Dim FilePath As String = txtSrcImages.Text
        If Not FilePath.EndsWith("\") Then
            FilePath &= "\"
        End If

        ' get the path to save the documents to
        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        Dim sDestPath As String
        cmdDest.CommandText = sSQL
        sDestPath = cmdDest.ExecuteScalar & "\Images\"
        ' get the department id
        sDepartment = cboDepartments.Text & String.Empty
        If String.IsNullOrEmpty(sDepartment) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        End If
        iDeptID = GetDepartmentID(conDest, sDepartment)

        diChildren = New IO.DirectoryInfo(FilePath)

        If chkSearch.Checked Then
            sSearchableText = 1
        Else
            sSearchableText = 0
        End If

        ' The where clause is either empty or ends in a space, so ORDER BY joins cleanly either
        ' way.
        sSQL = "SELECT * FROM [rvabrep.csv] " & sWhereClause & "ORDER BY DocNo"

        ' build the fill command
        cmdSrc.CommandText = sSQL
        dap.SelectCommand = cmdSrc
        dap.Fill(dt)

        ' now time to fill the data reader

        dr = cmdSrc.ExecuteReader
        Do While dr.Read
            iTotalPages = 0
            sDocNo = String.Empty
            sImageFile = String.Empty
            sDocNo = Trim(dr("DocNo"))
            ' Val with & "" treats a null or non-numeric TotalPages as 0, which skips the page
            ' loop for that document.
            iTotalPages = Val(dr("TotalPages") & "")
            sImageFile = Trim(dr("ImageFile"))
            ' Here GetDocID is called without a department ID; 0 means the document does not yet
            ' exist in the destination and triggers its creation below.
            iDocID = GetDocID(conDest, sDocNo)
            If iDocID = 0 Then
                Dim sEventTitle As String
                Dim iDocumentTypeID As Integer
                Dim dRecordDateDoc As Date
                sEventTitle = "CONVERTED"
                iDocumentTypeID = 0
                ' Every document created here gets the same fixed record date from DateValue, so
                ' all of their pages land in one date folder under the department.
                dRecordDateDoc = DateValue("1/1/1900")
                If cboDepartments.Text <> "" Then
                    iDeptID = GetDepartmentID(conDest, sDepartment)
                End If
                sSQL = "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime, CreateDateTime) " &
                    "VALUES ('" & Replace(sDocNo, "'", "''") & "', " & iDeptID & ", @RecordDateTime, @CreateDateTime)"
                cmdDest.CommandText = sSQL
                ' Dates go as parameters, so the server reads them the same in every culture.
                cmdDest.Parameters.Clear()
                ' cmdDest is reused for every row, and @EventDateTime is added later without a
                ' clear. The Clear above therefore keeps a second new document from adding
                ' duplicate parameter names.
                cmdDest.Parameters.AddWithValue("@RecordDateTime", dRecordDateDoc)
                cmdDest.Parameters.AddWithValue("@CreateDateTime", Now)
                Try
                    cmdDest.ExecuteNonQuery()
                    ' The new row's ID is read back by document number and used by the child
                    ' inserts that follow.
                    iDocID = GetDocID(conDest, sDocNo)
                    ' The CONVERTED instrument is looked up. If it is absent, it is inserted as an
                    ' active document type that cannot be released, then looked up again for its
                    ' ID.
                    iInstrumentID = GetInstID(conDest, sEventTitle)
                    If iInstrumentID = 0 Then
                        'add the instrument type
                        sSQL = "INSERT INTO Instruments ([Name], [IsDocumentType], [Active], [CanRelease]) " &
                            "Values ('" & SqlSafe(sEventTitle) & "', " &
                                "" & 1 & ", " &
                                "" & 1 & ", " &
                                "" & 0 & ")"
                        cmdDest.CommandText = sSQL
                        cmdDest.ExecuteNonQuery()
                        iInstrumentID = GetInstID(conDest, sEventTitle)
                    End If
                    Dim Book As String = ""
                    Dim Page As String = ""

                    ' The audit row uses user ID 1, this machine's name, and the numeric value of
                    ' ObjectType.Document as the item type.
                    sSQL = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " &
                        "VALUES ('Document Created', " & 1 & ", @EventDateTime, " &
                                "'Document was converted into Document Pro.', " &
                                ConversionStorage.Domain.ObjectType.Document & ", " & iDocID & ", '" & GetMachineName() & "')"
                    cmdDest.CommandText = sSQL
                    cmdDest.Parameters.AddWithValue("@EventDateTime", Now)
                    cmdDest.ExecuteNonQuery()

                    ' Links the document to the CONVERTED instrument as its primary instrument,
                    ' with empty Book and Page values.
                    sSQL = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " &
                            "VALUES (" & iDocID & ", " & iInstrumentID & ", '" & Book & "', " &
                                "'" & Page & "', " & 1 & ")"
                    cmdDest.CommandText = sSQL
                    cmdDest.ExecuteNonQuery()
                    WriteLogEntry("Document " & sDocNo & " added")

                Catch ex As Exception
                    ' A failure anywhere in the block logs one line. Inserts that already ran are
                    ' not rolled back, so a document row can exist without its instrument or event
                    ' rows.
                    WriteLogEntry("Could not complete document creation for document " & sDocNo)
                End Try
                iDocID = GetDocID(conDest, sDocNo)
                ' A document that could not be created gets no pages; its files stay for a rerun.
                If iDocID = 0 Then Continue Do
            End If
            'get the existing record date so that we can build the Image path
            dRecordDate = GetRecordDate(conDest, iDocID)

            ' Same <department>\<year>\<month>\<day> layout as in ConvertImagesRalvonix; the
            ' folder is created once per document, before its pages.
            sImageFolder = sDepartment & "\" & Format(dRecordDate, "yyyy\\MMM\\dd")
            sImageFileDest = sDestPath & sImageFolder

            ' check to see if the path exists, create if not
            If Not IO.Directory.Exists(sImageFileDest) Then
                IO.Directory.CreateDirectory(sImageFileDest)
            End If

            UpdateStatus("Converting images for doc " & sDocNo, False)
            ' Page numbers run from 1 to TotalPages and drive both the source name and the
            ' destination name.
            For i = 1 To iTotalPages
                strNum = i.ToString
                ' The source name keeps ImageFile up to and including its first dot and replaces
                ' the extension with the three-digit page. For example, ImageFile AB12.001 and
                ' page 14 give AB12.014, and an ImageFile with no dot yields just 014.
                myimgfrom = sImageFile.Substring(0, sImageFile.IndexOf(".") + 1) & strNum.PadLeft(3, "0")

                ' Destination names use four digits, so page 14 of DocNo 500 becomes 500-0014.tif.
                sNewName = sDocNo & "-" & strNum.PadLeft(4, "0") & ".tif"
                ' A missing page file is only logged; the redaction check and the image record
                ' below still run for that page number.
                If IO.File.Exists(FilePath & myimgfrom) Then

                    If radCopy.Checked Then
                        ' check to see if the file exists
                        If IO.File.Exists(sImageFileDest & "\" & sNewName) Then
                            Try
                                IO.File.Copy(FilePath & myimgfrom, sImageFileDest & "\" & sNewName, True)
                            Catch ex As Exception
                                WriteLogEntry("Could not overwrite file " & sNewName & ": " & ex.Message)
                            End Try
                        Else
                            IO.File.Copy(FilePath & myimgfrom, sImageFileDest & "\" & sNewName, True)
                        End If
                    Else
                        If radCopySkip.Checked Then
                            Try
                                IO.File.Copy(FilePath & myimgfrom, sImageFileDest & "\" & sNewName)
                            Catch ex As Exception
                                WriteLogEntry(sNewName & " image file already exists")
                            End Try
                        Else
                            Try
                                IO.File.Move(FilePath & myimgfrom, sImageFileDest & "\" & sNewName)
                            Catch ex As Exception
                                WriteLogEntry(sNewName & " image file already exists")
                            End Try
                        End If
                    End If
                Else
                    WriteLogEntry(sDocNo & "> did not find file " & myimgfrom)
                End If

                ' This runs after the original page is placed, so an existing redacted file
                ' replaces it under the same name. Once copied, the redacted file is deleted from
                ' the redac folder; a copy that fails is logged and the redacted file kept.
                sRedacName = String.Empty
                sSQL = "SELECT RedactName FROM rvvrnpf.csv WHERE OriginalName = '" & Replace(myimgfrom, "'", "''") & "'"
                cmdRedaction.CommandText = sSQL
                ' Appending "" turns a null or missing scalar into an empty string, so a page with
                ' no listed redaction keeps the file placed above.
                sRedacName = cmdRedaction.ExecuteScalar & ""
                If Not String.IsNullOrEmpty(sRedacName) Then
                    If IO.File.Exists(FilePath & "redac\" & sRedacName) Then
                        ' redact exists, then copy and delete the original original file
                        Try
                            IO.File.Copy(FilePath & "redac\" & sRedacName, sImageFileDest & "\" & sNewName, True)
                            IO.File.Delete(FilePath & "redac\" & sRedacName)
                        Catch ex As Exception
                            WriteLogEntry(sNewName & " could not take redaction " & sRedacName & ": " & ex.Message)
                        End Try
                    End If
                End If
                ' now add in a new image record

                ' OCR is handled later in the viewer.

                Try
                    Dim oImage As ConversionStorage.Domain.Image

                    ' Each page from 1 to TotalPages gets a StoreImage call, with no check for an
                    ' existing record and whether or not its file was found.
                    oImage = New ConversionStorage.Domain.Image() With {.DocID = iDocID, .RelativePath = sImageFolder, .FileName = sNewName, .PageNumber = i}
                    ConversionStorage.DataController.Images.StoreImage(oImage)

                Catch ex As Exception
                    WriteLogEntry(sNewName & " exception occurred working with image: " & ex.Message)
                End Try

            Next
        Loop
        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()


    End Sub

    ''' <summary>
    ''' Drives the conversion from the files in the source folder instead of from rows. Each file
    ''' name is mapped to its document's first-page ImageFile in rvabrep.csv. All of that document's
    ''' pages are then placed, replaced by their redaction where one is listed, and recorded once
    ''' per page.
    ''' </summary>
    Sub ConvertImages(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdRedaction As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim diChildren As IO.DirectoryInfo
        Dim dap As New Odbc.OdbcDataAdapter
        Dim dt As New DataTable
        Dim i, iDeptID, iDocID As Integer
        Dim dr As Odbc.OdbcDataReader
        Dim sSQL As String
        Dim sDepartment As String
        Dim sDocNumber As String
        Dim sImageBase As String
        Dim sImageExt As String
        Dim dRecordDate As DateTime
        Dim sImageLoc As String
        Dim sRelativeImageLoc As String
        Dim sPageNo As String
        Dim sNewName As String
        Dim sImageFolder As String
        Dim sImageFileDest As String
        Dim sSearchableText As String
        Dim sRedacName As String
        Dim sTextFile As String

        cmdSrc.Connection = conSrc
        cmdRedaction.Connection = conSrc
        cmdDest.Connection = conDest
        mWarning = False
        ' get source path of the images
        Dim FilePath As String = txtSrcImages.Text
        If Not FilePath.EndsWith("\") Then
            FilePath &= "\"
        End If
        Dim sDestPath As String

        ' get the path to save the documents to
        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sSQL
        sDestPath = cmdDest.ExecuteScalar & "\Images\"
        ' get the department id
        sDepartment = cboDepartments.Text & String.Empty
        If String.IsNullOrEmpty(sDepartment) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        End If
        iDeptID = GetDepartmentID(conDest, sDepartment)

        diChildren = New IO.DirectoryInfo(FilePath)

        Dim fiChildren() As IO.FileInfo

        If chkSearch.Checked Then
            sSearchableText = 1
        Else
            sSearchableText = 0
        End If

        ' sSearchableText holds "1" or "0", which converts to SearchOption here. With chkSearch
        ' checked (1, AllDirectories) subfolders are scanned too; otherwise (0, TopDirectoryOnly)
        ' only the source folder itself is scanned.
        fiChildren = diChildren.GetFiles("*.*", sSearchableText)

        For Each fiNextChild As IO.FileInfo In fiChildren
            ' clear out image variables
            sImageBase = fiNextChild.Name
            sImageExt = String.Empty

            ' strip off the extension to get the true base file name
            sImageBase = sImageBase.Substring(0, sImageBase.IndexOf(".") + 1)
            ' set sImageExt to the base file name for use later
            ' it will need to be searched for in sql
            sImageExt = sImageBase & "001"


            ' go get the rest of the data for the image
            Dim sFile As String
            Dim totPages As Integer = 0
            Dim sDocNo As String = ""
            ' The lookup always asks for the first-page name (AB12. plus 001). Every page file of
            ' one document therefore finds the same row and reruns the whole page loop for that
            ' document. Those repeat passes reach the ImageRecordExists check below before any
            ' record is stored.
            sSQL = "SELECT * FROM [rvabrep.csv] WHERE ImageFile = '" & Replace(sImageExt, "'", "''") & "'"
            cmdSrc.CommandText = sSQL
            dap.SelectCommand = cmdSrc
            dap.Fill(dt)

            ' now time to fill the data reader

            dr = cmdSrc.ExecuteReader
            ' With no matching row, totPages stays 0 and sDocNo empty, so no pages are placed for
            ' this file, although the date folder below is still created.
            If dr.Read Then
                totPages = Val(dr("TotalPages") & "")
                sDocNo = Trim(dr("DocNo"))

            End If
            iDocID = GetDocID(conDest, sDocNo)
            dRecordDate = GetRecordDate(conDest, iDocID)

            sImageFolder = sDepartment & "\" & Format(dRecordDate, "yyyy\\MMM\\dd")
            sImageFileDest = sDestPath & sImageFolder

            ' check to see if the path exists, create if not
            If Not IO.Directory.Exists(sImageFileDest) Then
                IO.Directory.CreateDirectory(sImageFileDest)
            End If
            For i = 1 To totPages
                Dim strNum As String = i.ToString
                ' sImageBase is rebuilt from its own text on each pass. Because the cut keeps the
                ' dot, page 2 turns AB12.001 into AB12.002 rather than appending again.
                sImageBase = sImageBase.Substring(0, sImageBase.IndexOf(".") + 1) & strNum.PadLeft(3, "0")
                sNewName = sDocNo & "-" & strNum.PadLeft(4, "0") & ".tif"
                UpdateStatus("Converting images for doc " & sDocNo, False)
                ' check to see if the image file exists
                If IO.File.Exists(FilePath & sImageBase) Then
                    If radCopy.Checked Then
                        ' check to see if the file exists
                        If IO.File.Exists(sImageFileDest & "\" & sNewName) Then
                            Try
                                IO.File.Copy(FilePath & sImageBase, sImageFileDest & "\" & sNewName, True)
                            Catch ex As Exception
                                WriteLogEntry("Could not overwrite file " & sNewName & ": " & ex.Message)
                            End Try
                        Else
                            IO.File.Copy(FilePath & sImageBase, sImageFileDest & "\" & sNewName, True)
                        End If
                    Else
                        If radCopySkip.Checked Then
                            Try
                                IO.File.Copy(FilePath & sImageBase, sImageFileDest & "\" & sNewName)
                            Catch ex As Exception
                                WriteLogEntry(sNewName & " image file already exists")
                            End Try
                        Else
                            Try
                                IO.File.Move(FilePath & sImageBase, sImageFileDest & "\" & sNewName)
                            Catch ex As Exception
                                WriteLogEntry(sNewName & " image file already exists")
                            End Try
                        End If
                    End If
                    ' now check to see if there is a redaction folder
                    sRedacName = String.Empty
                    ' As in ConvertImagesSyvarel, the redacted file replaces the page just placed
                    ' and is then deleted from the redac folder.
                    sSQL = "SELECT RedactName FROM rvvrnpf.csv WHERE OriginalName = '" & Replace(sImageBase, "'", "''") & "'"
                    cmdRedaction.CommandText = sSQL
                    sRedacName = cmdRedaction.ExecuteScalar & ""
                    If Not String.IsNullOrEmpty(sRedacName) Then
                        If IO.File.Exists(FilePath & "redac\" & sRedacName) Then
                            ' redact exists, then copy and delete the original 
                            Try
                                IO.File.Copy(FilePath & "redac\" & sRedacName, sImageFileDest & "\" & sNewName, True)
                                IO.File.Delete(FilePath & "redac\" & sRedacName)
                            Catch ex As Exception
                                WriteLogEntry(sNewName & " could not take redaction " & sRedacName & ": " & ex.Message)
                            End Try
                        End If
                    End If
                    ' now add in a new image record
                    If Not ImageRecordExists(conDest, iDocID, i) Then
                        Try
                            Dim oImage As ConversionStorage.Domain.Image

                            oImage = New ConversionStorage.Domain.Image() With {.DocID = iDocID, .RelativePath = sImageFolder, .FileName = sNewName, .PageNumber = i}
                            ConversionStorage.DataController.Images.StoreImage(oImage)


                        Catch ex As Exception
                            WriteLogEntry(sNewName & " exception occurred working with image: " & ex.Message)
                        End Try
                    End If

                Else
                    WriteLogEntry(sDocNo & "> File not found: " & fiNextChild.FullName)
                End If
            Next
            ' Closing the reader lets cmdSrc execute again for the next file, since a command
            ' cannot run while its reader is still open.
            dr.Close()
        Next
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Refills the department list whenever focus leaves the destination database box; any
    ''' exception while loading is ignored, so leaving the field raises no error.
    ''' </summary>
    Private Sub txtDestDatabase_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDestDatabase.Leave
        ' see if the source connection is good, if it is, then assume
        ' that the database was restored correctly and then execute the
        ' Table structure creation
        ' on leave occurs when the cursor leaves the textbox
        Try
            LoadDepartments()
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "FileSystem"

    Private Sub btnImageBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImageBrowse.Click
        ' The chosen folder replaces the source path only when the dialog is confirmed; cancelling
        ' keeps the current text.
        If dlgFolder.ShowDialog = Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' The conversion routines read only radCopy and radCopySkip; move is the branch they take when
    ''' neither is checked.
    ''' </summary>
    Private Sub radMove_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles radMove.CheckedChanged

    End Sub


#End Region

End Class
