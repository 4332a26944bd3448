' Converts legal-description rows from two CSV-backed ODBC source tables into legal records in the
' destination SQL database, for the department chosen on the form. ConvertLegals makes two passes
' that share one select command and one set of working variables. The first pass reads unplatted
' rows, builds a tract string from quarter-quarter columns and stores township, range and section
' legals. The second reads platted rows and stores subdivision, block and lot legals. In both
' passes each row is mapped to a destination document, tagged with a running sort number per
' document, cleaned by LegalTextCleaner and written through ConversionStorage, with failures
' written to the form's log.
Imports DocuPro.LegalUtil
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports MelbeLix.modConversion
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Basic Conversion"

#Region "Legals"

    ''' <summary>
    ''' Reads both source tables through conSrc and resolves department, document, subdivision and
    ''' sort values through conDest; the form's department combo box and start-document text box
    ''' must be filled in before it runs, and rows from both passes are written only after the
    ''' source document number maps to a destination document.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSelect As New OdbcCommand
        Dim cmdCommentsSelect As New OdbcCommand
        Dim cmdPlatInsert As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim drSrcPlats As OdbcDataReader
        Dim dtLegals As New DataTable
        Dim drComment As DataRow
        Dim intDeptID As Integer
        Dim intDocID As Integer
        Dim strDeptName As String
        Dim strSQL As String
        Dim strCriteria As String = String.Empty
        Dim strField As String
        Dim strDocNumber As String
        Dim strComments As String
        Dim intSort As Integer
        Dim intPlatSort As Integer
        Dim objLegal As CleanedUpLegal
        Dim dfLegal As DirtyFieldData
        Dim dfLegals As List(Of DirtyFieldData)
        Dim dtComments As DataTable
        Dim oLegal As ConversionStorage.Domain.Legal
        Dim lngCompare As Long
        Dim oUtility As DocuPro.LegalUtil.Util
        Dim oPatProvider As PatternProvider
        Dim strUnplatAcre As String
        Dim strUnplatCustom1 As String
        Dim strUnplatCustom2 As String
        Dim strUnplatCustom3 As String
        Dim strUnplatBlock As String
        Dim strUnplatLot As String
        Dim strUnplatTract As String = String.Empty
        Dim strUnplatNote As String = String.Empty
        Dim strMidNote As String = String.Empty
        Dim strPlatCity As String
        Dim strPlatSub As String
        Dim strPlatBlock As String
        Dim strPlatLot As String
        Dim strPlatNote As String = String.Empty
        Dim intSubID As Integer
        Dim intCityID As Integer
        Dim intSubdivisionID As Integer
        Dim strNote As String = String.Empty
        Dim strTwp As String
        Dim strSect As String
        Dim strRange As String
        Dim strLegal As String

        Dim strLegalKey As String = String.Empty
        ' Optional resume point; when set, only source rows whose DocNo sorts strictly after this
        ' value are converted, in both passes.
        Dim strDoc As String = txtStartDoc.Text

        'sets command connections
        cmdSelect.Connection = conSrc
        ' The comment lookups get their own command so that the main select command's reader can
        ' stay open while comments are fetched for each new document.
        cmdCommentsSelect.Connection = conSrc
        cmdPlatInsert.Connection = conDest

        'used to see if the conversion needs to display that a department needs to be selected
        mWarning = False

        ' The department name is resolved to an ID once and then used for every document lookup in
        ' both passes.
        strDeptName = cboDepartments.Text

        ' With no department selected nothing is read or written; mWarning is left True so the
        ' caller can tell that the run stopped for this reason.
        If cboDepartments.Text = "" Then
            MessageBox.Show("Please select a department from the list.", "No Department Selected")
            mWarning = True
        Else

            ' Every GetDocID call below pairs the source document number with this department ID,
            ' so the same number in another department is not matched.
            intDeptID = GetDepartmentID(conDest, strDeptName)

            ' An empty start document leaves strCriteria empty, so both SELECT statements read
            ' their whole table.
            If Not String.IsNullOrEmpty(strDoc) Then
                ' The comparison is strictly greater, so the document typed in the box is itself
                ' skipped; for example, a start value of "A100" converts "A101" but not "A100".
                ' The value passes through SqlSafe because it is joined into the SQL text.
                strCriteria = "WHERE DocNo > '" & SqlSafe(strDoc) & "' "
            End If

            ' Sorting by DocNo and then Seq keeps all rows of one document together and in
            ' sequence; the strLegalKey test below depends on this to detect the first row of each
            ' document.
            strSQL = "SELECT * FROM [dmspstr01.csv] " & strCriteria & "ORDER BY DocNo, Seq"
            cmdSelect.CommandText = strSQL
            da.SelectCommand = cmdSelect
            da.Fill(dtLegals)

            ' The reader streams the same query again row by row; all of the unplatted processing
            ' happens inside the loop that follows.
            drSrcPlats = cmdSelect.ExecuteReader

            ' Each loop pass turns one unplatted source row into one stored legal record.
            While drSrcPlats.Read
                'reinitialize
                'Clear legal field varibles
                strMidNote = String.Empty
                ' A fresh list per row keeps field values from the previous row out of the data
                ' handed to the cleaner.
                dfLegals = New List(Of DirtyFieldData)
                strField = "DocNo"
                strDocNumber = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        ' A null DocNo leaves strDocNumber empty; trimming stops padded values
                        ' from failing the document lookup and the document-change test.
                        strDocNumber = Trim(CType(drSrcPlats.Item(strField), String)) & ""
                    End If
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "DocNumber"
                    dfLegal.SingleValue = strDocNumber
                    dfLegals.Add(dfLegal)
                End If
                ' The ID is looked up for every row, not only when the document changes; a result
                ' of zero or less makes the store step below log the row instead of writing it.
                intDocID = GetDocID(conDest, strDocNumber, intDeptID)
                '==========================CITY==========================
                strField = ""
                strPlatCity = ""
                strNote = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatCity = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "City"
                    dfLegal.SingleValue = strPlatCity
                    dfLegals.Add(dfLegal)
                End If
                '========================SUBDIVISION=====================
                strField = ""
                strPlatSub = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatSub = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "Subdivision"
                    dfLegal.SingleValue = strPlatSub
                    dfLegals.Add(dfLegal)
                End If
                '========================BLOCK===========================
                strField = ""
                strPlatBlock = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatBlock = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Block"
                dfLegal.SingleValue = strPlatBlock
                dfLegals.Add(dfLegal)
                '========================LOT============================
                strField = ""
                strPlatLot = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatBlock = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Lot"
                dfLegal.SingleValue = strPlatLot
                dfLegals.Add(dfLegal)
                '=========================NOTES=============================
                strField = "Section"
                strNote = String.Empty
                ' A null Section column still adds a "Sec" entry, holding an empty string, so the
                ' cleaner always receives a section field for an unplatted row.
                If Not IsDBNull(drSrcPlats.Item(strField)) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strNote = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                ' Sec, Twp and Rge entries feed the cleaned township, range and section values
                ' that are copied into the stored legal.
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Sec"
                dfLegal.SingleValue = strNote
                dfLegals.Add(dfLegal)
                '=========================NOTES=============================
                strField = "Township"
                strNote = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strNote = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                    ' The Twp entry is added whether or not the Township column is null; null
                    ' becomes an empty string.
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "Twp"
                    dfLegal.SingleValue = strNote
                    dfLegals.Add(dfLegal)
                End If
                '=========================NOTES=============================
                strField = "Range"
                strNote = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strNote = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                    ' Range is handled the same way as Township, giving the cleaner an Rge entry
                    ' for every row.
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "Rge"
                    dfLegal.SingleValue = strNote
                    dfLegals.Add(dfLegal)
                End If

                '=========================NOTES=============================
                strNote = String.Empty
                strComments = String.Empty
                ' This branch runs only on the first row of each document, because strLegalKey
                ' holds the previous row's document number; later rows of the same document reuse
                ' the sort counter and leave the comments empty.
                If strLegalKey <> strDocNumber Then
                    ' The starting sort number comes from the destination for this document, and
                    ' the increment below is applied before the row is stored; if this returns 3,
                    ' the document's first row is stored with LegalSort 4 and its second with 5.
                    intSort = GetNextLegalSort(conDest, intDocID)
                    ' strNote was cleared just above, so this test passes and the comment query
                    ' runs for every new document number.
                    If Not strNote.Contains("LEGAL(UNPLATTED) NOTES:") Then
                        ' A new table each time keeps comments from the previous document out of
                        ' this document's text.
                        dtComments = New DataTable
                        strSQL = "SELECT Comment FROM " & _
                                "[dmspcmt01.csv] " & _
                                "WHERE DocNo = '" & SqlSafe(strDocNumber) & "' " & _
                                "AND Type = '2' ORDER BY Seq"
                        cmdCommentsSelect.CommandText = strSQL
                        da.SelectCommand = cmdCommentsSelect
                        da.Fill(dtComments)
                        ' Comments of type '2' are joined in Seq order, each followed by a space;
                        ' for example, rows "LOT A" and "EAST HALF" give "LOT A EAST HALF ".
                        For Each drComment In dtComments.Rows
                            strComments = strComments & drComment.Item("Comment") & " "
                        Next
                        ' The note gets a line break before the prefix only when it already holds
                        ' text; otherwise the prefix starts the note.
                        If Not String.IsNullOrEmpty(strNote) Then
                            strNote = strNote & System.Environment.NewLine
                            strNote = strNote & "LEGAL(UNPLATTED) NOTES: " & strComments
                        Else
                            strNote = strNote & "LEGAL(UNPLATTED) NOTES: " & strComments
                        End If
                    End If
                End If
                ' The counter goes up on every row, so rows of one document get consecutive sort
                ' numbers in source Seq order.
                intSort = intSort + 1

                '========================TEMP STRING VARIABLES=================================

                strField = ""
                strUnplatCustom1 = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatCustom1 = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Custom1"
                dfLegal.SingleValue = strUnplatCustom1
                dfLegals.Add(dfLegal)

                strField = ""
                strUnplatCustom2 = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatCustom2 = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Custom2"
                dfLegal.SingleValue = strUnplatCustom2
                dfLegals.Add(dfLegal)

                strField = ""
                strUnplatCustom3 = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatCustom2 = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Custom3"
                dfLegal.SingleValue = strUnplatCustom3
                dfLegals.Add(dfLegal)

                '========================================================================

                strField = ""
                strUnplatBlock = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatBlock = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                '========================
                strField = ""
                strUnplatLot = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatLot = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                '========================
                strField = ""
                strUnplatAcre = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strUnplatAcre = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If

                strLegal = ""
                ' The tract text is rebuilt from empty for each row, so quarter-quarter codes
                ' never carry over from the previous row.
                strUnplatTract = String.Empty
                strUnplatNote = String.Empty

                '==============================================
                If Not IsDBNull(drSrcPlats.Item("NWNE")) Then
                    ' Each non-null quarter-quarter column adds its code, separated by ", " after
                    ' the first; with only NWNE and SESW filled, the tract becomes "NW4NE4,
                    ' SE4SW4". Any non-null value adds the code, not only "P" or "T".
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NW4NE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NW4NE4"
                    End If
                    ' The value is trimmed before the compare, so a padded "P " still counts as
                    ' "P"; the flag is checked only after the code has been added to the tract.
                    If Trim(CType(drSrcPlats.Item("NWNE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NW4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NW4NE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NWNE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NW4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NW4NE4."
                        End If
                    End If
                End If
                ' The remaining fifteen column blocks repeat the NWNE pattern for their own
                ' quarter-quarter, so codes appear in the fixed column order used here rather than
                ' in map order.
                If Not IsDBNull(drSrcPlats.Item("NWSE")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NW4SE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NW4SE4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NWSE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NW4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NW4SE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NWSE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NW4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NW4SE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("NWNW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NW4NW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NW4NW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NWNW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NW4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NW4NW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NWNW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NW4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NW4NW4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("NWSW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NW4SW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NW4SW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NWSW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NW4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NW4SW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NWSW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NW4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NW4SW4."
                        End If
                    End If
                End If

                ' The SW quarter-quarters come after the four NW ones, then NE and then SE, and
                ' the list is built in exactly that order.
                If Not IsDBNull(drSrcPlats.Item("SWNE")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SW4NE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SW4NE4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SWNE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SW4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SW4NE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SWNE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SW4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SW4NE4."
                        End If
                    End If
                End If

                If Not IsDBNull(drSrcPlats.Item("SWSE")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SW4SE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SW4SE4"
                    End If

                    If Trim(CType(drSrcPlats.Item("SWSE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SW4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SW4SE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SWSE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SW4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SW4SE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("SWNW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SW4NW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SW4NW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SWNW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SW4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SW4NW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SWNW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SW4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SW4NW4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("SWSW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SW4SW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SW4SW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SWSW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SW4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SW4SW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SWSW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SW4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SW4SW4."
                        End If
                    End If
                End If
                '=======================================
                If Not IsDBNull(drSrcPlats.Item("NENE")) Then
                    ' NE quarter-quarters follow the same rule: a non-null column adds the code,
                    ' and "P" or "T" selects the matching note text.
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NE4NE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NE4NE4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NENE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NE4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NE4NE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NENE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NE4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NE4NE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("NESE")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NE4SE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NE4SE4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NESE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NE4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NE4SE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NESE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NE4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NE4SE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("NENW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NE4NW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NE4NW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NENW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NE4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NE4NW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NENW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NE4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NE4NW4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("NESW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "NE4SW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "NE4SW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("NESW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF NE4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF NE4SW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("NESW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN NE4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN NE4SW4."
                        End If
                    End If
                End If
                '==========================
                If Not IsDBNull(drSrcPlats.Item("SENE")) Then
                    ' The SE group is last, so a row with every column filled ends its tract text
                    ' with "SE4SW4".
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SE4NE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SE4NE4"
                    End If

                    If Trim(CType(drSrcPlats.Item("SENE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SE4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SE4NE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SENE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SE4NE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SE4NE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("SESE")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SE4SE4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SE4SE4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SESE"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SE4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SE4SE4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SESE"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SE4SE4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SE4SE4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("SENW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SE4NW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SE4NW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SENW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SE4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SE4NW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SENW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SE4NW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SE4NW4."
                        End If
                    End If
                End If
                If Not IsDBNull(drSrcPlats.Item("SESW")) Then
                    If String.IsNullOrEmpty(strUnplatTract) Then
                        strUnplatTract = strUnplatTract & "SE4SW4"
                    Else
                        strUnplatTract = strUnplatTract & ", " & "SE4SW4"
                    End If
                    If Trim(CType(drSrcPlats.Item("SESW"), String)) = "P" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "PART OF SE4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "PART OF SE4SW4."
                        End If
                    ElseIf Trim(CType(drSrcPlats.Item("SESW"), String)) = "T" Then
                        If String.IsNullOrEmpty(strUnplatNote) Then
                            strUnplatNote = strUnplatNote & "TRACT IN SE4SW4."
                        Else
                            strUnplatNote = strUnplatNote & ", " & "TRACT IN SE4SW4."
                        End If
                    End If
                End If
                '==========================================================================================
                If Not String.IsNullOrEmpty(strLegal) Then
                    If Not IsDBNull(drSrcPlats.Item(strLegal)) Then
                        strUnplatTract = Trim(CType(drSrcPlats.Item(strLegal), String))
                    End If
                    dfLegal = New DirtyFieldData
                    dfLegal.DataType = ConvertedDataType.String
                    dfLegal.FieldName = "Legal"
                    dfLegal.SingleValue = strUnplatTract
                    dfLegals.Add(dfLegal)
                End If

                'begin legal cleanup
                objLegal = LegalTextCleaner.Clean(dfLegals)
                oUtility = New Util
                ' The tract text is reduced to a pattern in the Tims resolution mode and stored as
                ' a 64-bit number in LegalCompare, so records can later be compared by pattern
                ' rather than by raw text.
                oPatProvider = New PatternProvider(ResolutionModes.Tims)
                ' An empty tract string, where every quarter-quarter column is null, still goes
                ' through the pattern provider.
                lngCompare = oPatProvider.GetPattern(strUnplatTract).ToInt64
                ' Unplatted legals are stored with city and subdivision IDs of zero; only the
                ' platted pass looks up a subdivision.
                intCityID = 0
                intSubdivisionID = 0
                ' The status line shows the sort number about to be stored, so it tracks the
                ' counter after this row's increment.
                UpdateStatus("Converting unplatted legal " & intSort & " for doc " & strDocNumber, False)

                ' A new Legal object per row means no value from a previous record can leak into
                ' this one.
                oLegal = New ConversionStorage.Domain.Legal()
                oLegal.DocID = intDocID
                oLegal.CityID = intCityID
                oLegal.SubdivisionID = intSubdivisionID
                ' Lot, block, township, range and section come from the cleaner's output, not from
                ' the raw column text read above.
                oLegal.Lot = objLegal.Lot
                oLegal.Block = objLegal.Block
                oLegal.Twp = objLegal.Twp
                oLegal.Rge = objLegal.Rge
                oLegal.Sec = objLegal.Sec
                ' The tract list is stored as the legal text after passing through SqlSafe.
                oLegal.Legal = modConversion.SqlSafe(strUnplatTract)
                ' Notes receives only the joined comment text, which is filled only on a
                ' document's first row, so later rows of the same document store an empty note.
                oLegal.Notes = modConversion.SqlSafe(strComments)
                oLegal.Custom1 = String.Empty
                oLegal.Custom2 = String.Empty
                oLegal.Custom3 = String.Empty
                ' LegalSort is the per-document counter from GetNextLegalSort plus the rows
                ' already seen for this document.
                oLegal.LegalSort = intSort
                oLegal.SurveyName = String.Empty
                oLegal.AbstractNumber = 0
                oLegal.Page = 0
                ' The pattern number computed from the tract text is stored here for later
                ' comparison.
                oLegal.LegalCompare = lngCompare

                ' A document ID of zero or less means the source document was not found in the
                ' destination for this department, so the row is skipped and logged.
                If intDocID > 0 Then
                    Try
                        ConversionStorage.DataController.legals.StoreLegal(oLegal)
                    Catch ex As Exception
                        ' A failure on one record is logged with its document number and the loop
                        ' goes on to the next row instead of stopping the run.
                        WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " _
                        & ex.Message)
                    Finally
                        ' Flushing after every attempted store keeps the log file current, so the
                        ' entries survive even if the run is halted partway through.
                        mLogWriter.Flush()
                    End Try
                Else
                    ' This entry omits the document number, so it cannot be traced back to a
                    ' source row from the log alone.
                    WriteLogEntry("No document found for legal entry")
                End If
                ' Recording the document number lets the next row detect whether it starts a new
                ' document.
                strLegalKey = strDocNumber
            End While

            ' The reader must be closed before the same command runs the platted query on this
            ' connection.
            drSrcPlats.Close()
            ' Resetting the key makes the first platted row of every document fetch a new starting
            ' sort, even when it matches the last unplatted document.
            strLegalKey = String.Empty

            ' The platted table is read with the same DocNo filter and DocNo, Seq ordering, so
            ' both passes cover the same resume range and group rows by document.
            strSQL = "SELECT * FROM [dmsplbs01.csv] " & strCriteria & "ORDER BY DocNo, Seq"
            cmdSelect.CommandText = strSQL
            ' The select command is reused with new text; the unplatted reader was closed above,
            ' so it can run again.
            drSrcPlats = cmdSelect.ExecuteReader

            While drSrcPlats.Read
                'reinitialize
                intCityID = 0
                ' All working strings are cleared at the top of each platted row because the
                ' variables are shared with the first pass and with earlier rows.
                strPlatCity = String.Empty
                strPlatSub = String.Empty
                strPlatBlock = String.Empty
                strPlatLot = String.Empty
                strTwp = String.Empty
                strSect = String.Empty
                strRange = String.Empty
                strLegal = String.Empty
                strNote = String.Empty
                ' Each platted row starts with its own field list for the cleaner.
                dfLegals = New List(Of DirtyFieldData)

                strField = "DocNo"
                strDocNumber = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        ' A null DocNo gives an empty document number; its DocNumber entry is
                        ' still added to the cleaner's list.
                        strDocNumber = Trim(CType(drSrcPlats.Item(strField), String)) & ""
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "DocNumber"
                dfLegal.SingleValue = strDocNumber
                dfLegals.Add(dfLegal)

                ' Platted rows are tied to destination documents the same way as unplatted rows,
                ' by document number and department.
                intDocID = GetDocID(conDest, strDocNumber, intDeptID)

                '=========================NOTES=============================
                strNote = String.Empty
                strComments = String.Empty
                ' Only the first platted row of each document fetches comments and a fresh
                ' starting sort; later rows reuse them.
                If strLegalKey <> strDocNumber Then
                    ' The sort is fetched from the destination after that document's unplatted
                    ' legals have already been written, so platted sort numbers come from a
                    ' separate query instead of continuing the first pass's counter.
                    intPlatSort = GetNextLegalSort(conDest, intDocID)
                    If Not strNote.Contains("LEGAL(PLATTED) NOTES:") Then
                        dtComments = New DataTable
                        strSQL = "SELECT Comment FROM " & _
                                "[dmspcmt01.csv] " & _
                                "WHERE DocNo = '" & SqlSafe(strDocNumber) & "' " & _
                                "AND Type = '2' ORDER BY Seq"
                        cmdCommentsSelect.CommandText = strSQL
                        da.SelectCommand = cmdCommentsSelect
                        da.Fill(dtComments)
                        ' The same type-'2' comments are read here as in the first pass and joined
                        ' with a trailing space after each one.
                        For Each drComment In dtComments.Rows
                            strComments = strComments & drComment.Item("Comment") & " "
                        Next
                        ' In this pass the note text itself, with its "LEGAL(PLATTED) NOTES:"
                        ' prefix, is what gets stored, not the bare comment text.
                        If Not String.IsNullOrEmpty(strNote) Then
                            strNote = strNote & System.Environment.NewLine
                            strNote = strNote & "LEGAL(PLATTED) NOTES: " & strComments
                        Else
                            strNote = strNote & "LEGAL(PLATTED) NOTES: " & strComments
                        End If
                    End If
                End If
                ' As in the first pass, the counter is raised before storing, so the first platted
                ' row gets one more than the value fetched.
                intPlatSort = intPlatSort + 1

                '==========================CITY==========================
                strField = ""
                strPlatCity = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatCity = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "City"
                dfLegal.SingleValue = strPlatCity
                dfLegals.Add(dfLegal)
                '========================SUBDIVISION=====================
                strField = "Subdiv"
                ' The Subdiv column is the only source of the subdivision name, which is later
                ' resolved to a destination ID.
                strPlatSub = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        ' A null Subdiv leaves an empty name, which is then looked up as it
                        ' stands.
                        strPlatSub = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Subdivision"
                dfLegal.SingleValue = strPlatSub
                dfLegals.Add(dfLegal)
                '========================BLOCK===========================
                strField = "Block"
                strPlatBlock = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        ' Block and Lot are read from source columns of the same names and handed
                        ' to the cleaner as raw text.
                        strPlatBlock = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Block"
                dfLegal.SingleValue = strPlatBlock
                dfLegals.Add(dfLegal)
                '========================LOT============================
                strField = "Lot"
                strPlatLot = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        ' The lot text is trimmed here; any further normalising is left to
                        ' LegalTextCleaner.
                        strPlatLot = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Lot"
                dfLegal.SingleValue = strPlatLot
                dfLegals.Add(dfLegal)
                '=========================NOTES=============================
                strField = ""
                strPlatNote = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSrcPlats.Item(strField)) Then
                        strPlatNote = Trim(CType(drSrcPlats.Item(strField), String))
                    End If
                End If
                dfLegal = New DirtyFieldData
                dfLegal.DataType = ConvertedDataType.String
                dfLegal.FieldName = "Notes"
                dfLegal.SingleValue = strPlatNote
                dfLegals.Add(dfLegal)

                'begin legal cleanup
                objLegal = LegalTextCleaner.Clean(dfLegals)
                ' The subdivision is matched by the cleaned name, passed as a code, so spelling
                ' fixes made by the cleaner affect which ID is found.
                intSubID = GetSubIDByCode(conDest, objLegal.SubdivisionName)
                UpdateStatus("Converting platted legal " & intPlatSort & " for doc " & strDocNumber, False)
                ' A new Legal object is built per platted row, with only platted fields filled
                ' from the source.
                oLegal = New ConversionStorage.Domain.Legal()
                oLegal.DocID = intDocID
                ' intCityID is reset to zero at the top of each row and is not changed, so platted
                ' legals carry city ID zero.
                oLegal.CityID = intCityID
                ' The looked-up subdivision ID is stored as returned, whether or not a match was
                ' found.
                oLegal.SubdivisionID = intSubID
                oLegal.Lot = objLegal.Lot
                oLegal.Block = objLegal.Block
                ' Township, range, section and legal text stay empty for platted records; those
                ' values belong to the unplatted pass.
                oLegal.Twp = String.Empty
                oLegal.Rge = String.Empty
                oLegal.Sec = String.Empty
                oLegal.Legal = String.Empty
                ' The stored note is the prefixed comment text, present only on the first platted
                ' row of each document.
                oLegal.Notes = strNote
                oLegal.Custom1 = String.Empty
                oLegal.Custom2 = String.Empty
                oLegal.Custom3 = String.Empty
                ' Platted rows get their own counter, so their sort numbers restart from the
                ' destination value for each document.
                oLegal.LegalSort = intPlatSort
                oLegal.SurveyName = String.Empty
                oLegal.AbstractNumber = 0
                oLegal.Page = 0
                ' LegalCompare is zero for platted rows because no tract text is turned into a
                ' pattern in this pass.
                oLegal.LegalCompare = 0

                ' Rows whose document was not found are logged and not written, the same rule as
                ' in the first pass.
                If intDocID > 0 Then
                    Try
                        ConversionStorage.DataController.legals.StoreLegal(oLegal)
                    Catch ex As Exception
                        WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " _
                        & ex.Message)
                    Finally
                        ' The log is flushed after each platted store attempt, whether it succeeds
                        ' or fails.
                        mLogWriter.Flush()
                    End Try
                Else
                    WriteLogEntry("No Document found for legal entry")
                End If
                ' Saving the document number lets the next platted row decide whether to fetch new
                ' comments and a new starting sort.
                strLegalKey = strDocNumber
            End While
            ' Closing the second reader frees the source connection before the commands are
            ' disposed.
            drSrcPlats.Close()

            'dispose objects
            cmdSelect.Dispose()
            ' The commands are disposed only on the path where a department was chosen; the
            ' connections themselves belong to the caller and stay open.
            cmdCommentsSelect.Dispose()
            cmdPlatInsert.Dispose()
        End If
    End Sub

#End Region

#End Region

End Class
