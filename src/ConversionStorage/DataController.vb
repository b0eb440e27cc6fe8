Namespace Global.ConversionStorage

    ''' <summary>
    ''' The destination database's connection string. frmMain sets it before it runs a routine;
    ''' every provider opens its own connection with it.
    ''' </summary>
    Public Class StorageConnection
        ''' <summary>
        ''' Store reads this property at every call, so a change applies from the next store on. The
        ''' GlobalMethods lookups instead use whatever connection their caller passes.
        ''' </summary>
        Public Shared Property ConnectionString As String
    End Class

    ''' <summary>
    ''' The providers the routines store their entities through, under the names they call them
    ''' by. Each writes one row per entity into its destination table, one column per entity
    ''' property, named as the property unless the provider maps it to another column.
    ''' </summary>
    Public NotInheritable Class DataController
        ''' <summary>
        ''' The store classes keep no fields, so one shared instance of each serves every caller.
        ''' Each of their methods hands its item or list straight to Store.
        ''' </summary>
        Public Shared ReadOnly receipt As New ReceiptStore
        Public Shared ReadOnly receiptitem As New ReceiptItemStore
        Public Shared ReadOnly transaction As New TransactionStore
        Public Shared ReadOnly Documents As New DocumentStore
        Public Shared ReadOnly DocumentInstruments As New DocumentInstrumentStore
        Public Shared ReadOnly Instruments As New InstrumentStore
        Public Shared ReadOnly EventLogProvider As New EventLogStore
        Public Shared ReadOnly ConversionLogProvider As New ConversionLogStore
        Public Shared ReadOnly Parties As New PartyStore
        Public Shared ReadOnly PartyAddresses As New PartyAddressStore
        Public Shared ReadOnly legals As New LegalStore
        Public Shared ReadOnly relatedDocs As New RelatedDocStore
        Public Shared ReadOnly Collaterals As New CollateralStore
        Public Shared ReadOnly Images As New ImageStore
        Public Shared ReadOnly MarriageLicense As New MarriageLicenseStore
        Public Shared ReadOnly MarriageParty As New MarriagePartyStore
        Public Shared ReadOnly MarriagePartyParent As New MarriagePartyParentStore

        ''' <summary>
        ''' Inserts each item as one row of the table, with parameters. A column map reads
        ''' "Property=Column". Nothing stores NULL, and so does "" in a property typed Object
        ''' (the date properties that also take date text).
        ''' </summary>
        Private Shared Sub Store(ByVal table As String, ByVal items As IEnumerable(Of Object), ByVal ParamArray columnMap() As String)
            ' One connection serves every item of a call, but each item gets its own command and
            ' INSERT, with no enclosing transaction. If the third of five rows fails, the first
            ' two stay stored, and the exception leaves the method once the Using blocks close the
            ' command and connection.
            Using con As New SqlClient.SqlConnection(StorageConnection.ConnectionString)
                con.Open()
                For Each item As Object In items
                    Using cmd As New SqlClient.SqlCommand(String.Empty, con)
                        Dim columns As New List(Of String)
                        ' Every public property becomes a column, including ones a routine never
                        ' set. An unset String or nullable member stores NULL, and an unset
                        ' Integer or Decimal stores 0.
                        For Each prop In item.GetType().GetProperties()
                            Dim column As String = prop.Name
                            For Each pair In columnMap
                                ' A pair matches only when the exact property name comes before
                                ' "=". "DocNum=DocNumber" renames DocNum but would not rename a
                                ' property named Doc. If two pairs match one property, the later
                                ' pair wins.
                                If pair.StartsWith(prop.Name & "=") Then column = pair.Substring(prop.Name.Length + 1)
                            Next
                            columns.Add(column)
                            Dim value As Object = prop.GetValue(item, Nothing)
                            ' Only Object-typed properties take this path. CDate reads the text in
                            ' the current culture, so "3/15/2014" becomes a Date, and text it
                            ' cannot read throws InvalidCastException, ending the call.
                            If prop.PropertyType Is GetType(Object) AndAlso TypeOf value Is String Then
                                value = If(CStr(value) = String.Empty, Nothing, CObj(CDate(value)))
                            End If
                            ' The parameter is named after the column, not the property, so
                            ' Document.DeptID binds as @DepartmentID.
                            cmd.Parameters.AddWithValue("@" & column, If(value, DBNull.Value))
                        Next
                        ' Column names go in brackets and the table name goes in as given. An item
                        ' with properties A and B in table T yields INSERT INTO T ([A], [B])
                        ' VALUES (@A, @B).
                        cmd.CommandText = "INSERT INTO " & table & " ([" & String.Join("], [", columns) &
                            "]) VALUES (@" & String.Join(", @", columns) & ")"
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        Public Class ReceiptStore
            Public Sub StoreReceipt(ByVal item As Domain.Receipt)
                Store("Receipts", {item})
            End Sub
        End Class

        Public Class ReceiptItemStore
            Public Sub StoreReceiptItems(ByVal items As List(Of Domain.ReceiptItem))
                Store("ReceiptItems", items)
            End Sub
        End Class

        Public Class TransactionStore
            Public Sub StoreTransactions(ByVal items As List(Of Domain.Transaction))
                Store("Transactions", items)
            End Sub
        End Class

        Public Class DocumentStore
            Public Sub StoreDocument(ByVal item As Domain.Document)
                ' Store returns no id. GetNewRecordID reads the table's IDENT_CURRENT, which gives
                ' the row just stored.
                Store("Documents", {item}, "DocNum=DocNumber", "DeptID=DepartmentID")
            End Sub
        End Class

        Public Class DocumentInstrumentStore
            Public Sub StoreDocumentInstrument(ByVal item As Domain.DocumentInstrument)
                ' DocumentId and InstrumentId land in the DocID and InstrumentID columns.
                ' GetDocID(book, page) reads that DocID back by Book and Page.
                Store("DocInstruments", {item}, "DocumentId=DocID", "InstrumentId=InstrumentID")
            End Sub
        End Class

        Public Class InstrumentStore
            Public Sub StoreInstrument(ByVal item As Domain.Instrument)
                Store("Instruments", {item})
            End Sub
        End Class

        Public Class EventLogStore
            Public Sub StoreEventLogs(ByVal items As List(Of Domain.EventLog))
                Store("EventLog", items)
            End Sub
        End Class

        Public Class ConversionLogStore
            ''' <summary>
            ''' Each call, including every truncation Cut logs, opens its own connection for one
            ''' row. StoreConversionLogs writes a whole list over one connection.
            ''' </summary>
            Public Sub StoreConversionLog(ByVal item As Domain.ConversionLog)
                Store("ConversionLog", {item})
            End Sub

            Public Sub StoreConversionLogs(ByVal items As List(Of Domain.ConversionLog))
                Store("ConversionLog", items)
            End Sub
        End Class

        Public Class PartyStore
            Public Sub StoreParty(ByVal item As Domain.Party)
                Store("Parties", {item})
            End Sub
        End Class

        Public Class PartyAddressStore
            Public Sub StorePartyAddress(ByVal item As Domain.PartyAddress)
                Store("PartyAddresses", {item})
            End Sub
        End Class

        Public Class LegalStore
            Public Sub StoreLegal(ByVal item As Domain.Legal)
                Store("Legals", {item})
            End Sub
        End Class

        Public Class RelatedDocStore
            Public Sub StoreRelatedDoc(ByVal item As Domain.RelatedDocument)
                Store("RelatedDocs", {item})
            End Sub
        End Class

        Public Class CollateralStore
            Public Sub StoreCollateral(ByVal item As Domain.Collateral)
                Store("Collateral", {item})
            End Sub
        End Class

        Public Class ImageStore
            Public Sub StoreImage(ByVal item As Domain.Image)
                Store("Images", {item})
            End Sub
        End Class

        Public Class MarriageLicenseStore
            ''' <summary>
            ''' An empty list still opens a connection but inserts nothing. The same holds for the
            ''' other list methods.
            ''' </summary>
            Public Sub StoreLicenses(ByVal items As List(Of Domain.MarriageLicense))
                Store("MarriageLicenses", items)
            End Sub
        End Class

        Public Class MarriagePartyStore
            Public Sub StoreMarriageParties(ByVal items As List(Of Domain.MarriageParty))
                Store("MarriageParties", items)
            End Sub
        End Class

        Public Class MarriagePartyParentStore
            Public Sub StoreMarriagePartyParents(ByVal items As List(Of Domain.MarriagePartyParent))
                Store("MarriagePartyParents", items)
            End Sub
        End Class
    End Class

End Namespace
