' Copies marriage licence rows from an OLE DB source into a SQL Server destination: each source
' row yields one licence, a bride party, a groom party and up to two parent rows per party. Column
' values are wrapped as DirtyFieldData lists and run through MarriageLicenseTextCleaner or
' MarriagePartyTextCleaner, whose results fill the objects handed to the ConversionStorage data
' controllers. Each new licence and party ID is read back with IDENT_CURRENT and becomes the key
' of the next level, so writes go licence, bride, bride parents, groom, groom parents. A failed
' licence or party store is logged and ends that row; a failed parent insert is logged and work
' goes on.
Imports ConversionStorage.Domain
Imports System.Data.SqlClient
Imports System.Data.OleDb

Partial Module modMain

    ''' <summary>
    ''' Both connections must already be open. The adapter's Fill would open and close a closed
    ''' source connection on its own, but ExecuteReader and the destination ExecuteScalar and
    ''' ExecuteNonQuery calls need an open connection. The method returns nothing; its output is the
    ''' rows written through the data controllers and cmdDest, plus conversion log entries and
    ''' status messages. An exception raised outside the Try blocks ends the whole run and leaves
    ''' rows already written in place. Such an exception can come from the cleaners, GetKeyId,
    ''' GetStateID or an IDENT_CURRENT read.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdSrc2 As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim dadapter As New OleDbDataAdapter
        ' The adapter fills this table only to give lngRecCount the number of matching source
        ' rows. The rows themselves are read a second time, one at a time, through rsSrc.
        Dim dtMarriage As DataTable = New DataTable
        Dim rsSrc As OleDbDataReader
        Dim sSQL As String
        Dim lngRecCount As Integer

        cmdSrc.Connection = conSrc
        cmdSrc2.Connection = conSrc
        ' cmdDest is shared by every destination statement in the loop: the three IDENT_CURRENT
        ' reads and the four parent inserts. Each use therefore sets CommandText first, and each
        ' parent insert clears Parameters both before and after it runs.
        cmdDest.Connection = conDest

        ' The two IS NOT NULL tests exclude rows that lack either party's last name. The IN
        ' subquery keeps only licences whose ID matches a transaction item recorded before the
        ' cutoff in the literal, so a licence with no matching item is dropped even though the
        ' join is a LEFT JOIN. Some columns are read later by name but not listed here, such as
        ' AResidence, BDadName or BPrevMarriageCount; these can only come through
        ' tblMarriageLicense.*. The aliases aProofType and bProofType are the names the proof-type
        ' blocks read.
        sSQL = "SELECT tblMarriageLicense.*, InstrumentNumber, MarriageDate, TransactionItemId, " & _
               "RecordDate, DirectName AS GroomName, IndirectName AS BrideName, Text03 AS aProofType, " & _
               "Text04 AS bProofType " & _
               "FROM tblMarriageLicense LEFT JOIN tblTransactionItem " & _
               "ON tblMarriageLicense.MarriageLicenseID = tblTransactionItem.TransactionItemId " & _
               "WHERE ALastName IS NOT NULL AND BLastName IS NOT NULL " & _
               "AND tblMarriageLicense.MarriageLicenseId " & _
               "IN(SELECT TransactionItemId FROM tblTransactionItem " & _
               "WHERE RecordDate < '1/1/2014')"
        cmdSrc.CommandText = sSQL

        dadapter.SelectCommand = cmdSrc
        ' Fill runs the query once to count rows, and ExecuteReader below runs it again to stream
        ' them. Both runs use the same CommandText, so any change to the SELECT affects both.
        dadapter.Fill(dtMarriage)
        lngRecCount = dtMarriage.Rows.Count

        ' ExecuteReader needs conSrc open. If the caller passed a closed connection, Fill above
        ' would have opened and closed it again, and this call would throw. The reader stays open
        ' for the whole loop, and every field is fetched from its current row by column name.
        rsSrc = cmdSrc.ExecuteReader

        ' Each pass handles one source row. Continue While in the licence, bride and groom store
        ' handlers jumps back here, and Read moves to the next row. Anything already stored for
        ' the abandoned row stays in the destination.
        While rsSrc.Read

            'come back here to the top of the src reader loop
            Dim lngLicID As Integer
            ' lngLicID and lngDocId have no initializers, so VB keeps their values from the
            ' previous pass. Each is assigned in this pass before it is read.
            Dim lngDocId As Integer
            ' strFile stays empty when TransactionItemId is NULL. Otherwise Trim turns the value
            ' into text, so a numeric item ID of 1234 becomes "1234". That text is the only input
            ' to both GetKeyId calls made in this pass.
            Dim strFile As String = String.Empty

            If Not IsDBNull(rsSrc("TransactionItemId")) Then
                strFile = Trim(rsSrc("TransactionItemId"))
            End If

            'get the doc id
            lngDocId = GetKeyId(conDest, strFile)

            Dim strColumn As String
            Dim strValue As String
            Dim strInstrNum As String

            Dim licenseRecord As DirtyFieldData
            ' One list is built per licence. Each entry carries a destination field name, a type
            ' hint and the raw text in SingleValue. This method does no conversion of its own;
            ' turning text into dates is left to MarriageLicenseTextCleaner.
            Dim marriageDirtyFieldData As List(Of DirtyFieldData) = New List(Of DirtyFieldData)

            ' Most fields below use this same block. strColumn names the reader column, and the
            ' IsNullOrEmpty test skips the read entirely when strColumn is empty. IsDBNull leaves
            ' strValue empty for a NULL, and Trim converts the value to text and strips outer
            ' spaces. A NULL, an all-space value and an empty column name therefore all reach the
            ' cleaner as an empty string. A column name the query does not return makes the
            ' reader's indexer throw, which is not caught and ends the method.
            strColumn = "InstrumentNumber"
            strInstrNum = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strInstrNum = Trim(rsSrc(strColumn))
                End If
            End If

            ' DocNumber carries the raw instrument number. strInstrNum has a variable of its own
            ' because the status message further down uses it after strValue has been reused many
            ' times. The stored LicenseNumber comes from the cleaner, not from this text.
            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "DocNumber"
            licenseRecord.SingleValue = strInstrNum
            marriageDirtyFieldData.Add(licenseRecord)


            ' EffectiveDate feeds the ApplicationDate field. A date column reaches the cleaner as
            ' text made by VB's string conversion under the current culture, so the cleaner has to
            ' parse that culture's format back. Running under a different thread culture changes
            ' the text it receives.
            strColumn = "EffectiveDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.Date
            licenseRecord.FieldName = "ApplicationDate"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            ' MarriageDate is one of the unqualified columns in the SELECT list. It goes to the
            ' cleaner typed Date, and the licence later takes the cleaned MarriageDate.
            strColumn = "MarriageDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.Date
            licenseRecord.FieldName = "MarriageDate"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = "IssueDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.Date
            licenseRecord.FieldName = "IssueDate"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            ' "recordDate" differs in case from the RecordDate column in the SELECT. The reader
            ' falls back to a case-insensitive name match, so this still finds it. Its value
            ' becomes the licence's RecordedDate through the cleaner.
            strColumn = "recordDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.Date
            licenseRecord.FieldName = "RecordedDate"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "CeremonyType"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            If String.IsNullOrEmpty(strValue) Then strValue = String.Empty

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "HowRelated"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "CeremonyCounty"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "CeremonyCity"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            ' The licence residence comes from the A-prefixed columns, the same ones the groom's
            ' party record reads further down.
            strColumn = "AResidence"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "ResidenceStreet"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = "AResidenceCity"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "ResidenceCity"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            strColumn = "AResidenceState"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "ResidenceState"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            ' The zip goes to the cleaner as trimmed text, so leading zeros in a text column
            ' survive this step. It later lands in ResidenceZip on the licence.
            strColumn = "AResidenceZip"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            licenseRecord = New DirtyFieldData
            licenseRecord.DataType = ConvertedDataType.String
            licenseRecord.FieldName = "ResidenceZip"
            licenseRecord.SingleValue = strValue
            marriageDirtyFieldData.Add(licenseRecord)

            ' Reports progress with the raw trimmed instrument number, before any cleaning. An
            ' empty InstrumentNumber therefore shows as the bare message prefix.
            UpdateStatus("Converting marriage license " & strInstrNum, False)
            ' Cleaning happens once per row, before anything is written. The licence copies
            ' LicenseNumber, ApplicationDate, CeremonyType, AreApplicantsRelated, HowRelated,
            ' MarriageDate, RecordedDate and the four residence values from the result.
            ' LicenseNumber is also the DocNumber of every log entry written for this row.
            Dim clsLic As CleanedUpMarriageLicense = MarriageLicenseTextCleaner.Clean(marriageDirtyFieldData)

            ' StoreLicenses takes a list, so the single licence for this row is wrapped in one.
            Dim licenses As List(Of MarriageLicense) = New List(Of MarriageLicense)
            Dim license As New MarriageLicense
            'lic is ALWAYS = 0 IN ACCESS  
            'get started writing records
            license.DocID = GetKeyId(conDest, strFile)
            license.ReceiptID = 0
            license.LicenseNumber = clsLic.LicenseNumber
            license.IssuedBy = 0
            ' IssueDate is fixed here, and the cleaned IssueDate built above is not read. The
            ' literal parses to 1 January under either month-first or day-first culture order.
            license.IssueDate = DateValue("1/1/1900")
            license.ApplicationDate = clsLic.ApplicationDate
            ' IssuedByCounty and the zero or empty values set around it are constants. They are
            ' the same for every licence and are not taken from the source row.
            license.IssuedByCounty = "DORVEVO"
            license.CeremonyCounty = String.Empty
            license.CeremonyType = clsLic.CeremonyType
            license.RecordedDocID = lngDocId
            license.AreApplicantsRelated = clsLic.AreApplicantsRelated
            license.HowRelated = clsLic.HowRelated
            license.IssuedByTitle = String.Empty
            license.MarriageLocation = String.Empty
            license.CeremonyCity = String.Empty
            license.CeremonyState = 0
            license.RecordeByTitle = String.Empty
            license.MarriageDate = clsLic.MarriageDate
            license.ResidenceStreet = clsLic.ResidenceStreet
            license.ResidenceCity = clsLic.ResidenceCity
            ' GetStateID turns the cleaned state text into a destination state ID, querying
            ' conDest. The same lookup gives the parties' State and POB and the parents' state and
            ' birthplace IDs.
            license.ResidenceState = GetStateID(conDest, clsLic.ResidenceState)
            license.ResidenceZip = clsLic.ResidenceZip
            license.RecordedDate = clsLic.RecordedDate
            licenses.Add(license)

            ' A failure here is logged, with the cleaned licence number and the exception message,
            ' and the rest of this row skipped: its parties and parents hang on the licence ID.
            Try
                ConversionStorage.DataController.MarriageLicense.StoreLicenses(licenses)
            Catch ex As Exception
                Dim Comment As String = "Exception occurred writing marriage license record"
                Dim ConversionSection As String = "Marriage Licenses"
                Dim innerException As String = String.Empty
                Dim originalValue As String = String.Empty
                Dim newValue As String = String.Empty
                Dim [type] As String = String.Empty

                Dim errorEntry As New ConversionLog()
                ' Every log entry in this method has DocID 0, Type "Exception", empty original and
                ' new values, and no inner exception text. Only Comment names which write failed,
                ' and DocNumber, the cleaned licence number, ties the entry to its row. Only
                ' ex.Message is kept.
                errorEntry.DocID = 0
                errorEntry.ConversionSection = ConversionSection
                errorEntry.DocNumber = clsLic.LicenseNumber
                errorEntry.[Exception] = ex.Message
                errorEntry.Comment = Comment
                errorEntry.InnerException = innerException
                errorEntry.Type = "Exception"
                errorEntry.NewValue = String.Empty
                errorEntry.OriginalValue = String.Empty
                ' StoreConversionLog has no Try of its own. An exception while logging leaves this
                ' handler and ends the method.
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                ' Skips the IDENT_CURRENT read and both parties for this row. Nothing here undoes
                ' a partial write made before StoreLicenses threw.
                Continue While
            End Try

            'GET THE LIC ID NUMBER BACK FOR THE PARTY RECORDS
            sSQL = "SELECT IDENT_CURRENT('MarriageLicenses')"
            ' IDENT_CURRENT returns the last identity value made for MarriageLicenses by any
            ' session. It is the new licence's ID only while nothing else inserts into that table
            ' between StoreLicenses and this query, so keep the query directly after the store.
            ' Both party records take lngLicID.
            cmdDest.CommandText = sSQL
            ' ExecuteScalar returns the identity as a number. Concatenating it with "" gives its
            ' text, or an empty string for Nothing or DBNull, and Val parses that text. A result
            ' of 1523 gives 1523, and a NULL result gives 0, which would then be written into both
            ' party rows as their LicenseID.
            lngLicID = Val(cmdDest.ExecuteScalar() & "")


            Dim marriagePartyRecord As DirtyFieldData
            ' The bride's fields go into a list of their own. The groom gets a separate list
            ' later, so no entry from one party can reach the other's cleaner.
            Dim marriagePartyDirtyFieldData As List(Of DirtyFieldData) = New List(Of DirtyFieldData)

            ' The bride's party fields come from the B-prefixed columns and the groom's from the
            ' A-prefixed ones. The Type field sent to the cleaner, 2 for the bride and 1 for the
            ' groom, keeps that pairing.
            strColumn = "BResidenceCounty"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "ResidenceCounty"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)


            strColumn = "BResidence"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "Street"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)


            strColumn = "BResidenceCity"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "City"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BResidenceState"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "State"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BResidenceZip"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "Zip"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' enrolleeBirthCity and enrolleeBirthState are copied out of strValue so they survive
            ' the strValue resets that follow. Each stays empty when its column is NULL.
            Dim enrolleeBirthCity As String = String.Empty
            strColumn = "BBirthCty"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                    enrolleeBirthCity = strValue
                End If
            End If

            Dim enrolleeBirthState As String = String.Empty
            strColumn = "BBirthState"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                    enrolleeBirthState = strValue
                End If
            End If

            ' The space goes in front of the state only when a state exists. For Dayton and OH,
            ' BirthPlace becomes "Dayton OH"; with no state it is just "Dayton"; with only the
            ' state it is " OH", with a leading space. The POB entry gets the same spaced state
            ' text.
            If Not String.IsNullOrEmpty(enrolleeBirthState) Then enrolleeBirthState = " " & enrolleeBirthState

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "POB" 'save this in text format for lookup later.
            marriagePartyRecord.SingleValue = enrolleeBirthState
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "BirthPlace"
            marriagePartyRecord.SingleValue = enrolleeBirthCity & enrolleeBirthState
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BBirthDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.Date
            marriagePartyRecord.FieldName = "DOB"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' BRace is kept in strValue until the Race record below.
            strColumn = "BRace"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            ' Proof-type text maps to an ID by the first match in this order: Drivers 1, Birth 3,
            ' Passport 2, Gov 4, anything else 5. String.Contains is case-sensitive, so "drivers
            ' license" falls through to 5. A value containing both Drivers and Birth gets 1, and
            ' an all-space value trims to empty and also gets 5. Only NULL leaves the ID at 0.
            ' This block has no guard on strColumn, so the column must exist in the query.
            strColumn = "bProofType"
            Dim bProofType As String = String.Empty
            Dim bpTypeId As Integer = 0
            If Not IsDBNull(rsSrc(strColumn)) Then
                bProofType = Trim(rsSrc(strColumn))
                If bProofType.Contains("Drivers") Then
                    bpTypeId = 1
                ElseIf bProofType.Contains("Birth") Then
                    bpTypeId = 3
                ElseIf bProofType.Contains("Passport") Then
                    bpTypeId = 2
                ElseIf bProofType.Contains("Gov") Then
                    bpTypeId = 4
                Else
                    bpTypeId = 5
                End If
            End If

            ' strValue must still hold the BRace text from the read above. The proof-type block
            ' above deliberately uses its own variables. Anything placed between these that
            ' assigns strValue changes the Race field.
            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "Race"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' Val reads the leading number of the count's text and gives 0 when there is none.
            ' NULL, an empty value and "none" all count as zero previous marriages, and "2 times"
            ' counts as 2.
            Dim currentMarriageCount As Integer = 0
            strColumn = "BPrevMarriageCount"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    currentMarriageCount = Val(rsSrc(strColumn) & "")
                End If
            End If

            ' The count sent on includes this marriage. A previous count of 2 becomes 3, and a
            ' NULL or unreadable count becomes 1.
            currentMarriageCount += 1

            marriagePartyRecord = New DirtyFieldData
            ' This entry is typed Numeric, and SingleValue gets an Integer rather than text as in
            ' the string and date entries.
            marriagePartyRecord.DataType = ConvertedDataType.Numeric
            marriagePartyRecord.FieldName = "MarriageCount"
            marriagePartyRecord.SingleValue = currentMarriageCount
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' DateEnded is the end date of the previous marriage. It is sent as text like the
            ' other dates and typed Date for the cleaner.
            strColumn = "BPrevMarriageEndDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.Date
            marriagePartyRecord.FieldName = "DateEnded"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BPrevMarriageEndReason"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "EndReason"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            Dim strPrevLoc As String = String.Empty
            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                    strPrevLoc = strValue
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "PreviousMarriageLocation"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' The name parts reach the cleaner as separate entries. BLastName cannot be NULL for
            ' rows the query returns, because of its IS NOT NULL filter, but it can still be empty
            ' after Trim if the column holds only spaces.
            strColumn = "BFirstName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "FirstName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BMiddleName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "MiddleName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BLastName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "LastName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = "BSuffix"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "Suffix"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)
            ' BMaidenName is sent as PreviousLastName, and the cleaned PrevLastName becomes the
            ' bride's MaidenName. The groom's MaidenName is set to an empty string further down.
            strColumn = "BMaidenName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "PreviousLastName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "PreviousFirstName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)


            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "PreviousMiddleName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "AltLastName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "AltFirstName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "AltMiddleName"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            ' The felony flag is passed as raw text. Turning it into the value of
            ' HasFelonyConviction is left to the cleaner.
            strColumn = "BFelony"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "HasFelonyConviction"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.String
            marriagePartyRecord.FieldName = "FelonyLocation"
            marriagePartyRecord.SingleValue = strValue
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            marriagePartyRecord = New DirtyFieldData
            marriagePartyRecord.DataType = ConvertedDataType.Numeric
            marriagePartyRecord.FieldName = "Type"
            marriagePartyRecord.SingleValue = 2
            marriagePartyDirtyFieldData.Add(marriagePartyRecord)

            Dim marriageParties As List(Of MarriageParty) = New List(Of MarriageParty)
            Dim brideParty As MarriageParty
            ' The cleaner sees all of the bride's entries at once, including the Type entry of 2.
            ' Its PartyType, names, count, dates and address values are copied into the
            ' MarriageParty below.
            Dim clsParty As CleanedUpMarriageParty = MarriagePartyTextCleaner.Clean(marriagePartyDirtyFieldData)
            Dim lngEndReasonID As Integer = 0
            Dim lngRaceID As Integer = 0
            'Bride is ALWAYS type=2
            brideParty = New MarriageParty
            ' lngLicID is the licence ID read by IDENT_CURRENT right after StoreLicenses. It is
            ' the only link from this bride to her licence.
            brideParty.LicenseID = lngLicID
            brideParty.Type = clsParty.PartyType
            brideParty.LastName = clsParty.LastName
            brideParty.FirstName = clsParty.FirstName
            brideParty.MiddleName = clsParty.MiddleName
            ' MarrigeCount takes the cleaned MarriageCount, whose input already had this marriage
            ' added to the previous count.
            brideParty.MarrigeCount = clsParty.MarriageCount
            brideParty.CourtType = clsParty.CourtType
            ' ProofTypeID and ProofDescription come from the raw bProofType text, not from the
            ' cleaner.
            brideParty.ProofTypeID = bpTypeId
            brideParty.ResidenceCounty = clsParty.County
            brideParty.BirthPlace = clsParty.BirthPlace
            brideParty.DOB = clsParty.DOB
            ' POB is looked up from the cleaned POB value, whose input carried the leading space
            ' added to the birth state.
            brideParty.POB = GetStateID(conDest, clsParty.POB)
            brideParty.RaceID = lngRaceID
            brideParty.DateEnded = clsParty.DateEnded
            brideParty.EndReasonID = lngEndReasonID
            brideParty.MaidenName = clsParty.PrevLastName
            brideParty.MaritalStatus = String.Empty
            brideParty.ProofDescription = bProofType
            ' MaritalStatus, SSN, the parent name and birthplace fields and the alternate places
            ' are written empty or 0 here. The parents are stored separately, as
            ' MarriagePartyParents rows below.
            brideParty.MaritalStatusID = 0
            brideParty.SSN = String.Empty
            brideParty.PreviousMarriageLocation = clsParty.PreviousMarriageLocation
            brideParty.FatherBirthLocation = String.Empty
            brideParty.FatherName = String.Empty
            brideParty.FatherPOB = 0
            brideParty.MotherBirthLocation = String.Empty
            brideParty.MotherName = String.Empty
            brideParty.MotherPOB = 0
            brideParty.Street = clsParty.Street
            brideParty.City = clsParty.City
            ' The bride's State is the GetStateID lookup of the cleaned state from
            ' BResidenceState. Her POB is the lookup of the cleaned spaced birth state from
            ' BBirthState.
            brideParty.State = GetStateID(conDest, clsParty.State)
            brideParty.Zip = clsParty.Zip
            brideParty.AltCity = String.Empty
            brideParty.AltCounty = String.Empty
            brideParty.BirthName = String.Empty
            brideParty.AltFirstName = clsParty.AltFirstName
            brideParty.AltMiddleName = clsParty.AltMiddleName
            brideParty.AltLastName = clsParty.AltLastName
            brideParty.FelonyLocation = clsParty.FelonlyLocation
            brideParty.HasFelonyConviction = clsParty.HasFelonyConviction
            marriageParties.Add(brideParty)

            ' If the bride store throws, the licence stays stored with no parties. The groom is
            ' built only after this point, and Continue While skips him.
            Try
                ConversionStorage.DataController.MarriageParty.StoreMarriageParties(marriageParties)
            Catch ex As Exception
                Dim Comment As String = "Exception occurred writing bride record"
                Dim ConversionSection As String = "Marriage Licenses"
                Dim innerException As String = String.Empty
                Dim originalValue As String = String.Empty
                Dim newValue As String = String.Empty
                Dim [type] As String = String.Empty

                Dim errorEntry As New ConversionLog()
                errorEntry.DocID = 0
                errorEntry.ConversionSection = ConversionSection
                errorEntry.DocNumber = clsLic.LicenseNumber
                errorEntry.[Exception] = ex.Message
                errorEntry.Comment = Comment
                errorEntry.InnerException = innerException
                errorEntry.Type = "Exception"
                errorEntry.NewValue = String.Empty
                errorEntry.OriginalValue = String.Empty
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                Continue While
            End Try

            'GET THE PARTY ID FOR THE BRIDE BACK FOR THE parents records
            sSQL = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = sSQL
            ' The same IDENT_CURRENT rule applies here. This is the bride's party ID only if no
            ' other MarriageParties insert happens in between. If the bride store threw, the row
            ' was skipped above.
            Dim br_PartyID As Integer = Val(cmdDest.ExecuteScalar() & "")

            'Write bride father record.
            Dim brideFatherName As String = String.Empty
            ' For each parent, the name is required and the birth and residence texts are
            ' optional. Both IDs stay 0 unless the matching text holds a space to split on.
            Dim brideFatherPOB As String = String.Empty
            Dim brideFatherResidence As String = String.Empty
            Dim brideFatherPOBID As Integer = 0
            Dim brideFatherStateID As Integer = 0

            If Not IsDBNull(rsSrc("BDadName")) Then
                brideFatherName = Trim(rsSrc("BDadName"))
            End If

            If Not IsDBNull(rsSrc("BDadBirthState")) Then
                brideFatherPOB = Trim(rsSrc("BDadBirthState"))
                If brideFatherPOB.Contains(" ") Then
                    ' Takes the last space-separated word as the state. For "Dayton Ohio",
                    ' LastIndexOf gives 6, the substring from 6 to the end is " Ohio", and Trim
                    ' leaves "Ohio". A single word such as "Ohio" has no space after the earlier
                    ' Trim, so the ID stays 0. A two-word state such as "New York" yields only
                    ' "York".
                    Dim strPOBState As String = Trim(brideFatherPOB.Substring(brideFatherPOB.LastIndexOf(" "), (brideFatherPOB.Length - brideFatherPOB.LastIndexOf(" "))))
                    brideFatherPOBID = GetStateID(conDest, strPOBState)
                End If
            End If

            ' The residence uses the same last-word rule for its state ID. The whole trimmed
            ' residence text is kept for the City and Location parameters.
            If Not IsDBNull(rsSrc("BDadResidence")) Then
                brideFatherResidence = Trim(rsSrc("BDadResidence"))
                If brideFatherResidence.Contains(" ") Then
                    Dim strResidenceState As String = Trim(brideFatherResidence.Substring(brideFatherResidence.LastIndexOf(" "), (brideFatherResidence.Length - brideFatherResidence.LastIndexOf(" "))))
                    brideFatherStateID = GetStateID(conDest, strResidenceState)
                End If
            End If

            ' A parent row is written only when there is a name. A birthplace or residence on its
            ' own produces no row.
            If Not String.IsNullOrEmpty(brideFatherName) Then

                ' The party ID, the two state IDs and the ParentType value are joined into the
                ' statement text as they stand. The name and residence texts go in as parameters.
                ' br_PartyID is the bride's ID from IDENT_CURRENT, so the father and mother rows
                ' both point at her.
                sSQL = "INSERT INTO MarriagePartyParents (" & _
                       "[PartyID], " & _
                       "[FullName], " & _
                       "[LastName], " & _
                       "[City], " & _
                       "[Location]," & _
                       "[State], " & _
                       "[POB], " & _
                       "[Type]) " & _
                       "VALUES (" & br_PartyID & ", " & _
                       "@FullName, " & _
                       "@LastName, " & _
                       "@City, " & _
                       "@Location," & _
                       "" & brideFatherStateID & ", " & _
                       "" & brideFatherPOBID & ", " & _
                       ParentType.Father & ")"

                cmdDest.CommandText = sSQL
                ' Clearing first keeps the four parameter names unique on the shared command. The
                ' same name text is then bound to both @FullName and @LastName, and the same
                ' residence text to both @City and @Location.
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@FullName", brideFatherName)
                cmdDest.Parameters.AddWithValue("@LastName", brideFatherName)
                cmdDest.Parameters.AddWithValue("@City", brideFatherResidence)
                cmdDest.Parameters.AddWithValue("@Location", brideFatherResidence)


                Try
                    ' Unlike the licence and party stores, a failed parent insert is logged with
                    ' no Continue While. The mother, the groom and the groom's parents are still
                    ' attempted.
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    Dim Comment As String = "Exception occurred writing bride father record"
                    Dim ConversionSection As String = "Marriage Licenses"
                    Dim innerException As String = String.Empty
                    Dim originalValue As String = String.Empty
                    Dim newValue As String = String.Empty
                    Dim [type] As String = String.Empty

                    Dim errorEntry As New ConversionLog()
                    errorEntry.DocID = 0
                    errorEntry.ConversionSection = ConversionSection
                    errorEntry.DocNumber = clsLic.LicenseNumber
                    errorEntry.[Exception] = ex.Message
                    errorEntry.Comment = Comment
                    errorEntry.InnerException = innerException
                    errorEntry.Type = "Exception"
                    errorEntry.NewValue = String.Empty
                    errorEntry.OriginalValue = String.Empty
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                End Try
                ' Runs whether or not the insert threw. It leaves cmdDest with no parameters
                ' before its next IDENT_CURRENT read or insert.
                cmdDest.Parameters.Clear()

            End If

            'Write the bride mother record
            Dim brideMotherName As String = String.Empty
            Dim brideMotherPOB As String = String.Empty
            Dim brideMotherResidence As String = String.Empty
            Dim brideMotherPOBID As Integer = 0
            Dim brideMotherStateID As Integer = 0

            If Not IsDBNull(rsSrc("BMomName")) Then
                brideMotherName = Trim(rsSrc("BMomName"))
            End If

            If Not IsDBNull(rsSrc("BMomBirthState")) Then
                brideMotherPOB = Trim(rsSrc("BMomBirthState"))
                If brideMotherPOB.Contains(" ") Then
                    Dim strPOBState As String = Trim(brideMotherPOB.Substring(brideMotherPOB.LastIndexOf(" "), (brideMotherPOB.Length - brideMotherPOB.LastIndexOf(" "))))
                    brideMotherPOBID = GetStateID(conDest, strPOBState)
                End If
            End If

            If Not IsDBNull(rsSrc("BMomResidence")) Then
                brideMotherResidence = Trim(rsSrc("BMomResidence"))
                If brideMotherResidence.Contains(" ") Then
                    Dim strResidenceState As String = Trim(brideMotherResidence.Substring(brideMotherResidence.LastIndexOf(" "), (brideMotherResidence.Length - brideMotherResidence.LastIndexOf(" "))))
                    brideMotherStateID = GetStateID(conDest, strResidenceState)
                End If
            End If

            ' The mother follows the father's rules, written as ParentType.Mother under the same
            ' br_PartyID. Her insert runs even if his failed or was skipped for lack of a name.
            If Not String.IsNullOrEmpty(brideMotherName) Then

                sSQL = "INSERT INTO MarriagePartyParents (" & _
                       "[PartyID], " & _
                       "[FullName], " & _
                       "[LastName], " & _
                       "[City], " & _
                       "[Location]," & _
                       "[State], " & _
                       "[POB], " & _
                       "[Type]) " & _
                       "VALUES (" & br_PartyID & ", " & _
                       "@FullName, " & _
                       "@LastName, " & _
                       "@City, " & _
                       "@Location," & _
                       "" & brideMotherStateID & ", " & _
                       "" & brideMotherPOBID & ", " & _
                       ParentType.Mother & ")"

                cmdDest.CommandText = sSQL
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@FullName", brideMotherName)
                cmdDest.Parameters.AddWithValue("@LastName", brideMotherName)
                cmdDest.Parameters.AddWithValue("@City", brideMotherResidence)
                cmdDest.Parameters.AddWithValue("@Location", brideMotherResidence)

                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    Dim Comment As String = "Exception occurred writing bride mother record"
                    Dim ConversionSection As String = "Marriage Licenses"
                    Dim innerException As String = String.Empty
                    Dim originalValue As String = String.Empty
                    Dim newValue As String = String.Empty
                    Dim [type] As String = String.Empty

                    Dim errorEntry As New ConversionLog()
                    errorEntry.DocID = 0
                    errorEntry.ConversionSection = ConversionSection
                    errorEntry.DocNumber = clsLic.LicenseNumber
                    errorEntry.[Exception] = ex.Message
                    errorEntry.Comment = Comment
                    errorEntry.InnerException = innerException
                    errorEntry.Type = "Exception"
                    errorEntry.NewValue = String.Empty
                    errorEntry.OriginalValue = String.Empty
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                End Try
                cmdDest.Parameters.Clear()


            End If

            'clear the marriageparty fields
            Dim groomMarriagePartyRecord As DirtyFieldData
            ' The groom's entries come from the A-prefixed columns, in the same order and under
            ' the same rules as the bride's, apart from the points noted below.
            Dim groomMarriagePartyDirtyFieldData As List(Of DirtyFieldData) = New List(Of DirtyFieldData)

            strColumn = "AResidenceCounty"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "ResidenceCounty"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)


            strColumn = "AResidence"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "Street"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)


            strColumn = "AResidenceCity"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "City"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "AResidenceState"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "State"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "AResidenceZip"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "Zip"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            Dim grBirthCity As String = String.Empty
            strColumn = "ABirthCty"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                    grBirthCity = strValue
                End If
            End If

            Dim grBirthState As String = String.Empty
            strColumn = "ABirthState"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                    grBirthState = strValue
                End If
            End If

            ' The same spacing rule as the bride's applies. With ABirthCty and ABirthState both
            ' NULL, the POB and BirthPlace entries are both empty strings.
            If Not String.IsNullOrEmpty(grBirthState) Then grBirthState = " " & grBirthState

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "POB"
            groomMarriagePartyRecord.SingleValue = grBirthState
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "BirthPlace"
            groomMarriagePartyRecord.SingleValue = grBirthCity & grBirthState
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "ABirthDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.Date
            groomMarriagePartyRecord.FieldName = "DOB"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "ARace"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "Race"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            ' The "AProofType" lookup finds the query's aProofType alias through the reader's
            ' case-insensitive name match. The mapping, its order and the NULL-gives-0 rule are
            ' the same as the bride's bProofType.
            strColumn = "AProofType"
            ' strValue is reset here, which does not affect the groom because his Race entry was
            ' already added above. On the bride's side the order is reversed, and the reset is
            ' avoided there.
            strValue = String.Empty
            Dim aProofType As String = String.Empty
            Dim agPTypeId As Integer = 0
            If Not IsDBNull(rsSrc(strColumn)) Then
                aProofType = Trim(rsSrc(strColumn))
                If aProofType.Contains("Drivers") Then
                    agPTypeId = 1
                ElseIf aProofType.Contains("Birth") Then
                    agPTypeId = 3
                ElseIf aProofType.Contains("Passport") Then
                    agPTypeId = 2
                ElseIf aProofType.Contains("Gov") Then
                    agPTypeId = 4
                Else
                    agPTypeId = 5
                End If
            End If

            ' The groom's count follows the bride's rule. A stored "1" becomes a MarriageCount of
            ' 2, and NULL becomes 1.
            strColumn = "APrevMarriageCount"
            strValue = String.Empty
            Dim currentGroomMarriageCount As Integer = 0
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    currentGroomMarriageCount = Val(rsSrc(strColumn) & "")
                End If
            End If

            currentGroomMarriageCount += 1

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.Numeric
            groomMarriagePartyRecord.FieldName = "MarriageCount"
            groomMarriagePartyRecord.SingleValue = currentGroomMarriageCount
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "APrevMarriageEndDate"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.Date
            groomMarriagePartyRecord.FieldName = "DateEnded"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "APrevMarriageEndReason"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "EndReason"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "PreviousMarriageLocation"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)


            strColumn = "AFirstName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "FirstName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)


            strColumn = "AMiddleName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "MiddleName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            ' ALastName cannot be NULL for returned rows, because of the query's ALastName IS NOT
            ' NULL filter. It can still be empty after Trim.
            strColumn = "ALastName"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "LastName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "ASuffix"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "Suffix"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "PreviousLastName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "PreviousFirstName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "PreviousMiddleName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "AltLastName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "AltFirstName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "AltMiddleName"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = "AFelony"
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "HasFelonyConviction"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            strColumn = ""
            strValue = String.Empty
            If Not String.IsNullOrEmpty(strColumn) Then
                If Not IsDBNull(rsSrc(strColumn)) Then
                    strValue = Trim(rsSrc(strColumn))
                End If
            End If

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.String
            groomMarriagePartyRecord.FieldName = "FelonyLocation"
            groomMarriagePartyRecord.SingleValue = strValue
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            groomMarriagePartyRecord = New DirtyFieldData
            groomMarriagePartyRecord.DataType = ConvertedDataType.Numeric
            groomMarriagePartyRecord.FieldName = "Type"
            groomMarriagePartyRecord.SingleValue = 1
            groomMarriagePartyDirtyFieldData.Add(groomMarriagePartyRecord)

            Dim groomMarriageParties As List(Of MarriageParty) = New List(Of MarriageParty)
            Dim groomMarriageParty As MarriageParty
            ' The groom is cleaned separately from the bride, with Type 1. grClsParty supplies
            ' every cleaned groom field below.
            Dim grClsParty As CleanedUpMarriageParty = MarriagePartyTextCleaner.Clean(groomMarriagePartyDirtyFieldData)


            Dim grEndReasonID As Integer = 0
            Dim grRaceID As Integer = 0

            'Write the GROOM record    
            groomMarriageParty = New MarriageParty
            ' Both parties take lngLicID, which is read once per licence, after StoreLicenses.
            groomMarriageParty.LicenseID = lngLicID
            groomMarriageParty.Type = grClsParty.PartyType
            groomMarriageParty.LastName = grClsParty.LastName
            groomMarriageParty.FirstName = grClsParty.FirstName
            groomMarriageParty.MiddleName = grClsParty.MiddleName
            groomMarriageParty.MarrigeCount = grClsParty.MarriageCount
            groomMarriageParty.CourtType = grClsParty.CourtType
            groomMarriageParty.ResidenceCounty = grClsParty.County
            groomMarriageParty.BirthPlace = grClsParty.BirthPlace
            groomMarriageParty.DOB = grClsParty.DOB
            groomMarriageParty.POB = GetStateID(conDest, grClsParty.POB)
            groomMarriageParty.RaceID = grRaceID
            groomMarriageParty.DateEnded = grClsParty.DateEnded
            groomMarriageParty.EndReasonID = grEndReasonID
            ' MaidenName is written empty for the groom. The proof description and ID come from
            ' aProofType and agPTypeId, computed above from the raw text rather than by the
            ' cleaner.
            groomMarriageParty.MaidenName = String.Empty
            groomMarriageParty.MaritalStatus = String.Empty
            groomMarriageParty.ProofDescription = aProofType
            groomMarriageParty.ProofTypeID = agPTypeId
            groomMarriageParty.MaritalStatusID = 0
            groomMarriageParty.SSN = String.Empty
            groomMarriageParty.PreviousMarriageLocation = grClsParty.PreviousMarriageLocation
            groomMarriageParty.FatherBirthLocation = String.Empty
            groomMarriageParty.FatherName = String.Empty
            groomMarriageParty.FatherPOB = 0
            groomMarriageParty.MotherBirthLocation = String.Empty
            groomMarriageParty.MotherName = String.Empty
            groomMarriageParty.MotherPOB = 0
            groomMarriageParty.Street = grClsParty.Street
            groomMarriageParty.City = grClsParty.City
            groomMarriageParty.State = GetStateID(conDest, grClsParty.State)
            groomMarriageParty.Zip = grClsParty.Zip
            groomMarriageParty.AltCity = String.Empty
            groomMarriageParty.AltCounty = String.Empty
            groomMarriageParty.BirthName = String.Empty
            groomMarriageParty.AltFirstName = grClsParty.AltFirstName
            groomMarriageParty.AltMiddleName = grClsParty.AltMiddleName
            groomMarriageParty.AltLastName = grClsParty.AltLastName
            groomMarriageParty.FelonyLocation = grClsParty.FelonlyLocation
            groomMarriageParty.HasFelonyConviction = grClsParty.HasFelonyConviction
            groomMarriageParties.Add(groomMarriageParty)

            ' A failed groom store ends the row here. The licence, the bride and any bride parents
            ' written above stay, and only the groom's parents are skipped.
            Try
                ConversionStorage.DataController.MarriageParty.StoreMarriageParties(groomMarriageParties)
            Catch ex As Exception
                Dim Comment As String = "Exception occurred writing groom record"
                Dim ConversionSection As String = "Marriage Licenses"
                Dim innerException As String = String.Empty
                Dim originalValue As String = String.Empty
                Dim newValue As String = String.Empty
                Dim [type] As String = String.Empty

                Dim errorEntry As New ConversionLog()
                errorEntry.DocID = 0
                errorEntry.ConversionSection = ConversionSection
                errorEntry.DocNumber = clsLic.LicenseNumber
                errorEntry.[Exception] = ex.Message
                errorEntry.Comment = Comment
                errorEntry.InnerException = innerException
                errorEntry.Type = "Exception"
                errorEntry.NewValue = String.Empty
                errorEntry.OriginalValue = String.Empty
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                Continue While
            End Try

            sSQL = "SELECT IDENT_CURRENT ('MarriageParties')"
            cmdDest.CommandText = sSQL
            ' Read right after the groom store, for the same IDENT_CURRENT reason as the bride's.
            ' The bride's parent rows went into MarriagePartyParents, so they do not move this
            ' value. A NULL result makes Val give 0, and the groom's parents would then be written
            ' with PartyID 0.
            Dim agr_PartyID As Integer = Val(cmdDest.ExecuteScalar() & "")

            'Write groom father record.
            Dim groomFatherName As String = String.Empty
            Dim groomFatherPOB As String = String.Empty
            Dim groomFatherResidence As String = String.Empty
            Dim groomFatherPOBID As Integer = 0
            Dim groomFatherStateID As Integer = 0

            ' The groom's father uses the ADad columns under the same NULL, last-word and
            ' name-required rules as the bride's father, keyed to agr_PartyID.
            If Not IsDBNull(rsSrc("ADadName")) Then
                groomFatherName = Trim(rsSrc("ADadName"))
            End If

            If Not IsDBNull(rsSrc("ADadBirthState")) Then
                groomFatherPOB = Trim(rsSrc("ADadBirthState"))
                If groomFatherPOB.Contains(" ") Then
                    Dim strPOBState As String = Trim(groomFatherPOB.Substring(groomFatherPOB.LastIndexOf(" "), (groomFatherPOB.Length - groomFatherPOB.LastIndexOf(" "))))
                    groomFatherPOBID = GetStateID(conDest, strPOBState)
                End If
            End If

            If Not IsDBNull(rsSrc("ADadResidence")) Then
                groomFatherResidence = Trim(rsSrc("ADadResidence"))
                If groomFatherResidence.Contains(" ") Then
                    Dim strResidenceState As String = Trim(groomFatherResidence.Substring(groomFatherResidence.LastIndexOf(" "), (groomFatherResidence.Length - groomFatherResidence.LastIndexOf(" "))))
                    groomFatherStateID = GetStateID(conDest, strResidenceState)
                End If
            End If

            If Not String.IsNullOrEmpty(groomFatherName) Then

                sSQL = "INSERT INTO MarriagePartyParents (" & _
                       "[PartyID], " & _
                       "[FullName], " & _
                       "[LastName], " & _
                       "[City], " & _
                       "[Location]," & _
                       "[State], " & _
                       "[POB], " & _
                       "[Type]) " & _
                       "VALUES (" & agr_PartyID & ", " & _
                       "@FullName, " & _
                       "@LastName, " & _
                       "@City, " & _
                       "@Location," & _
                       "" & groomFatherStateID & ", " & _
                       "" & groomFatherPOBID & ", " & _
                       ParentType.Father & ")"

                cmdDest.CommandText = sSQL
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@FullName", groomFatherName)
                cmdDest.Parameters.AddWithValue("@LastName", groomFatherName)
                cmdDest.Parameters.AddWithValue("@City", groomFatherResidence)
                cmdDest.Parameters.AddWithValue("@Location", groomFatherResidence)

                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    Dim Comment As String = "Exception occurred writing groom father record"
                    Dim ConversionSection As String = "Marriage Licenses"
                    Dim innerException As String = String.Empty
                    Dim originalValue As String = String.Empty
                    Dim newValue As String = String.Empty
                    Dim [type] As String = String.Empty

                    Dim errorEntry As New ConversionLog()
                    errorEntry.DocID = 0
                    errorEntry.ConversionSection = ConversionSection
                    errorEntry.DocNumber = clsLic.LicenseNumber
                    errorEntry.[Exception] = ex.Message
                    errorEntry.Comment = Comment
                    errorEntry.InnerException = innerException
                    errorEntry.Type = "Exception"
                    errorEntry.NewValue = String.Empty
                    errorEntry.OriginalValue = String.Empty
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                End Try
                cmdDest.Parameters.Clear()

            End If


            'Write groom mother record
            Dim groomMotherName As String = String.Empty
            Dim groomMotherPOB As String = String.Empty
            Dim groomMotherResidence As String = String.Empty
            Dim groomMotherPOBID As Integer = 0
            Dim groomMotherStateID As Integer = 0

            If Not IsDBNull(rsSrc("AMomName")) Then
                groomMotherName = Trim(rsSrc("AMomName"))
            End If

            If Not IsDBNull(rsSrc("AMomBirthState")) Then
                groomMotherPOB = Trim(rsSrc("AMomBirthState"))
                If groomMotherPOB.Contains(" ") Then
                    Dim strPOBState As String = Trim(groomMotherPOB.Substring(groomMotherPOB.LastIndexOf(" "), (groomMotherPOB.Length - groomMotherPOB.LastIndexOf(" "))))
                    groomMotherPOBID = GetStateID(conDest, strPOBState)
                End If
            End If

            If Not IsDBNull(rsSrc("AMomResidence")) Then
                groomMotherResidence = Trim(rsSrc("AMomResidence"))
                If groomMotherResidence.Contains(" ") Then
                    Dim strResidenceState As String = Trim(groomMotherResidence.Substring(groomMotherResidence.LastIndexOf(" "), (groomMotherResidence.Length - groomMotherResidence.LastIndexOf(" "))))
                    groomMotherStateID = GetStateID(conDest, strResidenceState)
                End If
            End If

            ' The groom's mother row is written as ParentType.Mother under agr_PartyID. As with
            ' the other parents, a failure is logged and the loop then moves on to the next source
            ' row.
            If Not String.IsNullOrEmpty(groomMotherName) Then

                sSQL = "INSERT INTO MarriagePartyParents (" & _
                       "[PartyID], " & _
                       "[FullName], " & _
                       "[LastName], " & _
                       "[City], " & _
                       "[Location]," & _
                       "[State], " & _
                       "[POB], " & _
                       "[Type]) " & _
                       "VALUES (" & agr_PartyID & ", " & _
                       "@FullName, " & _
                       "@LastName, " & _
                       "@City, " & _
                       "@Location," & _
                       "" & groomMotherStateID & ", " & _
                       "" & groomMotherPOBID & ", " & _
                       ParentType.Mother & ")"

                cmdDest.CommandText = sSQL
                cmdDest.Parameters.Clear()
                cmdDest.Parameters.AddWithValue("@FullName", groomMotherName)
                cmdDest.Parameters.AddWithValue("@LastName", groomMotherName)
                cmdDest.Parameters.AddWithValue("@City", groomMotherResidence)
                cmdDest.Parameters.AddWithValue("@Location", groomMotherResidence)

                Try
                    cmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    Dim Comment As String = "Exception occurred writing groom mother record"
                    Dim ConversionSection As String = "Marriage Licenses"
                    Dim innerException As String = String.Empty
                    Dim originalValue As String = String.Empty
                    Dim newValue As String = String.Empty
                    Dim [type] As String = String.Empty

                    Dim errorEntry As New ConversionLog()
                    errorEntry.DocID = 0
                    errorEntry.ConversionSection = ConversionSection
                    errorEntry.DocNumber = clsLic.LicenseNumber
                    errorEntry.[Exception] = ex.Message
                    errorEntry.Comment = Comment
                    errorEntry.InnerException = innerException
                    errorEntry.Type = "Exception"
                    errorEntry.NewValue = String.Empty
                    errorEntry.OriginalValue = String.Empty
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(errorEntry)
                End Try
                cmdDest.Parameters.Clear()

            End If


        End While

        ' Only the commands are disposed. Disposing a command does not close its connection, so
        ' conSrc and conDest stay open for the caller.
        cmdSrc.Dispose()
        cmdSrc2.Dispose()
        cmdDest.Dispose()
    End Sub


End Module
