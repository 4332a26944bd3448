' Converts recorded documents from CSV tables read through an ODBC connection into the destination
' SQL Server database, one source row at a time. ConvertDocs joins the header, return-to and
' mortgage tables and turns each row's raw values into a list of DirtyFieldData. It passes that
' list to DocumentTextCleaner.Clean. From the cleaned result it stores, in order, an optional
' receipt, the Document, its event logs and its instrument link, and when a fee was charged, a
' receipt item with a balancing pair of transactions. Identity values are read back after each
' insert because later records reference them.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports DocuPro.Legalutil
Imports DocuPro.Legalutil.LegalUtil

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reset to False at the start of ConvertDocs and set to True when no department was chosen, so
    ''' code running after ConvertDocs can tell that nothing was converted.
    ''' </summary>
    Dim mWarning As Boolean
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Holds the document number to resume after. When it is filled, only source rows whose DocNo
    ''' sorts after it are read. When it is blank, every row is read.
    ''' </summary>
    Friend WithEvents txtStartDoc As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Both connections must already be open, since ExecuteReader and ExecuteScalar are called on
    ''' them directly. This method never closes either one.
    ''' </summary>
    Public Sub ConvertDocs(ByVal conSrc As Odbc.OdbcConnection, _
                           ByVal conDest As SqlClient.SqlConnection)

        ' cmdSource drives the main join, cmdComments runs the per-document comment lookup against
        ' the same source, and cmdSQL is reused on the destination for each identity read-back.
        Dim cmdSource As New OdbcCommand
        Dim cmdComments As New OdbcCommand
        Dim cmdSQL As New SqlCommand
        Dim adp As New OdbcDataAdapter
        Dim datRead As OdbcDataReader
        Dim dtb As New DataTable

        Dim lintTotRecCount As Integer
        Dim lngDepartmentID As Integer
        Dim strDepartment As String
        Dim strCmdText As String
        Dim strLastDoc As String
        Dim strWhereClause As String = String.Empty
        ' Rebuilt for every row from that row's DirtyFieldData list. Most values stored on the
        ' Document come from here rather than from the raw reader fields.
        Dim clnDoc As CleanedUpDocument
        Dim objDocEventLog As EventLog
        Dim objCreateEventLog As EventLog
        Dim decTotalFees As Decimal
        Dim recDataItem As DirtyFieldData
        Dim recDataItems As List(Of DirtyFieldData)
        Dim docDocument As Document
        Dim docInstrument As DocumentInstrument
        Dim lstDocuments As List(Of Document)
        Dim datCreated As DateTime
        Dim dtb1 As DataTable
        Dim datModified As DateTime
        Dim lstEventLogs As List(Of EventLog)
        Dim decRecordingFee As Decimal
        Dim lngDocID As Integer
        Dim lngReceiptID As Integer
        Dim lngInstID As Integer
        Dim lngUserID As Integer
        Dim intModified As Integer
        Dim decMortgageFee As Decimal
        Dim strReturnToName As String
        Dim strReturnToStr1 As String
        Dim strReturnToStr2 As String
        Dim strRetAddInfo As String
        Dim strReturnToCity As String
        Dim strReturnToPostal As String
        Dim strReturnToZip4 As String
        Dim strInstrumentName As String
        Dim strInstrumentType As String
        Dim strAssumedDebt As String
        Dim dblTotalFees As Double
        Dim dblRecFee As Double
        Dim dblMTGFee As Double
        Dim dblTeleCommCert As Double
        Dim strCreator As String
        Dim strOldDocNum As String
        Dim dblFaceAmount As Decimal
        Dim strRecDate As String
        Dim strRecOfc As String
        Dim datRecDateTime As DateTime
        Dim strTimeTemp As String
        Dim strRelDate As String
        Dim intNumPages As Integer
        Dim intCustID As Integer
        Dim strRecType As String
        Dim strAppearText As String
        Dim dblCash As Decimal
        Dim strVandyIDType As String
        Dim dblToPartyAmt As Double
        Dim dblChargeAmt As Double
        Dim decAssumedDebt As Decimal
        Dim strPlatNum As String
        Dim strTransType As String
        Dim strUCCDesc As String
        Dim strReceivedFrom As String
        Dim strTitle As String
        Dim strReleasedBy As String
        Dim strTemp As String
        Dim strRelFirstName As String
        Dim lngxCaseID As Integer
        Dim strxCases As String
        Dim lngVOI As Integer
        Dim strVendName As String
        Dim strCheckNum As String
        Dim strxAttorneys As String
        Dim lngAttorneyID As Integer
        Dim strxXBuyers As String
        Dim strxXSellers As String
        Dim strRecFrom As String
        Dim lng1099Flag As Integer
        Dim str1099Name As String
        Dim strBook As String
        Dim strPageNum As String
        Dim lngTransCatID As Integer
        Dim strTransCatCode As String
        Dim datRelDate As DateTime
        Dim strCollectFrom As String
        Dim lngCustomerID As Integer
        Dim strMemo As String
        Dim lngReceiptItemID As Integer
        Dim strChargeName As String
        Dim strAssignAdd1 As String
        Dim strAssignAdd2 As String
        Dim strReturnToState As String
        Dim strReturnTo As String
        Dim strCheckNumber As String
        Dim decAmount As Decimal
        Dim strPayeeID As String
        Dim strPayeeName As String
        Dim strInsBreakdown As String
        Dim lngDocNum As Integer
        Dim strDocNum As String
        Dim strDocDate As String
        Dim lngVenID As Integer
        Dim strMunCode As String
        Dim strMuniName As String
        Dim strOldFile As String
        Dim decCharge As Decimal
        Dim decAddl As Decimal
        Dim decRecFee As Decimal
        Dim decMTGFee As Decimal
        Dim strSurp As String
        Dim strOper As String
        Dim strRefer As String
        Dim strAssign As String
        Dim strGP As String
        Dim strNote As String
        Dim dblAmount As Double
        Dim strCurBlock As String
        Dim strBoilerPlateName As String
        Dim strBoilerPlate As String
        Dim strComment As String
        Dim strMemo1 As String
        Dim strMemo2 As String
        Dim datDocDate As DateTime
        Dim datEndDate As DateTime
        Dim datReturnDate As Date
        Dim datExpireDate As Date
        Dim intTransID As Integer
        Dim lngReceiptNumber As Integer
        ' Replaced with a fresh table for each document before the comment query fills it.
        Dim dtbComments As New DataTable

        strLastDoc = txtStartDoc.Text

        ' ---- Create criteria for the select query.

        If Not String.IsNullOrEmpty(strLastDoc) Then

            ' The strict greater-than leaves the entered document itself out, so a run can resume
            ' after the last document already converted. The value goes through SqlSafe before
            ' being placed between the quotes.
            strWhereClause = "WHERE Docs.DocNo > '" + SqlSafe(strLastDoc) + "' "

        End If

        ' ---- Assign the ODBC connection to the appropriate command objects.

        cmdSource.Connection = conSrc
        ' The comment lookup runs once per row on the same source connection as the main query.
        cmdComments.Connection = conSrc

        cmdSQL.Connection = conDest

        ' Cleared before validation so a warning from an earlier run does not carry over.
        mWarning = False

        ' ---- Clear out the department name and get a new one.

        If cboDepartments.Text = "" Then

            ' Without a department there is nothing to stamp on the documents, so the run ends
            ' with only this message and the mWarning flag.
            MessageBox.Show("Please select a department from the list.", _
                            "No Department Selected")

            mWarning = True

        Else

            strDepartment = cboDepartments.Text
            ' Resolved once per run; every document converted below gets this same DeptID.
            lngDepartmentID = GetDepartmentID(conDest, strDepartment)

            ' The ODBC source exposes each CSV file as a table. The left joins keep header rows
            ' that have no return-to or mortgage row and leave those columns null, which is why
            ' each field below is checked with IsDBNull. Sorting by DocNo matches the resume
            ' criterion in strWhereClause.
            strCmdText = "SELECT Docs.*, ReturnTo.*, Mortgage.* " & _
                         "FROM (dmsphdr01.csv as Docs LEFT JOIN dmsprtd01.csv as ReturnTo ON Docs.docno = ReturnTo.docno) " & _
                         "LEFT JOIN dmspmrg01.csv AS Mortgage ON Docs.docno = Mortgage.docno " & _
                         strWhereClause & _
                         "ORDER BY Docs.DocNo"

            ' ---- Create a select statement to retrieve the current record 
            '      from DMS.

            cmdSource.CommandText = strCmdText

            adp.SelectCommand = cmdSource

            ' The fill loads the whole result only so the row count is known. The rows that are
            ' converted come from the reader opened below, which executes the same command again.
            adp.Fill(dtb)

            ' ---- Get a record count so that we can display the progress on the 
            '      status bar.

            lintTotRecCount = dtb.Rows.Count

            ' Each Read advances one joined row. All per-document work, including the comment
            ' query and every destination insert, finishes inside this loop before the next Read.
            datRead = cmdSource.ExecuteReader

            Do While datRead.Read

                ' A new list per row keeps values from the previous document out of this one. Each
                ' item pairs a target FieldName with a DataType and the raw SingleValue for the
                ' cleaner.
                recDataItems = New List(Of DirtyFieldData)

                ' strCurBlock names the source column that each block reads and is reassigned
                ' before every block.
                strCurBlock = "DocNo"
                strDocNum = String.Empty
                If Not IsDBNull(datRead(strCurBlock)) Then

                    ' This trimmed value, not the cleaned one, is what later drives the comment
                    ' query, the status text, the event log details and the GetDocID lookup.
                    strDocNum = Trim(datRead(strCurBlock))

                End If

                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.String
                recDataItem.FieldName = "DocNumber"
                recDataItem.SingleValue = strDocNum

                recDataItems.Add(recDataItem)

                strCurBlock = "DocDate"
                strDocDate = String.Empty
                If Not IsDBNull(datRead(strCurBlock)) Then

                    strDocDate = Trim(datRead(strCurBlock))

                End If

                recDataItem = New DirtyFieldData

                ' Passed as text with DataType Date, so turning it into a date is left to the
                ' cleaner. A null column sends an empty string.
                recDataItem.DataType = ConvertedDataType.Date
                recDataItem.FieldName = "DocumentDate"
                recDataItem.SingleValue = strDocDate

                recDataItems.Add(recDataItem)

                strCurBlock = "RecDate"
                ' strRecordingTime holds the name of the column with the recording time, not a
                ' time value. DefaultDate supplies the date when RecDate is null.
                Dim strRecordingTime As String = "RecAorP"
                Dim DefaultDate As String = "1/1/1900"
                Dim DefaultTime As String = "12:00:00 AM"

                Dim RecordingDate As String
                Dim RecordingTime As String
                Dim RecordingAmPm As String
                Dim RecordingDateTime As DateTime
                Dim RecordingDateTimeString As String

                RecordingDate = String.Empty
                If Not IsDBNull(datRead(strCurBlock)) Then


                    ' DateValue keeps only the date part, and CStr of a midnight date gives just
                    ' the date text, so a time can be appended below. A value DateValue cannot
                    ' parse raises an exception that ends the whole run.
                    RecordingDate = CStr(DateValue(Trim(datRead(strCurBlock))))
                Else
                    RecordingDate = CStr(DateValue(DefaultDate))
                End If


                RecordingTime = String.Empty
                If Not IsDBNull(datRead(strRecordingTime)) Then

                    RecordingTime = Trim(datRead(strRecordingTime))
                    RecordingTime = RecordingTime.Replace(".", ":")   ' 8.47 -> 08:47
                    RecordingDateTime = TimeValue(RecordingTime)     ' into military times
                    RecordingTime = RecordingDateTime.ToLongTimeString()     ' back to am/pm
                    ' When RecAorP is null, RecordDate stays date-only. With a stored time of
                    ' 8.47, the final text is the date, a space and 8:47:00 AM under an en-US
                    ' culture.
                    RecordingDate = RecordingDate + " " + RecordingTime
                End If

                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.Date
                recDataItem.FieldName = "RecordDate"


                recDataItem.SingleValue = RecordingDate
                recDataItems.Add(recDataItem)


                strNote = String.Empty

                ' ----RETURN TO NAME

                strCurBlock = "ReturnName"
                strReturnToName = String.Empty
                ' Each block tests strCurBlock first, so setting a column name to an empty string
                ' skips that block without affecting the others.
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        ' A null column leaves the empty string set above, so the ReturnTo item is
                        ' still added, just with an empty value.
                        strReturnToName = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "ReturnTo"
                    recDataItem.SingleValue = strReturnToName

                    recDataItems.Add(recDataItem)

                End If

                '-----RETURN ADDRESS 1

                strCurBlock = "ReturnAdd1"
                strReturnToStr1 = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToStr1 = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "ReturnAdd1"
                    recDataItem.SingleValue = strReturnToStr1

                    recDataItems.Add(recDataItem)

                End If

                '----ADDRESS 2 AND ADDITIONAL RETURN TO INFO
                Dim strAddress2 As String

                strAddress2 = String.Empty
                strCurBlock = "ReturnAdd2"
                strReturnToStr2 = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    '------ADDRESS 2
                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToStr2 = Trim(datRead(strCurBlock))

                    End If
                End If

                strReturnToStr2 = strReturnToStr2 + strAddress2


                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.String
                recDataItem.FieldName = "ReturnAdd2"
                recDataItem.SingleValue = strReturnToStr2
                recDataItems.Add(recDataItem)

                ' ReturnAdd3 and ReturnAdd4 are not sent as fields of their own. They are gathered
                ' into strNote, which later becomes the start of the Notes field.
                strCurBlock = "ReturnAdd3"
                If Not String.IsNullOrEmpty(strCurBlock) Then
                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strNote = strNote + Trim(datRead(strCurBlock))

                    End If

                End If

                '------ADDITIONAL RETURN TO INFO 
                strCurBlock = "ReturnAdd4"
                If Not String.IsNullOrEmpty(strCurBlock) Then
                    If Not IsDBNull(datRead(strCurBlock)) Then

                        ' A newline is inserted only when ReturnAdd3 already put text in strNote.
                        ' ATTN CLERK and SUITE 200 give two lines, while a lone SUITE 200 gives
                        ' one line with no leading newline.
                        If Not String.IsNullOrEmpty(strNote) Then
                            strNote = strNote + Environment.NewLine

                            strNote = strNote + Trim(datRead(strCurBlock))
                        Else
                            strNote = strNote + Trim(datRead(strCurBlock))

                        End If
                    End If

                End If

                '-----RETURN CITY
                strCurBlock = "ReturnCity"
                strReturnToCity = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToCity = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "ReturnCity"
                    recDataItem.SingleValue = strReturnToCity

                    recDataItems.Add(recDataItem)

                End If

                '-----RETURN STATE
                strCurBlock = "ReturnState"
                strReturnToState = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToState = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "ReturnState"
                    recDataItem.SingleValue = strReturnToState

                    recDataItems.Add(recDataItem)

                End If

                '------RETURN POSTAL CODE
                strCurBlock = "ReturnZip"
                strReturnToPostal = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToPostal = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "ReturnZip"
                    recDataItem.SingleValue = strReturnToPostal

                    recDataItems.Add(recDataItem)

                End If

                '-------RETURN ZIP

                strCurBlock = "ReturnZip4"
                strReturnToZip4 = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strReturnToZip4 = Trim(datRead(strCurBlock))
                        ' ReturnZip 12345 with ReturnZip4 6789 becomes 12345-6789, and a null
                        ' ReturnZip4 leaves the five digits alone. This relies on recDataItem
                        ' still pointing at the ReturnZip item, so no new item may be created
                        ' between the two blocks.
                        strReturnToPostal = strReturnToPostal & "-" & strReturnToZip4
                        recDataItem.SingleValue = strReturnToPostal     ' still the ReturnZip item

                    End If

                End If

                strCurBlock = "Creator"
                strCreator = String.Empty
                lngUserID = 0
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        ' The & String.Empty idiom turns the field into text without trimming it.
                        ' A null creator falls back to docupro before the lookup.
                        strCreator = datRead(strCurBlock) & String.Empty

                    Else

                        strCreator = "docupro"

                    End If

                    ' GetUserID maps the creator name to a destination user ID. The cleaner
                    ' receives it as the Numeric UserID item, and the Document later carries it as
                    ' CreatorID.
                    lngUserID = GetUserID(conDest, strCreator)

                Else

                    strCreator = "docupro"
                    lngUserID = 1

                End If

                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.Numeric
                recDataItem.FieldName = "UserID"
                recDataItem.SingleValue = lngUserID

                recDataItems.Add(recDataItem)

                strCurBlock = ""

                strInstrumentType = String.Empty

                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strInstrumentType = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.Numeric
                    recDataItem.FieldName = "InstrumentCode"
                    recDataItem.SingleValue = strInstrumentType

                    recDataItems.Add(recDataItem)

                End If

                ' InstSubType is taken as the instrument name. The same raw value later becomes
                ' the code passed to GetInstIDByCode and, when nothing matches, both the name and
                ' the code of a new Instrument.
                strCurBlock = "InstSubType"
                strInstrumentName = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strInstrumentName = Trim(datRead(strCurBlock))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.String
                    recDataItem.FieldName = "InstrumentName"
                    recDataItem.SingleValue = strInstrumentName

                    recDataItems.Add(recDataItem)

                End If

                strCurBlock = "NewIndebtedness"
                Dim strConsideration As String = String.Empty
                Dim decConsideration As Decimal = 0.0

                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strConsideration = Trim(datRead(strCurBlock))
                        ' Val reads leading digits and a decimal point and stops at the first
                        ' other character, so 150000.00 gives 150000 while 1,500 gives 1. A null
                        ' column leaves 0.
                        decConsideration = CDec(Val(strConsideration & String.Empty))

                    End If

                    recDataItem = New DirtyFieldData

                    recDataItem.DataType = ConvertedDataType.Numeric
                    recDataItem.FieldName = "Consideration"
                    recDataItem.SingleValue = decConsideration

                    recDataItems.Add(recDataItem)

                End If

                strCurBlock = ""

                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        strNote = Trim(datRead(strCurBlock))

                    End If

                End If

                If Not String.IsNullOrEmpty(strNote) Then

                    ' The prefix is added only when the return-address lines produced text, so a
                    ' document that has comments alone gets no prefix.
                    strNote = "ADDITIONAL RETURN ADDRESS INFO: " & strNote

                End If

                strCurBlock = "Pages"
                ' Defaults to one page when the column is null, while Val turns a non-numeric
                ' value into 0. This count goes straight to Document.Pages without passing through
                ' the cleaner.
                intNumPages = 1

                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        intNumPages = Val(datRead(strCurBlock) & String.Empty)

                    End If

                End If

                strCurBlock = "ReturnDate"
                strRelDate = String.Empty
                If Not String.IsNullOrEmpty(strCurBlock) Then

                    If Not IsDBNull(datRead(strCurBlock)) Then

                        ' Only values IsDate accepts are kept, as short date text. Anything else
                        ' leaves an empty ReturnDate for the cleaner.
                        If IsDate(datRead(strCurBlock)) Then

                            strRelDate = DateValue(datRead(strCurBlock)).ToShortDateString()

                        End If

                    End If

                End If

                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.Date
                recDataItem.FieldName = "ReturnDate"
                recDataItem.SingleValue = strRelDate

                recDataItems.Add(recDataItem)

                strComment = String.Empty
                strMemo = String.Empty

                dtbComments = New DataTable

                ' Fetches this document's comment lines of types 0 and 1 only. They are ordered by
                ' Type and then Seq, so each type's lines arrive in sequence.
                strCmdText = "SELECT Comment, Type " & _
                             "FROM [dmspcmt01.csv] " & _
                             "WHERE DocNo = '" & SqlSafe(strDocNum) & "' " & _
                             "AND Type IN('0','1') " & _
                             "ORDER BY Type, Seq"

                cmdComments.CommandText = strCmdText

                adp.SelectCommand = cmdComments

                adp.Fill(dtbComments)

                ' Type 0 lines are concatenated in order, each followed by a space. Of the type 1
                ' lines, only those starting with FOR THE SUM OF are kept, and a later match
                ' replaces an earlier one, so the last such line becomes strMemo.
                For Each objComment In dtbComments.Rows

                    strTemp = objComment("Comment") & " "
                    If objComment("Type") = "1" Then

                        If strTemp.StartsWith("FOR THE SUM OF") Then

                            strMemo = strTemp

                        End If

                    Else

                        strComment = String.Concat(strComment, strTemp)

                    End If


                Next

                dtbComments.Clear()


                ' The final Notes order is the prefixed return-address text, then the general
                ' comments, then the FOR THE SUM OF line, each on its own line. No leading newline
                ' is added when an earlier part is empty.
                If Not String.IsNullOrEmpty(strComment) Then

                    If Not String.IsNullOrEmpty(strNote) Then

                        strNote = strNote & Environment.NewLine & strComment

                    Else

                        strNote = strNote & strComment

                    End If

                End If

                If Not String.IsNullOrEmpty(strMemo) Then

                    If Not String.IsNullOrEmpty(strNote) Then

                        strNote = strNote & Environment.NewLine & strMemo

                    Else

                        strNote = strNote & strMemo

                    End If

                End If

                recDataItem = New DirtyFieldData

                recDataItem.DataType = ConvertedDataType.String
                recDataItem.FieldName = "Notes"
                recDataItem.SingleValue = strNote

                recDataItems.Add(recDataItem)

                ' All collected fields are cleaned together. From here on the document values come
                ' from clnDoc, while strDocNum, strInstrumentName and intNumPages are still used
                ' as read.
                clnDoc = DocumentTextCleaner.Clean(recDataItems)

                UpdateStatus("Converting doc " & strDocNum, False)

                decRecordingFee = 0
                decMortgageFee = 0

                If Not IsDBNull(datRead("RecordingFee")) Then

                    ' Fees are read straight from the reader, not through the cleaner, and Val
                    ' yields 0 for a non-numeric value.
                    decRecordingFee = CDec(Val(datRead("RecordingFee") & ""))

                End If

                If Not IsDBNull(datRead("MortgageRegFee")) Then

                    decMortgageFee = CDec(Val(datRead("MortgageRegFee") & ""))

                End If

                ' The two fees are combined into one amount. A recording fee of 25.50 and a
                ' mortgage registration fee of 10 give 35.50, which then drives the receipt, its
                ' item and both transactions.
                decRecordingFee = decRecordingFee + decMortgageFee

                Dim strReceiptNumber As String
                Dim lngReceiptCount As Integer
                lngReceiptID = 0
                strReceiptNumber = String.Empty

                ' No receipt is created when the combined fee is zero or less. lngReceiptID then
                ' stays 0, and that 0 is stored on the Document.
                If decRecordingFee > 0 Then

                    lngReceiptCount = GetReceiptCount(conDest)
                    lngReceiptCount = lngReceiptCount + 1

                    ' The next receipt number is the current count plus one, zero-padded to six
                    ' digits, so a count of 41 gives CO000042.
                    strReceiptNumber = "CO" & lngReceiptCount.ToString.PadLeft(6, "0")

                    Dim objReceipt As New Receipt
                    objReceipt.ReceiptNumber = strReceiptNumber
                    ' The receipt is dated by the cleaned recording date and time, not by the time
                    ' of conversion.
                    objReceipt.ReceiptDateTime = clnDoc.RecordDateTime
                    objReceipt.Memo = String.Empty
                    objReceipt.CustomeriD = 0
                    objReceipt.CustomerName = String.Empty
                    objReceipt.Amount = decRecordingFee

                    DataController.receipt.StoreReceipt(objReceipt)

                    strCmdText = "SELECT IDENT_CURRENT('Receipts')"
                    cmdSQL.CommandText = strCmdText

                    ' IDENT_CURRENT returns the last identity generated for the Receipts table,
                    ' which is taken as the ID of the receipt just stored. It must run after
                    ' StoreReceipt, because the Document and the receipt item below reference this
                    ' ID.
                    lngReceiptID = Val(cmdSQL.ExecuteScalar & "")

                End If

                ' The created and modified times are both the moment of conversion, since the
                ' source row supplies neither.
                datCreated = Now.Date + Now.TimeOfDay
                datModified = Now.Date + Now.TimeOfDay
                intModified = 0

                lstDocuments = New List(Of Document)
                docDocument = New Document


                docDocument.DocNum = CStr(clnDoc.DocNumber)
                docDocument.DocDate = clnDoc.DocDate
                docDocument.RecDateTime = CDate(clnDoc.RecordDateTime)
                docDocument.DeptID = lngDepartmentID
                docDocument.Consideration = clnDoc.Consideration
                docDocument.Notes = clnDoc.Notes
                docDocument.CreatorID = clnDoc.UserID
                docDocument.DateCreated = datCreated
                docDocument.DateModified = datModified
                docDocument.DateReturned = clnDoc.ReturnDate
                docDocument.DateValidated = Nothing
                docDocument.Pages = intNumPages
                docDocument.CustID = 0
                docDocument.UCCDesc = String.Empty
                docDocument.ReturnTo = clnDoc.ReturnTo
                docDocument.ReturnAddress1 = clnDoc.ReturnAdd1
                docDocument.ReturnAddress2 = clnDoc.ReturnAdd2
                docDocument.ReturnCity = clnDoc.ReturnCity
                docDocument.ReturnState = clnDoc.ReturnState
                docDocument.ReturnZip = clnDoc.ReturnZip
                ' Fields with no counterpart in the source rows are filled with empty strings or
                ' zero.
                docDocument.FileNumber = String.Empty
                docDocument.OldDocNumber = String.Empty
                docDocument.Paid = 0
                docDocument.eVendorID = 0
                docDocument.ReceivedFrom = String.Empty
                docDocument.TitleNumber = String.Empty
                docDocument.ReleasedBy = String.Empty
                ' Links the document to the receipt created above, or to 0 when no fee was
                ' charged. This is why the receipt is stored before the document.
                docDocument.ReceiptID = lngReceiptID

                lstDocuments.Add(docDocument)

                DataController.Documents.StoreDocument(docDocument)

                ' The new document's ID is looked up by its raw number, which works only because
                ' StoreDocument has already written the row. The event logs, the instrument link
                ' and the receipt item all need this ID.
                lngDocID = GetDocID(conDest, strDocNum)

                lstEventLogs = New List(Of EventLog)

                objDocEventLog = New EventLog

                objDocEventLog.Title = "Converted"
                objDocEventLog.Details = "Document " & strDocNum & " was converted into Document Pro."
                objDocEventLog.ItemType = ObjectType.Document
                ' Built by formatting the current time and date as text and parsing them back,
                ' which drops any fraction of a second. The Created entry uses datCreated instead.
                objDocEventLog.EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString)
                objDocEventLog.UserID = 1
                objDocEventLog.ItemID = lngDocID
                objDocEventLog.WorkStation = GetMachineName()

                lstEventLogs.Add(objDocEventLog)

                objCreateEventLog = New EventLog

                objCreateEventLog.Title = "Created"
                objCreateEventLog.Details = "Document " & strDocNum & " created."
                objCreateEventLog.ItemType = ObjectType.Document
                objCreateEventLog.EventDateTime = datCreated
                objCreateEventLog.ItemID = lngDocID
                objCreateEventLog.UserID = 1
                objCreateEventLog.WorkStation = GetMachineName()

                lstEventLogs.Add(objCreateEventLog)

                If intModified > 0 Then

                    Dim objModifyEventLog As New EventLog

                    objModifyEventLog.Title = "Modified"
                    objModifyEventLog.Details = "Document " & strDocNum & " was modified."
                    objModifyEventLog.ItemType = ObjectType.Document
                    objModifyEventLog.EventDateTime = datCreated
                    objModifyEventLog.ItemID = lngDocID
                    objModifyEventLog.UserID = 1
                    objModifyEventLog.WorkStation = String.Empty

                    lstEventLogs.Add(objModifyEventLog)

                End If

                ' Both entries are stored together in one call, after lngDocID is known, so each
                ' one carries the new document's ID.
                DataController.EventLogProvider.StoreEventLogs(lstEventLogs)

                ' Instruments are matched by code using the raw InstSubType text, and a result of
                ' 0 means no match.
                lngInstID = GetInstIDByCode(conDest, strInstrumentName)

                If lngInstID = 0 Then

                    Dim objInst As New Instrument

                    With objInst

                        .Name = strInstrumentName
                        .Code = strInstrumentName
                        .BookTypeID = 0
                        .Party1 = String.Empty
                        .Party2 = String.Empty

                    End With

                    ' A missing instrument is created on the spot with the subtype text as both
                    ' name and code, logged, and then looked up again so that lngInstID holds its
                    ' new ID.
                    DataController.Instruments.StoreInstrument(objInst)

                    WriteLogEntry(strDocNum & "> Instrument not found. Added new instrument using code " & strInstrumentName & " for the name and code fields.")

                    lngInstID = GetInstIDByCode(conDest, strInstrumentName)

                End If

                Dim objDocInstr As New DocumentInstrument

                ' Book and page are read directly from the joined row, not through the cleaner,
                ' and stored as text.
                strBook = datRead("Book") & String.Empty
                strPageNum = datRead("Page") & String.Empty

                objDocInstr.DocumentId = lngDocID
                objDocInstr.InstrumentId = lngInstID
                objDocInstr.Book = strBook
                objDocInstr.Page = strPageNum

                DataController.DocumentInstruments.StoreDocumentInstrument(objDocInstr)

                ' ----Create the Receipt Item records.

                If decRecordingFee > 0 Then

                    Dim objReceiptItem As ReceiptItem
                    Dim lstReceiptItems As New List(Of ReceiptItem)

                    objReceiptItem = New ReceiptItem

                    ' The item repeats the receipt, document and instrument IDs so that it ties
                    ' all three together. Its charge equals the combined fee.
                    objReceiptItem.ReceiptID = lngReceiptID
                    objReceiptItem.DocID = lngDocID
                    objReceiptItem.InstrumentID = lngInstID
                    objReceiptItem.ChargeTotal = decRecordingFee

                    lstReceiptItems.Add(objReceiptItem)

                    DataController.receiptitem.StoreReceiptItems(lstReceiptItems)

                    strCmdText = "SELECT IDENT_CURRENT('ReceiptItems')"
                    cmdSQL.CommandText = strCmdText

                    ' Read back the same way as the receipt ID, right after storing, because both
                    ' transactions point at this item.
                    lngReceiptItemID = CInt(cmdSQL.ExecuteScalar)

                    Dim lstTrans As New List(Of Transaction)
                    Dim objTrans1 As Transaction
                    Dim objTrans2 As Transaction

                    objTrans1 = New Transaction

                    objTrans1.ReceiptID = lngReceiptID
                    objTrans1.ReceiptItemID = lngReceiptItemID
                    objTrans1.DocID = lngDocID
                    objTrans1.AccountID = 1
                    ' The two transactions balance each other. With a fee of 35.50, the Charge on
                    ' account 1 is -35.50 and the Cash on account 0 is +35.50, netting zero for
                    ' the receipt item.
                    objTrans1.Amount = decRecordingFee * -1
                    objTrans1.PaymentType = "Charge"

                    lstTrans.Add(objTrans1)

                    objTrans2 = New Transaction

                    objTrans2.ReceiptID = lngReceiptID
                    objTrans2.ReceiptItemID = lngReceiptItemID
                    objTrans2.DocID = lngDocID
                    objTrans2.AccountID = 0
                    objTrans2.Amount = decRecordingFee
                    objTrans2.PaymentType = "Cash"

                    lstTrans.Add(objTrans2)

                    DataController.transaction.StoreTransactions(lstTrans)

                End If

                ' Lets the form process pending messages between documents, so status updates
                ' appear and the window keeps responding during a long run.
                System.Windows.Forms.Application.DoEvents()

            Loop

            ' Only the reader and the commands are released here; both connections stay open for
            ' the caller.
            datRead.Close()

            cmdSource.Dispose()
            cmdComments.Dispose()
            cmdSQL.Dispose()

        End If

    End Sub

End Class
