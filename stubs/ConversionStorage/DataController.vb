' Stand-in for the ConversionStorage library: DataController stores each domain object into its
' destination table with a parameterised INSERT on the connection string the program hands it.

Namespace ConversionStorage

    Public Class DataController

        ''' <summary>The destination database; the program sets it before a conversion runs.</summary>
        Public Shared Property ConnectionString As String

        ''' <summary>
        ''' Inserts each object as one row of strTable: every public property goes into the column
        ''' of the same name, or of the name strColumns gives it ("Property=Column").
        ''' </summary>
        Private Shared Sub Store(ByVal strTable As String, ByVal lstItems As IEnumerable, ByVal ParamArray strColumns() As String)
            Using conStore As New SqlConnection(ConnectionString)
                conStore.Open()
                For Each objItem As Object In lstItems
                    Dim lstNames As New List(Of String)
                    Dim cmdInsert As New SqlCommand With {.Connection = conStore}
                    For Each objProperty As Reflection.PropertyInfo In objItem.GetType().GetProperties()
                        Dim strColumn As String = objProperty.Name
                        For Each strRename As String In strColumns
                            If strRename.StartsWith(objProperty.Name & "=") Then strColumn = strRename.Substring(objProperty.Name.Length + 1)
                        Next
                        Dim objValue As Object = objProperty.GetValue(objItem, Nothing)
                        If TypeOf objValue Is [Enum] Then objValue = Convert.ToInt32(objValue)
                        lstNames.Add("[" & strColumn & "]")
                        cmdInsert.Parameters.AddWithValue("@p" & lstNames.Count, If(objValue, DBNull.Value))
                    Next
                    cmdInsert.CommandText = "INSERT INTO [" & strTable & "] (" & String.Join(", ", lstNames) & ") VALUES (" & _
                        String.Join(", ", Enumerable.Range(1, lstNames.Count).Select(Function(i) "@p" & i)) & ")"
                    cmdInsert.ExecuteNonQuery()
                Next
            End Using
        End Sub

        Public Class receipt
            Public Shared Sub StoreReceipt(ByVal objReceipt As Domain.Receipt)
                Store("Receipts", {objReceipt})
            End Sub
        End Class

        Public Class Documents
            Public Shared Sub StoreDocument(ByVal objDocument As Document)
                Store("Documents", {objDocument}, "DocNum=DocNumber", "DeptID=DepartmentID", "RecDateTime=RecordDateTime", "DateCreated=CreateDateTime")
            End Sub
        End Class

        Public Class EventLogProvider
            Public Shared Sub StoreEventLogs(ByVal lstEventLogs As List(Of EventLog))
                Store("EventLog", lstEventLogs)
            End Sub
        End Class

        Public Class Instruments
            Public Shared Sub StoreInstrument(ByVal objInstrument As Instrument)
                Store("Instruments", {objInstrument})
            End Sub
        End Class

        Public Class DocumentInstruments
            Public Shared Sub StoreDocumentInstrument(ByVal objDocInstrument As DocumentInstrument)
                Store("DocInstruments", {objDocInstrument}, "DocumentId=DocID")
            End Sub
        End Class

        Public Class receiptitem
            Public Shared Sub StoreReceiptItems(ByVal lstItems As List(Of Domain.ReceiptItem))
                Store("ReceiptItems", lstItems)
            End Sub
        End Class

        Public Class transaction
            Public Shared Sub StoreTransactions(ByVal lstTransactions As List(Of Domain.Transaction))
                Store("Transactions", lstTransactions)
            End Sub
        End Class

        Public Class legals
            Public Shared Sub StoreLegal(ByVal objLegal As Legal)
                Store("Legals", {objLegal})
            End Sub
        End Class

        Public Class Parties
            Public Shared Sub StoreParties(ByVal lstParties As List(Of Party))
                Store("Parties", lstParties, "DocumentID=DocID")
            End Sub
        End Class

        Public Class MarriageLicense
            Public Shared Sub StoreLicenses(ByVal lstLicenses As List(Of Domain.MarriageLicense))
                Store("MarriageLicenses", lstLicenses)
            End Sub
        End Class

        Public Class MarriageParty
            Public Shared Sub StoreMarriageParties(ByVal lstParties As List(Of Domain.MarriageParty))
                Store("MarriageParties", lstParties)
            End Sub
        End Class

        Public Class Images
            Public Shared Sub StoreImage(ByVal objImage As Image)
                Store("Images", {objImage})
            End Sub
        End Class

    End Class

End Namespace
