' Stand-in for the ConversionStorage library: the text cleaners. Each takes the dirty fields a
' conversion collected and returns their cleaned values: text trimmed, dates parsed, numbers read,
' and an empty value left empty.

Namespace ConversionStorage

    Public Enum ConvertedDataType
        [String]
        [Date]
        Numeric
    End Enum

    ''' <summary>One raw source value, the field it is meant for and the type it should become.</summary>
    Public Class DirtyFieldData
        Public Property DataType As ConvertedDataType
        Public Property FieldName As String
        Public Property SingleValue As String
    End Class

    ''' <summary>The cleaned values of one list of dirty fields, looked up by FieldName.</summary>
    Friend Class CleanFields

        Private mValues As New Dictionary(Of String, DirtyFieldData)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal lstFields As List(Of DirtyFieldData))
            For Each objField As DirtyFieldData In lstFields
                mValues(objField.FieldName) = objField
            Next
        End Sub

        Public Function Text(ByVal strField As String) As String
            If Not mValues.ContainsKey(strField) Then Return String.Empty
            Return Trim(mValues(strField).SingleValue & String.Empty)
        End Function

        ''' <summary>A date, or Nothing where the value is empty or is no date.</summary>
        Public Function DateValue(ByVal strField As String) As Date?
            Dim strValue As String = Text(strField)
            If IsDate(strValue) Then Return CDate(strValue)
            Return Nothing
        End Function

        ''' <summary>A number; an empty value or text that is no number gives 0.</summary>
        Public Function Number(ByVal strField As String) As Decimal
            Dim strValue As String = Text(strField)
            If IsNumeric(strValue) Then Return CDec(strValue)
            Return 0
        End Function

    End Class

    Public Class CleanedUpDocument
        Public Property DocNumber As String
        Public Property DocDate As Date?
        Public Property RecordDateTime As Date?
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property UserID As Integer
        Public Property Consideration As Decimal
        Public Property ReturnDate As Date?
        Public Property Notes As String
    End Class

    Public Class DocumentTextCleaner
        Public Shared Function Clean(ByVal lstFields As List(Of DirtyFieldData)) As CleanedUpDocument
            Dim objFields As New CleanFields(lstFields)
            Dim objDoc As New CleanedUpDocument
            objDoc.DocNumber = objFields.Text("DocNumber")
            objDoc.DocDate = objFields.DateValue("DocumentDate")
            objDoc.RecordDateTime = objFields.DateValue("RecordDate")
            objDoc.ReturnTo = objFields.Text("ReturnTo")
            objDoc.ReturnAdd1 = objFields.Text("ReturnAdd1")
            objDoc.ReturnAdd2 = objFields.Text("ReturnAdd2")
            objDoc.ReturnCity = objFields.Text("ReturnCity")
            objDoc.ReturnState = objFields.Text("ReturnState")
            objDoc.ReturnZip = objFields.Text("ReturnZip")
            objDoc.UserID = CInt(objFields.Number("UserID"))
            objDoc.Consideration = objFields.Number("Consideration")
            objDoc.ReturnDate = objFields.DateValue("ReturnDate")
            objDoc.Notes = objFields.Text("Notes")
            Return objDoc
        End Function
    End Class

    Public Class CleanedUpLegal
        Public Property Lot As String
        Public Property Block As String
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property SubdivisionName As String
    End Class

    Public Class LegalTextCleaner
        Public Shared Function Clean(ByVal lstFields As List(Of DirtyFieldData)) As CleanedUpLegal
            Dim objFields As New CleanFields(lstFields)
            Dim objLegal As New CleanedUpLegal
            objLegal.Lot = objFields.Text("Lot")
            objLegal.Block = objFields.Text("Block")
            objLegal.Twp = objFields.Text("Twp")
            objLegal.Rge = objFields.Text("Rge")
            objLegal.Sec = objFields.Text("Sec")
            objLegal.SubdivisionName = objFields.Text("Subdivision")
            Return objLegal
        End Function
    End Class

    Public Class CleanedUpParty
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class

    Public Class PartyTextCleaner
        Public Shared Function Clean(ByVal lstFields As List(Of DirtyFieldData)) As CleanedUpParty
            Dim objFields As New CleanFields(lstFields)
            Dim objParty As New CleanedUpParty
            objParty.PartyName = objFields.Text("PartyName")
            objParty.PartyType = CInt(objFields.Number("PartyType"))
            objParty.SortOrder = CInt(objFields.Number("SortOrder"))
            Return objParty
        End Function
    End Class

    Public Class CleanedUpMarriageLicense
        Public Property LicenseNumber As String
        Public Property ApplicationDate As Date?
        Public Property MarriageDate As Date?
        Public Property RecordedDate As Date?
        Public Property CeremonyType As String
        Public Property HowRelated As String
        Public Property AreApplicantsRelated As Boolean
        Public Property IssuedByCounty As String
        Public Property CeremonyCity As String
        Public Property CeremonyState As String
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        Public Property ResidenceState As String
        Public Property ResidenceZip As String
    End Class

    Public Class MarriageLicenseTextCleaner
        Public Shared Function Clean(ByVal lstFields As List(Of DirtyFieldData)) As CleanedUpMarriageLicense
            Dim objFields As New CleanFields(lstFields)
            Dim objLicense As New CleanedUpMarriageLicense
            objLicense.LicenseNumber = objFields.Text("DocNumber")
            objLicense.ApplicationDate = objFields.DateValue("ApplicationDate")
            objLicense.MarriageDate = objFields.DateValue("MarriageDate")
            objLicense.RecordedDate = objFields.DateValue("RecordedDate")
            objLicense.CeremonyType = objFields.Text("CeremonyType")
            objLicense.HowRelated = objFields.Text("HowRelated")
            objLicense.AreApplicantsRelated = Not String.IsNullOrEmpty(objLicense.HowRelated)
            objLicense.IssuedByCounty = objFields.Text("CeremonyCounty")
            objLicense.CeremonyCity = objFields.Text("CeremonyCity")
            objLicense.CeremonyState = objFields.Text("CeremonyState")
            objLicense.ResidenceStreet = objFields.Text("ResidenceStreet")
            objLicense.ResidenceCity = objFields.Text("ResidenceCity")
            objLicense.ResidenceState = objFields.Text("ResidenceState")
            objLicense.ResidenceZip = objFields.Text("ResidenceZip")
            Return objLicense
        End Function
    End Class

    Public Class CleanedUpMarriageParty
        Public Property PartyType As Integer
        Public Property County As String
        Public Property BirthPlace As String
        Public Property Race As String
        Public Property MarriageCount As Integer
        Public Property DateEnded As Date?
        Public Property PreviousEndReason As String
        Public Property PreviousMarriageLocation As String
        Public Property PrevLastName As String
        Public Property PrevFirstName As String
        Public Property PrevMiddleName As String
        Public Property AltLastName As String
        Public Property AltFirstName As String
        Public Property AltMiddleName As String
        Public Property HasFelonyConviction As Boolean
        Public Property FelonlyLocation As String
    End Class

    Public Class MarriagePartyTextCleaner
        Public Shared Function Clean(ByVal lstFields As List(Of DirtyFieldData)) As CleanedUpMarriageParty
            Dim objFields As New CleanFields(lstFields)
            Dim objParty As New CleanedUpMarriageParty
            objParty.PartyType = CInt(objFields.Number("Type"))
            objParty.County = objFields.Text("ResidenceCounty")
            objParty.BirthPlace = objFields.Text("BirthPlace")
            objParty.Race = objFields.Text("Race")
            objParty.MarriageCount = CInt(objFields.Number("MarriageCount"))
            objParty.DateEnded = objFields.DateValue("DateEnded")
            objParty.PreviousEndReason = objFields.Text("EndReason")
            objParty.PreviousMarriageLocation = objFields.Text("PreviousMarriageLocation")
            objParty.PrevLastName = objFields.Text("PreviousLastName")
            objParty.PrevFirstName = objFields.Text("PreviousFirstName")
            objParty.PrevMiddleName = objFields.Text("PreviousMiddleName")
            objParty.AltLastName = objFields.Text("AltLastName")
            objParty.AltFirstName = objFields.Text("AltFirstName")
            objParty.AltMiddleName = objFields.Text("AltMiddleName")
            objParty.HasFelonyConviction = objFields.Text("HasFelonyConviction").ToUpperInvariant().StartsWith("Y")
            objParty.FelonlyLocation = objFields.Text("FelonyLocation")
            Return objParty
        End Function
    End Class

End Namespace
