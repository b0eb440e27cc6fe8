' Migrates recorder documents from CSV files read over ODBC into the SQL Server document store,
' making two passes over the source. The first pass reads each master row joined to its image row.
' It normalises dates, times, names, addresses, codes and amounts into DirtyFieldData items and
' runs them through DocumentTextCleaner. For rows recorded after the cutoff date it then stores a
' Document with its conversion logs, a ConversionKey row, event logs and a book/page instrument
' link. The second pass finds those documents again by reception number and appends the master
' remarks to their notes. Both passes share the cutoff date and start-number filter taken from
' frmMain.
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports RalreTro.GlobalMethods
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain

Partial Module modMain

    ''' <summary>
    ''' Expects both connections to be open: conSrc reads RECMSTP.csv and RECIMGP.csv, and conDest
    ''' receives documents, keys, logs and events. Only a failing StoreDocument or receipt item
    ''' write is caught and logged. Errors from parsing the cutoff text, the lookups, the
    ''' ConversionKey insert or the notes update are not caught here and end the run.
    ''' </summary>
    Public Sub ConvertDocs(ByVal conSrc As OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As New OdbcCommand
        Dim cmdSql As New SqlClient.SqlCommand
        Dim da As New OdbcDataAdapter
        Dim drCheck As OdbcDataReader
        Dim dtTotal As New DataTable
        Dim strsql As String
        Dim lngCount As Integer
        ' Nullable so that it can be compared with the nullable record date read back in the
        ' second pass.
        Dim dtCutoffDate As Date?
        Dim lngDeptID As Integer
        Dim strDeptName As String
        Dim strStartDoc As String
        ' Flag holding 0 or 1, later tested directly as a Boolean where any nonzero value counts
        ' as true.
        Dim useBookPage As Integer
        ' Never assigned here, so DateReturned and DateValidated are stored as Nothing.
        Dim nullDate As Date?

        cmdSrc.Connection = conSrc
        cmdSql.Connection = conDest
        ' Module-level warning flag, reset at the start of this section.
        mWarning = False

        Dim strCutoff As String = frmMain.txtDate.Text
        ' DateValue parses with the current culture and throws on text that is not a date, so the
        ' cutoff box must hold a valid date before conversion starts.
        dtCutoffDate = DateValue(strCutoff)

        strDeptName = "RECORDER"
        ' Looked up once and stamped on every converted document; the name itself is also written
        ' into ConversionKey.
        lngDeptID = GetDepartmentID(conDest, strDeptName)
        Dim strAddQuery As String = String.Empty
        strStartDoc = frmMain.txtStartDoc.Text

        If Not String.IsNullOrEmpty(strStartDoc) Then
            ' Limits both passes to reception numbers strictly greater than the start number, so a
            ' run given 1500 picks up at 1501. The text is placed into the SQL unquoted, so it
            ' must be numeric for the query to parse.
            strAddQuery = " AND RECM_RECEPTION_NUMBER > " & strStartDoc
        End If

        ' The LEFT JOIN keeps master rows that have no image row, and their RECI_ columns then
        ' come back null, which the branches below handle. Grouping on every other column
        ' collapses duplicate joined rows and keeps the largest RECM_AMOUNT as AMT. Zero reception
        ' numbers are excluded, and rows arrive in reception-number order.
        strsql = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_DOCUMENT_DATE, MAX(RECM_AMOUNT) AS AMT, RECI_NUMBER_OF_PAGES, RECM_RECEPTION_DATE, RECM_BOOK_PAGE, RECI_BOOK, RECI_PAGE, RECM_DOCUMENT_CODE, RECM_DOCUMENT_TYPE, RECI_DOCUMENT_CODE, RECI_DOCUMENT_TYPE, RECI_RECEPTION_DATE, RECI_RECEPTION_TIME, RECI_AM_PM, RECI_RECEIVED_FROM, RECI_DELIVER_TO, RECI_ADDRESS_1, RECI_CITY_STATE_ZIP FROM [RECMSTP.csv] AS MST LEFT JOIN [RECIMGP.csv] AS IMG ON MST.RECM_RECEPTION_NUMBER = IMG.RECI_RECEPTION_NUMBER WHERE RECM_RECEPTION_NUMBER <> 0 " & strAddQuery & " GROUP BY RECM_RECEPTION_NUMBER, RECM_DOCUMENT_DATE, RECI_NUMBER_OF_PAGES, RECM_RECEPTION_DATE, RECM_BOOK_PAGE, RECI_BOOK, RECI_PAGE, RECM_DOCUMENT_CODE, RECM_DOCUMENT_TYPE, RECI_DOCUMENT_CODE, RECI_DOCUMENT_TYPE, RECI_RECEPTION_DATE, RECI_RECEPTION_TIME, RECI_AM_PM, RECI_RECEIVED_FROM, RECI_DELIVER_TO, RECI_ADDRESS_1, RECI_CITY_STATE_ZIP ORDER BY [MST].RECM_RECEPTION_NUMBER"
        cmdSrc.CommandText = strsql
        da.SelectCommand = cmdSrc
        da.Fill(dtTotal)

        lngCount = dtTotal.Rows.Count

        ' The same command runs again as a forward-only reader. Each row is processed on its own,
        ' with fresh logs and fields lists.
        drCheck = cmdSrc.ExecuteReader
        While drCheck.Read
            ' Collects the truncation and invalid-entry records for this row with DocID 0. They
            ' are stored only after the document itself is stored and its new ID is known.
            Dim logs As New List(Of ConversionLog)
            ' Raw values keyed by FieldName and DataType, handed to DocumentTextCleaner.Clean to
            ' build the typed document used further down.
            Dim fields As New List(Of DirtyFieldData)

            'Document number
            Dim strField As String = "RECM_RECEPTION_NUMBER"
            Dim docNumber As String = String.Empty
            If Not IsDBNull(drCheck(strField)) Then
                ' Stays empty when null. The same text labels the logs, the status messages, the
                ' events and the ConversionKey row.
                docNumber = Trim(drCheck(strField))
            End If

            Dim item As New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "DocNumber"
            item.SingleValue = docNumber
            fields.Add(item)

            'Document Date
            Dim strFieldName As String = "RECM_DOCUMENT_DATE"
            Dim docDateFromSource As String = String.Empty
            If Not String.IsNullOrEmpty(strFieldName) Then
                If Not IsDBNull(drCheck(strFieldName)) Then
                    docDateFromSource = Trim(drCheck(strFieldName))
                End If
            End If
            ' Source document dates are month, day and year digits with no separators, and are 7
            ' digits long when the month has one digit. The year is cut from the right first, then
            ' two day digits, and what remains is the month. For 3152021 that gives year 2021, day
            ' 15, month 3 and the text 3/15/2021. For 12052020 the result is 12/5/2020, because
            ' Val drops the leading zero. Any other length yields an empty date.
            If docDateFromSource.Length = 7 Or docDateFromSource.Length = 8 Then
                Dim yr As String = Microsoft.VisualBasic.Right(docDateFromSource, 4)
                docDateFromSource = docDateFromSource.Substring(0, docDateFromSource.Length - yr.Length)
                Dim day As String = Microsoft.VisualBasic.Right(docDateFromSource, 2)
                docDateFromSource = docDateFromSource.Substring(0, docDateFromSource.Length - day.Length)
                Dim mo As String = docDateFromSource
                Try
                    ' Val returns 0 for non-numeric text instead of throwing, so a garbled part
                    ' shows up as 0 in the date text rather than reaching the Catch.
                    docDateFromSource = Val(mo & "").ToString & "/" & Val(day & "").ToString & "/" & yr
                Catch ex As Exception
                    docDateFromSource = String.Empty
                End Try
            Else
                docDateFromSource = String.Empty
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.Date
            item.FieldName = "DocumentDate"
            item.SingleValue = docDateFromSource
            fields.Add(item)

            'record date
            Dim recdDateFieldName As String = "RECI_RECEPTION_DATE"
            Dim recTimeFieldFromSource As String = "RECI_RECEPTION_TIME"
            Dim defaultRecDateStr As String = "1/1/1900"
            Dim defaultRecTimeStr As String = "12:00:00 AM"
            Dim recDateStr As String = String.Empty
            Dim recTimeStr As String = String.Empty
            Dim am As String = String.Empty
            ' The AM/PM marker is read first because the time text below appends it; a midnight
            ' hour later overrides it.
            If Not IsDBNull(drCheck("RECI_AM_PM")) Then
                am = Trim(drCheck("RECI_AM_PM"))
            End If
            ' The image row's reception date is used when present, together with its reception
            ' time. Otherwise the master's reception date is used, with no time.
            If Not IsDBNull(drCheck(recdDateFieldName)) Then
                recDateStr = Trim(drCheck(recdDateFieldName))
                ' Image reception dates are year first. For example, 20210315 splits into year
                ' 2021, month 03 and day 15, and becomes 3/15/2021. Any length other than 8 falls
                ' back to 1/1/1900.
                If recDateStr.Length = 8 Then
                    Dim year As String = recDateStr.Substring(0, 4)
                    Dim month As String = recDateStr.Substring(4, 2)
                    Dim day As String = recDateStr.Substring(6, 2)
                    Try
                        recDateStr = Val(month & "").ToString & "/" & Val(day & "").ToString & "/" & year
                    Catch ex As Exception
                        recDateStr = defaultRecDateStr
                    End Try
                Else
                    recDateStr = defaultRecDateStr
                End If

                If Not IsDBNull(drCheck(recTimeFieldFromSource)) Then
                    recTimeStr = Trim(drCheck(recTimeFieldFromSource))

                    ' Times are hours and minutes with no separator: the last two digits are the
                    ' minutes and the rest is the hour. So 930 with PM gives 9:30:00 PM. For 0015
                    ' the hour is 00, which is turned into 12 with AM forced, producing 12:15:00
                    ' AM. Any other length, or a null time, becomes midnight.
                    If recTimeStr.Length = 3 Or recTimeStr.Length = 4 Then
                        Dim minutes As String = Microsoft.VisualBasic.Right(recTimeStr, 2)
                        Dim hours As String = recTimeStr.Substring(0, recTimeStr.Length - minutes.Length)
                        If hours = "00" Then
                            hours = "12"
                            am = "AM"
                        End If
                        recTimeStr = hours & ":" & minutes & ":00 " & am
                    Else
                        recTimeStr = defaultRecTimeStr
                    End If
                Else
                    recTimeStr = defaultRecTimeStr
                End If
                Try
                    ' Joins date and time into one string in the current culture's short date and
                    ' long time forms. If either part fails to parse, only the 1/1/1900 date is
                    ' kept, with no time.
                    recDateStr = DateValue(recDateStr).ToShortDateString & " " & TimeValue(recTimeStr).ToLongTimeString
                Catch ex As Exception
                    recDateStr = CStr(DateValue(defaultRecDateStr))
                End Try
            Else
                ' The master reception date uses the same month, day, year split as the document
                ' date, so 3152021 becomes 3/15/2021. When the length is not 7 or 8, the trimmed
                ' raw text is passed on unchanged. A null value becomes the 1/1/1900 default.
                If Not IsDBNull(drCheck("RECM_RECEPTION_DATE")) Then
                    recDateStr = Trim(drCheck("RECM_RECEPTION_DATE"))

                    If recDateStr.Length = 7 Or recDateStr.Length = 8 Then
                        Dim yr As String = Microsoft.VisualBasic.Right(recDateStr, 4)
                        recDateStr = recDateStr.Substring(0, recDateStr.Length - yr.Length)
                        Dim day As String = Microsoft.VisualBasic.Right(recDateStr, 2)
                        recDateStr = recDateStr.Substring(0, recDateStr.Length - day.Length)
                        Dim mo As String = recDateStr
                        Try
                            recDateStr = Val(mo & "").ToString & "/" & Val(day & "").ToString & "/" & yr
                        Catch ex As Exception
                            recDateStr = CStr(DateValue(defaultRecDateStr))
                        End Try

                    End If
                Else
                    recDateStr = CStr(DateValue(defaultRecDateStr))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.Date
            item.FieldName = "RecordDate"
            item.SingleValue = recDateStr
            fields.Add(item)

            'ReceivedFrom
            Dim receivedFromFieldName As String = "RECI_RECEIVED_FROM"
            Dim strReceivedFrom As String = String.Empty
            If Not String.IsNullOrEmpty(receivedFromFieldName) Then
                If Not IsDBNull(drCheck(receivedFromFieldName)) Then
                    strReceivedFrom = Trim(drCheck(receivedFromFieldName))
                End If
            End If
            ' ReceivedFrom and the return-to and first address lines are limited to 50 characters.
            ' Each cut adds a Truncation log holding both the full and the shortened value, and
            ' the log is built before the variable is shortened, so the original survives.
            If strReceivedFrom.Length > 50 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReceivedFrom
                mydoc.NewValue = strReceivedFrom.Substring(0, 50)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReceivedFrom"
                mydoc.Type = "Truncation"

                logs.Add(mydoc)

                strReceivedFrom = strReceivedFrom.Substring(0, 50)
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReceivedFrom"
            item.SingleValue = strReceivedFrom
            fields.Add(item)

            'return to
            Dim returnToFieldName As String = "RECI_DELIVER_TO"
            Dim strReturnedTo As String = String.Empty
            If Not String.IsNullOrEmpty(returnToFieldName) Then
                If Not IsDBNull(drCheck(returnToFieldName)) Then
                    strReturnedTo = Trim(drCheck(returnToFieldName))
                End If
            End If

            ' Same 50-character limit and Truncation log as ReceivedFrom.
            If strReturnedTo.Length > 50 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReturnedTo
                mydoc.NewValue = strReturnedTo.Substring(0, 50)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReturnTo"
                mydoc.Type = "Truncation"
                logs.Add(mydoc)
                strReturnedTo = strReturnedTo.Substring(0, 50)

            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnTo"
            item.SingleValue = strReturnedTo
            fields.Add(item)

            Dim returnAdd1FieldName As String = "RECI_ADDRESS_1"
            Dim strReturnAdd1 As String = String.Empty
            If Not String.IsNullOrEmpty(returnAdd1FieldName) Then
                If Not IsDBNull(drCheck(returnAdd1FieldName)) Then
                    strReturnAdd1 = Trim(drCheck(returnAdd1FieldName))
                End If
            End If

            ' Same 50-character limit and Truncation log for the first return address line.
            If strReturnAdd1.Length > 50 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReturnAdd1
                mydoc.NewValue = strReturnAdd1.Substring(0, 50)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReturnAdd1"
                mydoc.Type = "Truncation"
                logs.Add(mydoc)
                strReturnAdd1 = strReturnAdd1.Substring(0, 50)

            End If
            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnAdd1"
            item.SingleValue = strReturnAdd1
            fields.Add(item)

            Dim returnAddr2 As String = String.Empty
            Dim returnAdd2FieldName As String = ""
            Dim strReturnAdd2 As String = String.Empty
            If Not String.IsNullOrEmpty(returnAdd2FieldName) Then
                If Not IsDBNull(drCheck(returnAdd2FieldName)) Then
                    strReturnAdd2 = Trim(drCheck(returnAdd2FieldName))
                End If
                strReturnAdd2 = strReturnAdd2 & returnAddr2
            End If
            If strReturnAdd2.Length > 50 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReturnAdd2
                mydoc.NewValue = strReturnAdd2.Substring(0, 50)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReturnAdd2"
                mydoc.Type = "Truncation"
                logs.Add(mydoc)

            End If
            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnAdd2"
            item.SingleValue = strReturnAdd2
            fields.Add(item)

            'city
            Dim cityFieldName As String = "RECI_CITY_STATE_ZIP"
            Dim strCity As String = String.Empty
            If Not String.IsNullOrEmpty(cityFieldName) Then
                If Not IsDBNull(drCheck(cityFieldName)) Then
                    ' The source holds city, state and zip in one column, which is passed whole as
                    ' ReturnCity. The state and zip checks further down act on what Clean returns.
                    strCity = Trim(drCheck(cityFieldName))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnCity"
            item.SingleValue = strCity
            fields.Add(item)

            'state
            Dim stateFieldName As String = ""
            Dim stateFromSource As String = String.Empty
            If Not String.IsNullOrEmpty(stateFieldName) Then
                If Not IsDBNull(drCheck(stateFieldName)) Then
                    stateFromSource = Trim(drCheck(stateFieldName))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnState"
            item.SingleValue = stateFromSource
            fields.Add(item)

            'zip
            Dim zipFieldName As String = ""
            Dim zipFromSource As String = String.Empty
            If Not String.IsNullOrEmpty(zipFieldName) Then
                If Not IsDBNull(drCheck(zipFieldName)) Then
                    zipFromSource = Trim(drCheck(zipFieldName))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "ReturnZip"
            item.SingleValue = zipFromSource
            fields.Add(item)

            Dim strUserInit As String = ""
            Dim strInitials As String = String.Empty
            Dim lngUserID As Integer
            ' When strUserInit names a column, its value is resolved through GetUserID, and a null
            ' value falls back to the default initials. Otherwise the creator is user 1 with no
            ' lookup.
            If Not String.IsNullOrEmpty(strUserInit) Then
                If Not IsDBNull(drCheck(strUserInit)) Then
                    strInitials = drCheck(strUserInit) & String.Empty
                Else
                    strInitials = "brateno"
                End If
                lngUserID = GetUserID(conDest, strInitials)
            Else
                strInitials = "brateno"
                lngUserID = 1
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.Numeric
            item.FieldName = "UserID"
            item.SingleValue = CStr(lngUserID)
            fields.Add(item)

            ' The document code is passed on as InstrumentCode, and the same text is later used to
            ' look up the instrument ID for the book/page link.
            Dim instrumentCodeFieldName As String = "RECM_DOCUMENT_CODE"
            Dim strInstrumentCode As String = String.Empty
            If Not String.IsNullOrEmpty(instrumentCodeFieldName) Then
                If Not IsDBNull(drCheck(instrumentCodeFieldName)) Then
                    strInstrumentCode = Trim(drCheck(instrumentCodeFieldName))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.Numeric
            item.FieldName = "InstrumentCode"
            item.SingleValue = strInstrumentCode
            fields.Add(item)

            'Instrument Name
            Dim instrNameFieldName As String = "RECM_DOCUMENT_TYPE"
            Dim strInstrName As String = String.Empty
            If Not String.IsNullOrEmpty(instrNameFieldName) Then
                If Not IsDBNull(drCheck(instrNameFieldName)) Then
                    strInstrName = Trim(drCheck(instrNameFieldName))
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "InstrumentName"
            item.SingleValue = strInstrName
            fields.Add(item)

            'consideration
            Dim considerationFieldName As String = "AMT"
            Dim conFromSource As String = String.Empty
            Dim considerationFromSource As Decimal = 0
            If Not String.IsNullOrEmpty(considerationFieldName) Then
                If Not IsDBNull(drCheck(considerationFieldName)) Then
                    conFromSource = Trim(drCheck(considerationFieldName))
                    considerationFromSource = Val(conFromSource & String.Empty)
                    ' Amounts above 100 are taken as whole cents and divided by 100, so 150000
                    ' becomes 1500. Values of 100 or less are kept as they are, so 85 stays 85. A
                    ' null AMT, as well as non-numeric text, gives 0.
                    If considerationFromSource > 100 Then
                        considerationFromSource = considerationFromSource / 100
                    End If
                End If
            End If

            item = New DirtyFieldData

            item.DataType = ConvertedDataType.Numeric
            item.FieldName = "Consideration"
            item.SingleValue = CStr(considerationFromSource)
            fields.Add(item)

            Dim addInstr As String = ""

            Dim strNotes As String = String.Empty

            ' The Notes entry handed to the cleaner is empty. The notes actually stored are built
            ' in strNotes afterwards and assigned to the document directly.
            item = New DirtyFieldData

            item.DataType = ConvertedDataType.String
            item.FieldName = "Notes"
            item.SingleValue = strNotes
            fields.Add(item)

            'Document Type
            'get the name of the document type to put in notes
            Dim lngInstID As Integer = GetInstIDByCode(conDest, strInstrumentCode)

            If Not String.IsNullOrEmpty(strInstrName) Then
                strNotes = "DOCUMENT TYPE: " & strInstrName
            End If

            'number of pages from the image folder
            Dim numPagesFieldName As String = "RECI_NUMBER_OF_PAGES"
            ' Defaults to one page when the image row is missing or its page count is null.
            ' Non-numeric text gives 0 through Val.
            Dim lngPGS As Integer = 1
            If Not String.IsNullOrEmpty(numPagesFieldName) Then
                If Not IsDBNull(drCheck(numPagesFieldName)) Then
                    lngPGS = CInt(Val(drCheck(numPagesFieldName) & String.Empty))
                End If
            End If

            'Index Pages
            Dim indexBooksFieldName As String = ""
            Dim indexBooks As String = String.Empty

            Dim lngBackDate As Date? = Nothing
            If Not String.IsNullOrEmpty(indexBooksFieldName) Then
                If Not IsDBNull(drCheck(indexBooksFieldName)) Then
                    If IsDate(drCheck(indexBooksFieldName)) Then
                        indexBooks = CStr(DateValue(drCheck(indexBooksFieldName)))
                    End If
                End If
            End If

            ' From here on, typed values such as dates, consideration and user ID come from the
            ' cleaned result, while several text fields still use the locally truncated values.
            Dim doc As CleanedUpDocument = DocumentTextCleaner.Clean(fields)
            Dim strReturnCity As String = doc.ReturnCity
            ' City is limited to 50 characters and zip to 10, after cleaning. Both are logged as
            ' Truncation in the same way as the earlier fields.
            If strReturnCity.Length > 50 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReturnCity
                mydoc.NewValue = strReturnCity.Substring(0, 50)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReturnCity"
                mydoc.Type = "Truncation"

                logs.Add(mydoc)
                strReturnCity = strReturnCity.Substring(0, 50)
            End If


            Dim strReturnState As String = doc.ReturnState
            Dim strReturnZip As String = doc.ReturnZip

            If strReturnZip.Length > 10 Then
                Dim mydoc As New ConversionLog
                mydoc.DocID = 0
                mydoc.DocNumber = docNumber
                mydoc.OriginalValue = strReturnZip
                mydoc.NewValue = strReturnZip.Substring(0, 10)
                mydoc.Exception = String.Empty
                mydoc.InnerException = String.Empty
                mydoc.ConversionSection = "Documents"
                mydoc.Comment = "Truncating ReturnZip"
                mydoc.Type = "Truncation"
                logs.Add(mydoc)
                strReturnZip = strReturnZip.Substring(0, 10)
            End If

            ' A state longer than two characters is taken to be a full name and replaced through
            ' GetStateAbbrev. If that returns empty, an Invalid Entry log records the original and
            ' the empty value is stored. A state of two characters or fewer passes through
            ' unchanged.
            If strReturnState.Length > 2 Then
                Dim strOrigState As String = strReturnState
                strReturnState = GetStateAbbrev(conDest, strReturnState)
                If String.IsNullOrEmpty(strReturnState) Then
                    Dim mydoc As New ConversionLog
                    mydoc.DocID = 0
                    mydoc.DocNumber = docNumber
                    mydoc.OriginalValue = strOrigState
                    mydoc.NewValue = strReturnState
                    mydoc.Exception = String.Empty
                    mydoc.InnerException = String.Empty
                    mydoc.ConversionSection = "Documents"
                    mydoc.Comment = "Invalid Return State"
                    mydoc.Type = "Invalid Entry"
                    logs.Add(mydoc)

                End If

            End If

            ' Shows progress on the form; DoEvents at the end of the loop lets the message
            ' repaint.
            UpdateStatus("Converting doc " & docNumber, False)

            Dim lngNewID As Integer = 0
            Dim curTofTo As Decimal = 0
            Dim lngNewrcpt As Integer = 0
            Dim strDocNotes As String = String.Empty
            ' Both stamps are the current date and time at this row, used for the created and
            ' modified dates and for the Created event.
            Dim dteEvent As Date = Now.Date + Now.TimeOfDay
            Dim dteModified As Date = Now.Date + Now.TimeOfDay
            Dim lngEventID As Integer = 0

            'If Document Record Date is after the cutoff date 
            If DateValue(doc.RecordDateTime) > dtCutoffDate Then
                'convert document
                Dim mydoc As New Document
                ' Reached only when the record date is strictly after the cutoff. Only the date
                ' part is compared, so a document recorded on the cutoff day goes to the Doc
                ' Exists log instead.
                mydoc.DocNum = doc.DocNumber
                mydoc.DocDate = doc.DocDate
                mydoc.RecDateTime = doc.RecordDateTime

                ' Every converted document gets the RECORDER department ID looked up before the
                ' loop.
                mydoc.DeptID = lngDeptID
                mydoc.Consideration = doc.Consideration
                ' Holds DOCUMENT TYPE followed by the instrument name, or stays empty when there
                ' is no name. Remarks are appended to it in the second pass.
                mydoc.Notes = strNotes

                mydoc.CreatorID = doc.UserID
                mydoc.DateCreated = dteEvent
                mydoc.DateModified = dteModified
                mydoc.DateReturned = nullDate
                mydoc.DateValidated = nullDate
                mydoc.Pages = lngPGS
                mydoc.CustID = 0
                mydoc.UCCDesc = String.Empty
                mydoc.ReturnTo = doc.ReturnTo
                mydoc.ReturnAddress1 = doc.ReturnAdd1
                mydoc.ReturnAddress2 = doc.ReturnAdd2
                ' City, state and zip use the truncated and abbreviated local values rather than
                ' the raw cleaned ones.
                mydoc.ReturnCity = strReturnCity
                mydoc.ReturnState = strReturnState
                mydoc.ReturnZip = strReturnZip
                mydoc.FileNumber = String.Empty
                mydoc.OldDocNumber = String.Empty
                mydoc.Paid = 0.0
                mydoc.eVendorID = 0
                ' Uses the value already cut to 50 characters above.
                mydoc.ReceivedFrom = strReceivedFrom
                mydoc.TitleNumber = String.Empty
                mydoc.ReleasedBy = String.Empty
                mydoc.ReceiptID = 0
                'add documents 
                Try
                    ' If storing fails, the exception is written through WriteConversionLog and
                    ' the row is skipped. Its truncation logs, key, events and instrument link are
                    ' then never written.
                    Documents.StoreDocument(mydoc)
                Catch ex As Exception
                    WriteConversionLog(0, docNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), _
                        "Exception occurred writing document " & docNumber, ConversionSections.Documents.ToString, "Exception")
                    Continue While
                End Try
                ' Every record written below for this row is tied to this ID.
                lngNewID = GetNewRecordID(conDest, "Documents")
                If logs.Count >= 1 Then
                    For Each singLog As ConversionLog In logs
                        ' The logs were built before the document existed, so their DocID is
                        ' filled in here, just before they are stored in one batch.
                        singLog.DocID = lngNewID
                    Next
                    ConversionLogProvider.StoreConversionLogs(logs)
                End If

                ' Maps the new DocID to the source reception number, with the department name in
                ' AttachmentID. The second pass calls GetKeyId with the reception number to find
                ' the document again.
                strsql = "INSERT INTO ConversionKey " & _
                    "([DocID], [DocumentID], [AttachmentID]) VALUES (@DocID, @DocumentID, @AttachmentID)"
                cmdSql.CommandText = strsql
                ' cmdSql is reused for every statement in both passes, so parameters from the
                ' previous statement must be cleared first.
                cmdSql.Parameters.Clear()
                cmdSql.Parameters.AddWithValue("@DocID", lngNewID)
                cmdSql.Parameters.AddWithValue("@DocumentID", docNumber)
                cmdSql.Parameters.AddWithValue("@AttachmentID", strDeptName)

                cmdSql.ExecuteNonQuery()
                Dim events As New List(Of EventLog)

                Dim converted As New EventLog
                converted.Title = "Converted"
                converted.Details = "Document " & docNumber & " was converted into Document Pro."
                converted.ItemType = ItemType.Documents
                ' The Converted event's time is built as text, time first and then date. The
                ' Created event uses dteEvent instead.
                converted.EventDateTime = Now.ToLongTimeString & " " & Now.ToShortDateString
                converted.UserID = 1
                converted.ItemID = lngNewID
                converted.WorkStation = GetMachineName()

                events.Add(converted)


                Dim Created As New EventLog
                Created.Title = "Created"
                Created.Details = "Document " & docNumber & " created."
                Created.ItemType = ItemType.Documents
                Created.EventDateTime = dteEvent
                Created.ItemID = lngNewID
                Created.UserID = 1
                Created.WorkStation = GetMachineName()

                events.Add(Created)

                'add modified event to the event table if the document has been modified at any time.

                If lngEventID > 0 Then
                    Dim Modified As New EventLog
                    Modified.Title = "Modified"
                    Modified.Details = "Document " & docNumber & " was modified."
                    Modified.ItemType = ItemType.Documents
                    Modified.EventDateTime = dteEvent
                    Modified.ItemID = lngNewID
                    Modified.UserID = 1
                    Modified.WorkStation = String.Empty


                    events.Add(Modified)
                End If

                ' Converted and Created are always written here; Modified is added only when
                ' lngEventID is positive.
                EventLogProvider.StoreEventLogs(events)

                'book and page
                Dim bkpg As String = String.Empty
                Dim book As String
                Dim page As String

                If Not IsDBNull(drCheck("RECM_BOOK_PAGE")) Then
                    bkpg = Trim(drCheck("RECM_BOOK_PAGE"))
                End If

                ' A combined book/page value needs at least five characters to hold a book plus a
                ' four-character page. Shorter or empty values switch to the separate image
                ' columns.
                If String.IsNullOrEmpty(bkpg) OrElse bkpg.Length < 5 Then
                    useBookPage = 0
                Else
                    useBookPage = 1
                End If

                If useBookPage Then
                    ' The last four characters are the page and the rest is the book. For example,
                    ' 1230045 gives page 0045 and book 123, which Val turns into 45 and 123.
                    page = Microsoft.VisualBasic.Right(bkpg, 4)
                    book = bkpg.Substring(0, bkpg.Length - page.Length)
                    page = Val(page & "").ToString
                    book = Val(book & "").ToString
                Else
                    ' The image row's book and page are used as they are, except that 0 is treated
                    ' as no value and stored empty.
                    book = drCheck("RECI_BOOK") & String.Empty
                    page = drCheck("RECI_PAGE") & String.Empty
                    If book = "0" Then
                        book = String.Empty
                    End If
                    If page = "0" Then
                        page = String.Empty
                    End If
                End If

                ' Links the new document to the instrument found by code, carrying the book and
                ' page just worked out.
                Dim docInst As New DocumentInstrument
                docInst.DocumentId = lngNewID
                docInst.InstrumentId = lngInstID
                docInst.Book = book
                docInst.Page = page

                DocumentInstruments.StoreDocumentInstrument(docInst)

                'receipt items and transactions
                If curTofTo > 0 Then
                    ' Runs only for a positive charge total; lngNewrcpt supplies the receipt ID
                    ' for both the item and the transactions.
                    Dim receiptItems As New List(Of ConversionStorage.Domain.ReceiptItem)
                    Dim receiptItemToSave As New ConversionStorage.Domain.ReceiptItem
                    receiptItemToSave.ReceiptID = lngNewrcpt
                    receiptItemToSave.DocID = lngNewID
                    receiptItemToSave.InstrumentID = lngInstID
                    receiptItemToSave.ChargeTotal = curTofTo

                    receiptItems.Add(receiptItemToSave)
                    Try
                        ConversionStorage.DataController.receiptitem.StoreReceiptItems(receiptItems)
                    Catch ex As Exception
                        ' A failed receipt item write is logged against the new document and
                        ' conversion continues with the next step.
                        Dim cnvLog As New ConversionLog
                        cnvLog.DocID = lngNewID
                        cnvLog.ConversionSection = "Documents"
                        cnvLog.DocNumber = docNumber
                        cnvLog.Exception = ex.Message
                        cnvLog.Comment = "Exception occurred wrting ReceiptItem entry"
                        cnvLog.InnerException = String.Empty
                        cnvLog.Type = "Exception"
                        cnvLog.NewValue = String.Empty
                        cnvLog.OriginalValue = String.Empty
                        ConversionLogProvider.StoreConversionLog(cnvLog)
                    End Try

                    'get newReceipt general ID
                    strsql = "SELECT IDENT_CURRENT('ReceiptItems')"
                    ' IDENT_CURRENT returns the last identity value generated for ReceiptItems in
                    ' any session, and it is used here as the ReceiptItemID of both transactions.
                    cmdSql.CommandText = strsql
                    cmdSql.Parameters.Clear()
                    Dim rgID As Integer = cmdSql.ExecuteScalar

                    'transactions
                    Dim transactions As New List(Of Transaction)
                    Dim t As Transaction
                    t = New Transaction
                    t.ReceiptID = lngNewrcpt
                    t.ReceiptItemID = rgID
                    t.DocID = lngNewID
                    t.AccountID = 1
                    ' The charge and cash entries mirror each other. A total of 25.00 gives -25.00
                    ' on account 1 and 25.00 on account 0, so the pair sums to zero.
                    t.Amount = curTofTo * -1
                    t.PaymentType = "Charge"

                    transactions.Add(t)

                    t = New Transaction
                    t.ReceiptID = lngNewrcpt
                    t.ReceiptItemID = rgID
                    t.DocID = lngNewID
                    t.AccountID = 0
                    t.Amount = curTofTo
                    t.PaymentType = "Cash"

                    transactions.Add(t)

                    Try
                        ConversionStorage.DataController.receiptitem.StoreReceiptItems(receiptItems)
                    Catch ex As Exception
                        Dim cnvLog As New ConversionLog
                        cnvLog.DocID = lngNewID
                        cnvLog.ConversionSection = "Documents"
                        cnvLog.DocNumber = docNumber
                        cnvLog.Exception = ex.Message
                        cnvLog.Comment = "Exception occurred wrting Transaction entry"
                        cnvLog.InnerException = String.Empty
                        cnvLog.Type = "Exception"
                        cnvLog.NewValue = String.Empty
                        cnvLog.OriginalValue = String.Empty
                        ConversionLogProvider.StoreConversionLog(cnvLog)
                    End Try


                End If


            Else 'If Document Record Date is after the cutoff date
                'doc was previously converted
                WriteConversionLog(0, docNumber, String.Empty, String.Empty, String.Empty, _
                    String.Empty, "Document " & docNumber & _
                    " was previously converted", ConversionSections.Documents.ToString, "Doc Exists")
            End If ' If Document Record Date is after the cutoff date

            'give processor time to display status messages
            System.Windows.Forms.Application.DoEvents()
        End While
        ' The first reader is closed before cmdSrc is reused for the remarks query.
        drCheck.Close()

        ' The second pass takes remarks only from master rows whose RECM_LEGAL_SW is 0, with the
        ' same start-number filter appended.
        strsql = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_REMARKS FROM [RECMSTP.csv] WHERE RECM_LEGAL_SW = 0" & strAddQuery & " ORDER BY RECM_RECEPTION_NUMBER"
        cmdSrc.CommandText = strsql

        drCheck = cmdSrc.ExecuteReader
        While drCheck.Read
            Dim docNotes As String
            Dim docNumber As String = String.Empty
            Dim remarks As String = String.Empty
            Dim ID As Integer = 0
            If Not IsDBNull(drCheck("RECM_RECEPTION_NUMBER")) Then
                docNumber = Trim(drCheck("RECM_RECEPTION_NUMBER"))
                ' ID stays 0 when the reception number is null, and that row is then skipped by
                ' the check below.
                ID = GetKeyId(conDest, docNumber)
            End If
            ' Notes are fetched again for every remarks row. A reception number that appears on
            ' several rows with different remarks therefore has them appended one after another.
            docNotes = GetDocNotes(conDest, ID)
            If Not IsDBNull(drCheck("RECM_REMARKS")) Then
                remarks = Trim(drCheck("RECM_REMARKS"))
            End If

            ' For existing notes DOCUMENT TYPE: DEED and remarks PARTIAL RELEASE, the result has
            ' the two on separate lines. Empty notes take the remarks alone, with no leading line
            ' break.
            If Not String.IsNullOrEmpty(docNotes) Then
                docNotes = docNotes & Environment.NewLine & remarks
            Else
                docNotes = docNotes & remarks
            End If

            ' Notes are updated only for documents that were found and whose stored record date is
            ' after the cutoff, the same rule the first pass used to decide conversion. A null
            ' record date compares as not greater, so that document is skipped.
            If ID > 0 Then
                Dim remDate As Date? = GetRecordDate(conDest, ID)
                If remDate > dtCutoffDate Then
                    UpdateStatus("Converting notes for doc " & docNumber, False)
                    strsql = "UPDATE Documents SET Notes = @Notes WHERE DocID = @DocID"
                    cmdSql.CommandText = strsql
                    cmdSql.Parameters.Clear()
                    cmdSql.Parameters.AddWithValue("@Notes", docNotes)
                    cmdSql.Parameters.AddWithValue("@DocID", ID)
                    cmdSql.ExecuteNonQuery()

                End If
            End If
        End While
        ' The end-of-section log is written once both passes are done, before the reader and
        ' commands are released.
        WriteConversionLog(0, "", "", "", "", "", "Finished documents", "Conversion", "End section")

        drCheck.Close()
        ' Only the commands are disposed; the connections belong to the caller and stay open.
        cmdSrc.Dispose()
        cmdSql.Dispose()

    End Sub

End Module
