' Moves title and lien data from a source database into the destination SQL Server database. The
' source is reached over OLE DB, with server and database names taken from the main form, and over
' the caller's ODBC connection. LinkLienDocs writes a DocID onto lien rows that lack one.
' CancelGapTitles marks titles cancelled from rows of a CSV file read over ODBC. UpdateGapLiens
' runs one lien query against three title sets and passes each row to ProcessLienUpdates, which
' either releases an existing lien or inserts a new one through the repository. Each routine fills
' a DataTable with its query to take a row count, then runs the same command again as a reader to
' process rows one at a time.
Imports System.Data.Odbc
Partial Module modMain

    ''' <summary>
    ''' Reads TitleLiens rows with no DocID from the OLE DB source and keeps those that have both a
    ''' Number and a Line3 instrument name. For each, it finds the matching document in the
    ''' destination and writes its DocID into TitleLiens through cmdDest, so the update runs on the
    ''' destination connection and not the source.
    ''' </summary>
    Sub LinkLienDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim odbcAdapter As New OdbcDataAdapter
        Dim srcAdapter As New OleDb.OleDbDataAdapter
        Dim srcReader As OleDb.OleDbDataReader
        Dim myDataTable As New DataTable
        Dim recCount, intUCCDeptID As Integer
        Dim strSQL, srcConnStr, srcServer, srcDatabase As String

        srcServer = frmMain.txtSrcServer.Text
        srcDatabase = frmMain.txtSrcData.Text

        ' The [database] and [server] tokens are replaced with the text typed on the main form,
        ' and the connection uses Windows integrated authentication.
        srcConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        srcConnStr = Replace(srcConnStr, "[database]", srcDatabase)
        srcConnStr = Replace(srcConnStr, "[server]", srcServer)
        Dim srcConn As New OleDb.OleDbConnection()
        srcConn.ConnectionString = srcConnStr
        srcConn.Open()
        Dim srcCommand As New OleDb.OleDbCommand()
        srcCommand.Connection = srcConn

        GlobalMethods.UpdateStatus("Clearing Title and Lien Data...", True)

        cmdSrc.Connection = conSrc

        cmdDest.Connection = conDest

        strSQL = "SELECT DeptID FROM Departments WHERE DeptName = 'UCC'"
        cmdDest.CommandText = strSQL
        ' Appending "" turns a Nothing result (no matching row) into an empty string, and Val("")
        ' is 0, so a missing department gives 0 instead of an exception.
        intUCCDeptID = Val(cmdDest.ExecuteScalar & "")

        Dim strDocs As String = String.Empty
        Dim strLastDocNumber As String

        strLastDocNumber = frmMain.txtStartDoc.Text

        If Not String.IsNullOrEmpty(strLastDocNumber) Then
            strDocs = " WHERE TTL_TITLE_NBR > '" & strLastDocNumber & "'"
        End If

        strSQL = "SELECT * FROM TitleLiens WHERE DocID IS NULL"
        srcCommand.CommandText = strSQL
        srcAdapter.SelectCommand = srcCommand
        ' Fill runs the query once only to count rows. ExecuteReader below runs it a second time
        ' to stream the same rows.
        srcAdapter.Fill(myDataTable)

        recCount = myDataTable.Rows.Count

        srcReader = srcCommand.ExecuteReader

        While srcReader.Read
            Dim strLienDoc As String = String.Empty
            ' A null Number leaves strLienDoc empty, which makes the row skip the lookup at the
            ' length check below.
            If Not IsDBNull(srcReader("Number")) Then
                strLienDoc = Trim(srcReader("Number"))
            End If
            Dim intLienID As Integer = Val(srcReader("ID") & "")

            Dim strInstrumentName As String = String.Empty
            If Not IsDBNull(srcReader("Line3")) Then
                strInstrumentName = Trim(srcReader("Line3"))
            End If

            Dim titleID As Integer = 0
            Dim titleNum As String = String.Empty
            ' When TitleID is null, titleNum stays empty, so the short-number query can only match
            ' documents whose TitleNumber is empty.
            If Not IsDBNull(srcReader("TitleID")) Then
                titleID = Val(srcReader("TitleID") & "")
                titleNum = GlobalMethods.GetTitleNumber(conDest, titleID)
            End If

            If Not String.IsNullOrEmpty(strLienDoc) AndAlso Not String.IsNullOrEmpty(strInstrumentName) Then
                Dim intDocID As Integer
                ' Numbers shorter than nine characters are matched on file number, title number
                ' and instrument name together. For example, "12345" uses this join, while a
                ' nine-character number such as "123456789" goes to GetDocID by number alone.
                If strLienDoc.Length < 9 Then
                    strSQL = "SELECT Documents.DocID FROM Documents INNER JOIN DocInstruments ON Documents.DocID = DocInstruments.DocID WHERE FileNumber = '" & GlobalMethods.SqlSafe(strLienDoc) & "' AND TitleNumber = '" & GlobalMethods.SqlSafe(titleNum) & "' AND Instrumentid = (SELECT InstrumentID FROM Instruments WHERE [Name] = '" & GlobalMethods.SqlSafe(strInstrumentName) & "')"
                    cmdDest.CommandText = strSQL
                    intDocID = Val(cmdDest.ExecuteScalar & "")
                Else
                    intDocID = GlobalMethods.GetDocID(conDest, strLienDoc)
                End If

                GlobalMethods.UpdateStatus("Linking lien to document " & strLienDoc, False)

                ' A DocID of 0 means no document matched. The row is left with a null DocID, so
                ' the source query selects it again on a later run.
                If intDocID = 0 Then
                Else
                    ' The update is keyed by the ID read from the source row.
                    strSQL = "UPDATE TitleLiens SET DocID = " & intDocID & " WHERE ID = " & intLienID
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()

                    GlobalMethods.WriteConversionLog(intDocID, strLienDoc, String.Empty, String.Empty, String.Empty,
                                       "Linked Lien to Document", "Lien Doc Found", "Title Liens", "Update")
                End If
            End If
        End While

        ' Only the OLE DB connection opened here is closed. conSrc and conDest belong to the
        ' caller and stay open.
        srcReader.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
        srcCommand.Dispose()
        srcConn.Close()

    End Sub

    ''' <summary>
    ''' Reads title rows from TTLRTITLE.csv through the caller's ODBC connection, filtered to an
    ''' inactive-date window and a fixed list of transaction codes. It then sets Cancelled,
    ''' CancelledDateTime and CancelledDescription on the matching destination title or on that
    ''' title's prior title.
    ''' </summary>
    Sub CancelGapTitles(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim odbcAdapter As New OdbcDataAdapter
        Dim srcAdapter As New OleDb.OleDbDataAdapter
        Dim srcReader As OdbcDataReader
        Dim myDataTable As New DataTable
        Dim recCount, intUCCDeptID As Integer
        Dim strSQL, srcConnStr, srcServer, srcDatabase As String

        srcServer = frmMain.txtSrcServer.Text
        srcDatabase = frmMain.txtSrcData.Text

        srcConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        srcConnStr = Replace(srcConnStr, "[database]", srcDatabase)
        srcConnStr = Replace(srcConnStr, "[server]", srcServer)
        Dim srcConn As New OleDb.OleDbConnection()
        srcConn.ConnectionString = srcConnStr
        srcConn.Open()
        Dim srcCommand As New OleDb.OleDbCommand()
        srcCommand.Connection = srcConn

        GlobalMethods.UpdateStatus("Clearing Title and Lien Data...", True)

        cmdSrc.Connection = conSrc

        cmdDest.Connection = conDest

        strSQL = "SELECT DeptID FROM Departments WHERE DeptName = 'UCC'"
        cmdDest.CommandText = strSQL
        intUCCDeptID = Val(cmdDest.ExecuteScalar & "")

        Dim strDocs As String = String.Empty
        Dim strLastDocNumber As String

        strLastDocNumber = frmMain.txtStartDoc.Text

        If Not String.IsNullOrEmpty(strLastDocNumber) Then
            strDocs = " WHERE TTL_TITLE_NBR > '" & strLastDocNumber & "'"
        End If

        ' TTL_INACTIVE_DATE holds yyyyMMdd numbers, so BETWEEN compares them as plain integers.
        ' Ordering by that column applies cancellations oldest first.
        strSQL = "SELECT TTL_TITLE_NBR, TTL_INACTIVE_DATE, TTL_TRAN_CD FROM TTLRTITLE.csv where TTL_INACTIVE_DATE BETWEEN 20140101 AND 20141013 AND TTL_TRAN_CD IN ('CA', 'RA', 'IC', 'DT', 'LS', 'RP', 'RT', 'TA', 'TR') ORDER BY TTL_INACTIVE_DATE"
        cmdSrc.CommandText = strSQL
        odbcAdapter.SelectCommand = cmdSrc
        odbcAdapter.Fill(myDataTable)

        recCount = myDataTable.Rows.Count

        ' The reader re-executes cmdSrc on the ODBC connection after Fill has already run it once
        ' for the count.
        srcReader = cmdSrc.ExecuteReader

        While srcReader.Read
            Dim strTitleNum As String = String.Empty
            If Not IsDBNull(srcReader("TTL_TITLE_NBR")) Then
                strTitleNum = Trim(srcReader("TTL_TITLE_NBR"))
                ' Removes a zero after each hyphen so the number matches destination numbering.
                ' For example, "12-0345" becomes "12-345", but "12-0045" becomes "12-045", because
                ' each "-0" is replaced only once.
                strTitleNum = strTitleNum.Replace("-0", "-")
                Dim strCancelDate As String = Trim(srcReader("TTL_INACTIVE_DATE"))
                Dim dteCancelDate As Date? = Nothing
                ' ParseExact throws FormatException unless the value is exactly eight yyyyMMdd
                ' digits. The parsed date is later concatenated into SQL using the current
                ' culture's default date format.
                dteCancelDate = DateTime.ParseExact(strCancelDate, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

                Dim strCanceled As String = String.Empty
                If Not IsDBNull(srcReader("TTL_TRAN_CD")) Then
                    strCanceled = Trim(srcReader("TTL_TRAN_CD")) & ""
                End If

                GlobalMethods.UpdateStatus("Updating canceled fields for title " & strTitleNum, False)

                ' "CA" cancels the title itself. "RA" cancels the prior title only when it starts
                ' with "02-". Every other code from the query's list cancels the prior title. In
                ' each case the code itself is stored as CancelledDescription.
                Select Case strCanceled
                    Case "CA"
                        strSQL = "UPDATE Titles SET Cancelled = 1, CancelledDateTime = '" & dteCancelDate &
                                    "', CancelledDescription = '" & GlobalMethods.SqlSafe(strCanceled) &
                                    "' WHERE Number = '" & GlobalMethods.SqlSafe(strTitleNum) & "'"
                        cmdDest.CommandText = strSQL
                        cmdDest.ExecuteNonQuery()

                        GlobalMethods.WriteConversionLog(0, strTitleNum, String.Empty, String.Empty, String.Empty,
                                       String.Empty, "Cancelled title " & strTitleNum & " per data from gap conversion", "Titles", "Update")
                    Case "RA"
                        ' When the prior title does not start with "02-", nothing is updated and
                        ' nothing is logged for this row.
                        Dim strOrigTitle As String = GlobalMethods.GetPriorTitle(conDest, strTitleNum)
                        If strOrigTitle.StartsWith("02-") Then
                            strSQL = "UPDATE Titles SET Cancelled = 1, CancelledDateTime = '" & dteCancelDate &
                                           "', CancelledDescription = '" & GlobalMethods.SqlSafe(strCanceled) &
                                           "' WHERE Number = '" & GlobalMethods.SqlSafe(strOrigTitle) & "'"
                            cmdDest.CommandText = strSQL
                            cmdDest.ExecuteNonQuery()

                            GlobalMethods.WriteConversionLog(0, strTitleNum, String.Empty, String.Empty, String.Empty,
                                           String.Empty, "Cancelled title " & strOrigTitle & " per data from gap conversion relating to title " & strTitleNum, "Titles", "Update")
                        End If
                    Case Else
                        Dim strOrigTitle As String = GlobalMethods.GetPriorTitle(conDest, strTitleNum)
                        ' The ExecuteNonQuery result is not checked, so the log entry below is
                        ' written even when no Titles row matched.
                        strSQL = "UPDATE Titles SET Cancelled = 1, CancelledDateTime = '" & dteCancelDate &
                                           "', CancelledDescription = '" & GlobalMethods.SqlSafe(strCanceled) &
                                           "' WHERE Number = '" & GlobalMethods.SqlSafe(strOrigTitle) & "'"
                        cmdDest.CommandText = strSQL
                        cmdDest.ExecuteNonQuery()

                        GlobalMethods.WriteConversionLog(0, strTitleNum, String.Empty, String.Empty, String.Empty,
                                           String.Empty, "Cancelled title " & strOrigTitle & " per data from gap conversion relating to title " & strTitleNum, "Titles", "Update")
                End Select

            End If
        End While
        srcReader.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
        srcCommand.Dispose()
        srcConn.Close()
    End Sub

    ''' <summary>
    ''' Runs the same lien query three times, joined in turn to ThreeLienTitles, TwoLienTitles and
    ''' OneLienTitles, and hands every row to ProcessLienUpdates in that order. All three queries,
    ''' including the Documents subquery, run on the OLE DB source connection, so the source must
    ''' hold those tables as well.
    ''' </summary>
    Sub UpdateGapLiens(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim odbcAdapter As New OdbcDataAdapter
        Dim srcAdapter As New OleDb.OleDbDataAdapter
        Dim srcReader As OleDb.OleDbDataReader
        Dim myDataTable As New DataTable
        Dim recCount, twoLienRecCount, oneLienRecCount, intUCCDeptID As Integer
        Dim strSQL, srcConnStr, srcServer, srcDatabase As String

        srcServer = frmMain.txtSrcServer.Text
        srcDatabase = frmMain.txtSrcData.Text

        srcConnStr = "Provider=SQLOLEDB.1;Persist Security Info=False;Integrated Security=SSPI;Initial Catalog=[database];Data Source=[server];"
        srcConnStr = Replace(srcConnStr, "[database]", srcDatabase)
        srcConnStr = Replace(srcConnStr, "[server]", srcServer)
        Dim srcConn As New OleDb.OleDbConnection()
        srcConn.ConnectionString = srcConnStr
        srcConn.Open()
        Dim srcCommand As New OleDb.OleDbCommand()
        srcCommand.Connection = srcConn

        GlobalMethods.UpdateStatus("Clearing Title and Lien Data...", True)

        cmdSrc.Connection = conSrc

        cmdDest.Connection = conDest

        strSQL = "SELECT DeptID FROM Departments WHERE DeptName = 'UCC'"
        cmdDest.CommandText = strSQL
        intUCCDeptID = Val(cmdDest.ExecuteScalar & "")

        Dim strDocs As String = String.Empty

        Dim strLastDocNumber As String
        strLastDocNumber = frmMain.txtStartDoc.Text


        If Not String.IsNullOrEmpty(strLastDocNumber) Then
            strDocs = " WHERE TTL_TITLE_NBR > '" & strLastDocNumber & "'"
        End If


        ' Rows are limited to instruments listed as documents with instrument IDs 93, 100 or 102,
        ' filed or terminated within the date window, and of type '1', '5' or '6'. Because the
        ' WHERE clause tests UCCSCP.UCSPSQ = '1', rows with no UCCSCP match drop out, leaving one
        ' row per instrument's first secured party.
        strSQL = "SELECT UCMINS, UCMDTF, UCMNBR, UCMTTL, UCMVIN, UCMAMT, UCMTYP, UCMTMD, UCMSDT, UCMEXD, UCMTMI, " &
                    "UCSPNM, UCSPA1, UCSPA2, UCSPCT, UCSPZP FROM UCCMST INNER JOIN ThreeLienTitles ON UCCMST.UCMTTL = " &
                    "ThreeLienTitles.Title LEFT JOIN UCCSCP ON UCCMST.UCMINS = UCCSCP.UCSPIN WHERE " &
                    "UCMINS IN (SELECT DocNumber FROM Documents INNER JOIN DocInstruments ON Documents.DocID = " &
                    "DocInstruments.DocID WHERE Instrumentid IN(93, 100, 102)) AND (UCMDTF BETWEEN '20140101' AND '20141010' " &
                    "OR UCMTMD BETWEEN '20140101' AND '20141010') AND UCMTYP IN ('1', '5', '6') AND " &
                    "UCCSCP.UCSPSQ = '1' ORDER BY UCMTTL, UCMINS, UCMDTF, UCMTMD"
        srcCommand.CommandText = strSQL
        srcAdapter.SelectCommand = srcCommand
        srcAdapter.Fill(myDataTable)

        recCount = myDataTable.Rows.Count

        srcReader = srcCommand.ExecuteReader
        Dim strLastTitle As String = String.Empty

        ' Each call gets the reader positioned on the current row and reads its columns by name,
        ' so every pass must select the same column list.
        While srcReader.Read()
            ProcessLienUpdates(srcReader, conDest)
        End While

        ' An OLE DB connection allows only one open data reader. This one must be closed before
        ' the next Fill or ExecuteReader runs on srcConn.
        srcReader.Close()
        ' Fill appends to rows already in the table. Clearing here keeps twoLienRecCount, and later
        ' oneLienRecCount, to the row count of a single pass.
        myDataTable.Clear()

        'NOW HANDLE THE TWO LIEN TITLES
        strSQL = "SELECT UCMINS, UCMDTF, UCMNBR, UCMTTL, UCMVIN, UCMAMT, UCMTYP, UCMTMD, UCMSDT, UCMEXD, UCMTMI, " &
                    "UCSPNM, UCSPA1, UCSPA2, UCSPCT, UCSPZP FROM UCCMST INNER JOIN TwoLienTitles ON UCCMST.UCMTTL = " &
                    "TwoLienTitles.Title LEFT JOIN UCCSCP ON UCCMST.UCMINS = UCCSCP.UCSPIN WHERE " &
                    "UCMINS IN (SELECT DocNumber FROM Documents INNER JOIN DocInstruments ON Documents.DocID = " &
                    "DocInstruments.DocID WHERE Instrumentid IN(93, 100, 102)) AND (UCMDTF BETWEEN '20140101' AND '20141010' " &
                    "OR UCMTMD BETWEEN '20140101' AND '20141010') AND UCMTYP IN ('1', '5', '6') AND " &
                    "UCCSCP.UCSPSQ = '1' ORDER BY UCMTTL, UCMINS, UCMDTF, UCMTMD"
        srcCommand.CommandText = strSQL
        srcAdapter.SelectCommand = srcCommand
        srcAdapter.Fill(myDataTable)

        twoLienRecCount = myDataTable.Rows.Count

        ' Same two-step pattern as the first pass: Fill for the count, then a fresh reader for
        ' processing.
        srcReader = srcCommand.ExecuteReader
        While srcReader.Read()
            ProcessLienUpdates(srcReader, conDest)
        End While

        srcReader.Close()
        myDataTable.Clear()

        'NOW HANDLE THE ONE LIEN TITLES
        strSQL = "SELECT UCMINS, UCMDTF, UCMNBR, UCMTTL, UCMVIN, UCMAMT, UCMTYP, UCMTMD, UCMSDT, UCMEXD, UCMTMI, " &
                    "UCSPNM, UCSPA1, UCSPA2, UCSPCT, UCSPZP FROM UCCMST INNER JOIN OneLienTitles ON UCCMST.UCMTTL = " &
                    "OneLienTitles.Title LEFT JOIN UCCSCP ON UCCMST.UCMINS = UCCSCP.UCSPIN WHERE " &
                    "UCMINS IN (SELECT DocNumber FROM Documents INNER JOIN DocInstruments ON Documents.DocID = " &
                    "DocInstruments.DocID WHERE Instrumentid IN(93, 100, 102)) AND (UCMDTF BETWEEN '20140101' AND '20141010' " &
                    "OR UCMTMD BETWEEN '20140101' AND '20141010') AND UCMTYP IN ('1', '5', '6') AND " &
                    "UCCSCP.UCSPSQ = '1' ORDER BY UCMTTL, UCMINS, UCMDTF, UCMTMD"
        srcCommand.CommandText = strSQL
        srcAdapter.SelectCommand = srcCommand
        srcAdapter.Fill(myDataTable)

        oneLienRecCount = myDataTable.Rows.Count

        ' Third and last pass, over titles that carry a single lien.
        srcReader = srcCommand.ExecuteReader
        While srcReader.Read()
            ProcessLienUpdates(srcReader, conDest)
        End While

        srcReader.Close()
        ' Only the commands and the connection created here are released. conSrc and conDest
        ' remain open for the caller.
        cmdDest.Dispose()
        cmdSrc.Dispose()
        srcCommand.Dispose()
        srcConn.Close()
    End Sub

    ''' <summary>
    ''' Handles one reader row. It resolves the destination title, the document ID and the
    ''' instrument name, then looks for an existing TitleLiens row with the same instrument number
    ''' and title. If one exists and the row carries a release date, that lien is marked released
    ''' and its previous release date is logged; if none exists, a new TitleLien is built and added
    ''' through the repository.
    ''' </summary>
    Public Sub ProcessLienUpdates(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdDest As New SqlClient.SqlCommand
        cmdDest.Connection = conDest

        Dim strSQL As String = String.Empty
        Dim currentInstrument As String
        Dim lienDate As Date
        Dim releaseDate As Date? = Nothing
        Dim docID As Integer? = Nothing
        Dim lienType, instrument, idDept, titleNumber As String
        Dim titleID, lienID As Integer
        Dim insertTitleLien As CSA.Titles.Domain.TitleLien

        ' UCMTTL and UCMINS are read without DBNull checks. The inner join on Title and the IN
        ' filter in the calling queries exclude nulls in both columns.
        titleNumber = dr("UCMTTL")
        ' Same hyphen-zero normalization as in CancelGapTitles, so "12-0345" is looked up as
        ' "12-345".
        titleNumber = titleNumber.Replace("-0", "-")
        titleID = GlobalMethods.GetTitleID(conDest, titleNumber)
        currentInstrument = dr("UCMINS")
        Dim dtLien As String = dr("UCMDTF")
        ' UCMDTF must be eight yyyyMMdd digits. Otherwise ParseExact throws, and the exception
        ' ends the whole pass in UpdateGapLiens.
        lienDate = DateTime.ParseExact(dtLien, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        Dim newNum As String = If(IsDBNull(dr("UCMNBR")), String.Empty, dr("UCMNBR"))
        Dim vin As String = If(IsDBNull(dr("UCMVIN")), String.Empty, dr("UCMVIN"))
        Dim amount As String = If(IsDBNull(dr("UCMAMT")), String.Empty, dr("UCMAMT"))
        ' "0" and "99999999" both mean there is no release date. Any other value is parsed below,
        ' and releaseDate stays Nothing when the string is empty.
        Dim strRelDate As String = If(dr("UCMTMD") <> "0" And dr("UCMTMD") <> "99999999", dr("UCMTMD"), String.Empty)

        If Not String.IsNullOrEmpty(strRelDate) Then
            releaseDate = DateTime.ParseExact(strRelDate, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
        End If
        lienType = If(IsDBNull(dr("UCMTYP")), String.Empty, dr("UCMTYP"))
        instrument = String.Empty
        Dim grantee As String = If(IsDBNull(dr("UCSPNM")), String.Empty, dr("UCSPNM"))
        ' A fixed label is written to Line4 of every inserted lien.
        idDept = "DORVEVO COUNTY - Jane Q. Sample"

        docID = GlobalMethods.GetDocID(conDest, currentInstrument)
        ' GetDocID's 0 for "not found" becomes Nothing, so an inserted lien gets a null DocID
        ' instead of 0.
        If docID = 0 Then
            docID = Nothing
        End If
        If Not String.IsNullOrEmpty(lienType) Then
            strSQL = "SELECT [Name] FROM Instruments WHERE Code = '" & GlobalMethods.SqlSafe(lienType) & "'"
            cmdDest.CommandText = strSQL
            ' The UCMTYP code is mapped to an instrument name through Instruments.Code. No match
            ' yields an empty string, because Nothing & "" is "".
            instrument = cmdDest.ExecuteScalar & ""
        End If

        If Not String.IsNullOrEmpty(newNum) Then
            ' A number of "4567" is stored as "U-4567". An empty number stays empty and adds no
            ' prefix.
            newNum = "U-" & newNum
        End If

        strSQL = "SELECT ID FROM TitleLiens WHERE Number = '" & GlobalMethods.SqlSafe(currentInstrument) & "' AND TitleID = " &
                    titleID
        cmdDest.CommandText = strSQL
        ' An existing lien is identified by instrument number plus title ID. No match gives 0,
        ' which sends the row to the insert branch.
        lienID = Val(cmdDest.ExecuteScalar & "")

        GlobalMethods.UpdateStatus("Updating lien data for title " & titleNumber, False)

        If lienID > 0 Then
            Dim lienStatus, strReleaseDate As String
            ' When releaseDate is Nothing, the comparison yields Nothing and the If treats it as
            ' False, so an existing lien with no release date is left unchanged. The 1/1/1753
            ' floor is the earliest value SQL Server's datetime type accepts.
            If releaseDate > DateValue("1/1/1753") Then
                strReleaseDate = String.Empty
                lienStatus = String.Empty
                strSQL = "SELECT Released FROM TitleLiens WHERE Number = '" & GlobalMethods.SqlSafe(currentInstrument) & "' and TitleID = " & titleID
                cmdDest.CommandText = strSQL
                lienStatus = cmdDest.ExecuteScalar() & ""

                strSQL = "SELECT ReleaseDateTime FROM TitleLiens WHERE Number = '" & GlobalMethods.SqlSafe(currentInstrument) & "' AND TitleID = " &
                            titleID
                cmdDest.CommandText = strSQL
                ' The previous release date is read before the update so the log can show the old
                ' value next to the new one.
                strReleaseDate = cmdDest.ExecuteScalar & ""
                If Not String.IsNullOrEmpty(strReleaseDate) Then
                    Dim dt As Date
                    ' Re-parsing and calling ToShortDateString normalizes the stored value to the
                    ' current culture's short date format for the log.
                    dt = DateValue(strReleaseDate)
                    strReleaseDate = dt.ToShortDateString
                End If

                ' Released is forced to 1 and the new date overwrites any earlier release date.
                ' The date is embedded as text in the current culture's format.
                strSQL = "UPDATE TitleLiens SET Released = 1, ReleaseDateTime = '" &
                        releaseDate & "' WHERE Number = '" & GlobalMethods.SqlSafe(currentInstrument) & "' and TitleID = " & titleID
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()

                GlobalMethods.WriteConversionLog(docID, currentInstrument, strReleaseDate, releaseDate, String.Empty, String.Empty,
                                                       "Updated Lien " & currentInstrument & " for Title " & titleNumber, "Liens", "Update")
            End If
        Else

            Dim lienAmt As Decimal? = Nothing
            Dim strLienAmt As String = String.Empty
            If Not IsDBNull(dr("UCMAMT")) Then
                ' Val takes the leading numeric part of UCMAMT, and FormatCurrency formats it for
                ' the current culture. For example, "1250.5" becomes 1250.5 and then "$1,250.50"
                ' under en-US.
                lienAmt = Val(dr("UCMAMT") & "")
                strLienAmt = FormatCurrency(lienAmt)
            End If

            ' Line1 joins the lien date, the formatted amount and the prefixed number with single
            ' spaces. An empty amount or number still leaves its separating space.
            Dim strLine1 As String = lienDate.ToShortDateString & " " & strLienAmt & " " & newNum
            insertTitleLien = New CSA.Titles.Domain.TitleLien()
            insertTitleLien.TitleID = titleID
            insertTitleLien.Number = currentInstrument
            ' Released is True exactly when a release date was parsed from UCMTMD.
            insertTitleLien.Released = If(releaseDate IsNot Nothing, True, False)
            insertTitleLien.ReleaseDateTime = releaseDate
            insertTitleLien.Notes = String.Empty
            insertTitleLien.Line1 = strLine1
            insertTitleLien.Line2 = grantee
            insertTitleLien.Line3 = instrument
            insertTitleLien.Line4 = idDept
            insertTitleLien.Amount = lienAmt
            insertTitleLien.DocID = docID

            ' Any exception from AddNew or the log write is caught and dropped. The conversion log
            ' entry is written only when AddNew returns normally, and the calling loop moves on to
            ' the next row either way.
            Try
                CSA.Titles.DataManager.GetRepository.Liens.AddNew(insertTitleLien)
                GlobalMethods.WriteConversionLog(docID, currentInstrument, String.Empty, String.Empty, String.Empty,
                String.Empty, "Added lien " & currentInstrument & " for title " & titleNumber, "Liens", "Created")
            Catch ex As Exception

            End Try
        End If

    End Sub
End Module
