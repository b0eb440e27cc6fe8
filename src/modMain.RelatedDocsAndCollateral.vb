' Moves document cross-references and vehicle collateral from legacy sources into the destination
' SQL Server database, with one routine per source. Each routine builds its query from the
' optional start number typed on the main form. It fills a DataTable with that query, then runs
' the same command again as a reader and walks the rows in order. Source numbers are turned into
' destination document keys through GetKeyId or GetDocID, and related-document links are written
' only when the owning document is found there. Records go through ConversionStorage's
' DataController, except in the last routine, which inserts with its own SqlCommand.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports ConversionStorage

Partial Module modMain

    ''' <summary>
    ''' Links UCC documents that share a UCMNBR group. Rows are sorted by UCMNBR, so the first row
    ''' of each group supplies the owning document through its UCMINS number, and each later row in
    ''' that group becomes a related document of it.
    ''' </summary>
    Public Sub ConvertUCCRelatedDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim comSrc As New OdbcCommand, comSrc2 As New OdbcCommand, _
            comDest As New SqlCommand
        Dim strSQL As String
        Dim drSrc As OdbcDataReader

        Dim strOBID As String = String.Empty
        Dim lngNewRelatedID As Int32

        Dim strWhere As String = String.Empty
        Dim da As New OdbcDataAdapter

        Dim dt As New DataTable
        Dim intTotalRows As Integer

        'Set connections
        comSrc.Connection = conSrc
        comSrc2.Connection = conSrc
        comDest.Connection = conDest

        'Get records
        Dim strStartDoc As String = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDoc) Then
            ' Val keeps only the leading numeric part of the typed text, so "1500" gives " AND
            ' UCMINS > 1500" and text with no leading digits gives a bound of 0. The value is
            ' embedded as a number, not as quoted text.
            strWhere = " AND UCMINS > " & CStr(Val(strStartDoc))
        End If

        ' UCMNBR > 0 skips rows with no group number. The ORDER BY keeps each group contiguous
        ' with its lowest UCMINS first, which the group-change test in the loop relies on.
        strSQL = "SELECT * FROM [UCCMST.csv] WHERE UCMNBR > 0" & strWhere & " ORDER BY UCMNBR, UCMINS, UCMDTF"

        comSrc.CommandText = strSQL
        da.SelectCommand = comSrc

        ' The fill counts the matching rows; the command is then executed a second time as a
        ' reader to stream them.
        da.Fill(dt)

        intTotalRows = dt.Rows.Count

        drSrc = comSrc.ExecuteReader()

        ' Starts empty, so the first row read begins a group; its UCMNBR is non-empty because of
        ' the query filter.
        Dim strCurrentOBID As String = String.Empty
        Dim strOBNumber As String = String.Empty
        Dim lngOBKeyID As Int32
        Dim strRelatedDocNumber As String


        Do While drSrc.Read()

            strOBNumber = String.Empty
            strOBID = String.Empty

            If Not IsDBNull(drSrc.Item("UCMNBR")) Then
                strOBID = Trim(drSrc.Item("UCMNBR"))
            End If
            If Not IsDBNull(drSrc.Item("UCMINS")) Then
                strOBNumber = Trim(drSrc.Item("UCMINS"))
            End If


            ' A new group number resets the owning key. If GetKeyId gives no key above zero for
            ' its UCMINS, every later row of that group is skipped by the lngOBKeyID test.
            If strOBID <> strCurrentOBID Then
                lngOBKeyID = GlobalMethods.GetKeyId(conDest, strOBNumber)
                strCurrentOBID = strOBID
            Else
                ' Cleared for each row, so a row without a UCMINS links nothing.
                strRelatedDocNumber = String.Empty
                lngNewRelatedID = 0
                If Not IsDBNull(drSrc.Item("UCMINS")) Then
                    strRelatedDocNumber = Trim(drSrc.Item("UCMINS"))
                End If

                If Not String.IsNullOrEmpty(strRelatedDocNumber) Then
                    lngNewRelatedID = GetKeyId(conDest, strRelatedDocNumber)
                End If

                ' When the related number resolves to a destination key, the text is dropped, so
                ' the record carries either RelatedDocID or RelatedDocNumber, not both. An
                ' unresolved number is stored as text with RelatedDocID 0.
                If lngNewRelatedID > 0 Then
                    strRelatedDocNumber = String.Empty
                End If

                If lngOBKeyID > 0 Then

                    GlobalMethods.UpdateStatus("Converting related docs for UCC doc " & strOBNumber, False)

                    ' A row with no UCMINS reaches this point with both values empty and writes
                    ' nothing.
                    If Not String.IsNullOrEmpty(strRelatedDocNumber) Or lngNewRelatedID > 0 Then

                        Dim rd As New ConversionStorage.Domain.RelatedDocument

                        rd.DocID = lngOBKeyID
                        rd.RelatedDocID = lngNewRelatedID
                        rd.RelatedDocNumber = strRelatedDocNumber

                        ' A failed store is logged and the loop goes on to the next row.
                        Try
                            ConversionStorage.DataController.relatedDocs.StoreRelatedDoc(rd)
                        Catch ex As Exception
                            WriteConversionLog(lngOBKeyID, strOBNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), "Exception occurred writing related doc record", ConversionSections.Related.ToString(), "Exception")
                        End Try

                    End If

                End If

                strCurrentOBID = strOBID

            End If

        Loop

        ' The connections belong to the caller and stay open; only the commands created here are
        ' disposed.
        drSrc.Close()

        WriteConversionLog(0, "", "", "", "", "", "Finished UCC related docs", "Conversion", "End section")

        'Cleanup
        comDest.Dispose()
        comSrc.Dispose()
        comSrc2.Dispose()


    End Sub

    ''' <summary>
    ''' Creates collateral records for UCC documents whose instrument code is 1 or 15 by looking up
    ''' each document's title number in the Titles table. One collateral record is written for each
    ''' matching title row.
    ''' </summary>
    Public Sub ConvertCollateral(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim comSrc As New OleDbCommand, comSrc2 As New OleDbCommand, _
            comDest As New SqlCommand
        Dim strSQL As String
        Dim drSrc As OleDbDataReader

        Dim lngDeptID As Int32

        Dim strWhere As String = String.Empty
        Dim da As New OleDbDataAdapter

        Dim dt As New DataTable

        Dim dtSourceData As DataTable
        Dim intDocID As Int32
        Dim strTitleNumber As String
        Dim strYr As String
        Dim strMake As String
        Dim strModel As String
        Dim strNotes As String
        Dim strVin As String
        Dim strDescription As String

        Dim rowTitle As Object

        'Set connections
        comSrc.Connection = conSrc
        comSrc2.Connection = conSrc
        comDest.Connection = conDest

        'Get records
        Dim strStartDoc As String = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDoc) Then
            ' OleDb binds parameters by position, so the single ? takes the start number added on
            ' the next line.
            strWhere = " AND DocNumber > ?"
            comSrc.Parameters.AddWithValue("DocNumber", strStartDoc)
        End If

        ' The department ID found in the destination is used to filter the source Documents table.
        lngDeptID = GetDepartmentID(conDest, "UCC")

        strSQL = "SELECT Documents.DocID, TitleNumber, FileNumber, UCCDesc FROM Documents INNER JOIN DocInstruments ON Documents.DocID = DocInstruments.DocID WHERE DepartmentID = " & lngDeptID & "" & strWhere & " AND InstrumentID IN (SELECT InstrumentID FROM Instruments WHERE [Code] IN('1','15')) ORDER BY DocNumber"

        comSrc.CommandText = strSQL
        da.SelectCommand = comSrc

        da.Fill(dt)


        drSrc = comSrc.ExecuteReader()


        Do While drSrc.Read()

            dtSourceData = New DataTable


            ' DocID is used as read for the collateral record; no destination key lookup is done
            ' here, unlike the related-doc routines.
            intDocID = CInt(drSrc.Item("DocID"))

            strTitleNumber = String.Empty
            If Not IsDBNull(drSrc.Item("TitleNumber")) Then
                strTitleNumber = Trim(drSrc.Item("TitleNumber"))
                'Format disk title numbers
                If strTitleNumber.Length = 10 Then
                    ' A bare 10-character title number gets a dash after its first two characters,
                    ' so "1234567890" becomes "12-34567890".
                    strTitleNumber = Left(strTitleNumber, 2) & "-" & Right(strTitleNumber, 8)
                End If
            End If

            strDescription = String.Empty
            If Not IsDBNull(drSrc.Item("UCCDesc")) Then
                strDescription = Trim(drSrc.Item("UCCDesc"))
            End If

            ' These are cleared once per document, not per title row. When several title rows
            ' match, a null column in a later row keeps the value from the earlier one.
            strYr = String.Empty
            strMake = String.Empty
            strModel = String.Empty
            strNotes = String.Empty
            strVin = String.Empty

            If Not String.IsNullOrEmpty(strTitleNumber) Then
                ' Only dashed title numbers are looked up, so a title number of any other length
                ' without a dash produces no collateral.
                If strTitleNumber.Contains("-") Then
                    strSQL = "SELECT [Year], [Make1], [Model], [Vin] FROM Titles WHERE Number = ?"
                    comSrc2.CommandText = strSQL
                    ' comSrc2 is reused for every document, so its parameter is replaced each
                    ' time. Repointing the shared adapter at it does not affect the open reader on
                    ' comSrc.
                    comSrc2.Parameters.Clear()
                    comSrc2.Parameters.AddWithValue("Number", strTitleNumber)
                    da.SelectCommand = comSrc2

                    da.Fill(dtSourceData)

                    For Each rowTitle In dtSourceData.Rows
                        If Not IsDBNull(rowTitle("Year")) Then
                            strYr = Trim(rowTitle("Year"))
                        End If
                        If Not IsDBNull(rowTitle("Make1")) Then
                            strMake = Trim(rowTitle("Make1"))
                        End If
                        If Not IsDBNull(rowTitle("Model")) Then
                            strModel = Trim(rowTitle("Model"))
                            If Not String.IsNullOrEmpty(strModel) Then
                                ' The model is kept only inside Notes as "Model: ..."; no separate
                                ' model field is set on the record.
                                strNotes = "Model: " & strModel
                            End If
                        End If
                        If Not IsDBNull(rowTitle("VIN")) Then
                            strVin = Trim(rowTitle("VIN"))
                        End If

                        Dim c As New ConversionStorage.Domain.Collateral

                        c.DocID = intDocID
                        c.Yr = strYr
                        c.Make = strMake
                        c.Notes = strNotes
                        c.VIN = strVin

                        'Store information
                        GlobalMethods.UpdateStatus("Converting collateral for doc " & strDescription, False)
                        ' A failed store is logged and the next title row is taken.
                        Try
                            ConversionStorage.DataController.Collaterals.StoreCollateral(c)
                        Catch ex As Exception
                            WriteConversionLog(intDocID, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), "Exception occurred writing collateral record", ConversionSections.Documents.ToString(), "Exception")
                        End Try

                    Next

                End If

            End If

        Loop

        drSrc.Close()

        WriteConversionLog(0, "", "", "", "", "", "Finished Collateral", "Conversion", "End section")

        'Cleanup
        comDest.Dispose()
        comSrc.Dispose()
        comSrc2.Dispose()


    End Sub

    ''' <summary>
    ''' Writes related-document links from the RECMSTP export. Each reception may reference an
    ''' assignment, a release and a correction, each an eight-character book/page value, and each
    ''' non-zero reference is handled in turn for the same owning document.
    ''' </summary>
    Public Sub ConvertRelatedDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim comSrc As New OdbcCommand, comSrc2 As New OdbcCommand, _
            comDest As New SqlCommand
        Dim strSQL As String
        Dim drSrc As OdbcDataReader

        Dim lngNewDocID As Int32

        Dim strWhere As String = String.Empty
        Dim da As New OdbcDataAdapter

        Dim dt As New DataTable
        Dim intTotalRows As Integer

        Dim strRelatedAssigns As String = String.Empty
        Dim strRelatedRelease As String = String.Empty
        Dim strRelatedCorrect As String = String.Empty
        Dim lngReceptionNumber As Integer
        Dim lngNewDocNumber As Int32
        Dim strRelatedBook As String
        Dim strRelatedPage As String
        Dim strRelatedDocNumber As String
        Dim strDocNumber As String

        Dim dblReplace As Double

        'Set connections
        comSrc.Connection = conSrc
        comSrc2.Connection = conSrc
        comDest.Connection = conDest

        'Get records
        Dim strStartDoc As String = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDoc) Then
            strWhere = " AND RECM_RECEPTION_NUMBER > " & CStr(Val(strStartDoc))
        End If

        ' DISTINCT and the <> 0 filter keep only receptions that reference at least one other
        ' document, once per distinct combination of the selected columns.
        strSQL = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_BOOK_PAGE, RECM_ASSIGN_BOOK_PAGE, RECM_RELEASE_BOOK_PAGE, RECM_CORRECT_BOOK_PAGE FROM [RECMSTP.csv] WHERE ([RECM_ASSIGN_BOOK_PAGE] <> 0 OR [RECM_RELEASE_BOOK_PAGE] <> 0 OR [RECM_CORRECT_BOOK_PAGE] <> 0)" & strWhere & " ORDER BY RECM_RECEPTION_NUMBER"

        comSrc.CommandText = strSQL
        da.SelectCommand = comSrc

        da.Fill(dt)

        intTotalRows = dt.Rows.Count

        'Get src data
        drSrc = comSrc.ExecuteReader()

        Do While drSrc.Read()

            strDocNumber = String.Empty
            strRelatedBook = String.Empty
            strRelatedPage = String.Empty
            strRelatedDocNumber = String.Empty
            lngReceptionNumber = 0
            lngNewDocNumber = 0
            strRelatedAssigns = String.Empty
            strRelatedRelease = String.Empty
            strRelatedCorrect = String.Empty
            strRelatedBook = String.Empty
            strRelatedPage = String.Empty
            strRelatedRelease = String.Empty
            strRelatedCorrect = String.Empty

            lngNewDocID = 0

            'RECM_RECEPTION_NUMBER, RECM_BOOK_PAGE, RECM_ASSIGN_BOOK_PAGE, RECM_RELEASE_BOOK_PAGE, RECM_CORRECT_BOOK_PAGE
            strDocNumber = Trim(drSrc.Item("RECM_RECEPTION_NUMBER"))

            'Get related doc ID
            lngNewDocID = GetKeyId(conDest, strDocNumber)

            ' Appending "" turns an empty (null) column into an empty string, which is no
            ' reference, as "0" is.
            strRelatedAssigns = Trim(drSrc.Item("RECM_ASSIGN_BOOK_PAGE") & "")
            strRelatedRelease = Trim(drSrc.Item("RECM_RELEASE_BOOK_PAGE") & "")
            strRelatedCorrect = Trim(drSrc.Item("RECM_CORRECT_BOOK_PAGE") & "")

            ' A stored 0 means no reference, so it is treated the same as an empty column.
            If strRelatedAssigns = "0" Then
                strRelatedAssigns = String.Empty
            End If
            If strRelatedRelease = "0" Then
                strRelatedRelease = String.Empty
            End If
            If strRelatedCorrect = "0" Then
                strRelatedCorrect = String.Empty
            End If

            If lngNewDocID > 0 Then

                GlobalMethods.UpdateStatus("Converting related docs for " & strDocNumber, False)

                'Assignments
                If Not String.IsNullOrEmpty(strRelatedAssigns) Then
                    'Try to get assignment as doc
                    If strRelatedAssigns.Length = 8 Then
                        ' The eight characters split into a four-character book and a
                        ' four-character page. Val drops leading zeros, so "01230045" gives book
                        ' "123" and page "45", which GetDocID uses to find the destination
                        ' document. Any other length leaves book and page empty, and nothing is
                        ' written for the assignment.
                        dblReplace = Val(Left(strRelatedAssigns, 4) & "")
                        strRelatedBook = dblReplace.ToString
                        dblReplace = Val(Right(strRelatedAssigns, 4) & "")
                        strRelatedPage = dblReplace.ToString

                        lngNewDocNumber = GetDocID(conDest, strRelatedBook, strRelatedPage)
                    End If

                    ' A resolved target drops the book and page, so the stored link holds either
                    ' RelatedDocID or a book/page pair.
                    If lngNewDocNumber > 0 Then
                        strRelatedDocNumber = String.Empty
                        strRelatedBook = String.Empty
                        strRelatedPage = String.Empty
                    End If

                    If lngNewDocNumber > 0 Or (Len(strRelatedBook) > 0 And Len(strRelatedPage) > 0) Then
                        ' The link is written only when CheckRelatedDoc returns False for this
                        ' owner and target.
                        If Not CheckRelatedDoc(conDest, lngNewDocID, lngNewDocNumber, strRelatedBook, strRelatedPage) Then

                            Dim rd As New ConversionStorage.Domain.RelatedDocument

                            rd.DocID = lngNewDocID
                            rd.RelatedDocID = lngNewDocNumber
                            rd.RelatedBook = strRelatedBook
                            rd.RelatedPage = strRelatedPage

                            Try
                                ConversionStorage.DataController.relatedDocs.StoreRelatedDoc(rd)
                            Catch ex As Exception
                                WriteConversionLog(lngNewDocID, strDocNumber, String.Empty, String.Empty, _
                                                    ex.Message, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), "Exception occurred writing related doc record", _
                                                    ConversionSections.Related.ToString(), "Exception")
                            End Try


                        End If
                    End If
                    ' Resetting here keeps a resolved assignment target from carrying into the
                    ' release pass below.
                    lngNewDocNumber = 0
                    strRelatedBook = String.Empty
                    strRelatedPage = String.Empty
                End If

                'Released Books
                If Not String.IsNullOrEmpty(strRelatedRelease) Then
                    'Try to get release as doc
                    If strRelatedRelease.Length = 8 Then
                        ' Same split and lookup as for assignments, applied to the release
                        ' reference.
                        dblReplace = Val(Left(strRelatedRelease, 4) & "")
                        strRelatedBook = dblReplace.ToString
                        dblReplace = Val(Right(strRelatedRelease, 4) & "")
                        strRelatedPage = dblReplace.ToString

                        lngNewDocNumber = GetDocID(conDest, strRelatedBook, strRelatedPage)
                    End If

                    If lngNewDocNumber > 0 Then
                        strRelatedDocNumber = String.Empty
                        strRelatedBook = String.Empty
                        strRelatedPage = String.Empty
                    End If

                    If lngNewDocNumber > 0 Or (Len(strRelatedBook) > 0 And Len(strRelatedPage) > 0) Then
                        If Not CheckRelatedDoc(conDest, lngNewDocID, lngNewDocNumber, strRelatedBook, strRelatedPage) Then

                            Dim rd As New ConversionStorage.Domain.RelatedDocument

                            rd.DocID = lngNewDocID
                            rd.RelatedDocID = lngNewDocNumber
                            rd.RelatedBook = strRelatedBook
                            rd.RelatedPage = strRelatedPage

                            Try
                                ConversionStorage.DataController.relatedDocs.StoreRelatedDoc(rd)
                            Catch ex As Exception
                                WriteConversionLog(lngNewDocID, strDocNumber, String.Empty, String.Empty, _
                                                    ex.Message, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), "Exception occurred writing related doc record", _
                                                    ConversionSections.Related.ToString(), "Exception")
                            End Try

                        End If
                    End If
                End If

                'Corrected Books
                If Not String.IsNullOrEmpty(strRelatedCorrect) Then
                    'Try to get correction as doc
                    If strRelatedCorrect.Length = 8 Then
                        ' Same split and lookup again, applied to the correction reference.
                        dblReplace = Val(Left(strRelatedCorrect, 4) & "")
                        strRelatedBook = dblReplace.ToString
                        dblReplace = Val(Right(strRelatedCorrect, 4) & "")
                        strRelatedPage = dblReplace.ToString

                        lngNewDocNumber = GetDocID(conDest, strRelatedBook, strRelatedPage)
                    End If

                    If lngNewDocNumber > 0 Then
                        strRelatedDocNumber = String.Empty
                        strRelatedBook = String.Empty
                        strRelatedPage = String.Empty
                    End If

                    If lngNewDocNumber > 0 Or (Len(strRelatedBook) > 0 And Len(strRelatedPage) > 0) Then
                        If Not CheckRelatedDoc(conDest, lngNewDocID, lngNewDocNumber, strRelatedBook, strRelatedPage) Then

                            Dim rd As New ConversionStorage.Domain.RelatedDocument

                            rd.DocID = lngNewDocID
                            rd.RelatedDocID = lngNewDocNumber
                            rd.RelatedBook = strRelatedBook
                            rd.RelatedPage = strRelatedPage

                            Try
                                ConversionStorage.DataController.relatedDocs.StoreRelatedDoc(rd)
                            Catch ex As Exception
                                WriteConversionLog(lngNewDocID, strDocNumber, String.Empty, String.Empty, _
                                                ex.Message, If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), "Exception occurred writing related doc record", _
                                                ConversionSections.Related.ToString(), "Exception")
                            End Try

                        End If
                    End If
                End If
            End If


        Loop

        ' As in the other routines, the caller's connections stay open and only the local commands
        ' are disposed.
        drSrc.Close()

        WriteConversionLog(0, "", "", "", "", "", "Finished related docs", "Conversion", "End section")

        'Cleanup
        comDest.Dispose()
        comSrc.Dispose()
        comSrc2.Dispose()


    End Sub

    ''' <summary>
    ''' Links transaction items whose DocLink names another item's instrument number. Rows go
    ''' straight into the destination RelatedDocs table through a local SqlCommand rather than
    ''' through DataController.
    ''' </summary>
    Public Sub ConvertRelatedDocsRB(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim comSrc As New OleDbCommand, comSrc2 As New OleDbCommand, _
            comDest As New SqlCommand
        Dim strSQL As String
        Dim drSrc As OleDbDataReader

        Dim lngNewDocID As Int32

        Dim da As New OleDbDataAdapter

        Dim dt As New DataTable
        Dim intTotalRows As Integer

        Dim lngNewDocNumber As Int32
        Dim strDocNumber As String
        Dim strInstrNumber As String
        Dim strDocLink As String

        'Set connections
        comSrc.Connection = conSrc
        comSrc2.Connection = conSrc
        comDest.Connection = conDest

        'Get records
        strSQL = "SELECT TransactionItemID, InstrumentNumber, DocLink FROM tblTransactionItem WHERE DocLink IS NOT NULL AND RecordDate > '12/10/2011'"

        ' Only items that have a DocLink and a record date after the fixed cutoff are read; the
        ' cutoff is passed as a text literal.
        comSrc.CommandText = strSQL
        da.SelectCommand = comSrc

        da.Fill(dt)

        intTotalRows = dt.Rows.Count

        'Get src data
        drSrc = comSrc.ExecuteReader()

        Do While drSrc.Read()

            strDocNumber = String.Empty
            Dim strNewDocNumber As String = String.Empty

            lngNewDocID = 0
            lngNewDocNumber = 0
            strDocLink = String.Empty
            strInstrNumber = String.Empty

            ' The item ID, as text, is the number GetKeyId resolves to the destination document
            ' that owns the link.
            strDocNumber = drSrc.Item("TransactionItemID").ToString

            'Get new doc ID
            lngNewDocID = GetKeyId(conDest, strDocNumber)

            strInstrNumber = drSrc.Item("InstrumentNumber") & ""
            strDocLink = drSrc.Item("DocLink") & ""

            ' SqlSafe is applied to the link text before it is embedded as a quoted literal in the
            ' lookup of the target item.
            strSQL = "SELECT TransactionItemId FROM tblTransactionItem WHERE InstrumentNumber = '" & GlobalMethods.SqlSafe(strDocLink) & "'"
            comSrc2.CommandText = strSQL

            ' ExecuteScalar returns the first column of the first row, or Nothing when no item
            ' matches. Appending "" and applying Val turn a missing or non-numeric result into
            ' "0".
            strNewDocNumber = (Val(comSrc2.ExecuteScalar & "")).ToString

            ' When a target item is found, its destination key is used and the DocLink text is
            ' cleared, so the row holds either RelatedDocID or RelatedDocNumber. Otherwise
            ' RelatedDocID is 0 and the raw DocLink text is kept.
            If Not strNewDocNumber = "0" Then
                lngNewDocNumber = GlobalMethods.GetKeyId(conDest, strNewDocNumber)
                strDocLink = String.Empty
            Else
                lngNewDocNumber = 0
            End If

            GlobalMethods.UpdateStatus("Converting related docs " & strInstrNumber, False)

            If lngNewDocID > 0 Then

                'RelatedDocID, DocID, RelatedDocNumber, RelatedBook, RelatedPage, RelatedVolCert, PartialRelease, FullRelease, Released
                strSQL = "INSERT INTO RelatedDocs ([RelatedDocID], [DocID], [RelatedDocNumber], [RelatedBook], [RelatedPage], [RelatedVolCert], [PartialRelease], [FullRelease], [Released])" & _
                                      "VALUES (" & CStr(lngNewDocNumber) & ", " & CStr(lngNewDocID) & ", @RelatedDocNumber, " & _
                                      " '', '', '', " & CStr(0) & ", " & CStr(0) & ", " & CStr(0) & ")"

                ' Only the related number is a parameter. Both IDs are integers concatenated into
                ' the text, and book, page and volume are written as empty strings with all three
                ' release flags set to 0.
                comDest.CommandText = strSQL
                ' comDest is reused for every insert, so its parameter is replaced on each row.
                comDest.Parameters.Clear()
                comDest.Parameters.AddWithValue("@RelatedDocNumber", strDocLink)
                ' There is no Try here, so a failed insert ends the routine with the exception
                ' instead of logging it and continuing.
                comDest.ExecuteNonQuery()
            Else
                ' Items with no destination document are logged through the main form and produce
                ' no row.
                frmMain.WriteLogEntry("DocNumber " & strInstrNumber & " no document found for related doc " & strDocLink & ".")
            End If

        Loop

        ' Unlike the other routines, no end-of-section entry is written to the conversion log.
        drSrc.Close()

        'Cleanup
        comDest.Dispose()
        comSrc.Dispose()
        comSrc2.Dispose()


    End Sub

End Module
