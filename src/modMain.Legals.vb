' Copies legal-description rows for recently recorded documents from an OLE DB source into
' destination Legal records, writing conversion-log entries along the way. ConvertLegals reads the
' source rows in TransactionItemId order and maps each row's transaction to a destination document
' id. It then trims and normalizes the subdivision, block, lot, section, township, range and
' description columns. Depending on whether Lot or PropertySection holds a comma-separated list,
' it writes one record or one record per listed value. LegalSort numbers the records of a document
' across consecutive source rows, so the query's ordering matters. A failed store is logged and
' the loop moves on to the next record.
Partial Module modMain
    ''' <summary>
    ''' conSrc must already be open when this is called. Fill would open and close a closed
    ''' connection by itself, but the later ExecuteReader on the same command needs an open
    ''' connection. conDest is handed to the lookup helpers and is not opened or closed here.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As System.Data.OleDb.OleDbConnection, ByVal conDest As System.Data.SqlClient.SqlConnection)
        Dim dtrSource As System.Data.OleDb.OleDbDataReader
        Dim cmdSource As New System.Data.OleDb.OleDbCommand
        Dim cmdTemp As New System.Data.OleDb.OleDbCommand
        Dim cmdDml As New System.Data.SqlClient.SqlCommand
        Dim adpSource As New System.Data.OleDb.OleDbDataAdapter
        Dim dtSource As New DataTable
        Dim strSQL As String
        Dim lngTotalRecords As Integer
        Dim lngDeptId As Integer
        Dim strDeptName As String
        Dim lngCityId As Integer
        Dim lngSubdivisionId As Integer
        Dim strNewValue As String
        ' Holds the destination document id of the previous source row. As an Integer it starts at
        ' 0, and the first pass's intLegalSort also starts at 0, so the first row numbers from 1
        ' either way.
        Dim lngLastTransForId As Integer

        cmdSource.Connection = conSrc
        cmdTemp.Connection = conSrc
        cmdDml.Connection = conDest

        '-- do not log warnings
        mWarning = False

        strDeptName = "RECORDER"
        lngDeptId = GetDepartmentID(conDest, strDeptName)

        '-- Get all legals of documents recorded since 12/10/2011
        strSQL = "SELECT * FROM tblDocLegal " & _
            "WHERE TransactionItemId IN(SELECT TransactionItemId FROM tblTransactionItem WHERE RecordDate >= '12/10/2011') " & _
            "ORDER BY TransactionItemId"
        ' The same command serves both Fill and ExecuteReader, so the counted rows and the
        ' streamed rows come from identical SQL.
        cmdSource.CommandText = strSQL
        adpSource.SelectCommand = cmdSource
        adpSource.Fill(dtSource)

        '-- Set total number of records
        lngTotalRecords = dtSource.Rows.Count
        ' Runs the query a second time. dtSource is used only for the row count, and the records
        ' are built from this forward-only reader. The ORDER BY keeps all rows of one transaction
        ' together, which the LegalSort reset below depends on, because it compares only against
        ' the previous row.
        dtrSource = cmdSource.ExecuteReader()

        '-- retrieve all legals
        While dtrSource.Read()
            Dim strComment As String
            Dim strCity As String
            Dim strLot As String
            Dim strBlock As String
            Dim strPropertySection As String
            Dim strSubdivision As String
            Dim strSubComment As String
            Dim strTwp As String
            Dim strRange As String
            Dim strLegalDescription As String
            Dim strCustomFld1 As String
            Dim strCustomFld2 As String
            Dim strCustomFld3 As String
            Dim strLegal As String
            Dim strInstrumentNumber As String
            Dim strDocNumber As String
            Dim strField As String
            Dim lngTransForId As Integer
            Dim strTemp As String
            Dim strDetailInvalidLot As String
            Dim arrLot() As String = Nothing
            Dim arrSection() As String = Nothing
            Dim strLotEntry As String
            Dim strTransactionCode As String
            Dim intLegalSort As Integer
            Dim dirties As List(Of DirtyFieldData)
            Dim strException As String
            Dim strInnerException As String
            Dim strOrigValue As String
            Dim strModule As String
            Dim strType As String
            Dim logEntry As ConversionStorage.Domain.ConversionLog

            '--line added to avoid warnings
            strDetailInvalidLot = String.Empty

            '-- initialize values
            dirties = New List(Of DirtyFieldData)()
            ' The document number is used only for the status text, console log lines and
            ' conversion-log entries. It never goes onto a Legal record.
            strField = "xxInstrumentNumber"
            strDocNumber = String.Empty
            '-- get DocNumber for log entries (if applicable)
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    ' Appending String.Empty forces a String result from Trim on the Object item.
                    strDocNumber = Trim(dtrSource.Item(strField)) & String.Empty
                End If

                Dim dataCol As DirtyFieldData = New DirtyFieldData()
                dataCol.DataType = ConvertedDataType.String
                dataCol.FieldName = "DocNumber"
                dataCol.SingleValue = strDocNumber
                dirties.Add(dataCol)
            End If

            '-- get TransactionItemId for cid
            strTemp = dtrSource.Item("TransactionItemId").ToString()
            ' The returned id becomes DocID on every record and log entry made from this row.
            ' Later steps treat a value of 0 or less as "no document".
            lngTransForId = GetKeyId(conDest, strTemp)
            strInstrumentNumber = ""
            strTransactionCode = String.Empty
            ' LegalSort restarts for every document, not for every source row: a loop-body local
            ' without an initializer keeps its value from the previous pass, so a second source
            ' row of the same document numbers its records on from the first row's.
            If lngTransForId <> lngLastTransForId Then intLegalSort = 0
            ' Updated after the comparison, so the next row is tested against this row's document.
            lngLastTransForId = lngTransForId

            '-- get the city
            strField = "xxCity"
            ' The city text goes only into the dirty-field list. The CityID written to records
            ' comes from lngCityId, which is set to 0 further down.
            strCity = String.Empty
            '-- made up field

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strCity = Trim(dtrSource.Item(strField))
                End If
            End If

            '--
            '-- Build city datarow from dirties
            '--
            Dim cityCol As DirtyFieldData = New DirtyFieldData()
            cityCol.DataType = ConvertedDataType.String
            cityCol.FieldName = "City"
            cityCol.SingleValue = strCity
            dirties.Add(cityCol)

            strField = "Subdivision"
            strSubdivision = String.Empty
            lngSubdivisionId = 0

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strSubdivision = Trim(dtrSource.Item(strField))
                End If
            End If

            ' Subdivision text is split at its last space into a name and a trailing code. For
            ' example, "OAK HILLS 12A" gives LastIndexOf = 9, so Substring(9, 4) = " 12A" trims to
            ' the code "12A", and the name becomes "OAK HILLS".
            If Not String.IsNullOrEmpty(strSubdivision) Then
                Dim strSubdivisionCode As String = String.Empty
                If strSubdivision.Contains(" ") Then
                    ' The substring starts at the space itself, so the Trim is what removes it
                    ' from the code.
                    strSubdivisionCode = Trim(strSubdivision.Substring(strSubdivision.LastIndexOf(" "), strSubdivision.Length - strSubdivision.LastIndexOf(" ")))
                    strSubdivision = Trim(strSubdivision.Substring(0, strSubdivision.LastIndexOf(" ")))
                End If

                '-- get the sub id
                lngSubdivisionId = GetSubIDByCode(conDest, strSubdivisionCode)

                If lngSubdivisionId = 0 Then
                    ' If both lookups return 0, SubdivisionID stays 0 on the records.
                    lngSubdivisionId = GetSubID(conDest, strSubdivision)
                End If
            End If

            '-- get the legals
            '-- start with block
            strField = "Block"
            strBlock = String.Empty

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strBlock = Trim(dtrSource.Item(strField))
                End If
            End If

            '--
            '-- Build block datarow from dirties
            '--
            Dim blockCol As DirtyFieldData = New DirtyFieldData()
            blockCol.DataType = ConvertedDataType.String
            blockCol.FieldName = "Block"
            blockCol.SingleValue = strBlock
            dirties.Add(blockCol)

            '-- then lot
            strField = "Lot"
            strLot = String.Empty

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strLot = Trim(dtrSource.Item(strField))
                    ' "&" is treated as a list separator and "*" is dropped. For example, "1&2*"
                    ' becomes "1,2" and splits into {"1","2"}.
                    strLot = Replace(strLot, "&", ",")
                    strLot = Replace(strLot, "*", "")
                End If
            End If

            '-- parse the lot
            If Not String.IsNullOrEmpty(strLot) Then
                ' Split keeps empty entries, so "1,,2" yields three entries including an empty
                ' one. A value with no comma gives a one-element array, which does not count as
                ' multi-valued below.
                arrLot = strLot.Split(New Char() {","c})
            End If

            '-- PropertySection"
            strField = "PropertySection"
            strPropertySection = String.Empty
            ' This column name is fixed, so the empty-name guard used elsewhere is not applied;
            ' the column must exist in the source table.
            If Not IsDBNull(dtrSource.Item(strField)) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strPropertySection = Trim(dtrSource.Item(strField))
                    strPropertySection = Replace(strPropertySection, "&", ",")
                    strPropertySection = Replace(strPropertySection, "*", "")
                End If
            End If

            '-- parse the section
            If Not String.IsNullOrEmpty(strPropertySection) Then
                ' Same normalization and split as Lot. The arrays are Nothing when the trimmed
                ' value is empty, which the branch tests below handle through IsNothing.
                arrSection = strPropertySection.Split(New Char() {","c})
            End If

            '-- then twp
            strField = "Township"
            strTwp = String.Empty

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strTwp = Trim(dtrSource.Item(strField))
                End If
            End If

            '--
            '-- Build twp datarow from dirties
            '--
            Dim twpCol As DirtyFieldData = New DirtyFieldData()
            twpCol.DataType = ConvertedDataType.String
            twpCol.FieldName = "Twp"
            twpCol.SingleValue = strTwp
            dirties.Add(twpCol)

            '-- and finally range
            strField = "Range"
            strRange = String.Empty

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strRange = Trim(dtrSource.Item(strField))
                End If
            End If

            '--
            '-- Build range datarow from dirties
            '--
            Dim rngCol As DirtyFieldData = New DirtyFieldData()
            rngCol.DataType = ConvertedDataType.String
            rngCol.FieldName = "Rge"
            rngCol.SingleValue = strRange
            dirties.Add(rngCol)

            '-- grab the legal
            strField = "LegalDescription"
            strLegalDescription = String.Empty

            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strLegalDescription = Trim(dtrSource.Item(strField))
                End If
            End If

            '-- add subdivision comment
            strField = "SubdivisionComment"
            strSubComment = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strSubComment = Trim(dtrSource.Item(strField))

                    ' The comment goes on a new line only when there is already description text
                    ' to follow. For example, "NE CORNER" plus comment "X" gives "NE CORNER", a
                    ' newline, then "SUBDIVISION COMMENT: X". A non-null but empty comment still
                    ' adds the label.
                    If Not String.IsNullOrEmpty(strLegalDescription) Then
                        strLegalDescription &= Environment.NewLine()
                        strLegalDescription &= "SUBDIVISION COMMENT: " & strSubComment
                    Else
                        strLegalDescription &= "SUBDIVISION COMMENT: " & strSubComment
                    End If
                End If
            End If

            '--
            '-- Build legaldesc datarow from dirties
            '--
            Dim notesCol As DirtyFieldData = New DirtyFieldData()
            notesCol.DataType = ConvertedDataType.String
            notesCol.FieldName = "Notes"
            notesCol.SingleValue = strLegalDescription
            dirties.Add(notesCol)

            '-- grab the custom fields
            strField = ""
            strCustomFld1 = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strCustomFld1 = Trim(dtrSource.Item(strField))
                End If
            End If

            '-- add custom field one
            Dim cf1Col As DirtyFieldData = New DirtyFieldData()
            cf1Col.DataType = ConvertedDataType.String
            cf1Col.FieldName = "Custom1"
            cf1Col.SingleValue = strCustomFld1
            dirties.Add(cf1Col)

            '-- grab the custom fields
            strField = ""
            strCustomFld2 = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strCustomFld2 = Trim(dtrSource.Item(strField))
                End If
            End If

            '-- add custom field two
            Dim cf2Col As DirtyFieldData = New DirtyFieldData()
            cf2Col.DataType = ConvertedDataType.String
            cf2Col.FieldName = "Custom2"
            cf2Col.SingleValue = strCustomFld2
            dirties.Add(cf2Col)

            '-- grab the custom fields
            strField = ""
            strCustomFld3 = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strCustomFld2 = Trim(dtrSource.Item(strField))
                End If
            End If

            '-- add custom field three
            Dim cf3Col As DirtyFieldData = New DirtyFieldData()
            cf3Col.DataType = ConvertedDataType.String
            cf3Col.FieldName = "Custom3"
            cf3Col.SingleValue = strCustomFld3
            dirties.Add(cf3Col)

            '-- grab the legal field
            strField = ""
            ' With an empty field name, both the read and the "Legal" dirty entry are skipped, and
            ' strLegal stays String.Empty.
            strLegal = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(dtrSource.Item(strField)) Then
                    strLegal = Trim(dtrSource.Item(strField))
                End If

                '--
                '-- Build legal datarow from dirties
                '--
                Dim legalCol As DirtyFieldData = New DirtyFieldData()
                legalCol.DataType = ConvertedDataType.String
                legalCol.FieldName = "Legal"
                legalCol.SingleValue = strLegal
                dirties.Add(legalCol)
            End If

            ' CityID written to every record in this method is this 0; the city lookup result is
            ' not used for it.
            lngCityId = 0

            '-- Update status
            UpdateStatus("Converting legals for doc " & strDocNumber, False)

            '-- City is a Lookup and SubdivisionID is a Lookup

            '-- check for Lot and Section arrays
            If Not IsNothing(arrLot) AndAlso arrLot.Length > 1 AndAlso Not IsNothing(arrSection) AndAlso arrSection.Length > 1 Then
                '-- Blow up Lot field but too many unbound fields to work with so need some clean up
                intLegalSort = intLegalSort + 1

                strComment = "Lots and Section fields contain multiple values. Check the Detail column to see all values and update records if necessary."
                strModule = "Legals"
                strType = "Invalid Entry"

                logEntry = New ConversionStorage.Domain.ConversionLog()
                logEntry.DocID = lngTransForId
                logEntry.DocNumber = strDocNumber
                logEntry.Exception = String.Empty
                logEntry.Type = strType
                ' The merged description text is carried in InnerException so the log row shows
                ' what the record was built from. OriginalValue is left empty in this case.
                logEntry.InnerException = strLegalDescription
                logEntry.OriginalValue = String.Empty
                logEntry.NewValue = String.Empty
                logEntry.Comment = strComment
                logEntry.ConversionSection = strModule
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)

                ' Lot, Block, Twp, Rge and Sec are all written blank here. The record still keeps
                ' the document id, subdivision id, notes and sort position.
                Dim legal As New ConversionStorage.Domain.Legal
                With legal
                    .DocID = lngTransForId
                    .CityID = lngCityId
                    .SubdivisionID = lngSubdivisionId
                    .Lot = String.Empty
                    .Block = String.Empty
                    .Twp = String.Empty
                    .Rge = String.Empty
                    .Sec = String.Empty
                    .Legal = strLegal

                    '-- Notes
                    .Notes = strLegalDescription

                    .Custom1 = strCustomFld1
                    .Custom2 = strCustomFld2
                    .Custom3 = strCustomFld3
                    .LegalSort = intLegalSort
                    .SurveyName = String.Empty
                    .AbstractNumber = 0
                    .Page = 0
                    .LegalCompare = 0
                End With

                ' Rows whose document could not be resolved store no record, but intLegalSort has
                ' already been advanced.
                If lngTransForId > 0 Then
                    Try
                        ' The exception is caught so that one failed store does not end the whole
                        ' conversion loop.
                        ConversionStorage.DataController.legals.StoreLegal(legal)
                    Catch ex As Exception
                        ' The failure goes to two places: the console-style log through frmMain
                        ' and a conversion-log entry of type "Exception" in storage.
                        frmMain.WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " & ex.Message)
                        strException = ex.Message
                        strInnerException = String.Empty
                        strComment = "Exception occured writing legal record"
                        strOrigValue = String.Empty
                        strNewValue = String.Empty
                        strModule = "Legals"
                        strType = "Exception"

                        logEntry = New ConversionStorage.Domain.ConversionLog()
                        logEntry.DocID = lngTransForId
                        logEntry.DocNumber = strDocNumber
                        logEntry.Exception = strException
                        logEntry.Type = strType
                        logEntry.InnerException = String.Empty
                        logEntry.OriginalValue = String.Empty
                        logEntry.NewValue = String.Empty
                        logEntry.Comment = strComment
                        logEntry.ConversionSection = strModule
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)
                    Finally
                        ' The Finally flushes the log writer after every store attempt, successful
                        ' or not, so the log file is current even if the run stops later.
                        Call mLogWriter.Flush()
                    End Try
                Else
                    ' Only the console log gets this line; no conversion-log entry is written for
                    ' an unresolved document.
                    frmMain.WriteLogEntry("No document found for legal entry")
                End If
            ElseIf Not IsNothing(arrLot) AndAlso arrLot.Length > 1 Then
                ' When lots are a list, the other columns are checked against widths of 2
                ' (section), 3 (block), 7 (twp) and 7 (rge) characters. A longer value is moved
                ' whole into OrigValue and blanked on every record, not cut short.
                strComment = "One or more values is to long for the mapped field"
                strOrigValue = String.Empty
                strModule = "Legals"
                strType = "Truncation"

                '-- Look for value trunction
                If Not String.IsNullOrEmpty(strPropertySection) Then
                    If strPropertySection.Length > 2 Then
                        strOrigValue &= "Section: " & strPropertySection & ". "
                        strPropertySection = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strBlock) Then
                    If strBlock.Length > 3 Then
                        ' For example, block "1234" has length 4 > 3, so OrigValue gains "Block:
                        ' 1234. " and every lot record gets an empty Block.
                        strOrigValue &= "Block: " & strBlock & ". "
                        strBlock = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strTwp) Then
                    If strTwp.Length > 7 Then
                        strOrigValue &= "Twp: " & strTwp & ". "
                        strTwp = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strRange) Then
                    If strRange.Length > 7 Then
                        strOrigValue &= "Rge: " & strRange & ". "
                        strRange = String.Empty
                    End If
                End If

                ' This entry is stored once per multi-lot row even when no value was too long, in
                ' which case OriginalValue is empty.
                logEntry = New ConversionStorage.Domain.ConversionLog()
                logEntry.DocID = lngTransForId
                logEntry.DocNumber = strDocNumber
                logEntry.Exception = String.Empty
                logEntry.Type = strType
                logEntry.InnerException = strLegalDescription
                logEntry.OriginalValue = strOrigValue
                logEntry.NewValue = String.Empty
                logEntry.Comment = strComment
                logEntry.ConversionSection = strModule
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)

                ' Each lot entry gets its own record and the next LegalSort value. For example,
                ' lots "1,2,3" on a document's first row give sorts 1, 2 and 3; a following
                ' single-lot row of the same document gets 4.
                For Each strLotEntry In arrLot
                    intLegalSort = intLegalSort + 1

                    Dim legal As New ConversionStorage.Domain.Legal
                    With legal
                        .DocID = lngTransForId
                        .CityID = lngCityId
                        .SubdivisionID = lngSubdivisionId
                        ' The Trim removes spaces left after commas, so "1, 2" stores "1" and "2".
                        .Lot = Trim(strLotEntry)
                        .Block = strBlock
                        .Twp = strTwp
                        .Rge = strRange
                        .Sec = strPropertySection
                        .Legal = strLegal

                        '-- Notes
                        .Notes = strLegalDescription

                        .Custom1 = strCustomFld1
                        .Custom2 = strCustomFld2
                        .Custom3 = strCustomFld3
                        .LegalSort = intLegalSort
                        .SurveyName = String.Empty
                        .AbstractNumber = 0
                        .Page = 0
                        .LegalCompare = 0
                    End With

                    If lngTransForId > 0 Then
                        Try
                            ConversionStorage.DataController.legals.StoreLegal(legal)
                        Catch ex As Exception
                            ' Failures are handled per lot entry, so the remaining entries of the
                            ' same row are still attempted.
                            frmMain.WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " & ex.Message)
                            strException = ex.Message
                            strInnerException = String.Empty
                            strComment = "Exception occured writing legal record"
                            strOrigValue = String.Empty
                            strNewValue = String.Empty
                            strModule = "Legals"
                            strType = "Exception"

                            logEntry = New ConversionStorage.Domain.ConversionLog()
                            logEntry.DocID = lngTransForId
                            logEntry.DocNumber = strDocNumber
                            logEntry.Exception = strException
                            logEntry.Type = strType
                            logEntry.InnerException = String.Empty
                            logEntry.OriginalValue = String.Empty
                            logEntry.NewValue = String.Empty
                            logEntry.Comment = strComment
                            logEntry.ConversionSection = strModule
                            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)
                        Finally
                            Call mLogWriter.Flush()
                        End Try
                    Else
                        frmMain.WriteLogEntry("No document found for legal entry")
                    End If
                Next

            ElseIf Not IsNothing(arrSection) AndAlso arrSection.Length > 1 Then
                ' When only the section is a list, the lot is checked against a width of 10
                ' instead, while block, twp and rge keep the same limits as the lot branch.
                strComment = "One or more values is to long for the mapped field"
                strOrigValue = String.Empty
                strModule = "Legals"
                strType = "Truncation"

                '-- Look for value trunction
                If Not String.IsNullOrEmpty(strLot) Then
                    If strLot.Length > 10 Then
                        strOrigValue &= "Lot: " & strLot & ". "
                        strLot = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strBlock) Then
                    If strBlock.Length > 3 Then
                        strOrigValue &= "Block: " & strBlock & ". "
                        strBlock = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strTwp) Then
                    If strTwp.Length > 7 Then
                        strOrigValue &= "Twp: " & strTwp & ". "
                        strTwp = String.Empty
                    End If
                End If

                If Not String.IsNullOrEmpty(strRange) Then
                    If strRange.Length > 7 Then
                        strOrigValue &= "Rge: " & strRange & ". "
                        strRange = String.Empty
                    End If
                End If

                logEntry = New ConversionStorage.Domain.ConversionLog()
                logEntry.DocID = lngTransForId
                logEntry.DocNumber = strDocNumber
                logEntry.Exception = String.Empty
                logEntry.Type = strType
                logEntry.InnerException = strLegalDescription
                logEntry.OriginalValue = strOrigValue
                logEntry.NewValue = String.Empty
                logEntry.Comment = strComment
                logEntry.ConversionSection = strModule
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)

                ' strTemp is reused as the loop variable. Its earlier TransactionItemId text is no
                ' longer needed, since lngTransForId was already derived from it.
                For Each strTemp In arrSection
                    intLegalSort = intLegalSort + 1

                    Dim legal As New ConversionStorage.Domain.Legal
                    With legal
                        .DocID = lngTransForId
                        .CityID = lngCityId
                        .SubdivisionID = lngSubdivisionId
                        .Lot = strLot
                        .Block = strBlock
                        .Twp = strTwp
                        .Rge = strRange
                        ' Each section value becomes one record, with the same Lot, Block, Twp and
                        ' Rge repeated on every record.
                        .Sec = Trim(strTemp)
                        .Legal = strLegal

                        '-- Notes
                        .Notes = strLegalDescription

                        .Custom1 = strCustomFld1
                        .Custom2 = strCustomFld2
                        .Custom3 = strCustomFld3
                        .LegalSort = intLegalSort
                        .SurveyName = String.Empty
                        .AbstractNumber = 0
                        .Page = 0
                        .LegalCompare = 0
                    End With

                    If lngTransForId > 0 Then
                        Try
                            ConversionStorage.DataController.legals.StoreLegal(legal)
                        Catch ex As Exception
                            ' As in the lot loop, a failed section record is logged and the loop
                            ' continues with the next section value.
                            frmMain.WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " & ex.Message)
                            strException = ex.Message
                            strInnerException = String.Empty
                            strComment = "Exception occured writing legal record"
                            strOrigValue = String.Empty
                            strNewValue = String.Empty
                            strModule = "Legals"
                            strType = "Exception"

                            logEntry = New ConversionStorage.Domain.ConversionLog()
                            logEntry.DocID = lngTransForId
                            logEntry.DocNumber = strDocNumber
                            logEntry.Exception = strException
                            logEntry.Type = strType
                            logEntry.InnerException = String.Empty
                            logEntry.OriginalValue = String.Empty
                            logEntry.NewValue = String.Empty
                            logEntry.Comment = strComment
                            logEntry.ConversionSection = strModule
                            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)
                        Finally
                            Call mLogWriter.Flush()
                        End Try
                    Else
                        frmMain.WriteLogEntry("No document found for legal entry")
                    End If
                Next

            Else
                ' This case covers rows with at most one lot and one section value, including
                ' empty ones. The full strings go through here with no width checks and no
                ' truncation log.
                intLegalSort = intLegalSort + 1

                Dim legal As New ConversionStorage.Domain.Legal
                With legal
                    .DocID = lngTransForId
                    .CityID = lngCityId
                    .SubdivisionID = lngSubdivisionId
                    .Lot = strLot
                    .Block = strBlock
                    .Twp = strTwp
                    .Rge = strRange
                    .Sec = strPropertySection
                    .Legal = strLegal

                    '-- Notes
                    .Notes = strLegalDescription

                    .Custom1 = strCustomFld1
                    .Custom2 = strCustomFld2
                    .Custom3 = strCustomFld3
                    .LegalSort = intLegalSort
                    .SurveyName = String.Empty
                    .AbstractNumber = 0
                    .Page = 0
                    .LegalCompare = 0
                End With

                ' The same document guard, exception logging and flush as the other cases apply to
                ' this single record.
                If lngTransForId > 0 Then
                    Try
                        ConversionStorage.DataController.legals.StoreLegal(legal)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(strDocNumber & "> exception occurred writing legal record: " & ex.Message)
                        strException = ex.Message
                        strInnerException = String.Empty
                        strComment = "Exception occured writing legal record"
                        strOrigValue = String.Empty
                        strNewValue = String.Empty
                        strModule = "Legals"
                        strType = "Exception"

                        logEntry = New ConversionStorage.Domain.ConversionLog()
                        logEntry.DocID = lngTransForId
                        logEntry.DocNumber = strDocNumber
                        logEntry.Exception = strException
                        logEntry.Type = strType
                        logEntry.InnerException = String.Empty
                        logEntry.OriginalValue = String.Empty
                        logEntry.NewValue = String.Empty
                        logEntry.Comment = strComment
                        logEntry.ConversionSection = strModule
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(logEntry)
                    Finally
                        Call mLogWriter.Flush()
                    End Try
                Else
                    frmMain.WriteLogEntry("No document found for legal entry")
                End If
            End If

        End While

        ' The reader is closed once all source rows have been processed, releasing the source
        ' connection for other commands.
        dtrSource.Close()
        cmdSource.Dispose()
        cmdTemp.Dispose()
        cmdDml.Dispose()

    End Sub

End Module
