' Copies records from delimited text files, read through an ODBC source connection, into SQL
' Server tables over a second connection, with one method per kind of record: customers, party
' addresses, related documents, assessor numbers and document images. Each method opens a reader
' on its source file and normalizes each row's text fields (null becomes empty, values are
' trimmed, zip and phone parts are joined). It then writes one destination row per source row. All
' methods but the customer one find destination documents by number through GetDocID and skip or
' log rows whose document is not found. The image method also moves TIF files into dated folders
' under the configured resource path.
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private mStartTime As Date

    ''' <summary>
    ''' Holds the root folder that ConvertImagesCyririoWY searches recursively for image lists and
    ''' their TIFs.
    ''' </summary>
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Inserts one Customers row for each row of dmnameaddr.csv, with Credit and Debit 0, Active
    ''' and PrintReturnLabels 1, CareOfName as Contact and CustCode as ExternalID; nothing here
    ''' catches an insert error, so one stops the method and leaves earlier rows inserted.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As Data.Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSelectDebtor As New Odbc.OdbcCommand
        Dim cmdInsertCustomer As New SqlClient.SqlCommand
        Dim daDebtors As New Data.Odbc.OdbcDataAdapter
        Dim tblDebtors As New DataTable

        Dim drDebtor As Data.Odbc.OdbcDataReader

        cmdSelectDebtor.Connection = conSrc
        cmdInsertCustomer.Connection = conDest

        Dim strSQL As String

        strSQL = "SELECT * FROM dmnameaddr.csv"
        cmdSelectDebtor.CommandText = strSQL

        daDebtors.SelectCommand = cmdSelectDebtor
        daDebtors.Fill(tblDebtors)

        drDebtor = cmdSelectDebtor.ExecuteReader

        Do While drDebtor.Read

            Dim CustomerID As Integer

            Dim Address1 As String
            Dim Address2 As String
            Dim Address3 As String
            Dim City As String
            Dim State As String
            Dim Zip As String
            Dim Phone As String
            Dim Phone1 As String
            Dim Phone1AreaCode As String
            Dim Phone1Prefix As String
            Dim Email As String
            Dim Mnemonic As String
            Dim Name As String = String.Empty
            Dim CareOf As String
            Dim HomePhone As String
            Dim Zip4 As String

            ' Name starts empty, so a null LastName still produces a status message and a row with
            ' an empty name.
            If Not IsDBNull(drDebtor("LastName")) Then Name = Trim(drDebtor("LastName"))
            CareOf = String.Empty
            If Not IsDBNull(drDebtor("CareOfName")) Then
                CareOf = drDebtor("CareOfName")
            End If
            Address1 = String.Empty

            If Not IsDBNull(drDebtor("Addr1")) Then
                Address1 = CStr(drDebtor("Addr1"))
            End If

            Address2 = String.Empty

            If Not IsDBNull(drDebtor("Addr2")) Then
                Address2 = CStr(drDebtor("Addr2"))
            End If

            Address3 = String.Empty

            If Not IsDBNull(drDebtor("Addr3")) Then
                Address3 = CStr(drDebtor("Addr3"))
            End If

            ' some address fields have incorrect data
            If Not String.IsNullOrEmpty(Address3) Then
                ' move address3 up to address2, address2 up to the street
                Address1 &= " " & Address2
                ' For example, Addr1 "12 Main", Addr2 "Apt 4" and Addr3 "Rear" give Address1 "12
                ' Main Apt 4" and Address2 "Rear"; Address3 is never written to Customers, so it
                ' is cleared once its text has moved.
                Address2 = Address3
                Address3 = String.Empty
            End If

            City = String.Empty

            If Not IsDBNull(drDebtor("City")) Then
                ' Concatenating with an empty string turns the field value into a String.
                City = drDebtor("City") & ""
            End If

            State = String.Empty

            If Not IsDBNull(drDebtor("State")) Then
                State = drDebtor("State") & ""
            End If

            Zip = String.Empty

            If Not IsDBNull(drDebtor("Zip")) Then
                Zip = Trim(drDebtor("Zip"))
            End If

            Zip4 = String.Empty

            If Not IsDBNull(drDebtor("Zip4")) Then
                Zip4 = Trim(drDebtor("Zip4"))
            End If

            ' Zip4 is appended only when Zip is present, so "82001" with "1234" becomes
            ' "82001-1234", while a Zip4 with no Zip is dropped.
            If Not String.IsNullOrEmpty(Zip) Then
                If Not String.IsNullOrEmpty(Zip4) Then
                    Zip = Zip & "-" & Zip4
                End If
            End If

            Phone = String.Empty

            Phone1AreaCode = String.Empty

            Phone1Prefix = String.Empty

            Phone1 = String.Empty

            If Not IsDBNull(drDebtor("AreaCode")) Then
                Phone1AreaCode = Trim(drDebtor("AreaCode"))
            End If

            If Not IsDBNull(drDebtor("Prefix")) Then
                Phone1Prefix = Trim(drDebtor("Prefix"))
            End If

            If Not IsDBNull(drDebtor("Phone")) Then
                Phone1 = Trim(drDebtor("Phone"))
            End If

            ' For example, AreaCode "307", Prefix "555" and Phone "0100" give "(307) 555-0100";
            ' without both prefix and number, Phone stays empty even when an area code exists.
            If Not String.IsNullOrEmpty(Phone1AreaCode) Then
                Phone1AreaCode = "(" & Phone1AreaCode & ") "
            End If

            If Not String.IsNullOrEmpty(Phone1Prefix) AndAlso Not String.IsNullOrEmpty(Phone1) Then
                Phone1Prefix = Phone1Prefix & "-" & Phone1
                Phone = Phone1AreaCode & Phone1Prefix
            End If

            Email = String.Empty
            If Not IsDBNull(drDebtor("Email")) Then
                Email = Trim(drDebtor("Email"))
            End If

            Mnemonic = String.Empty
            If Not IsDBNull(drDebtor("CustCode")) Then
                Mnemonic = Trim(drDebtor("CustCode")) & ""
            End If

            UpdateStatus("Converting customer " & Name, False)

            ' Text values pass through SqlSafe and are placed between single quotes, while the
            ' four flag columns are written as bare numeric literals.
            strSQL = "INSERT INTO Customers ([Name], [Address1], [Address2], [City], [State], [Zip], [Phone], [Email], [Credit], [Debit], [Active], [PrintReturnLabels], [Contact], [ExternalID] ) VALUES ('" & _
                                             SqlSafe(Name) & "', '" & _
                                             SqlSafe(Address1) & "', '" & _
                                             SqlSafe(Address2) & "', '" & _
                                             SqlSafe(City) & "', '" & _
                                             SqlSafe(State) & "', '" & _
                                             SqlSafe(Zip) & "', '" & _
                                             SqlSafe(Phone) & "', '" & _
                                             SqlSafe(Email) & "', " & _
                                             0 & ", " & _
                                             0 & ", " & _
                                             1 & ", " & _
                                             1 & ", '" & _
                                             SqlSafe(CareOf) & "', '" & _
                                             SqlSafe(Mnemonic) & "')"

            cmdInsertCustomer.CommandText = strSQL
            ' Each insert runs at once on the shared command, whose CommandText is replaced on
            ' every row.
            cmdInsertCustomer.ExecuteNonQuery()
        Loop

        ' The reader is closed before the commands are disposed.
        drDebtor.Close()
        cmdSelectDebtor.Dispose()
        cmdInsertCustomer.Dispose()

    End Sub

    ''' <summary>
    ''' Reads rcgrna.txt, resolves each row to a party through its document and GRec, and inserts a
    ''' PartyAddresses row only when the party exists, some address text is present and the zip is
    ''' usable.
    ''' </summary>
    Public Sub ConvertPartyAddresses(ByVal conSrc As Data.Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSelectParties As New Odbc.OdbcCommand
        Dim cmdInsertParties As New SqlClient.SqlCommand
        Dim daParties As New Data.Odbc.OdbcDataAdapter
        Dim tblParties As New DataTable
        Dim drParties As Data.Odbc.OdbcDataReader
        Dim DocID As Integer
        Dim PartyID As Integer
        Dim GFlag As Integer
        Dim GRec As Integer

        cmdSelectParties.Connection = conSrc
        cmdInsertParties.Connection = conDest

        Dim strSQL As String

        strSQL = "SELECT * FROM rcgrna.txt"
        cmdSelectParties.CommandText = strSQL

        drParties = cmdSelectParties.ExecuteReader

        Do While drParties.Read

            Dim Address1 As String
            Dim Address2 As String
            Dim City As String
            Dim State As String
            Dim Zip As String
            Dim DocNumber As String

            ' Numeric document numbers pass through Val and Double.ToString, which drops leading
            ' zeros, so "0012345" is looked up as "12345".
            DocNumber = drParties("DocNumber") & ""

            If IsNumeric(DocNumber) Then
                Dim NewDocNumber As Double
                NewDocNumber = Val(DocNumber & "")
                DocNumber = NewDocNumber.ToString
            End If

            DocID = GetDocID(conDest, DocNumber)

            GFlag = Val(drParties("GFlag") & "")

            GRec = Val(drParties("GRec") & "")

            ' A PartyID of 0 is the not-found result tested below; such rows insert nothing.
            PartyID = GetPartyID(conDest, DocID, GRec)

            If Not drParties("Addr1") Is System.Convert.DBNull Then
                Address1 = Trim(drParties("Addr1")) & ""
            Else
                Address1 = ""
            End If
            If Not drParties("Addr2") Is System.Convert.DBNull Then
                Address2 = Trim(drParties("Addr2")) & ""
            Else
                Address2 = ""
            End If
            If Not drParties("City") Is System.Convert.DBNull Then
                City = Trim(drParties("City")) & ""
            Else
                City = ""
            End If
            If Not drParties("State") Is System.Convert.DBNull Then
                State = Trim(drParties("State")) & ""
            Else
                State = ""
            End If
            If Not drParties("Zip") Is System.Convert.DBNull Then
                Zip = Trim(drParties("Zip")) & ""
            Else
                Zip = ""
            End If

            ' Only a nine-character zip gains a hyphen, so "820011234" becomes "82001-1234"; other
            ' lengths, such as an already hyphenated ten-character zip, are kept as read.
            If Zip.Length > 5 Then
                If Zip.Length = 9 Then
                    Zip = (Zip.Substring(0, 5) & "-") & Microsoft.VisualBasic.Right(Zip, 4)
                End If

            End If

            UpdateStatus("Converting party addresses for doc " & DocNumber, False)

            If PartyID <> 0 Then
                ' The all-zero zip tested here is what a nine-zero source zip becomes after the
                ' hyphen step above, so such addresses are skipped like empty ones.
                If ((Address1 & Address2 & City & State <> "") And ((Zip <> "") And (Zip <> "00000-0000"))) Then
                    strSQL = "INSERT INTO PartyAddresses ([PartyID], [Address1], [Address2], [City], [State], [Zip]) VALUES (" & _
                                     PartyID & ", '" & _
                                     SqlSafe(Address1) & "', '" & _
                                     SqlSafe(Address2) & "', '" & _
                                     SqlSafe(City) & "', '" & _
                                     SqlSafe(State) & "', '" & _
                                     SqlSafe(Zip) & "')"

                    cmdInsertParties.CommandText = strSQL
                    Try
                        ' An insert error is swallowed, so that row is skipped silently and the
                        ' loop goes on with the next one.
                        cmdInsertParties.ExecuteNonQuery()
                    Catch ex As Exception
                    End Try
                Else
                    If PartyID = 0 Then WriteLogEntry("Document " & DocNumber & " had no grantee in Document Pro.")
                End If
            End If
        Loop

        drParties.Close()
        cmdSelectParties.Dispose()
        cmdInsertParties.Dispose()

    End Sub

    ''' <summary>
    ''' Adds one RelatedDocs row for each dmhistory.csv row whose DocNo is found in the destination,
    ''' reading rows in DocNo and Seq order.
    ''' </summary>
    Public Sub ConvertRelatedDocs(ByVal conSrc As Data.Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSource As New Odbc.OdbcCommand
        Dim cmdDestination As New SqlClient.SqlCommand
        Dim daData As New Data.Odbc.OdbcDataAdapter
        Dim tblData As New DataTable
        Dim drData As Data.Odbc.OdbcDataReader

        cmdSource.Connection = conSrc
        cmdDestination.Connection = conDest

        Dim strSQL As String
        strSQL = "SELECT * FROM dmhistory.csv ORDER BY DocNo, Seq"

        cmdSource.CommandText = strSQL

        daData.SelectCommand = cmdSource
        daData.Fill(tblData)
        Dim recMax As Integer
        recMax = tblData.Rows.Count

        drData = cmdSource.ExecuteReader

        Do While drData.Read

            Dim DocNumber As String
            Dim RelatedDocNumber As String
            Dim RelatedBook As String
            Dim RelatedPage As String

            Dim DocID As Integer
            Dim RelatedDocID As Integer

            DocNumber = Trim(drData("DocNo")) & ""
            If Not drData("RelatedDocNo") Is System.Convert.DBNull Then
                RelatedDocNumber = Trim(drData("RelatedDocNo")) & ""
                If RelatedDocNumber = "0" Then RelatedDocNumber = "" ' see DM Document 0749469, last related is 0
            Else
                RelatedDocNumber = ""
            End If

            RelatedBook = String.Empty
            If Not IsDBNull(drData("RelatedBook")) Then
                RelatedBook = Trim(drData("RelatedBook"))
            End If

            RelatedPage = String.Empty
            If Not IsDBNull(drData("RelatedPage")) Then
                RelatedPage = Trim(drData("RelatedPage"))
            End If

            DocID = GetDocID(conDest, DocNumber)
            ' The related document is first looked up by its number; a number of "0" was already
            ' cleared above.
            RelatedDocID = GetDocID(conDest, RelatedDocNumber)

            ' Only when the number lookup gives 0 and both book and page are present does the
            ' book-and-page overload of GetDocID get a chance.
            If RelatedDocID = 0 AndAlso (RelatedBook <> "" And RelatedPage <> "") Then
                RelatedDocID = GetDocID(conDest, RelatedBook, RelatedPage)
            End If

            ' A resolved relation is stored by ID alone, with the text cleared; an unresolved one
            ' keeps RelatedDocID 0 and stores whatever number, book and page were read, so the
            ' reference is not lost.
            If RelatedDocID > 0 Then
                RelatedDocNumber = ""
                RelatedBook = ""
                RelatedPage = ""
            End If

            UpdateStatus("Converting related docs " & DocNumber, False)

            If DocID > 0 Then
                ' IDs and the three flags are written as literals, while the text values go in as
                ' parameters.
                strSQL = "INSERT INTO RelatedDocs ([RelatedDocID], [DocID], [RelatedDocNumber], [RelatedBook], [RelatedPage], [PartialRelease], [FullRelease], [Released])" & _
                                "VALUES (" & RelatedDocID & ", " & DocID & ", @RelatedDocNumber, @RelatedBook, @RelatedPage, " & 0 & ", " & 0 & ", " & 0 & ")"

                cmdDestination.CommandText = strSQL
                ' The command is reused on every row, so its parameters must be cleared first;
                ' otherwise AddWithValue would add a second parameter with the same name and the
                ' command would fail.
                cmdDestination.Parameters.Clear()
                cmdDestination.Parameters.AddWithValue("@RelatedDocNumber", RelatedDocNumber)
                cmdDestination.Parameters.AddWithValue("@RelatedBook", RelatedBook)
                cmdDestination.Parameters.AddWithValue("@RelatedPage", RelatedPage)
                cmdDestination.ExecuteNonQuery()
            Else
                ' Rows whose own document is missing insert nothing and are only logged.
                WriteLogEntry("DocNumber " & DocNumber & " no document found for related doc " & RelatedDocNumber & ".")
            End If
        Loop

        drData.Close()
        cmdDestination.Dispose()
        cmdSource.Dispose()

    End Sub

    ''' <summary>
    ''' Inserts an AssessorNumbers row for each distinct document and parcel pair in rcpcl.txt, so
    ''' repeated source pairs give one row each.
    ''' </summary>
    Public Sub ConvertAssessorNumbers(ByVal conSrc As Data.Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSource As New Odbc.OdbcCommand
        Dim cmdDestination As New SqlClient.SqlCommand
        Dim daData As New Data.Odbc.OdbcDataAdapter
        Dim tblData As New DataTable
        Dim drData As Data.Odbc.OdbcDataReader

        cmdSource.Connection = conSrc
        cmdDestination.Connection = conDest

        Dim strSQL As String

        strSQL = "SELECT DISTINCT DocNumber, Parcel FROM rcpcl.txt"

        cmdSource.CommandText = strSQL

        drData = cmdSource.ExecuteReader

        Do While drData.Read

            Dim DocNumber As String
            Dim Parcel As String

            Dim DocID As Integer

            ' Document numbers get the same leading-zero removal as in ConvertPartyAddresses, so
            ' both methods look up the same form.
            DocNumber = Trim(drData("DocNumber")) & ""
            If IsNumeric(DocNumber) Then
                Dim NewDocNumber As Double
                NewDocNumber = Val(DocNumber & "")
                DocNumber = NewDocNumber.ToString
            End If

            Parcel = drData("Parcel") & ""

            DocID = GetDocID(conDest, DocNumber)

            UpdateStatus("Converting assessor numbers for doc " & DocNumber, False)

            ' Val reads only a leading number, so an empty parcel, "000", or one starting with a
            ' letter gives 0 and is skipped without a log entry.
            If (Val(Parcel & "")) <> 0 Then
                If (DocID > 0) Then
                    strSQL = "INSERT INTO AssessorNumbers (DocID, AssessorNumber, FromReceipt) VALUES (" & _
                                             DocID & ", " & _
                                             "@Parcel, " & _
                                             0 & ")"

                    cmdDestination.CommandText = strSQL
                    cmdDestination.Parameters.Clear()
                    ' The parcel goes in as a parameter with the text as read, so leading zeros
                    ' and punctuation are kept.
                    cmdDestination.Parameters.AddWithValue("@Parcel", Parcel)
                    cmdDestination.ExecuteNonQuery()
                Else
                    WriteLogEntry("DocNumber " & DocNumber & " no document found for parcel " & Parcel & ".")
                End If
            End If
        Loop

        drData.Close()
        cmdDestination.Dispose()
        cmdSource.Dispose()

    End Sub

    ''' <summary>
    ''' Converts each *.000 image list found under the source folder into a readable text table,
    ''' then moves each listed TIF into a dated department folder and stores an image record with
    ''' its document ID and page number.
    ''' </summary>
    Public Sub ConvertImagesCyririoWY(ByVal conSrc As Data.Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSource As New Odbc.OdbcCommand
        Dim cmdDestination As New SqlClient.SqlCommand
        Dim dirSource As System.IO.DirectoryInfo
        Dim daData As New Data.Odbc.OdbcDataAdapter
        Dim tblData As New DataTable
        Dim resourcePath As String
        Dim depName As String
        Dim iDepID As Integer
        Dim pageNum As Integer
        Dim lastDocNumber As String
        Dim sourceImageFolder As String
        Dim subfolder As String
        Dim docID As Integer
        Dim imageDirectory As String
        Dim strHeader As String

        cmdSource.Connection = conSrc
        cmdDestination.Connection = conDest

        ' The flag is reset at the start and set only when no department is chosen, so a caller
        ' can tell that the run stopped early.
        mWarning = False

        Dim strSQL As String

        Dim sourcePath As String = txtSrcImages.Text
        If Not sourcePath.EndsWith("\") Then sourcePath &= "\"

        ' default the output resource path
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDestination.CommandText = strSQL
        ' A missing option row makes ExecuteScalar return Nothing, which VB concatenates as empty,
        ' leaving the relative path "\Images\".
        resourcePath = cmdDestination.ExecuteScalar & "\Images\"


        ' The department name becomes the first folder level under Images.
        depName = cboDepartments.Text & String.Empty
        If String.IsNullOrEmpty(depName) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Return
        End If
        iDepID = GetDepartmentID(conDest, depName)

        dirSource = New System.IO.DirectoryInfo(sourcePath)

        ' get the *.000 file
        ' look for source image lists
        For Each sourceImageList As System.IO.FileInfo In dirSource.GetFiles("*.000", System.IO.SearchOption.AllDirectories)

            ' get the image path: the TIFs lie beside their list
            sourceImageFolder = sourceImageList.DirectoryName

            ' get the image file
            Dim imageFile As String = sourceImageList.Name

            'rename from .000 to txt
            imageFile = Strings.Left(imageFile, imageFile.IndexOf(".") + 1) & "txt"

            ' load in the schema
            strHeader = "[" & imageFile & "]" & vbCrLf
            ' The schema.ini section tells the text driver the copy is comma delimited, uses
            ' double quotes, has no header row, and has 18 named columns, of which only DocNumber,
            ' Created and FileName are read below; the copy's name keeps the list name up to its
            ' first dot and swaps the rest for "txt", so "12345.000" becomes "12345.txt".
            strHeader &= "Format=Delimited(,)" & vbCrLf
            strHeader &= "TextDelimiter=""" & vbCrLf
            strHeader &= "ColNameHeader=False" & vbCrLf
            strHeader &= "Col1=Field1 Text" & vbCrLf
            strHeader &= "Col2=Field2 Text" & vbCrLf
            strHeader &= "Col3=DocNumber Text" & vbCrLf
            strHeader &= "Col4=Field4 Text" & vbCrLf
            strHeader &= "Col5=Book Text" & vbCrLf
            strHeader &= "Col6=Field6 Text" & vbCrLf
            strHeader &= "Col7=Page Text" & vbCrLf
            strHeader &= "Col8=Field8 Text" & vbCrLf
            strHeader &= "Col9=Field9 Text" & vbCrLf
            strHeader &= "Col10=Field10 Text" & vbCrLf
            strHeader &= "Col11=Field11 Text" & vbCrLf
            strHeader &= "Col12=Field12 Text" & vbCrLf
            strHeader &= "Col13=Field13 Text" & vbCrLf
            strHeader &= "Col14=Field14 Text" & vbCrLf
            strHeader &= "Col15=Field15 Text" & vbCrLf
            strHeader &= "Col16=Field16 Text" & vbCrLf
            strHeader &= "Col17=Created Text" & vbCrLf
            strHeader &= "Col18=FileName Text" & vbCrLf & vbCrLf

            ' check if it's not copied already
            If Not System.IO.File.Exists(sourcePath & "\" & imageFile) Then
                ' The copy and its schema section are written together only when the copy is
                ' absent, so a rerun does not append a duplicate section to schema.ini.
                sourceImageList.CopyTo(sourcePath & "\" & imageFile)
                System.IO.File.AppendAllText(sourcePath & "schema.ini", strHeader)
            End If

            ' The copy is queried by file name through conSrc, so that connection must reach the
            ' source root where the copy and schema.ini were written.
            strSQL = "SELECT * FROM " & imageFile & ""
            cmdSource.CommandText = strSQL

            daData.SelectCommand = cmdSource

            ' only this list's rows
            tblData.Clear()
            daData.Fill(tblData)

            ' loop through
            For Each row In tblData.Rows

                ' get the column values
                Dim imageName As String = row("FileName")
                ' These columns are assigned straight to String, so a null field fails the
                ' conversion, and nothing here catches that.
                Dim docNumber As String = row("DocNumber")
                ' get the counter
                If docNumber <> lastDocNumber Then
                    pageNum = 0
                End If

                docID = GetDocID(conDest, docNumber)

                pageNum += 1

                ' get the new name
                Dim strPageNumber As String = pageNum.ToString.PadLeft(4, "0"c)
                ' For document "12345" on its third row this gives "12345-0003.tif"; pages above
                ' 9999 get five digits.
                Dim newImageName As String = docNumber & "-" & strPageNumber & ".tif"


                ' get image path by date
                Dim dir As New IO.DirectoryInfo(sourceImageFolder)

                Dim appendDate As String = row("Created") & String.Empty
                If Not String.IsNullOrEmpty(appendDate) Then
                    ' Created must be an eight-character year, month and day value, which is
                    ' rebuilt with hyphens so DateValue can parse it.
                    appendDate = Strings.Left(appendDate, 4) & "-" & appendDate.Substring(4, 2) & "-" & Strings.Right(appendDate, 2)
                End If

                Dim fileDate As Date
                fileDate = DateValue(appendDate)

                ' The format yields department, four-digit year, abbreviated month name and
                ' two-digit day as nested folders; imageDirectory stays relative for the record,
                ' while subfolder is the absolute target.
                imageDirectory = depName & "\" & Format(fileDate, "yyyy\\MMM\\dd")
                subfolder = resourcePath & imageDirectory

                ' check if folder exists
                If Not System.IO.Directory.Exists(subfolder) Then
                    ' CreateDirectory builds every missing level of the path in one call.
                    System.IO.Directory.CreateDirectory(subfolder)
                End If

                ' Only the list's own folder is searched, so a TIF in another folder is never
                ' matched. The name comparison is exact, and the first match ends the search.
                For Each sourceImage As System.IO.FileInfo In dir.GetFiles("*.TIF", System.IO.SearchOption.TopDirectoryOnly)

                    UpdateStatus("Converting images for document " & docNumber, False)

                    If sourceImage.Name = imageName Then
                        Try
                            ' The TIF is moved, not copied, so a rerun no longer finds it; a move
                            ' onto an existing target throws, is logged below, and no record is
                            ' stored.
                            System.IO.File.Move(sourceImage.FullName, subfolder & "\" & newImageName)
                            ' create the image database record
                            Dim image As New Domain.Image()
                            ' RelativePath omits the resource root, so the stored record holds
                            ' only the department and date folders.
                            With image
                                .DocID = docID
                                .RelativePath = imageDirectory
                                .FileName = newImageName
                                .PageNumber = pageNum
                            End With

                            ' insert the image to the database
                            DataController.Images.StoreImage(image)

                        Catch ex As Exception
                            ' A failure after a successful move, such as in StoreImage, leaves the
                            ' file in its new folder with no record.
                            WriteLogEntry(newImageName & " exception occurred working with image: " & ex.Message)
                        End Try
                        Exit For
                    End If
                Next

                ' This is set on every row, even when no TIF matched, so unmatched rows still use
                ' up page numbers.
                lastDocNumber = docNumber
            Next

        Next

    End Sub

End Class
