' Converts rows of a source table, read over ODBC, into documents in the SQL Server destination,
' along with their conversion keys, history entries, instrument links and any fee receipts.
' ConvertERDocs walks a data reader over the table named on the main form. It converts a row only
' when its InternalId starts with DOC and its Doc# differs from the last DOC row's. It gathers the
' raw fields into DirtyFieldData items, passes them through DocumentTextCleaner.Clean and builds a
' Domain.Document from the result. After each store, the new row's ID is read back with
' IDENT_CURRENT and handed to the rows that depend on it, so those stores must keep their order.
' Both connections must already be open; the method closes only its own reader and commands.
Imports ConversionStorage.DataController
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports ConversionStorage
Imports System.Math

Partial Module modMain

    ''' <summary>
    ''' Reads every row of the table named on the form and stores one document per new DOC number.
    ''' For each, it stores the key back to the source row, history entries, the instrument link and
    ''' any fees. Store failures for documents, receipt items and transactions go to the conversion
    ''' log and the run goes on; what hangs on a failed document's or receipt item's ID is skipped.
    ''' </summary>
    Public Sub ConvertERDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdSrcDoc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim dt As New DataTable()
        Dim drSource As OdbcDataReader
        Dim tblName As String
        Dim recCount As Integer
        Dim DeptID As Integer
        Dim strSQL As String
        ' prevDocNum holds the Doc# of the last DOC row seen. Because it starts empty, a first DOC
        ' row with a blank or null Doc# counts as already seen and is skipped.
        Dim prevDocNum As String
        Dim curDocNum As String = String.Empty

        tblName = frmMain.txtDataFile.Text
        cmdSrc.Connection = conSrc
        cmdSrcDoc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim strDeptName As String = frmMain.cboDepartments.Text
        ' The department is looked up once, by the name chosen on the form, and that one DeptID
        ' goes on every document stored in this run.
        DeptID = GlobalMethods.GetDepartmentID(conDest, strDeptName)

        ' Get all the records first
        strSQL = "SELECT * FROM [" & tblName & "]"
        cmdSrc.CommandText = strSQL
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        recCount = dt.Rows.Count

        ' The same SELECT runs again as a forward-only reader, and rows are converted one at a
        ' time from it, not from the DataTable filled above.
        drSource = cmdSrc.ExecuteReader
        prevDocNum = String.Empty

        While drSource.Read
            Dim internalId As String = String.Empty
            ' A null InternalId becomes empty and fails the DOC test below, so the row is ignored
            ' and prevDocNum keeps its value.
            If Not IsDBNull(drSource("InternalId")) Then
                internalId = drSource("InternalId").ToString()
            End If

            Dim datalist As New List(Of DirtyFieldData)
            Dim fldData As DirtyFieldData

            Dim strSrcField As String

            ' Only DOC rows are converted. Rows in between that fail this test do not touch
            ' prevDocNum, so the sequence DOC A, other row, DOC A stores A once.
            If internalId.StartsWith("DOC") Then
                strSrcField = "Doc#"
                curDocNum = String.Empty
                If Not IsDBNull(drSource(strSrcField)) Then
                    ' Doc# is trimmed, so a value with leading or trailing spaces matches the same
                    ' number without them.
                    curDocNum = Trim(CType(drSource(strSrcField), String))
                End If

                ' Grab the DocNumber here 
                fldData = New DirtyFieldData
                fldData.DataType = ConvertedDataType.String
                fldData.FieldName = "DocNumber"
                fldData.SingleValue = curDocNum
                datalist.Add(fldData)

                ' Only the first of a run of DOC rows sharing a Doc# is converted; the rest go
                ' straight to the prevDocNum update at the end of the loop. Only the previous
                ' number is compared, so the Doc# sequence 100, 100, 101, 100 stores 100, then
                ' 101, then 100 again as a second document.
                If curDocNum <> prevDocNum Then
                    'Grab the DocDate here
                    strSrcField = "DocDate"
                    Dim docDate As String = String.Empty
                    If Not IsDBNull(drSource(strSrcField)) Then
                        docDate = Trim(CType(drSource(strSrcField), String))
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.Date
                    fldData.FieldName = "DocumentDate"
                    fldData.SingleValue = docDate
                    ' DocDate goes to the cleaner as trimmed text tagged Date; the document takes
                    ' final.DocDate, not this string.
                    datalist.Add(fldData)

                    'Grab the recorddate here
                    strSrcField = "RecDate"
                    Dim newField As String = ""
                    Dim docDay As String = "1/1/1900"
                    Dim docTime As String = "12:00:00 AM"
                    Dim recDate As String = String.Empty
                    If Not IsDBNull(drSource(strSrcField)) Then
                        ' RecDate must parse as a date with a year from 1754 through 9999, so a
                        ' value dated 1753 fails. A non-null value that fails leaves recDate empty
                        ' and does not fall back to 1/1/1900.
                        If IsDate(drSource(strSrcField)) AndAlso Year(CDate(drSource(strSrcField))) > 1753 AndAlso Year(CDate(drSource(strSrcField))) < 10000 Then
                            ' DateValue and TimeValue split the value, and concatenation turns
                            ' them into current-culture text: the date text, a space, then time
                            ' text such as 3:15:00 PM.
                            recDate = DateValue(drSource(strSrcField)) & " " & TimeValue(CType(drSource(strSrcField), String))
                        End If
                    Else
                        ' A null RecDate becomes 1/1/1900, taken from docDay, as current-culture
                        ' date text with no time part.
                        recDate = DateValue(docDay)
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.Date
                    fldData.FieldName = "RecordDate"
                    fldData.SingleValue = recDate
                    datalist.Add(fldData)

                    'Grab the ReceivedBy here
                    strSrcField = ""
                    Dim receivedBy As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            receivedBy = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "ReceivedFrom"
                    fldData.SingleValue = receivedBy
                    datalist.Add(fldData)

                    strSrcField = "Return1"
                    Dim strReturnTo1 As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnTo1 = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If

                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "ReturnTo"
                    fldData.SingleValue = strReturnTo1
                    datalist.Add(fldData)

                    'Grab Return2 info here
                    strSrcField = "Return2"
                    Dim strReturnTo2 As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnTo2 = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If

                    ' Return2, Return3 and Return4 are passed under their own names. The document
                    ' later takes ReturnAdd1, ReturnAdd2 and ReturnCity from the cleaned result,
                    ' so DocumentTextCleaner.Clean decides how these lines map to address fields.
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "Return2"
                    fldData.SingleValue = strReturnTo2
                    datalist.Add(fldData)

                    'Grab Return3 info here
                    Dim strReturnTo3 As String = String.Empty
                    Dim newRet3 As String = String.Empty
                    strSrcField = "Return3"
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnTo3 = Trim(CType(drSource(strSrcField), String))
                        End If
                        strReturnTo3 &= newRet3
                    End If

                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "Return3"
                    fldData.SingleValue = strReturnTo3
                    datalist.Add(fldData)

                    'Grab the return info here
                    strSrcField = "Return4"
                    Dim strReturnTo4 As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnTo4 = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "Return4"
                    fldData.SingleValue = strReturnTo4
                    datalist.Add(fldData)

                    'Grab the return state here
                    strSrcField = ""
                    Dim strReturnState As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnState = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "ReturnState"
                    fldData.SingleValue = strReturnState
                    datalist.Add(fldData)

                    'Grab the return zip here
                    strSrcField = ""
                    Dim strReturnZip As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strReturnZip = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "ReturnZip"
                    fldData.SingleValue = strReturnZip
                    datalist.Add(fldData)

                    'grab the CreatedBy field here
                    strSrcField = "CreatedBy"
                    Dim strUser As String = String.Empty
                    Dim intUserID As Integer
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            ' Appending String.Empty turns the column value into a string. A null
                            ' CreatedBy is replaced by the fallback user name.
                            strUser = drSource(strSrcField) & String.Empty
                        Else
                            strUser = "docupro"
                        End If
                        ' Contains is case-sensitive: a name holding "system" is swapped for the
                        ' fallback name, but one holding "System" is looked up as it stands.
                        If strUser.Contains("system") Then
                            strUser = "docupro"
                            intUserID = 1
                        End If
                        ' Whatever was assigned above, the ID sent on is the one GetUserID returns
                        ' for the final name, the fallback name included.
                        intUserID = GlobalMethods.GetUserID(conDest, strUser)
                    Else
                        strUser = "docupro"
                        intUserID = 1
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.Numeric
                    fldData.FieldName = "UserID"
                    fldData.SingleValue = intUserID
                    datalist.Add(fldData)

                    'Grab the instcode here
                    strSrcField = "DocType"
                    Dim strInstCode As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strInstCode = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.Numeric
                    fldData.FieldName = "InstrumentCode"
                    fldData.SingleValue = strInstCode
                    datalist.Add(fldData)

                    'Grab the DocDesc and make instrument name
                    strSrcField = "DocDesc"
                    ' strInstCode and strInstName stay as raw trimmed text after cleaning; the
                    ' instrument lookup and any new instrument below use them, not cleaned values.
                    Dim strInstName As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strInstName = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "InstrumentName"
                    fldData.SingleValue = strInstName
                    datalist.Add(fldData)


                    strSrcField = "Consid# $"
                    Dim strConsid As String = String.Empty
                    Dim curConsiderAmount As Decimal = 0.0
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strConsid = Trim(CType(drSource(strSrcField), String))
                            ' Val reads leading numeric text and stops at the first character it
                            ' cannot use: 1500.00 gives 1500, 1,500 gives 1, and $1500 gives 0.
                            curConsiderAmount = Val(strConsid & String.Empty)
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.Numeric
                    fldData.FieldName = "Consideration"
                    fldData.SingleValue = curConsiderAmount
                    datalist.Add(fldData)

                    'grab the notes here
                    strSrcField = "Notes"
                    Dim strNotes As String = String.Empty
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            strNotes = Trim(CType(drSource(strSrcField), String))
                        End If
                    End If
                    Dim newNotes As String
                    ' Remarks is read without the blank-name guard, so the source table must have
                    ' that column. For example, Notes "Paid" and Remarks "Late" give "Paid", a new
                    ' line, then "REMARKS: Late". A non-null but blank Remarks still adds
                    ' "REMARKS: ".
                    If Not IsDBNull(drSource("Remarks")) Then
                        newNotes = "REMARKS: " & Trim(CType(drSource("Remarks"), String))
                    Else
                        newNotes = String.Empty
                    End If
                    If Not String.IsNullOrEmpty(newNotes) Then
                        If Not String.IsNullOrEmpty(strNotes) Then
                            strNotes &= Environment.NewLine & newNotes
                        Else
                            strNotes &= newNotes
                        End If
                    End If
                    fldData = New DirtyFieldData
                    fldData.DataType = ConvertedDataType.String
                    fldData.FieldName = "Notes"
                    fldData.SingleValue = strNotes
                    datalist.Add(fldData)

                    strSrcField = "#Pages"
                    Dim pages As Integer = 1
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            ' A null #Pages keeps the default of 1. Otherwise Val and CInt are
                            ' applied: "3" and "3 pp" both give 3, and text with no leading digits
                            ' gives 0, not 1.
                            pages = CInt(Val(drSource(strSrcField) & String.Empty))
                        End If
                    End If

                    strSrcField = ""
                    Dim ArchiveDate As String = String.Empty
                    Dim ArchiveDateValue As Nullable(Of DateTime) = Nothing
                    If Not String.IsNullOrEmpty(strSrcField) Then
                        If Not IsDBNull(drSource(strSrcField)) Then
                            If IsDate(drSource(strSrcField)) Then
                                ArchiveDate = DateValue(CType(drSource(strSrcField), String))
                            End If
                        End If
                    End If

                    ' From here on, the document, the receipt date and the state lookup use the
                    ' cleaned values in final. The instrument, book/page and fee code still read
                    ' the row or the raw strings above.
                    Dim final As CleanedUpDocument = DocumentTextCleaner.Clean(datalist)

                    Dim sReturnState As String = final.ReturnState
                    ' State text longer than two characters is taken as a name and replaced by the
                    ' abbreviation from the destination: Texas (five characters) is looked up,
                    ' while TX is kept as it is.
                    If sReturnState.Length > 2 Then
                        sReturnState = GlobalMethods.GetStateAbbrev(conDest, sReturnState)
                    End If
                    GlobalMethods.UpdateStatus("Converting doc " & curDocNum, False)
                    Dim curServiceFees As Decimal = 0.0
                    If Not IsDBNull(drSource("TotalFees")) Then
                        ' TotalFees also goes through Val, so a value starting with $ gives 0 and
                        ' no receipt or fee rows are written.
                        curServiceFees = Val(drSource("TotalFees") & "")
                    End If
                    Dim intReceiptID As Integer = 0

                    'First enter in any recording fees that we might need to
                    Dim strReceiptNumber As String = String.Empty
                    ' The receipt is stored before the document. If StoreDocument fails below,
                    ' this receipt stays with no receipt item or transactions pointing at it.
                    If (curServiceFees > 0) Then
                        ' We need to enter these charges in receipt
                        Dim curReceiptNum As Integer = GlobalMethods.GetReceiptCount(conDest) + 1
                        ' The number is the current receipt count plus one, padded to six digits:
                        ' 41 existing receipts give CO000042. Longer numbers are not cut, so
                        ' 1000000 existing receipts give CO1000001.
                        strReceiptNumber = "CO" & curReceiptNum.ToString.PadLeft(6, "0"c)
                        Dim rcpt As New Domain.Receipt
                        rcpt.ReceiptNumber = strReceiptNumber
                        rcpt.ReceiptDateTime = final.RecordDateTime
                        rcpt.Memo = String.Empty
                        rcpt.CustomeriD = 0
                        rcpt.CustomerName = String.Empty
                        rcpt.Amount = curServiceFees
                        DataController.receipt.StoreReceipt(rcpt)
                        ' IDENT_CURRENT returns the last identity made for Receipts by any
                        ' session. It is this receipt's ID only while nothing else inserts
                        ' receipts during the run.
                        strSQL = "SELECT IDENT_CURRENT('Receipts')"
                        cmdDest.CommandText = strSQL
                        intReceiptID = CInt(Val(cmdDest.ExecuteScalar & ""))
                    End If

                    ' Insert the new document record now
                    Dim importedDate As DateTime = Now.Date + Now.TimeOfDay
                    If Not IsDBNull(drSource("CreateDate")) Then
                        importedDate = CType(drSource("CreateDate"), DateTime)
                    End If
                    Dim ModDate As DateTime = Now.Date + Now.TimeOfDay
                    ' modCount stays 0 in this method, so the Modified history entry below is not
                    ' added.
                    Dim modCount As Integer = 0
                    Dim listDocuments As New List(Of Domain.Document)
                    Dim doc As New Domain.Document
                    doc.DocNum = final.DocNumber
                    doc.DocDate = final.DocDate
                    doc.RecDateTime = final.RecordDateTime
                    doc.DeptID = DeptID
                    doc.Consideration = final.Consideration
                    doc.Notes = final.Notes
                    doc.CreatorID = final.UserID
                    doc.DateCreated = importedDate
                    doc.DateModified = ModDate
                    doc.DateReturned = Nothing
                    doc.DateValidated = Nothing
                    doc.Pages = pages
                    doc.CustID = 0
                    doc.UCCDesc = String.Empty
                    doc.ReturnTo = final.ReturnTo
                    doc.ReturnAddress1 = final.ReturnAdd1
                    doc.ReturnAddress2 = final.ReturnAdd2
                    doc.ReturnCity = final.ReturnCity
                    doc.ReturnState = sReturnState
                    doc.ReturnZip = final.ReturnZip
                    doc.FileNumber = String.Empty
                    doc.OldDocNumber = String.Empty
                    doc.Paid = 0D
                    doc.eVendorID = 0
                    doc.ReceivedFrom = String.Empty
                    doc.TitleNumber = String.Empty
                    doc.ReleasedBy = String.Empty
                    ' ReceiptID stays 0 even when a fee receipt was made; the receipt is linked to
                    ' the document only through the receipt item written later.
                    doc.ReceiptID = 0
                    listDocuments.Add(doc)
                    ' A failure is logged with DocID 0 and the rest of this document is skipped:
                    ' no key, history, instrument or fee rows are written for it.
                    Try
                        DataController.Documents.StoreDocument(doc)
                    Catch ex As Exception
                        Dim comment As String = String.Empty
                        Dim inner As String = String.Empty
                        Dim Sql As String = String.Empty
                        Dim OriginalValue As String = String.Empty
                        Dim DestinationValue As String = String.Empty
                        Dim section As String = "Documents"
                        Dim type As String = "Exception"
                        Dim convlog As New Domain.ConversionLog With {
                            .DocID = 0,
                            .ConversionSection = section,
                            .DocNumber = curDocNum,
                            .Exception = ex.Message,
                            .Comment = comment,
                            .InnerException = inner,
                            .Type = type,
                            .NewValue = String.Empty,
                            .OriginalValue = String.Empty
                        }
                        DataController.ConversionLogProvider.StoreConversionLog(convlog)
                        ' Continue While skips the prevDocNum update at the end of the loop, so it
                        ' is set here. Otherwise the next row with this Doc# would be taken as new
                        ' and stored again.
                        prevDocNum = curDocNum
                        Continue While
                    End Try

                    ' Read right after StoreDocument, with the same any-session rule as the
                    ' Receipts identity above.
                    strSQL = "SELECT IDENT_CURRENT('Documents')"
                    cmdDest.CommandText = strSQL
                    ' This ID is written to ConversionKey, both history entries,
                    ' DocumentInstrument and the fee rows.
                    Dim intDocID As Integer = CInt(cmdDest.ExecuteScalar)

                    ' The Integer document ID is concatenated into the SQL, while the source
                    ' InternalId goes in as a parameter. The fixed text ER fills AttachmentID,
                    ' tying the new document back to its source row.
                    strSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) VALUES (" & intDocID & ", @DocumentID, 'ER')"
                    cmdDest.CommandText = strSQL
                    ' cmdDest is shared with the IDENT_CURRENT queries, so its parameters are
                    ' cleared before and after, leaving it bare for the next identity query.
                    cmdDest.Parameters.Clear()
                    cmdDest.Parameters.AddWithValue("@DocumentID", internalId)
                    cmdDest.ExecuteNonQuery()
                    cmdDest.Parameters.Clear()

                    'create the first eventlog entry
                    Dim listEvents As New List(Of Domain.EventLog)
                    ' Create history entries now
                    Dim impEvent As New Domain.EventLog
                    impEvent.Title = "Converted"
                    impEvent.Details = "Document " & curDocNum & " was converted into Document Pro."
                    impEvent.ItemType = ItemType.Documents
                    ' The current time is formatted as long time plus short date and parsed back
                    ' with CDate. This keeps whole seconds and depends on the current culture
                    ' reading its own formats.
                    impEvent.EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString)
                    impEvent.UserID = 1
                    impEvent.ItemID = intDocID
                    impEvent.WorkStation = GlobalMethods.GetMachineName
                    listEvents.Add(impEvent)

                    ' Add entry to document created 
                    impEvent = New Domain.EventLog
                    impEvent.Title = "Created"
                    impEvent.Details = "Document " & curDocNum & " created."
                    impEvent.ItemType = ItemType.Documents
                    ' The Created entry is dated with importedDate, which is the source CreateDate
                    ' when there is one.
                    impEvent.EventDateTime = importedDate
                    impEvent.ItemID = intDocID
                    impEvent.UserID = 1
                    impEvent.WorkStation = GlobalMethods.GetMachineName
                    listEvents.Add(impEvent)

                    If modCount > 0 Then
                        impEvent = New Domain.EventLog
                        impEvent.Title = "Modified"
                        impEvent.Details = "Document " & curDocNum & " was modified."
                        impEvent.ItemType = ItemType.Documents
                        impEvent.EventDateTime = importedDate
                        impEvent.ItemID = intDocID
                        impEvent.UserID = 1
                        impEvent.WorkStation = String.Empty
                        listEvents.Add(impEvent)
                    End If
                    ' All history entries for this document go to the store in a single call.
                    DataController.EventLogProvider.StoreEventLogs(listEvents)

                    ' Check for Instrument, by the name as it is stored (cut to 50 below)
                    Dim intInstID As Integer = GlobalMethods.GetInstID(conDest, Left(strInstName, 50))
                    ' A zero ID means no instrument has that name. A new one is stored with its
                    ' name cut to 50 characters and its code to 15, then looked up again by that
                    ' name. A 60-character DocDesc is searched and stored by its first 50
                    ' characters, so the next document with the same DocDesc finds it.
                    If intInstID = 0 Then
                        ' We need to add this instrument in
                        If strInstName.Length > 50 Then
                            strInstName = strInstName.Substring(0, 50)
                        End If
                        If strInstCode.Length > 15 Then
                            strInstCode = strInstCode.Substring(0, 15)
                        End If
                        Dim newInstrument As New Domain.Instrument
                        newInstrument.Name = strInstName
                        newInstrument.Code = strInstCode
                        newInstrument.BookTypeID = 0
                        newInstrument.Party1 = String.Empty
                        newInstrument.Party2 = String.Empty
                        DataController.Instruments.StoreInstrument(newInstrument)
                        frmMain.WriteLogEntry(curDocNum & "> " & "Instrument not found. Added new instrument " & strInstName)
                        intInstID = GlobalMethods.GetInstID(conDest, strInstName)
                    End If

                    ' Now add the Docinstrument entry here
                    Dim strBook As String = String.Empty
                    Dim strPage As String = String.Empty
                    If Not IsDBNull(drSource("BookPage")) Then
                        Dim strBookPage As String = Trim(CType(drSource("BookPage"), String))
                        ' Without a P: marker, book and page both stay empty.
                        If strBookPage.Contains("P:") Then
                            ' Worked case: for "B:123 P:45" the last colon is at index 7 and the
                            ' length is 10, so Right takes 10-(7-1)=4 characters, "P:45". The book
                            ' is the first 6 characters, "B:123 ". Removing the prefixes and
                            ' spaces gives book 123 and page 45. The split uses the last colon, so
                            ' a page containing a colon splits differently.
                            strPage = Right(strBookPage, strBookPage.Length - (strBookPage.LastIndexOf(":") - 1))
                            strBook = strBookPage.Substring(0, strBookPage.Length - strPage.Length)
                            strPage = Trim(strPage.Replace("P:", ""))
                            strBook = Trim(strBook.Replace("B:", ""))
                        End If
                    End If
                    ' A book or page of "0" is stored as empty: B:0 P:12 gives an empty book and
                    ' page 12.
                    If strBook = "0" Then
                        strBook = String.Empty
                    End If
                    If strPage = "0" Then
                        strPage = String.Empty
                    End If

                    Dim newDocInst As New Domain.DocumentInstrument
                    newDocInst.DocumentId = intDocID
                    newDocInst.InstrumentId = intInstID
                    newDocInst.Book = strBook
                    newDocInst.Page = strPage
                    ' The link joins the stored document's ID with the ID of the found or newly
                    ' added instrument.
                    DataController.DocumentInstruments.StoreDocumentInstrument(newDocInst)

                    If curServiceFees > 0 Then
                        Dim listReceiptItems As New List(Of Domain.ReceiptItem)
                        Dim newReceiptItem As New Domain.ReceiptItem
                        ' The fee rows reuse intReceiptID from the receipt stored before the
                        ' document.
                        newReceiptItem.ReceiptID = intReceiptID
                        newReceiptItem.DocID = intDocID
                        newReceiptItem.InstrumentID = intInstID
                        newReceiptItem.ChargeTotal = curServiceFees
                        listReceiptItems.Add(newReceiptItem)
                        ' A failure is logged with this document's ID and the transactions below,
                        ' which hang on the item's ID, are skipped.
                        Try
                            DataController.receiptitem.StoreReceiptItems(listReceiptItems)
                        Catch ex As Exception
                            Dim strComments As String = String.Empty
                            Dim innerEx As String = String.Empty
                            Dim sqlstatement As String = String.Empty
                            Dim origVal As String = String.Empty
                            Dim newVal As String = String.Empty
                            Dim sec As String = "Documents"
                            Dim typ As String = String.Empty
                            Dim convlog As New Domain.ConversionLog With {
                                .DocID = intDocID,
                                .ConversionSection = sec,
                                .DocNumber = curDocNum,
                                .Exception = ex.Message,
                                .Comment = "Exception occurred wrting ReceiptItem entry",
                                .InnerException = innerEx,
                                .Type = "Exception",
                                .NewValue = String.Empty,
                                .OriginalValue = String.Empty}
                            DataController.ConversionLogProvider.StoreConversionLog(convlog)
                            ' As with a document failure, prevDocNum is set before Continue While,
                            ' which also skips Application.DoEvents for this row.
                            prevDocNum = curDocNum
                            Continue While
                        End Try
                        ' Same precondition as the Receipts identity: this is the item just stored
                        ' only while no other session inserts into ReceiptItems.
                        strSQL = "SELECT IDENT_CURRENT('ReceiptItems')"
                        cmdDest.CommandText = strSQL
                        Dim intReceiptItemID As Integer = CInt(cmdDest.ExecuteScalar)

                        Dim listAccountTransactions As New List(Of Domain.Transaction)
                        Dim newTrans As New Domain.Transaction
                        newTrans.ReceiptID = intReceiptID
                        newTrans.ReceiptItemID = intReceiptItemID
                        newTrans.DocID = intDocID
                        newTrans.AccountID = 1
                        ' The fee is written as a pair that nets to zero: a Charge of the negated
                        ' amount on account 1 and a Cash row of the full amount on account 0. Fees
                        ' of 25.00 give -25.00 and 25.00.
                        newTrans.Amount = curServiceFees * -1D
                        newTrans.PaymentType = "Charge"
                        listAccountTransactions.Add(newTrans)

                        ' Cash
                        newTrans = New Domain.Transaction
                        newTrans.ReceiptID = intReceiptID
                        newTrans.ReceiptItemID = intReceiptItemID
                        newTrans.DocID = intDocID
                        newTrans.AccountID = 0
                        newTrans.Amount = curServiceFees
                        newTrans.PaymentType = "Cash"
                        listAccountTransactions.Add(newTrans)
                        ' A transaction failure is logged but, unlike the failures above, does not
                        ' skip the rest of the row; the loop goes on to DoEvents and the
                        ' prevDocNum update.
                        Try
                            DataController.transaction.StoreTransactions(listAccountTransactions)
                        Catch ex As Exception
                            Dim strComments As String = String.Empty
                            Dim innerEx As String = String.Empty
                            Dim sqlstatement As String = String.Empty
                            Dim origVal As String = String.Empty
                            Dim newVal As String = String.Empty
                            Dim sec As String = "Documents"
                            Dim typ As String = String.Empty
                            Dim convlog As New Domain.ConversionLog With {
                                .DocID = intDocID,
                                .ConversionSection = sec,
                                .DocNumber = curDocNum,
                                .Exception = ex.Message,
                                .Comment = "Exception occurred wrting Transaction entry",
                                .InnerException = innerEx,
                                .Type = "Exception",
                                .NewValue = String.Empty,
                                .OriginalValue = String.Empty
                            }
                            DataController.ConversionLogProvider.StoreConversionLog(convlog)
                        End Try
                    End If


                    ' Lets the application handle pending window messages once per converted
                    ' document, so the form keeps responding during a long run.
                    Application.DoEvents()
                End If
                ' Runs for every DOC row that gets this far, duplicates included, so the next row
                ' is compared with this one's Doc#.
                prevDocNum = curDocNum
            End If
        End While
        ' Only the reader and the commands are released here; both connections stay open for the
        ' caller.
        drSource.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
        cmdSrcDoc.Dispose()

    End Sub

End Module
