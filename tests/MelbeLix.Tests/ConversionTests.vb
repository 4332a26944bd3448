''' <summary>
''' Each conversion run through the form's own method on an ODBC source opened as the program opens
''' it (the CSV folder under data/, served by the SQL Server stand-in) into a fresh destination.
''' </summary>
<TestFixture>
Public Class ConversionTests

    ''' <summary>
    ''' This is the folder TextTables serves as the source database. Each CSV or TXT file in it is a
    ''' table named by its file name, which is why a query can name a file such as rcpcl.txt.
    ''' </summary>
    Private Shared ReadOnly Property CsvFolder As String
        Get
            Return IO.Path.Combine(TestContext.CurrentContext.TestDirectory, "data", "csv")
        End Get
    End Property

    ''' <summary>The form as a conversion finds it: department Land chosen, the log open, DataController on the destination.</summary>
    Private Shared Function NewForm(ByVal objDest As Destination, Optional ByVal strStartDoc As String = "") As frmMain
        ' The department combo gets its single item added by hand and selected by index. The
        ' button test fills it through LoadDepartments instead.
        Dim frm As New frmMain
        frm.cboDepartments.Items.Add("Land")
        frm.cboDepartments.SelectedIndex = 0
        frm.txtStartDoc.Text = strStartDoc
        ' The log goes to a fresh temp file for each form. Convert closes it after the action,
        ' which flushes the file and releases it.
        frm.mLogWriter = New IO.StreamWriter(IO.Path.GetTempFileName())
        ' This connection string is set on a type, not on the form, so it is global. Each call
        ' points it at the newest destination, and two runs at once would share it.
        ConversionStorage.DataController.ConnectionString = objDest.ConnectionString
        Return frm
    End Function

    ''' <summary>Runs one conversion of the form on the CSV folder, or on strSource, into the destination.</summary>
    Private Shared Sub Convert(ByVal objDest As Destination, ByVal actConvert As Action(Of frmMain, OdbcConnection, SqlConnection), _
                               Optional ByVal strStartDoc As String = "", Optional ByVal strSource As String = Nothing, _
                               Optional ByVal strImages As String = "", Optional ByVal bolCopy As Boolean = False)
        ' The three resources are disposed in reverse order: the destination connection, then the
        ' source connection, then the form. With strSource Nothing the source is the CSV folder.
        ' The Cyririo test passes the images folder instead, and the Oracle test passes a second
        ' destination's Name.
        Using frm As frmMain = NewForm(objDest, strStartDoc), conSrc As OdbcConnection = Destination.OpenSource(If(strSource, CsvFolder)), conDest As SqlConnection = objDest.Open()
            frm.txtSrcImages.Text = strImages
            ' Checked means copy. With bolCopy True the Syvarel test still finds AB1001.001 in the
            ' source folder, while with the default False the ConvertImages test finds it gone.
            frm.radCopy.Checked = bolCopy
            actConvert(frm, conSrc, conDest)
            ' This is reached only when the action returns. An exception skips it, leaving the log
            ' writer unclosed here.
            frm.mLogWriter.Close()
        End Using
    End Sub

    ''' <summary>A folder of page images named as the source systems name them, each file holding its own name.</summary>
    Private Shared Function ImageFolder(ByVal ParamArray strFiles() As String) As String
        ' A GUID in N format (32 hex digits, no hyphens) gives each call its own folder, so tests
        ' never share files. The redac folder is made up front so that names like redac/R1001.002
        ' can be written straight in.
        Dim strFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "images" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(strFolder, "redac"))
        For Each strFile As String In strFiles
            ' Each file's content is its own relative name, so reading a placed file shows which
            ' source file ended up there.
            IO.File.WriteAllText(IO.Path.Combine(strFolder, strFile), strFile)
        Next
        Return strFolder
    End Function

    ''' <summary>What a placed image file holds, under resource_path\Images.</summary>
    Private Shared Function StoredImage(ByVal objDest As Destination, ByVal strFile As String) As String
        ' The path is fixed to department Land and the date #3/5/2001#. VB date literals read that
        ' month-first as 5 March 2001, giving 2001\Mar\05, so this suits only documents added with
        ' that date.
        Return IO.File.ReadAllText(IO.Path.Combine(objDest.ResourcePath, "Images", "Land", "2001", "Mar", "05", strFile))
    End Function

    <Test>
    Public Sub ConvertDocsStoresDocumentsReceiptsEventLogsAndInstruments()
        Dim objDest As New Destination
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertDocs(conSrc, conDest))
        ' Rows gives one string per row with its columns joined by '|', and an empty column shows
        ' as nothing between bars. Here only 1001 has a return address.
        CollectionAssert.AreEqual({"1001|2|SMITH TITLE|12 MAIN ST|SUITE 4|CHEYENNE|WY|82001-1234", "1002|1||||||", "1003|3||||||"}, _
            objDest.Rows("SELECT DocNumber, Pages, ReturnTo, ReturnAddress1, ReturnAddress2, ReturnCity, ReturnState, ReturnZip FROM Documents ORDER BY DocNumber"))
        ' Only the start is checked: the additional return address text comes first, then a line
        ' break, then the document's own notes.
        StringAssert.StartsWith("ADDITIONAL RETURN ADDRESS INFO: ATTN BOB" & Environment.NewLine & "CORRECTED DEED ", objDest.Rows("SELECT Notes FROM Documents WHERE DocNumber = '1001'")(0))
        CollectionAssert.AreEqual({"CO000001|35", "CO000002|10"}, objDest.Rows("SELECT ReceiptNumber, Amount FROM Receipts ORDER BY ReceiptID"))
        ' DocNumber - 1000 turns 1001 and 1003 into 1 and 3. Document 1002 has no receipt item,
        ' and each item's ChargeTotal equals its receipt's Amount (35 and 10).
        CollectionAssert.AreEqual({"1|1|35", "3|2|10"}, objDest.Rows("SELECT d.DocNumber - 1000, r.ReceiptID, i.ChargeTotal FROM ReceiptItems i JOIN Documents d ON d.DocID = i.DocID JOIN Receipts r ON r.ReceiptID = i.ReceiptID ORDER BY d.DocNumber"))
        ' Each receipt yields two transactions in this order: a charge of minus the amount on
        ' account 1, then a cash payment of the amount on account 0.
        CollectionAssert.AreEqual({"1|-35|Charge", "0|35|Cash", "1|-10|Charge", "0|10|Cash"}, objDest.Rows("SELECT AccountID, Amount, PaymentType FROM Transactions ORDER BY TransactionID"))
        ' Only the count of ItemType 2 entries is checked, not their content.
        Assert.AreEqual(6, objDest.Rows("SELECT * FROM EventLog WHERE ItemType = 2").Count)
        CollectionAssert.AreEqual({"1001|WD|100|15", "1002|MTG|100|16", "1003|WD|100|17"}, _
            objDest.Rows("SELECT d.DocNumber, i.[Name], di.Book, di.Page FROM DocInstruments di JOIN Documents d ON d.DocID = di.DocID JOIN Instruments i ON i.InstrumentID = di.InstrumentID ORDER BY d.DocNumber"))
        ' WD serves two documents yet appears once, so an instrument row is stored per code, not
        ' per document.
        CollectionAssert.AreEqual({"MTG", "WD"}, objDest.Rows("SELECT Code FROM Instruments ORDER BY Code"))
    End Sub

    <Test>
    Public Sub ConvertLegalsStoresUnplattedThenPlattedLegalsWithSortsNotesAndCompareValue()
        Dim objDest As New Destination
        ' Legals attach to an existing document, so 1001 is seeded. ORIG is the only subdivision,
        ' and the platted legals are expected to carry SubdivisionID 1.
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.Execute("INSERT INTO Subdivisions (Code, [Name]) VALUES ('ORIG', 'Original Town')")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertLegals(conSrc, conDest))
        ' LegalSort runs from 1 to 4 across both kinds. The unplatted section legals come first,
        ' with SubdivisionID 0 and no block or lot. The platted ones follow in block 3, lots 7 and
        ' 8. The platted note gains the LEGAL(PLATTED) NOTES: prefix, and both notes keep the
        ' trailing space.
        CollectionAssert.AreEqual({"1|12|14N|66W|NW4NE4, SE4SW4|SEE PLAT BOOK 7 |2050|0||", "2|13|14N|66W|NE4NE4||1|0||", _
                                   "3|||||LEGAL(PLATTED) NOTES: SEE PLAT BOOK 7 |0|1|3|7", "4||||||0|1|3|8"}, _
            objDest.Rows("SELECT LegalSort, Sec, Twp, Rge, Legal, Notes, LegalCompare, SubdivisionID, Block, Lot FROM Legals ORDER BY LegalSort"))
    End Sub

    <Test>
    Public Sub ConvertPartiesStoresGrantorsThenGranteesNumberedPerDocument()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/6/2001#, "100", "16")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertParties(conSrc, conDest))
        ' By the test's name, PartyType 1 is grantor and 2 is grantee. SortOrder restarts at 1 for
        ' each type within each document, so document 1 has grantors 1 and 2 and grantee 1.
        CollectionAssert.AreEqual({"1|1|1|SMITH, JOHN A", "1|1|2|SMITH, JANE", "1|2|1|FIRST BANK", "2|2|1|JONES, BOB", "2|2|2|JONES, ANN"}, _
            objDest.Rows("SELECT DocID, PartyType, SortOrder, PartyName FROM Parties ORDER BY PartyID"))
    End Sub

    ''' <summary>The start document box resumes a stopped run: only documents after the one typed are converted.</summary>
    <Test>
    Public Sub StartDocumentConvertsOnlyTheDocumentsAfterIt()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/6/2001#, "100", "16")
        ' Start document 1001 skips 1001 itself, so only DocID 2's two grantees arrive.
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertParties(conSrc, conDest), "1001")
        CollectionAssert.AreEqual({"2|JONES, BOB", "2|JONES, ANN"}, objDest.Rows("SELECT DocID, PartyName FROM Parties ORDER BY PartyID"))
    End Sub

    <Test>
    Public Sub ConvertPartyAddressesAttachesEachAddressToItsGrantee()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/6/2001#, "100", "16")
        ' The grantee is inserted directly and becomes PartyID 1 of DocID 1. This gives the
        ' address a party to attach to without running ConvertParties.
        objDest.Execute("INSERT INTO Parties (DocID, PartyName, PartyType, SortOrder) VALUES (1, 'FIRST BANK', 2, 1)")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertPartyAddresses(conSrc, conDest))
        CollectionAssert.AreEqual({"1|PO BOX 1||CASPER|WY|82601-1234"}, objDest.Rows("SELECT PartyID, Address1, Address2, City, State, Zip FROM PartyAddresses"))
    End Sub

    <Test>
    Public Sub ConvertRelatedDocsLinksByNumberOrBookAndPageAndKeepsTheUnresolved()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/6/2001#, "100", "16")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertRelatedDocs(conSrc, conDest))
        ' Two links resolve to DocID 1 and leave the number, book and page empty. The third finds
        ' no document, so RelatedDocID stays 0 and its number 5555, book 7 and page 8 are kept.
        ' All three belong to DocID 2.
        CollectionAssert.AreEqual({"1|2|||", "1|2|||", "0|2|5555|7|8"}, _
            objDest.Rows("SELECT RelatedDocID, DocID, RelatedDocNumber, RelatedBook, RelatedPage FROM RelatedDocs ORDER BY RelatedDocsID"))
    End Sub

    ''' <summary>Run on a source without MARS, which stays free for the next command afterwards.</summary>
    <Test>
    Public Sub ConvertAssessorNumbersStoresEachParcelOnceAndSkipsEmptyParcels()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/6/2001#, "100", "16")
        Convert(objDest, Sub(frm, conSrc, conDest)
                             ' Dropping MARS leaves the source with one active result set. Replace
                             ' needs the exact text the connection string carries, as in the
                             ' button test's string.
                             Using conPlain As New OdbcConnection(conSrc.ConnectionString.Replace(";MARS_Connection=Yes", String.Empty))
                                 conPlain.Open()
                                 frm.ConvertAssessorNumbers(conPlain, conDest)
                                 ' This count runs on the same connection after the conversion.
                                 ' Without MARS, FreeTDS refuses a new command while an earlier
                                 ' result set is still pending, so this line also checks that the
                                 ' conversion left none open.
                                 Assert.AreEqual(4, New OdbcCommand("SELECT COUNT(*) FROM rcpcl.txt", conPlain).ExecuteScalar())
                             End Using
                         End Sub)
        ' Four source rows yield one stored parcel, with FromReceipt False.
        CollectionAssert.AreEqual({"1|12-345|False"}, objDest.Rows("SELECT DocID, AssessorNumber, FromReceipt FROM AssessorNumbers"))
    End Sub

    ''' <summary>
    ''' Syvarel: a row per document; a missing document is created, pages are copied and a redaction
    ''' replaces its page. Run day-first, where the created document's dates must still read as today.
    ''' </summary>
    <Test, SetCulture("en-GB")>
    Public Sub ConvertImagesSyvarelCopiesPagesAppliesRedactionsAndCreatesMissingDocuments()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        ' AB1001.001 and AB1001.002 are pages 1 and 2 of 1001. AB1004.001 belongs to 1004, which
        ' the destination lacks, and redac/R1001.002 is the redaction for page 2.
        Dim strImages As String = ImageFolder("AB1001.001", "AB1001.002", "AB1004.001", "redac/R1001.002")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertImagesSyvarel(conSrc, conDest), strImages:=strImages, bolCopy:=True)
        ' The created 1004 is filed under Land\1900\Jan\01, although its create date is checked
        ' below to be today.
        CollectionAssert.AreEqual({"1001|1|Land\2001\Mar\05|1001-0001.tif", "1001|2|Land\2001\Mar\05|1001-0002.tif", "1004|1|Land\1900\Jan\01|1004-0001.tif"}, _
            objDest.Rows("SELECT d.DocNumber, i.PageNumber, i.RelativePath, i.FileName FROM Images i JOIN Documents d ON d.DocID = i.DocID ORDER BY i.ImageID"))
        ' Page 2 holds the redaction's content, not AB1001.002's.
        Assert.AreEqual("redac/R1001.002", StoredImage(objDest, "1001-0002.tif"))
        ' Even in copy mode the applied redaction leaves the source folder, while the page files
        ' stay.
        Assert.IsFalse(IO.File.Exists(IO.Path.Combine(strImages, "redac", "R1001.002")))
        Assert.IsTrue(IO.File.Exists(IO.Path.Combine(strImages, "AB1001.001")))
        CollectionAssert.AreEqual({"CONVERTED"}, objDest.Rows("SELECT i.[Name] FROM DocInstruments di JOIN Instruments i ON i.InstrumentID = di.InstrumentID " & _
                                                              "JOIN Documents d ON d.DocID = di.DocID WHERE d.DocNumber = '1004'"))
        ' en-GB writes dates day-first, so a date written in that culture and read month-first
        ' would swap day and month (3 February becoming 2 March). The expected prefix is built
        ' invariant, as MM/dd/yyyy, whatever the culture.
        Dim strToday As String = Date.Today.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture)
        ' The single row holds the document's CreateDateTime and its Document Created event time,
        ' split on '|'. Both must start with today.
        For Each strDate As String In objDest.Rows("SELECT d.CreateDateTime, e.EventDateTime FROM Documents d JOIN EventLog e ON e.ItemID = d.DocID " & _
                                                    "WHERE d.DocNumber = '1004' AND e.Title = 'Document Created'")(0).Split("|"c)
            StringAssert.StartsWith(strToday, strDate)
        Next
    End Sub

    ''' <summary>Plain image lists: each file in the folder leads to its set's first page in rvabrep.csv; pages are moved.</summary>
    <Test>
    Public Sub ConvertImagesMovesEachSetsPagesAndAppliesRedactions()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        Dim strImages As String = ImageFolder("AB1001.001", "AB1001.002", "redac/R1001.002")
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertImages(conSrc, conDest), strImages:=strImages)
        CollectionAssert.AreEqual({"1|1001-0001.tif", "2|1001-0002.tif"}, objDest.Rows("SELECT PageNumber, FileName FROM Images ORDER BY ImageID"))
        ' AB1001.001 was moved: its content now sits at 1001-0001.tif, and the source file is
        ' gone.
        Assert.AreEqual("AB1001.001", StoredImage(objDest, "1001-0001.tif"))
        Assert.AreEqual("redac/R1001.002", StoredImage(objDest, "1001-0002.tif"))
        Assert.IsFalse(IO.File.Exists(IO.Path.Combine(strImages, "AB1001.001")))
    End Sub

    ''' <summary>
    ''' What the image conversions can't place stays in the source folder: a redaction whose page is
    ''' locked in the destination, and the pages of a document the destination refuses to create.
    ''' </summary>
    <Test>
    Public Sub ImageConversionsKeepTheFilesTheyCouldNotPlace()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        ' The stand-in runs SQLite, so the refusal is a SQLite trigger.
        objDest.Execute("CREATE TRIGGER RefuseDocuments BEFORE INSERT ON Documents BEGIN SELECT RAISE(ABORT, 'refused'); END")
        ' A file already sits at page 2's destination. It is held below with FileShare.None, so
        ' nothing can write, replace or delete it while both conversions run.
        Dim strLocked As String = IO.Path.Combine(objDest.ResourcePath, "Images", "Land", "2001", "Mar", "05", "1001-0002.tif")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strLocked))
        IO.File.WriteAllText(strLocked, "viewed")
        ' Separate folders for the two runs let each run's leftovers be checked on its own.
        Dim strSyvarel As String = ImageFolder("AB1001.001", "AB1001.002", "AB1004.001", "redac/R1001.002")
        Dim strImages As String = ImageFolder("AB1001.001", "AB1001.002", "redac/R1001.002")
        Using fsViewer As New IO.FileStream(strLocked, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertImagesSyvarel(conSrc, conDest), strImages:=strSyvarel, bolCopy:=True)
            Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertImages(conSrc, conDest), strImages:=strImages)
        End Using
        ' Both redactions stay in their source folders, since page 2's file could not be replaced.
        Assert.IsTrue(IO.File.Exists(IO.Path.Combine(strSyvarel, "redac", "R1001.002")))
        Assert.IsTrue(IO.File.Exists(IO.Path.Combine(strImages, "redac", "R1001.002")))
        ' There are two rows after both runs: none for 1004, whose document was refused, and no
        ' second pair for 1001 from the ConvertImages run.
        CollectionAssert.AreEqual({"1|1001-0001.tif", "1|1001-0002.tif"}, objDest.Rows("SELECT DocID, FileName FROM Images ORDER BY ImageID"))
    End Sub

    ''' <summary>
    ''' Cyririo: each *.000 list is copied to .txt with its schema.ini section and queried; the TIFs
    ''' beside each list, in the top folder or a subfolder, are moved by date.
    ''' </summary>
    <Test>
    Public Sub ConvertImagesCyririoWYMovesListedImagesIntoTheirDateFolders()
        Dim objDest As New Destination
        objDest.AddDocument("1001", #3/5/2001#, "100", "15")
        objDest.AddDocument("1002", #3/5/2001#, "100", "16")
        Dim strImages As String = ImageFolder("IMG1.TIF", "IMG2.TIF")
        ' Each list line has 18 comma fields. The third, fifth and seventh match the number, book
        ' and page given to AddDocument, the 17th is the date 20010305, and the last is the image
        ' file beside the list.
        IO.File.WriteAllLines(IO.Path.Combine(strImages, "BOOK1.000"), _
            {"a,b,1001,d,100,f,15,h,i,j,k,l,m,n,o,p,20010305,IMG1.TIF", "a,b,1001,d,100,f,15,h,i,j,k,l,m,n,o,p,20010305,IMG2.TIF"})
        IO.Directory.CreateDirectory(IO.Path.Combine(strImages, "BATCH2"))
        ' BATCH2 has its own IMG1.TIF, named like the top folder's but holding BATCH2/IMG1.TIF.
        ' The check below thus shows that each list takes the TIF beside it.
        IO.File.WriteAllText(IO.Path.Combine(strImages, "BATCH2", "IMG1.TIF"), "BATCH2/IMG1.TIF")
        IO.File.WriteAllLines(IO.Path.Combine(strImages, "BATCH2", "BOOK2.000"), {"a,b,1002,d,100,f,16,h,i,j,k,l,m,n,o,p,20010305,IMG1.TIF"})
        ' The source and the images box both point at the image folder, so the lists are queried
        ' as text tables from there.
        Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertImagesCyririoWY(conSrc, conDest), strSource:=strImages, strImages:=strImages)
        ' All three pages go under Land\2001\Mar\05, matching the list date 20010305 and the
        ' documents' date of 5 March 2001.
        CollectionAssert.AreEqual({"1|1|Land\2001\Mar\05|1001-0001.tif", "1|2|Land\2001\Mar\05|1001-0002.tif", "2|1|Land\2001\Mar\05|1002-0001.tif"}, _
            objDest.Rows("SELECT DocID, PageNumber, RelativePath, FileName FROM Images ORDER BY ImageID"))
        Assert.AreEqual("IMG2.TIF", StoredImage(objDest, "1001-0002.tif"))
        Assert.AreEqual("BATCH2/IMG1.TIF", StoredImage(objDest, "1002-0001.tif"))
        ' The section header shows that BOOK1.000 was queried as BOOK1.txt with its own schema.ini
        ' entry.
        StringAssert.Contains("[BOOK1.txt]", IO.File.ReadAllText(IO.Path.Combine(strImages, "schema.ini")))
    End Sub

    ''' <summary>Oracle documents: every DOCUMENT row is read with its content from DOCUMENTDATA or DOCUMENTDATA2.</summary>
    <Test>
    Public Sub ConvertOracleDocsReadsEveryDocumentAndItsContent()
        Dim objDest As New Destination
        Dim objOracle As New Destination
        ' A second Destination holds the three Oracle-shaped tables. D1's content is in
        ' DOCUMENTDATA, D2's only in DOCUMENTDATA2, and D3's is NULL. The same three bytes are
        ' bound as @Data for both content inserts.
        objOracle.Execute("CREATE TABLE DOCUMENT (DOCUMENTID nvarchar(20), DOCUMENTTITLE nvarchar(100), DOCUMENTFORMAT nvarchar(50), CREATEDBY nvarchar(50), " & _
                          "CREATEDATE datetime, MODIFIEDBY nvarchar(50), MODIFICATIONDATE datetime); " & _
                          "CREATE TABLE DOCUMENTDATA (DOCUMENTID nvarchar(20), DOCUMENTDATA varbinary(max)); " & _
                          "CREATE TABLE DOCUMENTDATA2 (DOCUMENTID nvarchar(20), DOCUMENTDATA varbinary(max)); " & _
                          "INSERT INTO DOCUMENT VALUES ('D1', 'Deed', 'application/idoc', 'docupro', '2010-01-02 10:00', 'docupro', '2010-01-03 11:00'); " & _
                          "INSERT INTO DOCUMENT VALUES ('D2', 'Lien', 'application/idoc2', 'clerk', '2010-02-02 10:00', 'clerk', '2010-02-03 11:00'); " & _
                          "INSERT INTO DOCUMENT VALUES ('D3', 'Plat', 'application/idoc', 'clerk', '2010-03-02 10:00', 'clerk', '2010-03-03 11:00'); " & _
                          "INSERT INTO DOCUMENTDATA VALUES ('D1', @Data); INSERT INTO DOCUMENTDATA2 VALUES ('D2', @Data); " & _
                          "INSERT INTO DOCUMENTDATA VALUES ('D3', NULL)", "@Data", New Byte() {1, 2, 3})
        ' Only the absence of an exception is checked; nothing is read back from objDest.
        Assert.DoesNotThrow(Sub() Convert(objDest, Sub(frm, conSrc, conDest) frm.ConvertOracleDocs(conSrc, conDest), strSource:=objOracle.Name))
    End Sub

    ''' <summary>The form as a user drives it: boxes filled, a department and a conversion chosen, Convert pressed.</summary>
    <Test>
    Public Sub ConvertButtonRunsTheChosenConversionAndReportsIt()
        Dim objDest As New Destination
        Using frm As New frmMain
            ' Show is needed because PerformClick raises Click only when the button can be
            ' selected, which a hidden form's button cannot.
            frm.Show()
            ' This is a FreeTDS connection string with Database set to the CSV folder. The
            ' destination is given instead through the server, database and login boxes.
            frm.txtSource.Text = "Driver=FreeTDS;Server=localhost;Port=" & Destination.Port & ";Database=" & CsvFolder & ";TDS_Version=7.4;MARS_Connection=Yes;UID=sa;PWD=x"
            frm.txtDestServer.Text = "localhost," & Destination.Port
            frm.txtDestDatabase.Text = objDest.Name
            frm.txtDestUser.Text = "sa"
            frm.txtDestPassword.Text = "x"
            ' Setting SelectedItem to a value not in a list leaves nothing selected. Land and
            ' Customers must therefore be among the items the form loads.
            frm.LoadDepartments()
            frm.cboDepartments.SelectedItem = "Land"
            frm.lstConversions.SelectedItem = "Customers"
            frm.btnConvert.PerformClick()
            ' Only the prefix is checked, since the elapsed time that follows varies.
            StringAssert.StartsWith("Customers finished in ", frm.lblStatus.Text)
        End Using
        ' The destination is read after the form is disposed. O'NEIL LAW keeps its apostrophe, and
        ' its missing second address, email and contact come out empty.
        CollectionAssert.AreEqual({"ACME TITLE|12 Main Suite 4|PO Box 9|Casper|WY|82601-1234|(307) 555-5500|desk@acme.test|BOB|ACM|0|True", _
                                   "O'NEIL LAW|1 Elm||Rawlins|WY|82301|555-6600|||ONL|0|True"}, _
            objDest.Rows("SELECT [Name], Address1, Address2, City, State, Zip, Phone, Email, Contact, ExternalID, Credit, Active FROM Customers ORDER BY CustomerID"))
    End Sub

End Class
