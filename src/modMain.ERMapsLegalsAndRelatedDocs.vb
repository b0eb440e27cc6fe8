' Three routines move ER map records, their legal descriptions and their related-document links
' from an ODBC text source into the SQL Server destination. ConvertERMapData stores each map row
' as a Document through DataController. It then reads the new identity back and writes it to
' ConversionKey beside the source InternalId, followed by two event logs and a DocumentInstrument.
' ConvertERLegals and ConvertERRelatedDocs read the file named in frmMain.txtDataFile and turn
' each source InternalId back into a destination DocID through GetKeyId. Each routine walks one
' forward-only reader ordered by InternalId and shares a single SqlCommand across rows, clearing
' its parameters around every use.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Module modMain
    ''' <summary>
    ''' Each row runs in a fixed order: store the document, read its identity, then write the key
    ''' row, the event logs and the instrument. Every step after the store needs that identity.
    ''' </summary>
    Public Sub ConvertERMapData(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim odbCmdSelectSrc As New OdbcCommand
        Dim sqlCmd As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim srcData As OdbcDataReader
        Dim tmpDt As New DataTable
        Dim tmpCount As Integer

        Dim DataFile As String = frmMain.txtDataFile.Text

        odbCmdSelectSrc.Connection = conSrc

        sqlCmd.Connection = conDest

        'set the command text
        Dim strSQL As String = "SELECT * FROM [RioMapData.txt] ORDER BY InternalId"

        odbCmdSelectSrc.CommandText = strSQL

        'setup the adapter
        da.SelectCommand = odbCmdSelectSrc

        'fill the data table
        da.Fill(tmpDt)

        'return count of rows
        tmpCount = tmpDt.Rows.Count

        ' The same select is run a second time here as a reader, and the rows come from this
        ' reader.
        srcData = odbCmdSelectSrc.ExecuteReader

        Do While srcData.Read

            ' Appending an empty string turns a DBNull column into an empty string, so these four
            ' values are never null.
            Dim oldDocID As String = srcData("internalId") & ""
            Dim strMapID As String = srcData("MapId") & ""
            Dim recDate As String = srcData("RecDate") & ""
            Dim docDesc As String = srcData("DocDesc") & ""
            Dim pages As Integer = 0

            ' Val reads only the leading number, so "12 pgs" gives 12 and text with no leading
            ' digits gives 0.
            If Not IsDBNull(srcData("#Pages")) Then
                pages = Val(srcData("#Pages") & "")
            End If

            Dim bookPage As String = String.Empty

            If Not IsDBNull(srcData("BookPage")) Then
                ' Only the text after the first colon is kept, trimmed. For example "Page: 45"
                ' becomes "45" and "A: 1: 2" becomes "1: 2"; a value with no colon is kept whole.
                bookPage = Trim(srcData("BookPage"))

                If Not String.IsNullOrEmpty(bookPage) Then
                    If bookPage.Contains(":") Then
                        bookPage = Trim(bookPage.Substring(bookPage.IndexOf(":") + 1, bookPage.Length - (bookPage.IndexOf(":") + 1)))
                    End If
                End If
            End If

            Dim decBook As String = String.Empty

            ' This is parsed the same way as BookPage, but the result becomes the instrument's
            ' Book, while bookPage becomes its Page.
            If Not IsDBNull(srcData("DecBookPage")) Then
                decBook = Trim(srcData("DecBookPage"))

                If Not String.IsNullOrEmpty(decBook) Then
                    If decBook.Contains(":") Then
                        decBook = Trim(decBook.Substring(decBook.IndexOf(":") + 1, decBook.Length - (decBook.IndexOf(":") + 1)))
                    End If
                End If
            End If

            Dim strNotes As String = String.Empty
            Dim strDecRec As String = String.Empty
            Dim strMapType As String = String.Empty
            Dim strMapName As String = String.Empty
            Dim strPlatBook As String = String.Empty

            ' A label is added whenever the column is not DBNull, so a present but blank column
            ' still yields a bare label such as "Dec Recep: ".
            If Not IsDBNull(srcData("DecRecep")) Then
                strDecRec = "Dec Recep: " & Trim(srcData("DecRecep"))
            End If

            If Not IsDBNull(srcData("MapType")) Then
                strMapType = "Map Type: " & Trim(srcData("MapType"))
            End If

            If Not IsDBNull(srcData("MapName")) Then
                strMapName = "Map Name: " & Trim(srcData("MapName"))
            End If

            If Not IsDBNull(srcData("DrawerPlatBook")) Then
                strPlatBook = "Drawer Plat Book: " & Trim(srcData("DrawerPlatBook"))
            End If

            ' strNotes is still empty at this point, so Dec Recep goes in without a newline. Each
            ' later part present goes on a new line once notes exist; an empty part adds nothing.
            If Not String.IsNullOrEmpty(strNotes) Then
                strNotes = strNotes & Environment.NewLine
                If Not String.IsNullOrEmpty(strDecRec) Then
                    strNotes = strNotes & strDecRec
                End If
            Else
                If Not String.IsNullOrEmpty(strDecRec) Then
                    strNotes = strNotes & strDecRec
                End If
            End If

            ' A newline is added only when both the notes so far and this part are non-empty. For
            ' example, with DecRecep null, MapType "X" and MapName "Y", the notes become "Map
            ' Type: X", a newline, then "Map Name: Y".
            If Not String.IsNullOrEmpty(strNotes) AndAlso Not String.IsNullOrEmpty(strMapType) Then
                strNotes = strNotes & Environment.NewLine
                If Not String.IsNullOrEmpty(strMapType) Then
                    strNotes = strNotes & strMapType
                End If
            Else
                If Not String.IsNullOrEmpty(strMapType) Then
                    strNotes = strNotes & strMapType
                End If
            End If

            If Not String.IsNullOrEmpty(strNotes) AndAlso Not String.IsNullOrEmpty(strMapName) Then
                strNotes = strNotes & Environment.NewLine
                If Not String.IsNullOrEmpty(strMapName) Then
                    strNotes = strNotes & strMapName
                End If
            Else
                If Not String.IsNullOrEmpty(strMapName) Then
                    strNotes = strNotes & strMapName
                End If
            End If

            If Not String.IsNullOrEmpty(strNotes) AndAlso Not String.IsNullOrEmpty(strPlatBook) Then
                strNotes = strNotes & Environment.NewLine
                If Not String.IsNullOrEmpty(strPlatBook) Then
                    strNotes = strNotes & strPlatBook
                End If
            Else
                If Not String.IsNullOrEmpty(strPlatBook) Then
                    strNotes = strNotes & strPlatBook
                End If
            End If


            Dim doc As Document
            ' Date plus TimeOfDay equals the current date and time. dtCreated is reused later as
            ' the time of the "Created" event.
            Dim dtCreated As Date = Now.Date() + Now.TimeOfDay
            Dim dtModified As Date = Now.Date() + Now.TimeOfDay

            ' Only DocNum, RecDateTime, Notes and Pages come from the source row; every other
            ' property gets a fixed default.
            doc = New Document()
            doc.DocNum = strMapID
            doc.DocDate = Nothing
            doc.RecDateTime = recDate
            doc.DeptID = 1
            doc.Consideration = Decimal.Zero
            doc.Notes = strNotes
            doc.CreatorID = 1
            doc.DateCreated = dtCreated
            doc.DateModified = dtModified
            doc.DateReturned = Nothing
            doc.DateValidated = Nothing
            doc.Pages = pages
            doc.CustID = 0
            doc.UCCDesc = String.Empty
            doc.ReturnTo = String.Empty
            doc.ReturnAddress1 = String.Empty
            doc.ReturnAddress2 = String.Empty
            doc.ReturnCity = String.Empty
            doc.ReturnState = String.Empty
            doc.ReturnZip = String.Empty
            doc.FileNumber = String.Empty
            doc.OldDocNumber = String.Empty
            doc.Paid = Decimal.Zero
            doc.eVendorID = 0
            doc.ReceivedFrom = String.Empty
            doc.TitleNumber = String.Empty
            doc.ReleasedBy = String.Empty
            doc.ReceiptID = 0

            ' A failed store is logged with DocID 0, and the rest of this row is skipped: no key,
            ' event logs or instrument are written for it.
            Try
                DataController.Documents.StoreDocument(doc)
            Catch ex As Exception
                Dim NewValue As String = String.Empty
                Dim OrigValue As String = String.Empty
                Dim Comment As String = String.Empty
                Dim InnerException As String = String.Empty
                Dim Exception As String = String.Empty
                Dim ConversionSection As String = "Documents"
                Dim LogType As String = "Exception"

                Dim conversionLog As ConversionStorage.Domain.ConversionLog = New ConversionStorage.Domain.ConversionLog() _
                    With {.DocID = 0, _
                        .ConversionSection = ConversionSection, _
                        .DocNumber = strMapID, _
                        .Exception = ex.Message, _
                        .Comment = Comment, _
                        .InnerException = InnerException, _
                        .Type = LogType, _
                        .NewValue = NewValue, _
                        .OriginalValue = OrigValue}

                DataController.ConversionLogProvider.StoreConversionLog(conversionLog)
                Continue Do

            End Try


            ' IDENT_CURRENT returns the last identity generated for Documents by any session. It
            ' matches the document just stored only while nothing else is inserting into that
            ' table.
            strSQL = "SELECT IDENT_CURRENT('Documents')"


            sqlCmd.CommandText = strSQL
            Dim docID As Integer = CInt(sqlCmd.ExecuteScalar)

            'insert into conversion key
            strSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) VALUES (" & docID & ", @DocumentID, 'ER')"

            ' docID is placed into the SQL text as an integer, while the source InternalId goes in
            ' as a parameter. Every key row written here gets the literal 'ER' as its
            ' AttachmentID.
            sqlCmd.CommandText = strSQL
            ' Parameters are cleared before and after the insert, so the shared command carries no
            ' parameters into the next row's IDENT_CURRENT query.
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue("@DocumentID", oldDocID)
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Parameters.Clear()

            Dim colLogs As New List(Of EventLog)
            Dim impEvent As New EventLog

            With impEvent
                .Title = "Converted"
                .Details = "Document " & strMapID & " was converted into Document Pro."
                .ItemType = ItemType.Documents
                ' The current time is printed as long time plus short date and parsed back with
                ' CDate. The result keeps only what the current culture's long time format prints.
                .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString)
                .UserID = 1
                .ItemID = docID
                .WorkStation = GetMachineName()
            End With

            'Create the 'Converted' event log
            colLogs.Add(impEvent)

            ' A new instance is needed here; reusing the object would add the same log to the list
            ' twice.
            impEvent = New EventLog

            With impEvent
                .Title = "Created"
                .Details = "Document " & strMapID & " created."
                .ItemType = ItemType.Documents
                .EventDateTime = dtCreated
                .ItemID = docID
                .UserID = 1
                .WorkStation = GetMachineName()
            End With

            'Create the 'Created' event log
            colLogs.Add(impEvent)

            ' Both logs are stored in one call, and both carry the docID read above as their
            ' ItemID.
            DataController.EventLogProvider.StoreEventLogs(colLogs)

            Dim instID As Integer = 0

            ' The instrument id comes from GetInstID using the source DocDesc text. The instrument
            ' pairs decBook as Book with bookPage as Page.
            instID = GetInstID(conDest, docDesc)
            Dim DocInstrument As ConversionStorage.Domain.DocumentInstrument = New ConversionStorage.Domain.DocumentInstrument() _
            With {.DocumentId = docID, _
                .InstrumentId = instID, _
                .Book = decBook, _
                .Page = bookPage}

            ' This call is not wrapped in a Try, so an exception here leaves the loop and the
            ' routine.
            DataController.DocumentInstruments.StoreDocumentInstrument(DocInstrument)

        Loop

        ' Only the reader and the two commands are released; both connections are left open for
        ' the caller.
        srcData.Close()
        sqlCmd.Dispose()
        odbCmdSelectSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Writes one Legal per source row where the platted legal, the PLSS legal or the remarks are
    ''' non-empty. The row's raw text goes to LegalTextCleaner, a subdivision id is resolved, and
    ''' legals are numbered within each source document.
    ''' </summary>
    Public Sub ConvertERLegals(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim legalSort As Integer
        Dim odbCmdSelectSrc As New OdbcCommand
        Dim sqlCmd As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim srcData As OdbcDataReader
        Dim tmpDt As New DataTable
        Dim tmpCount As Integer

        Dim DataFile As String = frmMain.txtDataFile.Text

        odbCmdSelectSrc.Connection = conSrc

        sqlCmd.Connection = conDest

        Dim lastID As String

        'set the command text
        Dim strSQL As String = "SELECT [InternalId], [Doc#], [PlattedLegal], [PLSSLegal], [Mineral], [Parcel], [LegalRemarks] FROM [" & DataFile & "] WHERE [PlattedLegal] <> '' OR [PLSSLegal] <> '' OR [LegalRemarks] <> '' ORDER BY [InternalId]"

        ' The table name is the user-supplied data file, wrapped in brackets. A NULL column never
        ' satisfies <> '', so rows where all three columns are null or empty are skipped.
        odbCmdSelectSrc.CommandText = strSQL

        'setup the adapter
        da.SelectCommand = odbCmdSelectSrc

        'fill the data table
        da.Fill(tmpDt)

        'return count of rows
        tmpCount = tmpDt.Rows.Count

        srcData = odbCmdSelectSrc.ExecuteReader

        ' lastID starts empty, so the first row always resets legalSort.
        lastID = String.Empty

        Do While srcData.Read

            Dim cleanLegal As CleanedUpLegal
            Dim fieldData As DirtyFieldData
            Dim colFields As List(Of DirtyFieldData)
            Dim subID As Integer

            Dim internalID As String = Trim(srcData("internalId"))
            Dim docID As Integer = GetKeyId(conDest, internalID)

            colFields = New List(Of DirtyFieldData)

            Dim docNumber As String = String.Empty

            If Not IsDBNull(srcData("Doc#")) Then
                docNumber = Trim(srcData("Doc#"))
            End If

            ' Each row always adds all four fields, with the names DocNumber, Notes, TRS and
            ' Plats; a null column is passed as an empty string.
            fieldData = New DirtyFieldData
            fieldData.DataType = ConvertedDataType.String
            fieldData.FieldName = "DocNumber"
            fieldData.SingleValue = docNumber
            colFields.Add(fieldData)

            Dim legalRemarks As String = String.Empty

            If Not IsDBNull(srcData("LegalRemarks")) Then
                legalRemarks = Trim(srcData("LegalRemarks"))
            End If

            fieldData = New DirtyFieldData
            fieldData.DataType = ConvertedDataType.String
            fieldData.FieldName = "Notes"
            fieldData.SingleValue = legalRemarks
            colFields.Add(fieldData)

            Dim plssLegal As String = String.Empty

            If Not IsDBNull(srcData("PLSSLegal")) Then
                plssLegal = Trim(srcData("PLSSLegal"))
            End If

            fieldData = New DirtyFieldData
            fieldData.DataType = ConvertedDataType.String
            fieldData.FieldName = "TRS"
            fieldData.SingleValue = plssLegal
            colFields.Add(fieldData)

            Dim plattedLegal As String = String.Empty

            If Not IsDBNull(srcData("PlattedLegal")) Then
                plattedLegal = Trim(srcData("PlattedLegal"))
            End If

            fieldData = New DirtyFieldData
            fieldData.DataType = ConvertedDataType.String
            fieldData.FieldName = "Plats"
            fieldData.SingleValue = plattedLegal
            colFields.Add(fieldData)

            cleanLegal = LegalTextCleaner.Clean(colFields)

            ' A subdivision code takes precedence over a subdivision name. When the cleaner
            ' returns neither, the legal gets SubdivisionID 0.
            If Not String.IsNullOrEmpty(cleanLegal.SubCode) Then
                subID = GetSubIDByCode(conDest, cleanLegal.SubCode)
            ElseIf Not String.IsNullOrEmpty(cleanLegal.SubdivisionName) Then
                subID = GetSubID(conDest, cleanLegal.SubdivisionName)
            Else
                subID = 0
            End If

            ' Rows are ordered by InternalId, so all legals of one source document arrive
            ' together. For the InternalIds A, A, B, legalSort becomes 1, 2, 1.
            If internalID <> lastID Then
                legalSort = 0
            End If

            legalSort += 1

            UpdateStatus("Converting legals for doc " & docNumber, False)

            Dim legalEntry As ConversionStorage.Domain.Legal = New ConversionStorage.Domain.Legal() _
            With {.DocID = docID, _
                .SubdivisionID = subID, _
                .Block = cleanLegal.Block, _
                .Lot = cleanLegal.Lot, _
                .Sec = cleanLegal.Sec, _
                .Twp = cleanLegal.Twp, _
                .Rge = cleanLegal.Rge, _
                .Notes = cleanLegal.Notes, _
                .AbstractNumber = 0, _
                .CityID = 0, _
                .Legal = String.Empty, _
                .LegalCompare = 0L, _
                .Custom1 = String.Empty, _
                .Custom2 = String.Empty, _
                .Custom3 = String.Empty, _
                .Page = 0, _
                .SurveyName = String.Empty, _
                .LegalSort = legalSort}

            Try
                DataController.legals.StoreLegal(legalEntry)
            Catch ex As Exception
                ' A failed store is logged against the resolved docID and the loop goes on. lastID
                ' is still updated below, so the next row's legalSort continues from this one.
                WriteConversionLog(docID, docNumber, String.Empty, String.Empty, ex.Message, String.Empty, "Exception occurred writing legal entry", ConversionSections.Legals.ToString(), "Exception")
            End Try

            lastID = internalID

        Loop

        srcData.Close()
        sqlCmd.Dispose()
        odbCmdSelectSrc.Dispose()

    End Sub

    ''' <summary>
    ''' For each source row with a related document number or book/page, finds the related
    ''' destination document and inserts a RelatedDocs row. The lookup tries the document number
    ''' first, then the book and page in DocInstruments. An unresolved reference keeps its number or
    ''' book/page text with RelatedDocID 0.
    ''' </summary>
    Public Sub ConvertERRelatedDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim odbCmdSelectSrc As New OdbcCommand
        Dim odbCmdSrc As New OdbcCommand
        Dim sqlCmd As New SqlCommand
        Dim da As New OdbcDataAdapter
        Dim srcData As OdbcDataReader
        Dim tmpDt As New DataTable
        Dim tmpCount As Integer

        Dim DataFile As String = frmMain.txtDataFile.Text

        odbCmdSelectSrc.Connection = conSrc
        odbCmdSrc.Connection = conSrc

        sqlCmd.Connection = conDest

        'set the command text
        Dim strSQL As String = "SELECT [InternalId], [Doc#], [RelDoc#], [RelBookPage] FROM [" & DataFile & "] WHERE [RelDoc#] IS NOT NULL OR [RelBookPage] IS NOT NULL ORDER BY [InternalId]"

        ' The filter tests only for NULL, so rows whose columns are empty strings are still read,
        ' and they end with neither a number nor a book/page.
        odbCmdSelectSrc.CommandText = strSQL

        'setup the adapter
        da.SelectCommand = odbCmdSelectSrc

        'fill the data table
        da.Fill(tmpDt)

        'return count of rows
        tmpCount = tmpDt.Rows.Count

        srcData = odbCmdSelectSrc.ExecuteReader

        Do While srcData.Read

            Dim oldDocID As String = String.Empty
            Dim docID As Integer = 0
            Dim relDocID As Integer = 0
            Dim relDocNumber As String = String.Empty
            Dim docNumber As String = String.Empty
            Dim relBookPage As String = String.Empty
            Dim relBook As String = String.Empty
            Dim relPage As String = String.Empty

            oldDocID = srcData("InternalId")
            docID = GetKeyId(conDest, oldDocID)

            docNumber = srcData("Doc#") & ""
            relDocNumber = srcData("RelDoc#") & ""
            relBookPage = srcData("RelBookPage") & ""

            ' GetDocID is called only when a related number is present; otherwise relDocID stays
            ' 0.
            If Not String.IsNullOrEmpty(relDocNumber) Then relDocID = GetDocID(conDest, relDocNumber)

            ' Once the document is found, its number text is cleared, so the RelatedDocs row holds
            ' either the id or the raw number.
            If relDocID > 0 Then relDocNumber = String.Empty

            If relDocID = 0 Then
                ' The page part starts one character before the last colon. For "B: 12 P: 34" the
                ' last colon is at index 7, so relPage is "P: 34" and relBook is "B: 12 ". Cutting
                ' each after its first colon and trimming gives Book "12" and Page "34".
                If relBookPage.Contains("B:") AndAlso relBookPage.Contains("P:") Then
                    relPage = relBookPage.Substring(relBookPage.LastIndexOf(":") - 1, relBookPage.Length - (relBookPage.LastIndexOf(":") - 1))
                    relBook = relBookPage.Substring(0, relBookPage.Length - relPage.Length)

                    relBook = Trim(relBook.Substring(relBook.IndexOf(":") + 1, relBook.Length - (relBook.IndexOf(":") + 1)))
                    relPage = Trim(relPage.Substring(relPage.IndexOf(":") + 1, relPage.Length - (relPage.IndexOf(":") + 1)))

                    strSQL = "SELECT DocID FROM DocInstruments WHERE Book = @Book AND Page = @Page"

                    sqlCmd.CommandText = strSQL
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@Book", relBook)
                    sqlCmd.Parameters.AddWithValue("@Page", relPage)
                    ' When nothing matches, ExecuteScalar returns Nothing, which becomes "" and
                    ' then 0 through Val. When several instruments match, the first row's DocID is
                    ' used.
                    relDocID = CInt(Val(sqlCmd.ExecuteScalar & ""))
                    sqlCmd.Parameters.Clear()

                    ' When a book/page match is found, the book and page text is dropped, just as
                    ' the number is for a number match.
                    If relDocID > 0 Then
                        relBook = String.Empty
                        relPage = String.Empty
                    End If
                End If
            End If

            UpdateStatus("Converting related docs " & docNumber, False)

            ' A row is inserted only when the source document has a destination id and does not
            ' point at itself. relDocID may still be 0 here, with the number or book/page text
            ' kept. RelatedVolCert is written as '' and the three release flags as 0.
            If docID > 0 AndAlso docID <> relDocID Then
                strSQL = "INSERT INTO RelatedDocs ([RelatedDocID], [DocID], [RelatedDocNumber], [RelatedBook], [RelatedPage], [RelatedVolCert], [PartialRelease], [FullRelease], [Released])" & _
                    "VALUES (" & relDocID & ", " & docID & ", @RelatedDocNumber, @RelatedBook, @RelatedPage, '', " & 0 & ", " & 0 & ", " & 0 & ")"

                sqlCmd.CommandText = strSQL
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.AddWithValue("@RelatedDocNumber", relDocNumber)
                sqlCmd.Parameters.AddWithValue("@RelatedBook", relBook)
                sqlCmd.Parameters.AddWithValue("@RelatedPage", relPage)
                sqlCmd.ExecuteNonQuery()
                sqlCmd.Parameters.Clear()
            Else
                ' This message is also written when docID equals relDocID, not only when no
                ' document is found.
                frmMain.WriteLogEntry("DocNumber " & docNumber & " no document found for related doc " & relDocNumber & ".")
            End If

        Loop

        ' Only the reader and the commands are released; both connections stay open.
        srcData.Close()
        sqlCmd.Dispose()
        odbCmdSelectSrc.Dispose()
        odbCmdSrc.Dispose()

    End Sub
End Module
