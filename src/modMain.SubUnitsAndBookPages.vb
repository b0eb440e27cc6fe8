' Copies subdivision unit and book/page data from source tables into a SQL Server destination,
' over connections the caller opens and passes in. ConvertSubUnits reads packed subdivision value
' strings through OLE DB, cuts each into 13-character entries and parses block, lot and status
' from each. It then inserts one SubdivisionUnits row per block or lot, expanding any numeric
' ranges. UpdateBookPage reads reception numbers and combined book/page values through ODBC,
' splits them and updates Book and Page on the DocInstruments row that GetKeyId finds. Each method
' runs its query twice: once to fill a DataTable for a row count, then through a reader that
' drives the work.
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Odbc


Partial Module modMain



    Public Sub ConvertSubUnits(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OleDb.OleDbCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim Sql As String
        Dim daSub As New OleDb.OleDbDataAdapter
        Dim drSub As OleDb.OleDbDataReader
        Dim dtSub As New DataTable
        Dim RecCount As Integer
        Dim SubID As Integer
        Dim strBlock As String, strLotStart As String, strLotEnd As String
        Dim strStatus As String
        Dim SubName As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' The filter drops the listed SubCodes, values matching the comma-and-slash pattern, and
        ' category '00'. Rows come grouped by SubCode and then Category.
        Sql = "SELECT DISTINCT * FROM [SUBDIVP] WHERE SubCode NOT IN ('FIELD0001','0012','0013','0014','0015','0016','0017','0018','0019') AND Value NOT LIKE '%,%/%' AND Category <> '00' ORDER BY SubCode, Category"
        cmdSrc.CommandText = Sql
        daSub.SelectCommand = cmdSrc
        ' This fill only sets RecCount. The reader opened below runs the same query again and is
        ' what the loop processes.
        daSub.Fill(dtSub)
        RecCount = dtSub.Rows.Count

        drSub = cmdSrc.ExecuteReader

        Do While drSub.Read

            ' Val drops leading zeros and stops at the first non-numeric character, so "0042"
            ' becomes "42" and a code with no leading digits becomes "0". That normalised text is
            ' what GetSubIDByCode receives.
            Dim strSubCode As String = Trim(Val(drSub("SubCode") & "").ToString)
            SubID = GetSubIDByCode(conDest, strSubCode)
            SubName = Trim(drSub("SubdivisionName"))

            Dim lines As New List(Of String)
            Dim value As String = drSub.Item("Value") & ""
            Dim stringPortion As String

            ' Value holds fixed-width 13-character entries. A 30-character value yields entries of
            ' 13, 13 and 4 characters, and the final short piece is kept only if it is non-empty.
            Do While value.Length > 13
                stringPortion = value.Substring(0, 13)
                lines.Add(stringPortion)
                value = value.Substring(13, value.Length - (stringPortion.Length))
            Loop

            If Not String.IsNullOrEmpty(value) Then
                lines.Add(value)
            End If

            Dim line As String

            For Each line In lines

                strStatus = String.Empty
                strBlock = String.Empty
                strLotStart = String.Empty
                strLotEnd = String.Empty

                ' Each 4-character field is consumed only when at least 4 characters remain, so a
                ' short entry leaves the fields it lacks empty.
                If line.Length >= 4 Then
                    ' Each entry is laid out as block in characters 1-4, lot start in 5-8, lot end
                    ' in 9-12, and the remainder as status.
                    strBlock = line.Substring(0, 4)
                    line = line.Substring(strBlock.Length, line.Length - strBlock.Length)
                    strBlock = Trim(strBlock)
                    If strBlock.Length > 4 Then
                        WriteConversionLog(0, String.Empty, strBlock, String.Empty, String.Empty, String.Empty, "Block entry is too long to fit the database field", ConversionSections.Lookups.ToString, "Exception")
                        Exit For
                    End If
                End If

                If line.Length >= 4 Then
                    strLotStart = line.Substring(0, 4)
                    line = line.Substring(strLotStart.Length, line.Length - strLotStart.Length)
                End If

                If line.Length >= 4 Then
                    strLotEnd = line.Substring(0, 4)
                    line = line.Substring(strLotEnd.Length, line.Length - strLotEnd.Length) & ""
                    strLotEnd = Trim(strLotEnd)
                End If

                ' Whatever is left after the three fields becomes the status. "R" and "V" are
                ' expanded, and any other text, including empty, is written as is into Notes.
                strStatus = line
                If strStatus = "R" Then
                    strStatus = "REPLAT"
                ElseIf strStatus = "V" Then
                    strStatus = "VACATED"
                End If

                UpdateStatus("Importing Subdivision Units for " & strSubCode, False)
                Dim l1int As Integer = 0
                Dim l2int As Integer = 0

                ' A block range such as "2-4" inserts blocks 2, 3 and 4, each with the trimmed lot
                ' start as its lot; the lot end is not used. If start is greater than finish, the
                ' loop inserts nothing. Either branch ends with Continue For, so a dashed block
                ' never reaches the lot handling below.
                If strBlock.Contains("-") Then

                    Dim start As Integer = 0
                    Dim finish As Integer = 0

                    If strBlock.Contains("-") Then
                        Dim range1 As String = String.Empty
                        Dim range2 As String = String.Empty

                        range1 = strBlock.Substring(0, strBlock.IndexOf("-"))
                        range2 = strBlock.Substring(strBlock.IndexOf("-") + 1, strBlock.Length - (strBlock.IndexOf("-") + 1))
                        start = Val(Trim(range1) & "")
                        finish = Val(Trim(range2) & "")

                        If IsNumeric(Trim(range1)) AndAlso IsNumeric(Trim(range2)) Then
                            For block1 As Integer = start To finish
                                Sql = "INSERT INTO SubdivisionUnits (SubdivisionID, Block, Lot, Notes) VALUES (" & SubID & ", '" & SqlSafe(block1.ToString) & "', '" & SqlSafe(Trim(strLotStart)) & "', '" & SqlSafe(strStatus) & "')"
                                cmdDest.CommandText = Sql
                                cmdDest.ExecuteNonQuery()
                            Next
                        Else
                            ' A side of the dash that is not numeric, such as "A-C", is logged
                            ' with the subdivision name and the entry is skipped.
                            frmMain.WriteLogEntry(SubName & " > " & "Unable to parse range of block entry text " & strBlock)

                            Continue For
                        End If

                        Continue For
                    End If
                End If

                ' And binds tighter than Or, so this reads (strLotStart and strLotEnd both numeric) Or
                ' (strLotStart holds a dash).
                If IsNumeric(Trim(strLotStart)) AndAlso IsNumeric(Trim(strLotEnd)) Or strLotStart.Contains("-") Then

                    ' A dash inside the lot-start field replaces the separate lot-end field. For
                    ' example, "3-6" splits into start 3 and end 6.
                    If strLotStart.Contains("-") Then
                        Dim tmpStr As String
                        tmpStr = strLotStart
                        strLotStart = tmpStr.Substring(0, tmpStr.IndexOf("-"))
                        strLotEnd = tmpStr.Substring(tmpStr.IndexOf("-") + 1, tmpStr.Length - (tmpStr.IndexOf("-") + 1))
                        l1int = Val(Trim(strLotStart) & "")
                        l2int = Val(Trim(strLotEnd) & "")
                    Else
                        l1int = Val(strLotStart & "")
                        l2int = Val(strLotEnd & "")
                    End If

                    ' Both bounds must be positive for a range. Start "12" and end "15" insert
                    ' four rows for lots 12 through 15, while start greater than end inserts none.
                    If l1int > 0 AndAlso l2int > 0 Then
                        For lint As Integer = l1int To l2int
                            Sql = "INSERT INTO SubdivisionUnits (SubdivisionID, Block, Lot, Notes) VALUES (" & SubID & ", '" & SqlSafe(strBlock) & "', '" & SqlSafe(lint.ToString) & "', '" & SqlSafe(strStatus) & "')"
                            cmdDest.CommandText = Sql
                            cmdDest.ExecuteNonQuery()
                        Next
                    Else
                        ' With a zero bound, such as lot end "0", a single row is written with the
                        ' lot-start text, provided both block and lot start are non-empty.
                        strBlock = Trim(strBlock)
                        strLotStart = Trim(strLotStart) & ""
                        If Not String.IsNullOrEmpty(strBlock) AndAlso Not String.IsNullOrEmpty(strLotStart) Then
                            Sql = "INSERT INTO SubdivisionUnits (SubdivisionID, Block, Lot, Notes) VALUES (" & SubID & ", '" & SqlSafe(strBlock) & "', '" & SqlSafe(strLotStart) & "', '" & SqlSafe(strStatus) & "')"
                            cmdDest.CommandText = Sql
                            cmdDest.ExecuteNonQuery()
                        End If
                    End If
                Else
                    ' Non-numeric lots produce one row using the lot-start text; the lot end is
                    ' discarded. Entries without both a block and a lot start are skipped without
                    ' logging.
                    strBlock = Trim(strBlock) & ""
                    strLotStart = Trim(strLotStart) & ""

                    If Not String.IsNullOrEmpty(strBlock) AndAlso Not String.IsNullOrEmpty(strLotStart) Then
                        Sql = "INSERT INTO SubdivisionUnits (SubdivisionID, Block, Lot, Notes) VALUES (" & SubID & ", '" & SqlSafe(strBlock) & "', '" & SqlSafe(strLotStart) & "', '" & SqlSafe(strStatus) & "')"
                        cmdDest.CommandText = Sql
                        cmdDest.ExecuteNonQuery()
                    End If
                End If

            Next
        Loop

        drSub.Close()
        ' The end-of-section entry is written only after every entry has been processed and the
        ' reader is closed.
        WriteConversionLog(0, "", "", "", "", "", "Finished Subdivision Units", "Conversion", "End section")

        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    Public Sub UpdateBookPage(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim Sql As String
        Dim daMain As New Odbc.OdbcDataAdapter
        Dim drMain As Odbc.OdbcDataReader
        Dim dtMain As New DataTable
        Dim RecCount As Integer
        Dim KeyID As Integer
        Dim DocNum As String
        Dim Book_Page As String
        Dim Book As String
        Dim Page As String
        Dim nTemp As Double
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' LEN(RECM_BOOK_PAGE) < 8 keeps combined values of at most seven characters, and zero
        ' reception numbers are excluded. Only the reception number and book/page columns are
        ' read, despite the wide GROUP BY.
        Sql = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_BOOK_PAGE FROM [RECMSTP.csv] AS MST LEFT JOIN [RECIMGP.csv] AS IMG ON MST.RECM_RECEPTION_NUMBER = IMG.RECI_RECEPTION_NUMBER WHERE RECM_RECEPTION_NUMBER <> 0 AND LEN(RECM_BOOK_PAGE) < 8 GROUP BY RECM_RECEPTION_NUMBER, RECM_DOCUMENT_DATE, RECI_NUMBER_OF_PAGES, RECM_RECEPTION_DATE, RECM_BOOK_PAGE, RECI_BOOK, RECI_PAGE, RECM_DOCUMENT_CODE, RECM_DOCUMENT_TYPE, RECI_DOCUMENT_CODE, RECI_DOCUMENT_TYPE, RECI_RECEPTION_DATE, RECI_RECEPTION_TIME, RECI_AM_PM, RECI_RECEIVED_FROM, RECI_DELIVER_TO, RECI_ADDRESS_1, RECI_CITY_STATE_ZIP ORDER BY [MST].RECM_RECEPTION_NUMBER"
        cmdSrc.CommandText = Sql
        daMain.SelectCommand = cmdSrc
        daMain.Fill(dtMain)
        RecCount = dtMain.Rows.Count

        ' As in ConvertSubUnits, the fill above only counts rows, and this reader drives the
        ' updates.
        drMain = cmdSrc.ExecuteReader

        Do While drMain.Read
            Book_Page = String.Empty
            If Not IsDBNull(drMain("RECM_BOOK_PAGE")) Then Book_Page = Trim(drMain.Item("RECM_BOOK_PAGE"))
            DocNum = String.Empty
            If Not IsDBNull(drMain("RECM_RECEPTION_NUMBER")) Then DocNum = Trim(drMain.Item("RECM_RECEPTION_NUMBER"))
            ' The reception number is passed to GetKeyId as trimmed text, or empty when it is
            ' null. The returned id selects the DocInstruments row to update.
            KeyID = GetKeyId(conDest, DocNum)
            Book = String.Empty
            Page = String.Empty

            ' The last four characters are the page and the rest is the book. For example,
            ' "1230045" gives page "0045" and book "123". Values shorter than five characters
            ' leave both empty.
            If Book_Page.Length >= 5 Then
                Page = Right(Book_Page, 4)
                Book = Book_Page.Substring(0, Book_Page.Length - Page.Length)
            End If

            ' The round trip through Val strips leading zeros, so "0045" becomes "45", and it
            ' turns empty text into "0". A short book/page value is therefore written as Book '0'
            ' and Page '0'.
            nTemp = Val(Page & "")
            Page = nTemp.ToString
            nTemp = Val(Book & "")
            Book = nTemp.ToString

            ' The update matches on DocID, so a KeyID that matches no row changes nothing and
            ' raises no error here.
            Sql = "UPDATE DocInstruments SET Book = '" & SqlSafe(Book) & "', Page = '" & SqlSafe(Page) & "' WHERE DocID = " & KeyID
            cmdDest.CommandText = Sql
            cmdDest.ExecuteNonQuery()
        Loop

        drMain.Close()

        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

End Module
