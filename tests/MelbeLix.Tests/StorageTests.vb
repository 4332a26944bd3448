''' <summary>The destination side: the form's department list and the lookups the conversions rest on.</summary>
<TestFixture>
Public Class StorageTests

    <Test>
    Public Sub LeavingTheDatabaseBoxListsItsDepartments()
        Dim objDest As New Destination
        Using frm As New frmMain
            frm.txtDestServer.Text = "localhost," & Destination.Port
            frm.txtDestDatabase.Text = objDest.Name
            frm.txtDestUser.Text = "sa"
            frm.txtDestPassword.Text = "x"
            frm.LoadDepartments()
            CollectionAssert.AreEqual({"Land", "Records"}, frm.cboDepartments.Items)
        End Using
    End Sub

End Class
