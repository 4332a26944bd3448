''' <summary>The destination side: the form's department list and the lookups the conversions rest on.</summary>
<TestFixture>
Public Class StorageTests

    ''' <summary>
    ''' Checks that LoadDepartments fills cboDepartments from the database named by the form's
    ''' destination server, database, user and password boxes.
    ''' </summary>
    <Test>
    Public Sub LeavingTheDatabaseBoxListsItsDepartments()
        Dim objDest As New Destination
        Using frm As New frmMain
            frm.txtDestServer.Text = "localhost," & Destination.Port
            frm.txtDestDatabase.Text = objDest.Name
            frm.txtDestUser.Text = "sa"
            frm.txtDestPassword.Text = "x"
            frm.LoadDepartments()
            ' Order matters here: Land then Records is the order Destination's constructor inserts
            ' the seed departments.
            CollectionAssert.AreEqual({"Land", "Records"}, frm.cboDepartments.Items)
        End Using
    End Sub

    <Test>
    Public Sub StoredDocumentIsFoundByNumberByDepartmentAndByBookAndPage()
        Dim objDest As New Destination
        ' Set before the Store calls so they write into this test's own fresh database.
        ConversionStorage.DataController.ConnectionString = objDest.ConnectionString
        ConversionStorage.DataController.Documents.StoreDocument(New ConversionStorage.Domain.Document With {.DocNum = "2001", .DeptID = 2, .RecDateTime = #3/5/2001 8:47:00 AM#})
        ' DocumentId 1 is the id the assertions below expect for the one document just stored.
        ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(New ConversionStorage.Domain.DocumentInstrument With {.DocumentId = 1, .InstrumentId = 1, .Book = "7", .Page = "12"})
        Using conDest As SqlConnection = objDest.Open()
            Assert.AreEqual(1, modConversion.GetDocID(conDest, "2001"))
            Assert.AreEqual(1, modConversion.GetDocID(conDest, "2001", 2))
            ' The document was stored under department 2, so asking under department 1 gives 0,
            ' the not-found result.
            Assert.AreEqual(0, modConversion.GetDocID(conDest, "2001", 1))
            ' Two string arguments pick the book-and-page lookup, matching Book 7 and Page 12.
            Assert.AreEqual(1, modConversion.GetDocID(conDest, "7", "12"))
            Assert.AreEqual(0, modConversion.GetDocID(conDest, "2002"))
            Assert.AreEqual(#3/5/2001 8:47:00 AM#, modConversion.GetRecordDate(conDest, 1))
        End Using
    End Sub

    <Test>
    Public Sub FailingStatementRaisesSqlExceptionInTheCaller()
        Dim objDest As New Destination
        ' With Documents gone, any lookup statement against that table fails on the server.
        objDest.Execute("DROP TABLE Documents")
        Using conDest As SqlConnection = objDest.Open()
            ' GetDocID must let the SqlException reach its caller instead of returning 0.
            Assert.Throws(Of SqlException)(Sub() modConversion.GetDocID(conDest, "2001"))
        End Using
    End Sub

End Class
