' Copies marriage license records from an OLE DB source into a SQL Server destination, one source
' row at a time. For each row of the joined source query, the raw column text is packed into
' DirtyFieldData lists. Those lists are normalised by MarriageLicenseTextCleaner and
' MarriagePartyTextCleaner, mapped onto domain objects and written through the ConversionStorage
' data controllers. Identity values read after each store link the rows together: the license ID
' goes onto both parties and the witnesses, and each party ID goes onto that party's parents. Race
' and end-reason lookup rows are added when no match exists, and direct SQL inserts write parents,
' witnesses and the officiating official.
Imports System.Data.OleDb
Imports System.Data.SqlClient

Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Works through every row of the joined source query in one pass. For each row it writes to
    ''' the destination in a fixed order: license, bride, bride's parents, groom, groom's parents,
    ''' witnesses, official. The order matters because each later write needs an identity value
    ''' produced by an earlier one. This method opens no transaction of its own and neither opens
    ''' nor closes either connection, so an exception partway through leaves earlier writes in place
    ''' as far as this code goes.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        ' Drives the main joined query through a forward-only reader that stays open on conSrc for
        ' the whole loop.
        Dim cmdNames As New OleDbCommand
        ' Reused for all four parent lookups per record; only its CommandText changes between
        ' them.
        Dim cmdParents As New OleDbCommand
        ' Carries every statement this method sends to the destination: identity reads, lookup-row
        ' inserts, and parent, witness and official inserts. Each use sets CommandText immediately
        ' before executing, so no statement runs with leftover text as long as that pattern is
        ' kept.
        Dim cmdInsertNames As New SqlCommand
        ' One adapter serves all parent lookups. Its SelectCommand is reassigned each time and
        ' each Fill targets a fresh DataTable, so rows from one lookup never mix into another.
        Dim da As New OleDbDataAdapter
        Dim rdr As OleDbDataReader
        Dim dt As New DataTable

        cmdNames.Connection = conSrc                    ' connection for Names query
        cmdParents.Connection = conSrc                  ' connection for Parents query
        cmdInsertNames.Connection = conDest             ' connection for insert query


        ' VS_Marriage_Custom drives the row set, and both joins are LEFT JOINs. A custom row with
        ' no match in VS_Marriage or DOC still converts; its ApplDate, IssueDate, ExpireDate,
        ' EffectDate, user_doc_no and recorded_date come back as DBNull and end up as empty
        ' strings below. The custom table's columns use descriptive names with spaces and colons,
        ' which is why they are read by those exact strings later. Renaming a source column makes
        ' the matching reader lookup throw.
        Dim sSql As String = "SELECT VS_Marriage_Custom.*, " & _
                        "VS_Marriage.ApplDate, " & _
                        "VS_Marriage.IssueDate, " & _
                        "VS_Marriage.ExpireDate, " & _
                        "VS_Marriage.EffectDate, " & _
                        "user_doc_no, " & _
                        "recorded_date " & _
          "FROM VS_Marriage_Custom " & _
          "LEFT JOIN VS_Marriage ON VS_Marriage_Custom.doc_no = VS_Marriage.doc_no " & _
          "LEFT JOIN DOC ON VS_Marriage_Custom.doc_no = DOC.doc_no"
        cmdNames.CommandText = sSql
        ' ExecuteReader needs conSrc to be open already; nothing here opens it.
        rdr = cmdNames.ExecuteReader

        ' Each iteration converts one source row completely before Read advances. There is no
        ' per-row error handling, so one failing row ends the loop and the rows after it are not
        ' converted.
        Do While rdr.Read

            ' ====================================================
            ' start conversion of marriage license record
            ' ====================================================

            Dim nDocNo As Integer = Val(rdr("doc_no") & "")

            ' Each field below follows the same pattern. The column name is a literal, so the
            ' IsNullOrEmpty test on it passes. The value stays String.Empty when the column holds
            ' DBNull and otherwise is the trimmed text. An empty string therefore means either a
            ' null or an all-blank column, and the cleaners receive the two the same way.
            Dim sDocID As String = "user_doc_no"
            Dim sDocIDValue As String = String.Empty
            If Not String.IsNullOrEmpty(sDocID) Then
                If Not IsDBNull(rdr(sDocID)) Then sDocIDValue = Trim(CStr(rdr(sDocID)))
            End If

            ' Date columns arrive here as text from CStr, so their format follows the current
            ' culture's Date-to-String conversion rather than the source's storage. The cleaner
            ' receives that text tagged as ConvertedDataType.Date.
            Dim sApplDate As String = "ApplDate"
            Dim sApplDateValue As String = String.Empty
            If Not String.IsNullOrEmpty(sApplDate) Then
                If Not IsDBNull(rdr(sApplDate)) Then sApplDateValue = Trim(CStr(rdr(sApplDate)))
            End If

            ' EffectDate is the value passed on as MarriageDate below.
            Dim sEffectDate As String = "EffectDate"
            Dim sEffectDateValue As String = String.Empty
            If Not String.IsNullOrEmpty(sEffectDate) Then
                If Not IsDBNull(rdr(sEffectDate)) Then sEffectDateValue = Trim(CStr(rdr(sEffectDate)))
            End If

            Dim sIssueDate As String = "IssueDate"
            Dim sIssueDateValue As String = String.Empty
            If Not String.IsNullOrEmpty(sIssueDate) Then
                If Not IsDBNull(rdr(sIssueDate)) Then sIssueDateValue = Trim(CStr(rdr(sIssueDate)))
            End If

            Dim sRecordedDate As String = "recorded_date"
            Dim sRecordedDateValue As String = String.Empty
            If Not String.IsNullOrEmpty(sRecordedDate) Then
                If Not IsDBNull(rdr(sRecordedDate)) Then sRecordedDateValue = Trim(CStr(rdr(sRecordedDate)))
            End If

            ' The column name matches the source header exactly, including the colon and
            ' parentheses. The value is passed on raw, with no mapping of its wording here.
            Dim sCeremonyType As String = "Ceremony: Type (Religious or Civil)"
            Dim sCeremonyTypeValue As String = String.Empty
            If Not String.IsNullOrEmpty(sCeremonyType) Then
                If Not IsDBNull(rdr(sCeremonyType)) Then sCeremonyTypeValue = Trim(CStr(rdr(sCeremonyType)))
            End If


            ' Collects one DirtyFieldData per license field for this row. A new list is built each
            ' iteration, so nothing from the previous record reaches the cleaner's input.
            Dim _lstLicenseDirtyRaw As List(Of DirtyFieldData) = New List(Of DirtyFieldData)

            ' This single variable is reused for every entry. Each block assigns a new instance
            ' before filling it, so the entries already in a list stay distinct objects.
            Dim _currentDirty As DirtyFieldData = Nothing

            ' Each entry pairs a destination field name with the raw text and the type the text
            ' should be read as. The field name strings are what the cleaner receives, so changing
            ' one changes its input.
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "DocNumber"
            _currentDirty.SingleValue = sDocIDValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "ApplicationDate"
            _currentDirty.SingleValue = sApplDateValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "MarriageDate"
            _currentDirty.SingleValue = sEffectDateValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "IssueDate"
            _currentDirty.SingleValue = sIssueDateValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "RecordedDate"
            _currentDirty.SingleValue = sRecordedDateValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "CeremonyType"
            _currentDirty.SingleValue = sCeremonyTypeValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            ' Relationship is read apart from the other fields because of the extra normalisation
            ' step that follows.
            Dim sRelationship As String = "Relationship"
            Dim sRelationshipValue As String = String.Empty
            If Not String.IsNullOrEmpty(sRelationship) Then
                If Not IsDBNull(rdr(sRelationship)) Then sRelationshipValue = Trim(CStr(rdr(sRelationship)))
            End If
            ' A stored "NONE" is treated like a missing value: both end up as String.Empty before
            ' reaching the cleaner. The comparison runs on the trimmed text, so a padded " NONE "
            ' is cleared too. Or evaluates both sides, which has no effect here because neither
            ' side has side effects.
            If String.IsNullOrEmpty(sRelationshipValue) Or sRelationshipValue = "NONE" Then
                sRelationshipValue = String.Empty
            End If

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "HowRelated"
            _currentDirty.SingleValue = sRelationshipValue
            _lstLicenseDirtyRaw.Add(_currentDirty)


            Dim sCeremonyCounty As String = "Ceremony: County"
            Dim sCeremonyCountyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sCeremonyCounty) Then
                If Not IsDBNull(rdr(sCeremonyCounty)) Then sCeremonyCountyValue = Trim(CStr(rdr(sCeremonyCounty)))
            End If

            Dim sCeremonyCity As String = "Ceremony: City, Village, or Town"
            Dim sCeremonyCityValue As String = String.Empty
            If Not String.IsNullOrEmpty(sCeremonyCity) Then
                If Not IsDBNull(rdr(sCeremonyCity)) Then sCeremonyCityValue = Trim(CStr(rdr(sCeremonyCity)))
            End If

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "CeremonyCounty"
            _currentDirty.SingleValue = sCeremonyCountyValue
            _lstLicenseDirtyRaw.Add(_currentDirty)


            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "CeremonyCity"
            _currentDirty.SingleValue = sCeremonyCityValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            ' The post-marriage address columns become the license's residence fields. The state
            ' stays as text here and is turned into an ID only after cleaning.
            Dim sResidenceStreet As String = "Post Marriage: Street Address"
            Dim sResidenceStreetValue As String = String.Empty
            If Not String.IsNullOrEmpty(sResidenceStreet) Then
                If Not IsDBNull(rdr(sResidenceStreet)) Then sResidenceStreetValue = Trim(CStr(rdr(sResidenceStreet)))
            End If

            Dim sResidenceCity As String = "Post Marriage: City"
            Dim sResidenceCityValue As String = String.Empty
            If Not String.IsNullOrEmpty(sResidenceCity) Then
                If Not IsDBNull(rdr(sResidenceCity)) Then sResidenceCityValue = Trim(CStr(rdr(sResidenceCity)))
            End If

            Dim sResidenceState As String = "Post Marriage: State"
            Dim sResidenceStateValue As String = String.Empty
            If Not String.IsNullOrEmpty(sResidenceState) Then
                If Not IsDBNull(rdr(sResidenceState)) Then sResidenceStateValue = Trim(CStr(rdr(sResidenceState)))
            End If

            Dim sResidenceZipCode As String = "Post Marriage: Zipcode"
            Dim sResidenceZipCodeValue As String = String.Empty
            If Not String.IsNullOrEmpty(sResidenceZipCode) Then
                If Not IsDBNull(rdr(sResidenceZipCode)) Then sResidenceZipCodeValue = Trim(CStr(rdr(sResidenceZipCode)))
            End If

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceStreet"
            _currentDirty.SingleValue = sResidenceStreetValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceCity"
            _currentDirty.SingleValue = sResidenceCityValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceState"
            _currentDirty.SingleValue = sResidenceStateValue
            _lstLicenseDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceZip"
            _currentDirty.SingleValue = sResidenceZipCodeValue
            _lstLicenseDirtyRaw.Add(_currentDirty)


            ' Reports progress before the cleaner and the stores run, so the status names the
            ' record being worked on if one of them fails. The text uses the raw user_doc_no,
            ' which is empty when that column was null.
            UpdateStatus("Converting marriage license " & sDocIDValue, False)

            Dim _cleanedUp As CleanedUpMarriageLicense
            ' The cleaner turns the whole dirty list into one CleanedUpMarriageLicense. Every
            ' later license value comes from that object, not from the raw strings above.
            _cleanedUp = MarriageLicenseTextCleaner.Clean(_lstLicenseDirtyRaw)

            Dim _license As ConversionStorage.Domain.MarriageLicense
            Dim _lstLicenseEntities As List(Of ConversionStorage.Domain.MarriageLicense) = New List(Of ConversionStorage.Domain.MarriageLicense)

            _license = New ConversionStorage.Domain.MarriageLicense()

            ' DocID is looked up on the destination by the cleaned license number, so its value
            ' depends on what the destination already holds for that number. The result of
            ' GetDocID is used as returned.
            _license.DocID = GetDocID(conDest, _cleanedUp.LicenseNumber)
            ' Receipt, issuer and recorded-document references have no source in this conversion
            ' and are set to 0. Title and location texts are set to String.Empty.
            _license.ReceiptID = 0
            _license.LicenseNumber = _cleanedUp.LicenseNumber
            _license.IssuedBy = 0
            _license.ApplicationDate = _cleanedUp.ApplicationDate
            _license.IssuedByCounty = _cleanedUp.IssuedByCounty
            _license.CeremonyCounty = _cleanedUp.IssuedByCounty
            _license.CeremonyType = _cleanedUp.CeremonyType
            _license.RecordedDocID = 0
            ' No dirty entry above carries this flag directly; its value is whatever the cleaned
            ' result holds.
            _license.AreApplicantsRelated = _cleanedUp.AreApplicantsRelated
            _license.HowRelated = _cleanedUp.HowRelated
            _license.IssuedByTitle = String.Empty
            _license.MarriageLocation = String.Empty
            _license.CeremonyCity = _cleanedUp.CeremonyCity
            _license.CeremonyState = _cleanedUp.CeremonyState
            _license.RecordeByTitle = String.Empty
            _license.MarriageDate = _cleanedUp.MarriageDate
            _license.ResidenceStreet = _cleanedUp.ResidenceStreet
            _license.ResidenceCity = _cleanedUp.ResidenceCity
            ' ResidenceState is stored as the ID that GetStateID returns for the cleaned state
            ' text, not as the text itself.
            _license.ResidenceState = GetStateID(conDest, _cleanedUp.ResidenceState)
            _license.ResidenceZip = _cleanedUp.ResidenceZip
            _license.RecordedDate = _cleanedUp.RecordedDate


            ' StoreLicenses takes a list, so the single license is wrapped in a one-element list.
            ' Because the list is new for each record, each call writes only this row's license.
            _lstLicenseEntities.Add(_license)

            ' store the cleaned up entities in the DB
            ConversionStorage.DataController.MarriageLicense.StoreLicenses(_lstLicenseEntities)

            Dim nLicenseID As Integer

            ' get license ID for party setup
            sSql = "SELECT IDENT_CURRENT('MarriageLicenses')"
            ' IDENT_CURRENT returns the last identity value generated for MarriageLicenses in any
            ' session, and that value is taken as the ID of the license just stored. It must be
            ' read after StoreLicenses and before anything else inserts into that table. A null
            ' result becomes "" and Val turns it into 0.
            cmdInsertNames.CommandText = sSql
            nLicenseID = Val(cmdInsertNames.ExecuteScalar & "")

            ' ====================================================
            ' Setup bride party
            ' ====================================================

            Dim _lstPartyDirtyRaw As List(Of DirtyFieldData) = New List(Of DirtyFieldData)


            ' The bride's fields go into their own list. Field names such as ResidenceCounty and
            ' BirthPlace are shared with the groom's list, so within the lists only the values and
            ' the Type entry added last tell the two parties apart.
            Dim sBrideResidenceCounty As String = "Bride: Residence County"
            Dim sBrideResidenceCountyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideResidenceCounty) Then
                If Not IsDBNull(rdr(sBrideResidenceCounty)) Then sBrideResidenceCountyValue = Trim(CStr(rdr(sBrideResidenceCounty)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceCounty"
            _currentDirty.SingleValue = sBrideResidenceCountyValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBrideBirthCity As String = "Bride: Birth City"
            Dim sBrideBirthCityValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideBirthCity) Then
                If Not IsDBNull(rdr(sBrideBirthCity)) Then sBrideBirthCityValue = Trim(CStr(rdr(sBrideBirthCity)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "BirthPlace"
            _currentDirty.SingleValue = sBrideBirthCityValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBrideRace As String = "Bride: Race"
            Dim sBrideRaceValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideRace) Then
                If Not IsDBNull(rdr(sBrideRace)) Then sBrideRaceValue = Trim(CStr(rdr(sBrideRace)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "Race"
            _currentDirty.SingleValue = sBrideRaceValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBridePrev As String = "Bride: Number of Previous Marriages (1,2,3,...)"
            Dim nBridePrev As Integer = 0
            If Not String.IsNullOrEmpty(sBridePrev) Then
                ' A DBNull column is skipped by the test. Text with no leading number gives 0, and
                ' leading digits are kept, so "2 (two)" reads as 2.
                If Not IsDBNull(rdr(sBridePrev)) Then nBridePrev = Val(rdr(sBridePrev) & "")
            End If
            ' The source holds the number of previous marriages, and adding 1 makes MarriageCount
            ' include this marriage. A null or non-numeric value gives 0 + 1 = 1, while "2" gives
            ' 2 + 1 = 3.
            nBridePrev += 1
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Numeric
            _currentDirty.FieldName = "MarriageCount"
            ' The count is sent as its string form so it fits SingleValue, and it is tagged
            ' Numeric for the cleaner.
            _currentDirty.SingleValue = CStr(nBridePrev)
            _lstPartyDirtyRaw.Add(_currentDirty)

            ' The header names an MM/DD/YYYY layout, but the text is passed on unchanged; no
            ' parsing happens here.
            Dim sBrideLastEnd As String = "Bride: Last Marriage: End Date (MM/DD/YYYY)"
            Dim sBrideLastEndValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideLastEnd) Then
                If Not IsDBNull(rdr(sBrideLastEnd)) Then sBrideLastEndValue = Trim(CStr(rdr(sBrideLastEnd)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "DateEnded"
            _currentDirty.SingleValue = sBrideLastEndValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBrideEndReason As String = "Bride: Last Marriage: Death, Dissolution or Invalidity"
            Dim sBrideEndReasonValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideEndReason) Then
                If Not IsDBNull(rdr(sBrideEndReason)) Then sBrideEndReasonValue = Trim(CStr(rdr(sBrideEndReason)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "EndReason"
            _currentDirty.SingleValue = sBrideEndReasonValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBrideLastMarriageCounty As String = "Bride: Last Marriage: County"
            Dim sBrideLastMarriageCountyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideLastMarriageCounty) Then
                If Not IsDBNull(rdr(sBrideLastMarriageCounty)) Then sBrideLastMarriageCountyValue = Trim(CStr(rdr(sBrideLastMarriageCounty)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousMarriageLocation"
            _currentDirty.SingleValue = sBrideLastMarriageCountyValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            ' Both previous names and post-marriage names are collected. After cleaning, the
            ' previous name wins for the party's main name fields, and the post-marriage name
            ' fills in only where the previous one is empty.
            Dim sBridePrevLastName As String = "Bride: Previous Last Name"
            Dim sBridePrevLastNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePrevLastName) Then
                If Not IsDBNull(rdr(sBridePrevLastName)) Then sBridePrevLastNameValue = Trim(CStr(rdr(sBridePrevLastName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousLastName"
            _currentDirty.SingleValue = sBridePrevLastNameValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBridePrevFirstName As String = "Bride: Previous First Name"
            Dim sBridePrevFirstNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePrevFirstName) Then
                If Not IsDBNull(rdr(sBridePrevFirstName)) Then sBridePrevFirstNameValue = Trim(CStr(rdr(sBridePrevFirstName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousFirstName"
            _currentDirty.SingleValue = sBridePrevFirstNameValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBridePrevMiddleName As String = "Bride: Previous Middle Name"
            Dim sBridePrevMiddleNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePrevMiddleName) Then
                If Not IsDBNull(rdr(sBridePrevMiddleName)) Then sBridePrevMiddleNameValue = Trim(CStr(rdr(sBridePrevMiddleName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousMiddleName"
            _currentDirty.SingleValue = sBridePrevMiddleNameValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            ' Post-marriage names are sent as AltLastName, AltFirstName and AltMiddleName. After
            ' cleaning they are also copied unchanged onto the party's Alt fields.
            Dim sBridePostLast As String = "Post Marriage: Bride: Last Name"
            Dim sBridePostLastValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePostLast) Then
                If Not IsDBNull(rdr(sBridePostLast)) Then sBridePostLastValue = Trim(CStr(rdr(sBridePostLast)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltLastName"
            _currentDirty.SingleValue = sBridePostLastValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBridePostFirst As String = "Post Marriage: Bride: First Name"
            Dim sBridePostFirstValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePostFirst) Then
                If Not IsDBNull(rdr(sBridePostFirst)) Then sBridePostFirstValue = Trim(CStr(rdr(sBridePostFirst)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltFirstName"
            _currentDirty.SingleValue = sBridePostFirstValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBridePostMiddle As String = "Post Marriage: Bride: Middle Name"
            Dim sBridePostMiddleValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBridePostMiddle) Then
                If Not IsDBNull(rdr(sBridePostMiddle)) Then sBridePostMiddleValue = Trim(CStr(rdr(sBridePostMiddle)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltMiddleName"
            _currentDirty.SingleValue = sBridePostMiddleValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            ' The Y/N indicator is passed as plain text. HasFelonyConviction takes whatever form
            ' the cleaned result gives it.
            Dim sBrideHasFelony As String = "Bride: Felon Indicator (Y/N)"
            Dim sBrideHasFelonyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideHasFelony) Then
                If Not IsDBNull(rdr(sBrideHasFelony)) Then sBrideHasFelonyValue = Trim(CStr(rdr(sBrideHasFelony)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "HasFelonyConviction"
            _currentDirty.SingleValue = sBrideHasFelonyValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            Dim sBrideFelonyLoc As String = "Bride: Felony Jurisdiction"
            Dim sBrideFelonyLocValue As String = String.Empty
            If Not String.IsNullOrEmpty(sBrideFelonyLoc) Then
                If Not IsDBNull(rdr(sBrideFelonyLoc)) Then sBrideFelonyLocValue = Trim(CStr(rdr(sBrideFelonyLoc)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "FelonyLocation"
            _currentDirty.SingleValue = sBrideFelonyLocValue
            _lstPartyDirtyRaw.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Numeric
            _currentDirty.FieldName = "Type"
            ' CStr on an enum member gives its underlying number as text, not the member name,
            ' which fits the Numeric tag on this entry.
            _currentDirty.SingleValue = CStr(PartyType.Bride)
            _lstPartyDirtyRaw.Add(_currentDirty)

            ' clean up party text
            Dim _cleanedUpParty As CleanedUpMarriageParty
            ' Cleaning runs once per party list. The domain object below takes its Type from the
            ' cleaned result's PartyType.
            _cleanedUpParty = MarriagePartyTextCleaner.Clean(_lstPartyDirtyRaw)

            '' create domain object
            Dim _party As ConversionStorage.Domain.MarriageParty
            Dim _lstParties As List(Of ConversionStorage.Domain.MarriageParty) = New List(Of ConversionStorage.Domain.MarriageParty)

            ' get end reason ID for previous marriage
            Dim nEndReasonID As Integer
            ' A lookup result of 0 is treated as no matching MarriageEndReasons row. An empty
            ' reason takes the same path as any other unmatched text.
            nEndReasonID = GetEndReasonID(conDest, _cleanedUpParty.PreviousEndReason)
            If nEndReasonID = 0 Then
                ' end reason is not defined in table or not matched, add the new value
                sSql = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES ('" & SqlSafe(_cleanedUpParty.PreviousEndReason) & "', 1)"
                ' The new reason is inserted as active, and then the same lookup runs again to
                ' fetch the ID the destination assigned. If that second lookup also returns 0, 0
                ' is what the party receives.
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
                nEndReasonID = GetEndReasonID(conDest, _cleanedUpParty.PreviousEndReason)
            End If

            ' get race ID
            Dim nRaceID As Integer
            ' Races follow the same lookup, insert and lookup-again pattern as end reasons,
            ' against MarriageRaces.
            nRaceID = GetRaceID(conDest, _cleanedUpParty.Race)
            If nRaceID = 0 Then
                ' race not defined or matched, add the new value
                sSql = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES ('" & SqlSafe(_cleanedUpParty.Race) & "', 1)"
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
                nRaceID = GetRaceID(conDest, _cleanedUpParty.Race)
            End If

            _party = New ConversionStorage.Domain.MarriageParty
            With _party
                ' Both parties of a record share the license ID read right after StoreLicenses.
                .LicenseID = nLicenseID
                .Type = _cleanedUpParty.PartyType
                ' If PrevLastName is empty and AltLastName is filled, LastName becomes
                ' AltLastName. If PrevLastName is filled, it is used, and AltLastName is kept only
                ' in the Alt field below. Each name part is decided separately, so a party can end
                ' up with a previous first name and a post-marriage middle name.
                .LastName = If(String.IsNullOrEmpty(_cleanedUpParty.PrevLastName), _cleanedUpParty.AltLastName, _cleanedUpParty.PrevLastName)
                .FirstName = If(String.IsNullOrEmpty(_cleanedUpParty.PrevFirstName), _cleanedUpParty.AltFirstName, _cleanedUpParty.PrevFirstName)
                .MiddleName = If(String.IsNullOrEmpty(_cleanedUpParty.PrevMiddleName), _cleanedUpParty.AltMiddleName, _cleanedUpParty.PrevMiddleName)
                .MarrigeCount = _cleanedUpParty.MarriageCount
                ' Fields with no source column in this conversion are set explicitly to
                ' String.Empty or 0, so every property has a defined value when the store call
                ' runs.
                .CourtType = String.Empty
                ' The cleaned residence county comes back as County and is stored as
                ' ResidenceCounty.
                .ResidenceCounty = _cleanedUpParty.County
                .BirthPlace = _cleanedUpParty.BirthPlace
                .RaceID = nRaceID
                .DateEnded = _cleanedUpParty.DateEnded
                .EndReasonID = nEndReasonID
                .MaidenName = String.Empty
                .MaritalStatus = String.Empty
                .ProofDescription = String.Empty
                .MaritalStatusID = 0
                .SSN = String.Empty
                .PreviousMarriageLocation = _cleanedUpParty.PreviousMarriageLocation
                .FatherBirthLocation = String.Empty
                .FatherName = String.Empty
                .FatherPOB = 0
                .MotherBirthLocation = String.Empty
                .MotherName = String.Empty
                .MotherPOB = 0
                .Street = String.Empty
                .City = String.Empty
                .State = 0
                .Zip = String.Empty
                .AltCity = String.Empty
                .AltCounty = String.Empty
                .BirthName = String.Empty
                .AltFirstName = _cleanedUpParty.AltFirstName
                .AltMiddleName = _cleanedUpParty.AltMiddleName
                .AltLastName = _cleanedUpParty.AltLastName
                ' FelonlyLocation is the cleaned result's property name as it stands.
                .FelonyLocation = _cleanedUpParty.FelonlyLocation
                .HasFelonyConviction = _cleanedUpParty.HasFelonyConviction
            End With

            _lstParties.Add(_party)
            ' This uses the same one-element list pattern as the license. The following
            ' IDENT_CURRENT on MarriageParties gives the bride's party ID. It must be read before
            ' the groom is stored, or it would return the groom's ID instead.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(_lstParties)
            sSql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdInsertNames.CommandText = sSql
            ' A null identity result becomes "" and then 0 through Val, and the parent rows below
            ' would carry that 0.
            Dim nPartyID As Integer = Val(cmdInsertNames.ExecuteScalar & "")

            Dim drParentData As DataRow


            ' In VS_PARTY_PARENTS the bride's parents are the rows with section 2 and the groom's
            ' are those with section 1. Rows with rec_type 'F' are stored with Type 1 and rows
            ' with 'M' with Type 2. The doc_no is concatenated as a number, so a null doc_no that
            ' became 0 queries document 0.
            Dim dtBrideFathers As New DataTable
            sSql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & nDocNo & " AND section = 2 and rec_type = 'F'"
            cmdParents.CommandText = sSql
            da.SelectCommand = cmdParents
            ' Fill reads every matching row into this new table before the loop below starts.
            da.Fill(dtBrideFathers)

            ' A record may have any number of father rows, including none. Each row with a
            ' non-empty trimmed last name becomes one MarriagePartyParents row; rows whose last
            ' name is null or blank are skipped even if first or middle names are present. A
            ' missing first or middle name is stored as an empty string.
            For Each drParentData In dtBrideFathers.Rows
                Dim sFirstName As String = ""
                Dim sMiddleName As String = ""
                Dim sLastName As String = ""
                ' Trim takes the column value through an implicit conversion to String. A DBNull
                ' would fail that conversion, which is why each column is tested first.
                If Not IsDBNull(drParentData("FirstName")) Then sFirstName = Trim(drParentData("FirstName"))
                If Not IsDBNull(drParentData("MiddleName")) Then sMiddleName = Trim(drParentData("MiddleName"))
                If Not IsDBNull(drParentData("LastName")) Then sLastName = Trim(drParentData("LastName"))
                If Not String.IsNullOrEmpty(sLastName) Then
                    ' add parent
                    sSql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & nPartyID & ", '" & SqlSafe(sFirstName) & "', '" & SqlSafe(sMiddleName) & "', '" & _
                          SqlSafe(sLastName) & "', " & 1 & ")"
                    ' The party ID ties this parent to the bride. Type 1 marks a father, and the
                    ' mother loop below writes Type 2.
                    cmdInsertNames.CommandText = sSql
                    cmdInsertNames.ExecuteNonQuery()
                End If
            Next

            ' The bride's mothers come from the same section 2, with rec_type 'M'.
            Dim dtBrideMothers As New DataTable
            sSql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & nDocNo & " AND section = 2 and rec_type = 'M'"
            cmdParents.CommandText = sSql
            da.SelectCommand = cmdParents
            da.Fill(dtBrideMothers)

            For Each drParentData In dtBrideMothers.Rows
                Dim sFirstName As String = ""
                Dim sMiddleName As String = ""
                Dim sLastName As String = ""
                If Not IsDBNull(drParentData("FirstName")) Then sFirstName = Trim(drParentData("FirstName"))
                If Not IsDBNull(drParentData("MiddleName")) Then sMiddleName = Trim(drParentData("MiddleName"))
                If Not IsDBNull(drParentData("LastName")) Then sLastName = Trim(drParentData("LastName"))
                If Not String.IsNullOrEmpty(sLastName) Then
                    ' add parent
                    sSql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & nPartyID & ", '" & SqlSafe(sFirstName) & "', '" & SqlSafe(sMiddleName) & "', '" & _
                          SqlSafe(sLastName) & "', " & 2 & ")"
                    cmdInsertNames.CommandText = sSql
                    cmdInsertNames.ExecuteNonQuery()
                End If
            Next

            ' ====================================================
            ' Setup groom party
            ' ====================================================
            Dim _lstPartyDirtyRaw2 As List(Of DirtyFieldData) = New List(Of DirtyFieldData)

            ' The groom's list is built like the bride's, in the same field order, but from the
            ' "Groom:" columns and ending with PartyType.Groom.
            Dim sGroomResidenceCounty As String = "Groom: Residence County"
            Dim sGroomResidenceCountyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomResidenceCounty) Then
                If Not IsDBNull(rdr(sGroomResidenceCounty)) Then sGroomResidenceCountyValue = Trim(CStr(rdr(sGroomResidenceCounty)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "ResidenceCounty"
            _currentDirty.SingleValue = sGroomResidenceCountyValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomBirthCity As String = "Groom: Birth City"
            Dim sGroomBirthCityValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomBirthCity) Then
                If Not IsDBNull(rdr(sGroomBirthCity)) Then sGroomBirthCityValue = Trim(CStr(rdr(sGroomBirthCity)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "BirthPlace"
            _currentDirty.SingleValue = sGroomBirthCityValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomRace As String = "Groom: Race"
            Dim sGroomRaceValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomRace) Then
                If Not IsDBNull(rdr(sGroomRace)) Then sGroomRaceValue = Trim(CStr(rdr(sGroomRace)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "Race"
            _currentDirty.SingleValue = sGroomRaceValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPrev As String = "Groom: Number of Previous Marriages (1,2,3,...)"
            Dim nGroomPrev As Integer = 0
            If Not String.IsNullOrEmpty(sGroomPrev) Then
                If Not IsDBNull(rdr(sGroomPrev)) Then nGroomPrev = Val(rdr(sGroomPrev) & "")
            End If
            ' This follows the same rule as the bride: a null or non-numeric count gives 1, and
            ' "1" gives 2.
            nGroomPrev += 1
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Numeric
            _currentDirty.FieldName = "MarriageCount"
            _currentDirty.SingleValue = CStr(nGroomPrev)
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomLastEnd As String = "Groom: Last Marriage: End Date (MM/DD/YYYY)"
            Dim sGroomLastEndValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomLastEnd) Then
                If Not IsDBNull(rdr(sGroomLastEnd)) Then sGroomLastEndValue = Trim(CStr(rdr(sGroomLastEnd)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Date
            _currentDirty.FieldName = "DateEnded"
            _currentDirty.SingleValue = sGroomLastEndValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomEndReason As String = "Groom: Last Marriage: Death, Dissolution or Invalidity"
            Dim sGroomEndReasonValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomEndReason) Then
                If Not IsDBNull(rdr(sGroomEndReason)) Then sGroomEndReasonValue = Trim(CStr(rdr(sGroomEndReason)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "EndReason"
            _currentDirty.SingleValue = sGroomEndReasonValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomLastMarriageCounty As String = "Groom: Last Marriage: County"
            Dim sGroomLastMarriageCountyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomLastMarriageCounty) Then
                If Not IsDBNull(rdr(sGroomLastMarriageCounty)) Then sGroomLastMarriageCountyValue = Trim(CStr(rdr(sGroomLastMarriageCounty)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousMarriageLocation"
            _currentDirty.SingleValue = sGroomLastMarriageCountyValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPrevLastName As String = "Groom: Previous Last Name"
            Dim sGroomPrevLastNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPrevLastName) Then
                If Not IsDBNull(rdr(sGroomPrevLastName)) Then sGroomPrevLastNameValue = Trim(CStr(rdr(sGroomPrevLastName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousLastName"
            _currentDirty.SingleValue = sGroomPrevLastNameValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPrevFirstName As String = "Groom: Previous First Name"
            Dim sGroomPrevFirstNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPrevFirstName) Then
                If Not IsDBNull(rdr(sGroomPrevFirstName)) Then sGroomPrevFirstNameValue = Trim(CStr(rdr(sGroomPrevFirstName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousFirstName"
            _currentDirty.SingleValue = sGroomPrevFirstNameValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPrevMiddleName As String = "Groom: Previous Middle Name"
            Dim sGroomPrevMiddleNameValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPrevMiddleName) Then
                If Not IsDBNull(rdr(sGroomPrevMiddleName)) Then sGroomPrevMiddleNameValue = Trim(CStr(rdr(sGroomPrevMiddleName)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "PreviousMiddleName"
            _currentDirty.SingleValue = sGroomPrevMiddleNameValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPostLast As String = "Post Marriage: Groom: Last Name"
            Dim sGroomPostLastValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPostLast) Then
                If Not IsDBNull(rdr(sGroomPostLast)) Then sGroomPostLastValue = Trim(CStr(rdr(sGroomPostLast)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltLastName"
            _currentDirty.SingleValue = sGroomPostLastValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPostFirst As String = "Post Marriage: Groom: First Name"
            Dim sGroomPostFirstValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPostFirst) Then
                If Not IsDBNull(rdr(sGroomPostFirst)) Then sGroomPostFirstValue = Trim(CStr(rdr(sGroomPostFirst)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltFirstName"
            _currentDirty.SingleValue = sGroomPostFirstValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomPostMiddle As String = "Post Marriage: Groom: Middle Name"
            Dim sGroomPostMiddleValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomPostMiddle) Then
                If Not IsDBNull(rdr(sGroomPostMiddle)) Then sGroomPostMiddleValue = Trim(CStr(rdr(sGroomPostMiddle)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "AltMiddleName"
            _currentDirty.SingleValue = sGroomPostMiddleValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomHasFelony As String = "Groom: Felon Indicator (Y/N)"
            Dim sGroomHasFelonyValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomHasFelony) Then
                If Not IsDBNull(rdr(sGroomHasFelony)) Then sGroomHasFelonyValue = Trim(CStr(rdr(sGroomHasFelony)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "HasFelonyConviction"
            _currentDirty.SingleValue = sGroomHasFelonyValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            Dim sGroomFelonyLocation As String = "Groom: Felony Jurisdiction"
            Dim sGroomFelonyLocationValue As String = String.Empty
            If Not String.IsNullOrEmpty(sGroomFelonyLocation) Then
                If Not IsDBNull(rdr(sGroomFelonyLocation)) Then sGroomFelonyLocationValue = Trim(CStr(rdr(sGroomFelonyLocation)))
            End If
            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.String
            _currentDirty.FieldName = "FelonyLocation"
            _currentDirty.SingleValue = sGroomFelonyLocationValue
            _lstPartyDirtyRaw2.Add(_currentDirty)

            _currentDirty = New DirtyFieldData()
            _currentDirty.DataType = ConvertedDataType.Numeric
            _currentDirty.FieldName = "Type"
            _currentDirty.SingleValue = CStr(PartyType.Groom)
            _lstPartyDirtyRaw2.Add(_currentDirty)

            ' clean up party text
            Dim _cleanedUpParty2 As CleanedUpMarriageParty
            ' The groom is cleaned separately from the bride, so nothing in the bride's cleaned
            ' result carries over.
            _cleanedUpParty2 = MarriagePartyTextCleaner.Clean(_lstPartyDirtyRaw2)

            '' create domain object
            Dim _party2 As ConversionStorage.Domain.MarriageParty
            Dim _lstParties2 As List(Of ConversionStorage.Domain.MarriageParty) = New List(Of ConversionStorage.Domain.MarriageParty)

            ' get end reason ID for previous marriage
            Dim nEndReason2ID As Integer
            ' The bride's lookups may already have added a reason or race earlier in this record,
            ' so an identical groom value finds that row rather than inserting a second one.
            nEndReason2ID = GetEndReasonID(conDest, _cleanedUpParty2.PreviousEndReason)
            If nEndReason2ID = 0 Then
                ' end reason is not defined in table or not matched, add the new value
                sSql = "INSERT INTO MarriageEndReasons ([Reason], [Active]) VALUES ('" & SqlSafe(_cleanedUpParty2.PreviousEndReason) & "', 1)"
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
                nEndReason2ID = GetEndReasonID(conDest, _cleanedUpParty2.PreviousEndReason)
            End If

            ' get race ID
            Dim nRace2ID As Integer
            nRace2ID = GetRaceID(conDest, _cleanedUpParty2.Race)
            If nRace2ID = 0 Then
                ' race not defined or matched, add the new value
                sSql = "INSERT INTO MarriageRaces ([Race], [Active]) VALUES ('" & SqlSafe(_cleanedUpParty2.Race) & "', 1)"
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
                nRace2ID = GetRaceID(conDest, _cleanedUpParty2.Race)
            End If

            _party2 = New ConversionStorage.Domain.MarriageParty
            With _party2
                ' This is the same license ID as the bride's, taken before either party was
                ' stored.
                .LicenseID = nLicenseID
                .Type = _cleanedUpParty2.PartyType
                .LastName = If(String.IsNullOrEmpty(_cleanedUpParty2.PrevLastName), _cleanedUpParty2.AltLastName, _cleanedUpParty2.PrevLastName)
                .FirstName = If(String.IsNullOrEmpty(_cleanedUpParty2.PrevFirstName), _cleanedUpParty2.AltFirstName, _cleanedUpParty2.PrevFirstName)
                .MiddleName = If(String.IsNullOrEmpty(_cleanedUpParty2.PrevMiddleName), _cleanedUpParty2.AltMiddleName, _cleanedUpParty2.PrevMiddleName)
                .MarrigeCount = _cleanedUpParty2.MarriageCount
                .CourtType = String.Empty
                .ResidenceCounty = _cleanedUpParty2.County
                .BirthPlace = _cleanedUpParty2.BirthPlace
                .RaceID = nRace2ID
                .DateEnded = _cleanedUpParty2.DateEnded
                .EndReasonID = nEndReason2ID
                .MaidenName = String.Empty
                .MaritalStatus = String.Empty
                .ProofDescription = String.Empty
                .MaritalStatusID = 0
                .SSN = String.Empty
                .PreviousMarriageLocation = _cleanedUpParty2.PreviousMarriageLocation
                .FatherBirthLocation = String.Empty
                .FatherName = String.Empty
                .FatherPOB = 0
                .MotherBirthLocation = String.Empty
                .MotherName = String.Empty
                .MotherPOB = 0
                .Street = String.Empty
                .City = String.Empty
                .State = 0
                .Zip = String.Empty
                .AltCity = String.Empty
                .AltCounty = String.Empty
                .BirthName = String.Empty
                .AltFirstName = _cleanedUpParty2.AltFirstName
                .AltMiddleName = _cleanedUpParty2.AltMiddleName
                .AltLastName = _cleanedUpParty2.AltLastName
                .FelonyLocation = _cleanedUpParty2.FelonlyLocation
                .HasFelonyConviction = _cleanedUpParty2.HasFelonyConviction
            End With

            _lstParties2.Add(_party2)
            ' The groom's identity is read right after his store, and his parents attach to
            ' nPartyID2 rather than the bride's ID.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(_lstParties2)
            sSql = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdInsertNames.CommandText = sSql
            Dim nPartyID2 As Integer = Val(cmdInsertNames.ExecuteScalar & "")

            Dim dtGroomFathers As New DataTable
            ' Section 1 holds the groom's parents. Here too, rec_type 'F' is stored as Type 1.
            sSql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & nDocNo & " AND section = 1 and rec_type = 'F'"
            cmdParents.CommandText = sSql
            da.SelectCommand = cmdParents
            da.Fill(dtGroomFathers)

            For Each drParentData In dtGroomFathers.Rows
                Dim sFirstName As String = ""
                Dim sMiddleName As String = ""
                Dim sLastName As String = ""
                If Not IsDBNull(drParentData("FirstName")) Then sFirstName = Trim(drParentData("FirstName"))
                If Not IsDBNull(drParentData("MiddleName")) Then sMiddleName = Trim(drParentData("MiddleName"))
                If Not IsDBNull(drParentData("LastName")) Then sLastName = Trim(drParentData("LastName"))
                If Not String.IsNullOrEmpty(sLastName) Then
                    ' add parent
                    sSql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & nPartyID2 & ", '" & SqlSafe(sFirstName) & "', '" & SqlSafe(sMiddleName) & "', '" & _
                          SqlSafe(sLastName) & "', " & 1 & ")"
                    cmdInsertNames.CommandText = sSql
                    cmdInsertNames.ExecuteNonQuery()
                End If
            Next

            Dim dtGroomMothers As New DataTable
            ' The groom's mothers are the section 1 rows with rec_type 'M', stored as Type 2.
            sSql = "SELECT * FROM VS_PARTY_PARENTS WHERE doc_no = " & nDocNo & " AND section = 1 and rec_type = 'M'"
            cmdParents.CommandText = sSql
            da.SelectCommand = cmdParents
            da.Fill(dtGroomMothers)

            For Each drParentData In dtGroomMothers.Rows
                Dim sFirstName As String = ""
                Dim sMiddleName As String = ""
                Dim sLastName As String = ""
                If Not IsDBNull(drParentData("FirstName")) Then sFirstName = Trim(drParentData("FirstName"))
                If Not IsDBNull(drParentData("MiddleName")) Then sMiddleName = Trim(drParentData("MiddleName"))
                If Not IsDBNull(drParentData("LastName")) Then sLastName = Trim(drParentData("LastName"))
                If Not String.IsNullOrEmpty(sLastName) Then
                    ' add parent
                    sSql = "INSERT INTO MarriagePartyParents ([PartyID], [FirstName], [MiddleName], [LastName], [Type]) " & _
                          "VALUES (" & nPartyID2 & ", '" & SqlSafe(sFirstName) & "', '" & SqlSafe(sMiddleName) & "', '" & _
                          SqlSafe(sLastName) & "', " & 2 & ")"
                    cmdInsertNames.CommandText = sSql
                    cmdInsertNames.ExecuteNonQuery()
                End If
            Next

            ' The witness columns are read straight from the reader, without the column-name guard
            ' used above. A null becomes an empty string, and an empty name writes no row.
            Dim sWit1Name As String = String.Empty
            Dim sWit2Name As String = String.Empty

            If Not IsDBNull(rdr("Witness 1")) Then sWit1Name = Trim(CStr(rdr("Witness 1")))
            If Not IsDBNull(rdr("Witness 2")) Then sWit2Name = Trim(CStr(rdr("Witness 2")))
            ' Both witnesses get the Witness type and this record's license ID. The two checks are
            ' independent, so witness 2 is written even when witness 1 is empty.
            If Not String.IsNullOrEmpty(sWit1Name) Then
                ' add witness 1
                sSql = "INSERT INTO MarriageWitnesses ([Name],[LicenseID], [Type]) " & _
                        "VALUES ('" & SqlSafe(sWit1Name) & "', " & nLicenseID & ", " & MarriageWitnesessType.Witness & ")"
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
            End If
            If Not String.IsNullOrEmpty(sWit2Name) Then
                ' add witness 2
                sSql = "INSERT INTO MarriageWitnesses ([Name], [LicenseID], [Type]) " & _
                        "VALUES ('" & SqlSafe(sWit2Name) & "', " & nLicenseID & ", " & MarriageWitnesessType.Witness & ")"
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
            End If

            ' The official's credentials location is collected, but it does not decide whether a
            ' row is written.
            Dim sOffNameValue As String = String.Empty
            If Not IsDBNull(rdr("Official 1: Name")) Then sOffNameValue = Trim(CStr(rdr("Official 1: Name")))

            Dim sOffTitleValue As String = String.Empty
            If Not IsDBNull(rdr("Official 1: Title")) Then sOffTitleValue = Trim(CStr(rdr("Official 1: Title")))

            Dim sOffAddressValue As String = String.Empty
            If Not IsDBNull(rdr("Official 1: Address")) Then sOffAddressValue = Trim(CStr(rdr("Official 1: Address")))

            Dim sOffCredentialsValue As String = String.Empty
            If Not IsDBNull(rdr("Official 1: Credentials Stored At")) Then sOffCredentialsValue = Trim(CStr(rdr("Official 1: Credentials Stored At")))

            ' A row is written when any of address, name or title is non-empty. For example, a
            ' title alone inserts a row with an empty Name and Street, while credentials alone
            ' write nothing. The official shares the MarriageWitnesses table with the witnesses
            ' and is told apart by the Official type.
            If Not String.IsNullOrEmpty(sOffAddressValue) Or Not String.IsNullOrEmpty(sOffNameValue) Or Not String.IsNullOrEmpty(sOffTitleValue) Then
                ' add officiating official
                sSql = "INSERT INTO MarriageWitnesses ([LicenseID], [Name], [Title], [Street], [Type], [CredentialsRecorded]) " & _
                    "VALUES (" & nLicenseID & ", '" & SqlSafe(sOffNameValue) & "', '" & SqlSafe(sOffTitleValue) & "', '" & _
                    SqlSafe(sOffAddressValue) & "', " & MarriageWitnesessType.Official & ", '" & SqlSafe(sOffCredentialsValue) & "')"

                ' This is the last write for the record. The loop then moves to the next source
                ' row with the same command objects.
                cmdInsertNames.CommandText = sSql
                cmdInsertNames.ExecuteNonQuery()
            End If

        Loop

        ' Only the reader and the commands are released here. The connections stay open for the
        ' caller that passed them in.
        rdr.Close()
        cmdNames.Dispose()
        cmdParents.Dispose()
        cmdInsertNames.Dispose()

    End Sub

End Class
