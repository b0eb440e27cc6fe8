' Copies note and fee data from CSV source tables, read over ODBC, into the destination SQL Server
' database, one source row at a time. One routine appends legal remarks to document notes. The
' other two turn recorder and UCC fee rows into a receipt, one receipt item and a charge/cash
' transaction pair for each document. All three take the starting document number and sale date
' from frmMain, find documents by number in the destination, and change only documents whose
' record date is later than the sale date. Receipt, item and transaction records are chained by
' storing each record and then fetching its new ID with GetNewRecordID, so those steps must stay
' in order.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage.Domain


Partial Module modMain

    ''' <summary>
    ''' Module-wide flag; both receipt conversions reset it to False when they start, and none of
    ''' these three methods sets it to True.
    ''' </summary>
    Friend mWarning As Boolean
    ' The run's log file; frmMain opens and closes it around a run.
    Friend mLogWriter As System.IO.StreamWriter

    ''' <summary>
    ''' Appends each legal document's remarks to its Notes in the destination, matching source rows
    ''' to documents with GetKeyId rather than the department-scoped GetDocID used by the receipt
    ''' methods.
    ''' </summary>
    Public Sub ConvertDocNotes(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim dadSrc As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim dtCountMax As New DataTable
        Dim intMax As Integer
        Dim intDocID As Integer
        Dim intDepartment As Integer
        Dim strDept As String
        Dim strStartDocID As String
        Dim strAddQuery As String = String.Empty
        Dim strQuery As String
        Dim strDocNumber As String
        Dim strSaleDate As String
        Dim dteSaleDate As Date?
        Dim strNotes As String
        Dim cnt As Integer
        Dim strLegalRemarks As String
        Dim strNewLine As String

        ' A blank value means every row is read; otherwise only reception numbers greater than
        ' this value are converted.
        strStartDocID = frmMain.txtStartDoc.Text

        strNewLine = String.Empty
        cnt = 0

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        strSaleDate = frmMain.txtDate.Text
        ' DateValue throws on a blank or non-date entry, so the sale date must be valid before any
        ' row is read; documents recorded on or before this date are left unchanged.
        dteSaleDate = DateValue(strSaleDate)
        strDept = "RECORDER"
        intDepartment = GetDepartmentID(conDest, strDept)

        ' ODBC uses positional ? markers, so the parameter name is ignored and only its position
        ' counts; Val turns the text into a number, so "1200abc" becomes 1200 and non-numeric text
        ' becomes 0.
        If Not String.IsNullOrEmpty(strStartDocID) Then
            strAddQuery = " AND RECM_RECEPTION_NUMBER > ?"
            cmdSrc.Parameters.AddWithValue("@StartDoc", Val(strStartDocID))
        End If

        ' DISTINCT works on the number and remarks together, so a document with several different
        ' remark rows comes back as several rows, in number order, and each one appends another
        ' line to the same Notes.
        strQuery = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_REMARKS" & _
                " FROM [RECMSTP.csv]" & _
                " WHERE RECM_LEGAL_SW = 1" & strAddQuery & _
                " ORDER BY RECM_RECEPTION_NUMBER"

        cmdSrc.CommandText = strQuery
        dadSrc.SelectCommand = cmdSrc
        ' The same command runs twice: first through the adapter to count rows into intMax, then
        ' again as a forward-only reader that drives the conversion.
        dadSrc.Fill(dtCountMax)

        intMax = dtCountMax.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()


        While rdrSrc.Read()

            strDocNumber = String.Empty
            strLegalRemarks = String.Empty

            intDocID = 0

            If Not IsDBNull(rdrSrc.Item("RECM_RECEPTION_NUMBER")) Then
                strDocNumber = Trim(CStr(rdrSrc.Item("RECM_RECEPTION_NUMBER")))
                ' A DocID of 0 means the number was not found, and the row is then skipped; a null
                ' reception number also leaves it at 0.
                intDocID = GetKeyId(conDest, strDocNumber)
            End If

            If Not IsDBNull(rdrSrc.Item("RECM_REMARKS")) Then
                strLegalRemarks = Trim(CStr(rdrSrc.Item("RECM_REMARKS")))
            End If

            If intDocID > 0 Then
                If GetRecordDate(conDest, intDocID) > dteSaleDate Then
                    UpdateStatus("Updating document notes to include legals for doc " & strDocNumber, False)
                    'We will just be using Notes becuase we cannot search LegalDescription from Documents view in Dev2
                    'and I need to be able to compare notes to determine if a doc has been converted
                    strNotes = GetDocNotes(conDest, intDocID)
                    ' Existing notes get a newline, and the label is added only when the notes
                    ' don't already contain it, so a second remark row for the same document is
                    ' appended without a second label. Example: notes "REF 7" with remarks "LOT 1"
                    ' become "REF 7", newline, "LEGAL REMARKS: LOT 1"; a later row "LOT 2" then
                    ' adds a newline and "LOT 2".
                    If Not String.IsNullOrEmpty(strNotes) Then
                        strNotes &= Environment.NewLine
                        If Not strNotes.Contains("LEGAL REMARKS: ") Then
                            strNotes &= "LEGAL REMARKS: " & strLegalRemarks
                        Else
                            strNotes &= strLegalRemarks
                        End If

                    Else
                        ' Empty or missing notes start directly with the label, with no leading
                        ' newline.
                        strNotes &= "LEGAL REMARKS: " & strLegalRemarks
                    End If

                    ' The whole notes text replaces Notes, and it goes through SqlSafe because it
                    ' is placed inside a quoted SQL literal.
                    strQuery = "UPDATE Documents" & _
                            " SET Notes = '" & SqlSafe(strNotes) & "'" & _
                            " WHERE DocID = " & intDocID

                    cmdDest.CommandText = strQuery
                    ' A failed update is logged with the attempted notes, and the loop goes on to
                    ' the next row.
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteConversionLog(intDocID, strDocNumber, strNotes, _
                                   String.Empty, ex.Message, _
                                   If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                                   "Exception occurred update document notes.", "Documents", _
                                   "Exception")
                    End Try
                End If

            End If
        End While

        ' Only the commands are disposed; the connections belong to the caller and stay open.
        rdrSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Creates a receipt, one receipt item and a balancing transaction pair for each UCC fee row,
    ''' resolving each document within the UCC department.
    ''' </summary>
    Public Sub ConvertUCCReceipts(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim dadSrc As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim strQuery As String
        Dim dtCountMax As New DataTable
        Dim intDeptID As Integer
        Dim intMax As Integer
        Dim strAddQuery As String = String.Empty
        Dim strStartDocID As String
        Dim strDept As String
        Dim strSaleDate As String
        Dim dteSaleDate As Date?

        'doc
        Dim intDocID As Integer
        Dim strDocNumber As String
        Dim strDocDateTime As String
        Dim strDocTime As String
        Dim strReceiptNumber As String
        Dim dteDateTime As DateTime

        'receipt
        Dim newReceipt As Receipt
        Dim decAmount As Decimal
        Dim bVoid As Boolean
        Dim intReceiptID As Integer


        'receiptItems
        Dim newReceiptItem As ReceiptItem
        Dim receiptItems As List(Of ReceiptItem)
        Dim intInstrumentTypeID As Integer

        'For Each transactions
        Dim intReceiptItemID As Integer     'for each charge, need this to update transaction
        Dim transaction1 As Transaction        'charge
        Dim transaction2 As Transaction    'cash
        Dim transactionList As List(Of Transaction)

        'conversion log
        Dim itemLog As ConversionLog
        Dim transactionLog As ConversionLog

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        'get department id
        strDept = "UCC"
        ' Passed to GetDocID with every document number, so lookups here use the UCC department
        ' rather than RECORDER.
        intDeptID = GetDepartmentID(conDest, strDept)

        strStartDocID = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDocID) Then
            ' Added after the UCRINS <> 0 filter, hence AND; rows with instrument number zero are
            ' always excluded.
            strAddQuery = " AND UCRINS > ?"
            cmdSrc.Parameters.AddWithValue("@StartDoc", Val(strStartDocID))
        End If

        strSaleDate = frmMain.txtDate.Text
        dteSaleDate = DateValue(strSaleDate)

        strQuery = "SELECT * FROM [UCCRCT.csv]" & _
                    " WHERE UCRINS <> 0" & strAddQuery & _
                    " ORDER BY UCRINS"
        cmdSrc.CommandText = strQuery
        dadSrc.SelectCommand = cmdSrc
        dadSrc.Fill(dtCountMax)

        intMax = dtCountMax.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()

        While rdrSrc.Read()

            ''get docnumber
            strDocNumber = String.Empty
            intDocID = 0

            If Not IsDBNull(rdrSrc.Item("UCRINS")) Then
                strDocNumber = Trim(CStr(rdrSrc.Item("UCRINS")))
                intDocID = GetDocID(conDest, strDocNumber, intDeptID)
            End If

            strReceiptNumber = String.Empty
            If Not IsDBNull(rdrSrc.Item("UCRCPT")) Then
                strReceiptNumber = Trim(CStr(rdrSrc.Item("UCRCPT")))
            Else
                ' When no receipt number is given, the document number is used instead.
                strReceiptNumber = strDocNumber
            End If

            ' Numbers of 1 to 7 characters are zero-padded to 7 and prefixed with U, so "4521"
            ' becomes "U0004521"; longer numbers are kept as they are, and an empty one stays
            ' empty.
            If strReceiptNumber.Length <= 7 AndAlso strReceiptNumber.Length > 0 Then
                strReceiptNumber = String.Concat("U", strReceiptNumber.PadLeft(7, "0"c))
            End If

            strDocDateTime = String.Empty
            strDocTime = String.Empty

            If Not IsDBNull(rdrSrc.Item("UCRDTF")) Then
                strDocDateTime = Trim(CStr(rdrSrc.Item("UCRDTF")))
            End If

            ' UCC rows carry no time, so every receipt time is midnight; ToLongTimeString follows
            ' the current culture, and CDate later parses the combined string under that same
            ' culture.
            dteDateTime = TimeValue("12:00:00 AM")
            strDocTime = dteDateTime.ToLongTimeString

            ' A missing UCRDTF leaves this string empty; the receipt step parses it with CDate
            ' outside any Try, so rows that reach that step need a date here.
            If Not String.IsNullOrEmpty(strDocDateTime) Then
                strDocDateTime = FormatDateString(strDocDateTime) & " " & strDocTime
            End If

            ' UCC receipts are never marked void.
            bVoid = False
            decAmount = 0

            If Not IsDBNull(rdrSrc.Item("UCRTPD")) Then
                ' Appending "" turns the value into text for Val, which reads the leading number,
                ' so "125.50" gives 125.5 and non-numeric text gives 0, and the fee check then
                ' skips the row.
                decAmount = CDec(Val(rdrSrc.Item("UCRTPD") & ""))
            End If

            intReceiptID = 0

            'receipt items
            strQuery = "SELECT InstrumentID FROM DocInstruments" & _
                        " WHERE DocID = " & intDocID
            cmdDest.CommandText = strQuery
            ' ExecuteScalar returns the first InstrumentID found, or Nothing when the document has
            ' none (including DocID 0); the "" and Val chain turns Nothing into 0.
            intInstrumentTypeID = CInt(Val(cmdDest.ExecuteScalar() & ""))

            ' Status is shown for every row, including rows skipped below; a row is converted only
            ' with a positive fee, a resolved document and a record date strictly after the sale
            ' date.
            UpdateStatus("Converting fees for UCC doc " & strDocNumber, False)

            'only convert non-zero fees
            If decAmount > 0 AndAlso intDocID > 0 Then
                'only convert recs after the SaleDate from param form
                If GetRecordDate(conDest, intDocID) > dteSaleDate Then

                    ' ''create receipt record in the destination table
                    newReceipt = New Receipt
                    ' The receipt holds the padded number, the parsed date and time, the fee and
                    ' the void flag; CreateDateTime records when the conversion ran.
                    With newReceipt
                        .ReceiptNumber = strReceiptNumber
                        .ReceiptDateTime = CDate(strDocDateTime)
                        .Amount = decAmount
                        .Void = bVoid
                        .CreateDateTime = Now()
                    End With

                    Try
                        ConversionStorage.DataController.receipt.StoreReceipt(newReceipt)
                    Catch ex As Exception
                        WriteConversionLog(intDocID, strDocNumber, _
                       String.Empty, String.Empty, ex.Message, _
                       If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                       "Exception occurred writing receipt record", ConversionSections.Documents.ToString, _
                       "Exception")
                        Continue While
                    End Try


                    ' Order matters: the receipt is stored before its ID is looked up, and every
                    ' later record reuses that ID. If the store failed, it is logged and the rest
                    ' of this row is skipped, so nothing is linked to another receipt.
                    intReceiptID = GetNewRecordID(conDest, "Receipts")

                    ' Links the document to its new receipt; this update has no Try around it, so
                    ' a failure here ends the whole method instead of being logged.
                    strQuery = "UPDATE Documents" & _
                                " SET ReceiptID = " & intReceiptID & _
                                " WHERE DocID = " & intDocID
                    cmdDest.CommandText = strQuery
                    cmdDest.ExecuteNonQuery()

                    ''create empty receiptItems collection
                    receiptItems = New List(Of ReceiptItem)

                    'CHARGES
                    ''records for ReceiptItems collection
                    'Create a ReceiptItem object
                    newReceiptItem = New ReceiptItem
                    ''Add receiptItem to the receiptItems collection
                    With newReceiptItem
                        ' A single item carries the full fee and is tied to the receipt, the
                        ' document and the instrument type found earlier (0 when there was none).
                        .ReceiptID = intReceiptID
                        .DocID = intDocID
                        .InstrumentID = intInstrumentTypeID
                        .ChargeTotal = decAmount
                    End With
                    receiptItems.Add(newReceiptItem)

                    Try
                        ' If the item fails to store, the receipt and the document's ReceiptID
                        ' link already exist; the failure is logged without its inner exception,
                        ' and the transactions for this row are skipped.
                        ConversionStorage.DataController.receiptitem.StoreReceiptItems(receiptItems)
                    Catch ex As Exception
                        itemLog = New ConversionLog
                        With itemLog
                            .DocID = intDocID
                            .ConversionSection = "Documents"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred wrting ReceiptItem entry"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(itemLog)
                        Continue While
                    End Try

                    'TRANSACTIONS
                    intReceiptItemID = GetNewRecordID(conDest, "ReceiptItems")

                    'Create transaction records collection
                    transactionList = New List(Of Transaction)

                    ' Both transactions share the receipt ID and the item ID fetched right after
                    ' the item was stored, so that lookup must come after StoreReceiptItems. The
                    ' charge goes to account 1 as a negative amount and the cash to account 0 as a
                    ' positive one, so a fee of 25.00 gives -25.00 and 25.00, which sum to zero.
                    transaction1 = New Transaction
                    With transaction1
                        .ReceiptID = intReceiptID
                        .ReceiptItemID = intReceiptItemID
                        .DocID = intDocID
                        .AccountID = 1
                        .Amount = decAmount * -1
                        .PaymentType = "Charge"
                    End With
                    transactionList.Add(transaction1)

                    'Create corresponding transaction
                    transaction2 = New Transaction
                    With transaction2
                        .ReceiptID = intReceiptID
                        .ReceiptItemID = intReceiptItemID
                        .DocID = intDocID
                        .AccountID = 0
                        .Amount = decAmount
                        .PaymentType = "Cash"
                    End With
                    transactionList.Add(transaction2)

                    Try
                        ' A failed transaction store is logged and the row simply ends, leaving
                        ' its receipt and item in place.
                        ConversionStorage.DataController.transaction.StoreTransactions(transactionList)

                    Catch ex As Exception
                        transactionLog = New ConversionLog
                        With transactionLog
                            .DocID = intDocID
                            .ConversionSection = "Documents"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred wrting Transaction entry"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(transactionLog)
                    End Try

                End If
            End If
        End While

        rdrSrc.Close()

        ' Marks the end of the UCC section in the conversion log once every row has been read.
        WriteConversionLog(0, "", "", "", "", _
                               "", _
                               "Finished UCC fees", "Conversion", _
                               "End section")

        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Runs the same receipt, item and transaction chain as the UCC method, but for recorder fee
    ''' rows: department RECORDER, receipt prefix C, recorded times taken from the source, and a
    ''' void flag.
    ''' </summary>
    Public Sub ConvertReceipts(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim dadSrc As New OdbcDataAdapter
        Dim rdrSrc As OdbcDataReader
        Dim strQuery As String
        Dim dtCountMax As New DataTable
        Dim intDeptID As Integer
        Dim intMax As Integer
        Dim strAddQuery As String = String.Empty
        Dim strStartDocID As String
        Dim strDept As String
        Dim strSaleDate As String
        Dim dteSaleDate As Date?

        'doc
        Dim intDocID As Integer
        Dim strDocNumber As String
        Dim strDocDateTime As String
        Dim strDocTime As String
        Dim strReceiptNumber As String
        Dim dteDateTime As DateTime
        Dim strHour As String
        Dim strMin As String
        Dim strSec As String

        'receipt
        Dim newReceipt As Receipt
        Dim decAmount As Decimal
        Dim bVoid As Boolean
        Dim intReceiptID As Integer
        Dim strVoid As String


        'receiptItems
        Dim newReceiptItem As ReceiptItem
        Dim receiptItems As List(Of ReceiptItem)
        Dim intInstrumentTypeID As Integer

        'For Each transactions
        Dim intReceiptItemID As Integer     'for each charge, need this to update transaction
        Dim transaction1 As Transaction        'charge
        Dim transaction2 As Transaction    'cash
        Dim transactionList As List(Of Transaction)

        'conversion log
        Dim itemLog As ConversionLog
        Dim transactionLog As ConversionLog

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        'get department id
        strDept = "RECORDER"
        intDeptID = GetDepartmentID(conDest, strDept)

        strStartDocID = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDocID) Then
            ' This is the query's only filter, so the start condition begins with WHERE instead of
            ' AND.
            strAddQuery = " WHERE RFEE_RECEPTION_NUMBER > ?"
            cmdSrc.Parameters.AddWithValue("@StartDoc", Val(strStartDocID))
        End If

        strSaleDate = frmMain.txtDate.Text
        dteSaleDate = DateValue(strSaleDate)

        strQuery = "SELECT * FROM [RECFEEP.csv]" & strAddQuery & " ORDER BY RFEE_RECEPTION_NUMBER"
        cmdSrc.CommandText = strQuery
        dadSrc.SelectCommand = cmdSrc
        dadSrc.Fill(dtCountMax)

        intMax = dtCountMax.Rows.Count
        rdrSrc = cmdSrc.ExecuteReader()

        While rdrSrc.Read()

            ''get docnumber
            strDocNumber = String.Empty
            intDocID = 0

            If Not IsDBNull(rdrSrc.Item("RFEE_RECEPTION_NUMBER")) Then
                strDocNumber = Trim(CStr(rdrSrc.Item("RFEE_RECEPTION_NUMBER")))
                intDocID = GetDocID(conDest, strDocNumber, intDeptID)
            End If

            strReceiptNumber = String.Empty
            If Not IsDBNull(rdrSrc.Item("RFEE_RECEIPT_NUMBER")) Then
                strReceiptNumber = Trim(CStr(rdrSrc.Item("RFEE_RECEIPT_NUMBER")))
            Else
                strReceiptNumber = strDocNumber
            End If

            ' Example: receipt "12345" becomes "C0012345"; the prefix differs from the UCC
            ' method's U.
            If strReceiptNumber.Length <= 7 AndAlso strReceiptNumber.Length > 0 Then
                strReceiptNumber = String.Concat("C", strReceiptNumber.PadLeft(7, "0"c))
            End If

            strDocDateTime = String.Empty
            strDocTime = String.Empty

            If Not IsDBNull(rdrSrc.Item("RFEE_RECORDED_DATE")) Then
                strDocDateTime = Trim(CStr(rdrSrc.Item("RFEE_RECORDED_DATE")))
            End If

            If Not IsDBNull(rdrSrc.Item("RFEE_RECORDED_TIME")) Then
                strDocTime = Trim(CStr(rdrSrc.Item("RFEE_RECORDED_TIME")))
            End If

            ' Times arrive as digits with no separators, as HHMMSS or HMMSS. The last two digits
            ' are seconds, the two before are minutes, and whatever remains is the hour, so
            ' "93015" gives 9:30:15 and "143005" gives 14:30:05. Any other length, including
            ' empty, falls back to midnight.
            If strDocTime.Length = 5 Or strDocTime.Length = 6 Then
                'time with no delimiters works, just need to parse out sec, min hr
                strSec = String.Empty
                strMin = String.Empty
                strHour = String.Empty

                'get sec
                strSec = Right(strDocTime, 2)
                strDocTime = strDocTime.Substring(0, strDocTime.Length - strSec.Length)
                'get min
                strMin = Right(strDocTime, 2)
                'get hour
                strHour = strDocTime.Substring(0, strDocTime.Length - strMin.Length)
                ' TimeValue throws when the pieces don't form a valid time, such as minutes above
                ' 59, and it sits outside any Try, so source times must be valid.
                dteDateTime = TimeValue(strHour & ":" & strMin & ":" & strSec)
                strDocTime = dteDateTime.ToLongTimeString

            Else
                'rec has no recorded time, use default of 00:00:00 
                dteDateTime = TimeValue("12:00:00 AM")
                strDocTime = dteDateTime.ToLongTimeString

            End If

            If Not String.IsNullOrEmpty(strDocDateTime) Then
                strDocDateTime = FormatDateString(strDocDateTime) & " " & strDocTime
            End If

            bVoid = False
            strVoid = String.Empty
            If Not IsDBNull(rdrSrc.Item("RFEE_VOID_SWITCH")) Then
                strVoid = Trim(CStr(rdrSrc.Item("RFEE_VOID_SWITCH")))

                ' Only an exact upper-case Y, after trimming, marks the receipt void; a voided fee
                ' still gets its item and transactions below.
                If strVoid = "Y" Then
                    bVoid = True
                End If

            End If

            decAmount = 0

            If Not IsDBNull(rdrSrc.Item("RFEE_FEES")) Then
                decAmount = CDec(Val(rdrSrc.Item("RFEE_FEES") & ""))
            End If

            intReceiptID = 0

            'receipt items
            strQuery = "SELECT InstrumentID FROM DocInstruments" & _
                        " WHERE DocID = " & intDocID
            cmdDest.CommandText = strQuery
            intInstrumentTypeID = CInt(Val(cmdDest.ExecuteScalar() & ""))

            UpdateStatus("Converting fees for doc " & strDocNumber, False)

            'only convert non-zero fees
            If decAmount > 0 AndAlso intDocID > 0 Then
                'only convert recs after the SaleDate from param form
                If GetRecordDate(conDest, intDocID) > dteSaleDate Then

                    ' ''create receipt record in the destination table
                    newReceipt = New Receipt
                    With newReceipt
                        .ReceiptNumber = strReceiptNumber
                        .ReceiptDateTime = CDate(strDocDateTime)
                        .Amount = decAmount
                        .Void = bVoid
                        .CreateDateTime = Now()
                    End With

                    Try
                        ConversionStorage.DataController.receipt.StoreReceipt(newReceipt)
                    Catch ex As Exception
                        WriteConversionLog(intDocID, strDocNumber, _
                       String.Empty, String.Empty, ex.Message, _
                       If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                       "Exception occurred writing receipt record", ConversionSections.Documents.ToString, _
                       "Exception")
                        Continue While
                    End Try


                    ' The receipt's ID is fetched only after StoreReceipt succeeds, then reused
                    ' for the document link, the item and both transactions.
                    intReceiptID = GetNewRecordID(conDest, "Receipts")

                    strQuery = "UPDATE Documents" & _
                                " SET ReceiptID = " & intReceiptID & _
                                " WHERE DocID = " & intDocID
                    cmdDest.CommandText = strQuery
                    ' This update has no Try around it, so a failed link update stops the method
                    ' instead of being logged.
                    cmdDest.ExecuteNonQuery()

                    ''''''''''create empty receiptItems collection
                    receiptItems = New List(Of ReceiptItem)

                    'CHARGES
                    ''records for ReceiptItems collection
                    'Create a ReceiptItem object
                    newReceiptItem = New ReceiptItem
                    ''Add receiptItem to the receiptItems collection
                    With newReceiptItem
                        .ReceiptID = intReceiptID
                        .DocID = intDocID
                        .InstrumentID = intInstrumentTypeID
                        .ChargeTotal = decAmount
                    End With
                    receiptItems.Add(newReceiptItem)

                    Try
                        ConversionStorage.DataController.receiptitem.StoreReceiptItems(receiptItems)
                    Catch ex As Exception
                        itemLog = New ConversionLog
                        With itemLog
                            .DocID = intDocID
                            .ConversionSection = "Documents"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred wrting ReceiptItem entry"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(itemLog)
                        Continue While
                    End Try

                    'TRANSACTIONS
                    intReceiptItemID = GetNewRecordID(conDest, "ReceiptItems")

                    'Create transaction records collection
                    transactionList = New List(Of Transaction)

                    ' The item ID comes from GetNewRecordID right after the item is stored; the
                    ' charge/cash pair mirrors the fee so the two amounts cancel out.
                    transaction1 = New Transaction
                    With transaction1
                        .ReceiptID = intReceiptID
                        .ReceiptItemID = intReceiptItemID
                        .DocID = intDocID
                        .AccountID = 1
                        .Amount = decAmount * -1
                        .PaymentType = "Charge"
                    End With
                    transactionList.Add(transaction1)

                    'Create corresponding transaction
                    transaction2 = New Transaction
                    With transaction2
                        .ReceiptID = intReceiptID
                        .ReceiptItemID = intReceiptItemID
                        .DocID = intDocID
                        .AccountID = 0
                        .Amount = decAmount
                        .PaymentType = "Cash"
                    End With
                    transactionList.Add(transaction2)

                    Try
                        ConversionStorage.DataController.transaction.StoreTransactions(transactionList)

                    Catch ex As Exception
                        transactionLog = New ConversionLog
                        With transactionLog
                            .DocID = intDocID
                            .ConversionSection = "Documents"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred wrting Transaction entry"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(transactionLog)
                    End Try

                End If
            End If
        End While

        rdrSrc.Close()

        ' Section end marker, written once after the reader has been read to the end.
        WriteConversionLog(0, "", "", "", "", _
                               "", _
                               "Finished fees", "Conversion", _
                               "End section")

        cmdDest.Dispose()
        cmdSrc.Dispose()

    End Sub

End Module
