' Copies party names and addresses from flat files read over ODBC into the destination SQL Server
' database, attaching each one to a document that already exists there. ConvertUCCParties makes
' two passes: secured parties become grantors and debtors become grantees. Each pass writes a
' Party row, then writes a PartyAddress keyed by the newest Parties identity. ConvertGrantees
' reads distinct reception number and grantee pairs and runs each name through PartyTextCleaner
' before storing it. Both methods take the start document number and start date from frmMain. They
' convert a row only when its document's record date is after that date, and they report
' truncations and failures through the conversion log.
Imports System.IO
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports CSA.Titles

Partial Module modMain

    ''' <summary>
    ''' Runs the grantor pass over UCCSCP.csv and then the grantee pass over UCCDBT.csv on the same
    ''' source command. A row is converted only when its document number resolves to a UCC document
    ''' whose record date is after the start date.
    ''' </summary>
    Public Sub ConvertUCCParties(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim adapter As New OdbcDataAdapter
        Dim drSource As OdbcDataReader
        Dim dt As New DataTable
        Dim dtRecordDate As Nullable(Of Date)
        Dim intCounter As Integer
        Dim intNewDocId As Integer
        Dim intPartyId As Integer
        Dim intSortOrder As Integer
        Dim strSQL As String
        Dim strDocNumber As String
        Dim strStartDocNumber As String
        Dim strGrantorName As String
        Dim strGranteeName As String
        Dim intDepartmentID As Integer
        Dim strDepartment As String

        strDepartment = "UCC"
        ' The department ID scopes every GetDocID lookup, so the same document number in another
        ' department is never matched.
        intDepartmentID = GetDepartmentID(conDest, strDepartment)

        ' Source rows stream over conSrc while lookups and inserts go to conDest, so destination
        ' queries can run while the source reader is still open.
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim strSelect As String
        Dim strWhere As String = String.Empty

        Dim strStartDate As String
        Dim dtStartDate As Nullable(Of Date)

        strStartDocNumber = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDocNumber) Then
            ' ODBC binds "?" markers by position, not by name. Val keeps only the leading number
            ' of the text, so "1200" binds as 1200.
            strWhere = " WHERE UCSPIN > ?"
            cmdSrc.Parameters.AddWithValue("StartDoc", Val(strStartDocNumber))
        End If

        strStartDate = frmMain.txtDate.Text
        ' DateValue keeps only the date part of the text, so the later comparisons are day-based.
        dtStartDate = DateValue(strStartDate)

        strSelect = "SELECT * FROM UCCSCP.csv" & strWhere & " ORDER BY UCSPIN"
        cmdSrc.CommandText = strSelect
        adapter.SelectCommand = cmdSrc
        ' Fill runs the query once to count the rows into intCounter; ExecuteReader below runs it
        ' again to stream the rows.
        adapter.Fill(dt)
        intCounter = dt.Rows.Count

        ' go through source table
        drSource = cmdSrc.ExecuteReader
        Do While drSource.Read

            ' make sure we have a document to attach parties to
            strDocNumber = String.Empty
            ' Reset for every row, so a row whose UCSPIN is null keeps 0 and is skipped without a
            ' log entry.
            intNewDocId = 0
            If Not IsDBNull(drSource("UCSPIN")) Then
                strDocNumber = Trim(drSource("UCSPIN"))
                intNewDocId = GetDocID(conDest, strDocNumber, intDepartmentID)
            End If

            ' parties      
            strGrantorName = String.Empty
            ' Reset for every row, so a row with no grantor name cannot attach its address to the
            ' previous row's party.
            intPartyId = 0
            If intNewDocId > 0 Then
                dtRecordDate = GetRecordDate(conDest, intNewDocId)

                ' Both sides are Nullable(Of Date). If either is Nothing the comparison yields
                ' Nothing, which If treats as False, so that row takes the Else branch.
                If dtRecordDate > dtStartDate Then

                    ' grantor goes in the Parties table
                    If Not IsDBNull(drSource("UCSPNM")) Then
                        strGrantorName = Trim(drSource("UCSPNM"))
                        ' Names are cut to 70 characters, and the log keeps both the full and the
                        ' cut value.
                        If strGrantorName.Length > 70 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strGrantorName, strGrantorName.Substring(0, 70), String.Empty, String.Empty, "Truncating Grantor name", ConversionSections.Parties.ToString, "Truncation")
                            strGrantorName = strGrantorName.Substring(0, 70)
                        End If
                    End If
                    intSortOrder = 0
                    If Not IsDBNull(drSource("UCSPSQ")) Then
                        ' Val reads only the leading number of the text, so "3A" gives 3 and text
                        ' with no leading digits gives 0.
                        intSortOrder = CInt(Val(drSource("UCSPSQ") & ""))
                    End If

                    Dim strAddress1 As String = String.Empty
                    If Not IsDBNull(drSource("UCSPA1")) Then
                        strAddress1 = Trim(drSource("UCSPA1"))
                        ' Both address lines are cut to 50 characters, with the same logging as
                        ' the name.
                        If strAddress1.Length > 50 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strAddress1, strAddress1.Substring(0, 50), String.Empty, String.Empty, "Truncating grantor address 1", ConversionSections.Parties.ToString, "Truncation")
                            strAddress1 = strAddress1.Substring(0, 50)
                        End If
                    End If
                    Dim strAddress2 As String = String.Empty
                    If Not IsDBNull(drSource("UCSPA2")) Then
                        strAddress2 = Trim(drSource("UCSPA2"))
                        If strAddress2.Length > 50 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strAddress2, strAddress2.Substring(0, 50), String.Empty, String.Empty, "Truncating grantor address 2", ConversionSections.Parties.ToString, "Truncation")
                            strAddress2 = strAddress2.Substring(0, 50)
                        End If
                    End If
                    Dim strCityState As String = String.Empty
                    Dim strCity As String = String.Empty
                    Dim strState As String = String.Empty
                    If Not IsDBNull(drSource("UCSPCT")) Then
                        strCityState = Trim(drSource("UCSPCT"))
                        If strCityState.Contains(" ") Then
                            ' The last space splits city from state. For "SPRINGFIELD, IL" the
                            ' last space is at index 12, so strState becomes " IL" and strCity
                            ' becomes "SPRINGFIELD,". The trims and comma removal below turn these
                            ' into "IL" and "SPRINGFIELD".
                            strState = strCityState.Substring(strCityState.LastIndexOf(" "), strCityState.Length - strCityState.LastIndexOf(" "))
                            strCity = strCityState.Substring(0, strCityState.Length - strState.Length)
                            strState = Trim(strState)
                            ' A state that is not two characters long, such as "COLORADO", is
                            ' looked up as an abbreviation in the destination database.
                            If strState.Length <> 2 Then
                                strState = GetStateAbbrev(conDest, strState)
                            End If
                            strCity = Trim(strCity)
                            If strCity.EndsWith(",") Then
                                strCity = strCity.Substring(0, strCity.Length - 1)
                            End If
                            ' When no state results, the whole city/state text is kept as the
                            ' city. Text without a space leaves strCity empty, and the address
                            ' falls back to strCityState.
                            If String.IsNullOrEmpty(strState) Then
                                strCity = strCityState
                            End If
                        End If
                    End If
                    Dim strZip5 As String = String.Empty
                    Dim strZip4 As String = String.Empty
                    If Not IsDBNull(drSource("UCSPZP")) Then
                        strZip5 = Trim(drSource("UCSPZP"))
                        ' A stored "0" means no ZIP code.
                        If strZip5 = "0" Then
                            strZip5 = String.Empty
                        End If
                        ' The plus-four part is read only when the five-digit column is not null,
                        ' giving for example "80202" plus "1234" as "80202-1234".
                        If Not IsDBNull(drSource("UCSPZ4")) Then
                            strZip4 = Trim(drSource("UCSPZ4"))
                            If strZip4 <> "0" Then
                                strZip5 &= "-" & strZip4
                            End If
                        End If
                    End If

                    ' The status line reports each row in the date range, including rows with no
                    ' name.
                    UpdateStatus("Converting secured parties for doc " & strDocNumber, False)

                    ' we write this party to the database
                    If Not String.IsNullOrEmpty(strGrantorName) Then
                        ' write parties record
                        Dim party As New Party
                        party.DocumentID = intNewDocId
                        party.PartyName = strGrantorName
                        party.PartyType = PartyTypes.Grantor
                        party.SortOrder = intSortOrder
                        Try
                            ' write record to database
                            Parties.StoreParty(party)
                        Catch ex As Exception
                            ' The failure is logged and the loop moves on to the next row, so the
                            ' address is not keyed to the party stored before.
                            WriteConversionLog(intNewDocId, strDocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing grantor record", ConversionSections.Parties.ToString, "Exception")
                            Continue Do
                        End Try

                        strSQL = "SELECT IDENT_CURRENT('Parties')"
                        cmdDest.CommandText = strSQL
                        ' IDENT_CURRENT returns the identity most recently generated for the
                        ' Parties table, which is taken as the ID of the party just stored.
                        ' Appending "" before Val turns a null result into 0, and a 0 here
                        ' prevents the address insert.
                        intPartyId = CInt(Val(cmdDest.ExecuteScalar & ""))
                    End If

                    ' An address is written only for a party stored in this row, and only when
                    ' some street, city or state text exists. A ZIP code alone does not produce an
                    ' address.
                    If intPartyId > 0 AndAlso _
                        ((Not String.IsNullOrEmpty(strAddress1)) Or
                        (Not String.IsNullOrEmpty(strAddress2)) Or
                        (Not String.IsNullOrEmpty(strCity)) Or
                        (Not String.IsNullOrEmpty(strCityState)) Or
                        (Not String.IsNullOrEmpty(strState))) Then

                        ' write address record
                        Dim newPartyAddress As New PartyAddress
                        newPartyAddress.PartyID = intPartyId
                        newPartyAddress.Address1 = strAddress1
                        newPartyAddress.Address2 = strAddress2
                        ' Falls back to the unsplit text when no city was split out.
                        newPartyAddress.City = If(Not String.IsNullOrEmpty(strCity), strCity, strCityState)
                        newPartyAddress.State = strState
                        newPartyAddress.Zip = strZip5

                        Try
                            ' write record to database
                            PartyAddresses.StorePartyAddress(newPartyAddress)
                        Catch ex As Exception
                            ' A failed address insert is only logged, and the party row stored
                            ' above remains.
                            WriteConversionLog(intNewDocId, strDocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing grantor address", ConversionSections.Parties.ToString, "Exception")
                        End Try

                    End If

                Else
                    ' strGrantorName was reset above and is only filled inside the date branch, so
                    ' this log entry never carries the party name.
                    WriteConversionLog(0, strDocNumber, strGrantorName, String.Empty, String.Empty, String.Empty, "No document found for grantor", ConversionSections.Parties.ToString, "No Parent Record")
                End If
            End If
        Loop
        drSource.Close()

        ' ******* do the grantees portion of the secured parties file next *********

        dt = New DataTable

        ' The StartDoc parameter added for the first query is still on cmdSrc, so the new "?" in
        ' the debtor query binds to the same value. With no start document, strWhere stays empty.
        If Not String.IsNullOrEmpty(strStartDocNumber) Then
            strWhere = " WHERE UCDBIN > ?"
        End If

        ' The debtor file is processed in UCDBIN order with the same rules as the secured-party
        ' file.
        strSelect = "SELECT * FROM UCCDBT.csv" & strWhere & " ORDER BY UCDBIN"
        cmdSrc.CommandText = strSelect
        adapter.SelectCommand = cmdSrc
        adapter.Fill(dt)

        ' go through source table
        drSource = cmdSrc.ExecuteReader

        ' Mirrors the grantor loop field for field, but reads the UCDB columns and stores
        ' PartyTypes.Grantee.
        Do While drSource.Read

            ' make sure we have a document to attach parties to
            strDocNumber = String.Empty
            ' As in the first pass, a null UCDBIN leaves 0 and the row is skipped silently.
            intNewDocId = 0
            If Not IsDBNull(drSource("UCDBIN")) Then
                strDocNumber = Trim(drSource("UCDBIN"))
                intNewDocId = GetDocID(conDest, strDocNumber, intDepartmentID)
            End If

            ' parties      
            strGranteeName = String.Empty
            intPartyId = 0
            If intNewDocId > 0 Then
                dtRecordDate = GetRecordDate(conDest, intNewDocId)

                ' The same nullable comparison applies: a missing date on either side sends the
                ' row to the Else branch.
                If dtRecordDate > dtStartDate Then

                    If Not IsDBNull(drSource("UCDBNM")) Then
                        strGranteeName = Trim(drSource("UCDBNM"))
                        If strGranteeName.Length > 70 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strGranteeName, strGranteeName.Substring(0, 70), String.Empty, String.Empty, "Truncating Grantee name", ConversionSections.Parties.ToString, "Truncation")
                            strGranteeName = strGranteeName.Substring(0, 70)
                        End If
                    End If
                    intSortOrder = 0
                    If Not IsDBNull(drSource("UCDBSQ")) Then
                        intSortOrder = CInt(Val(drSource("UCDBSQ") & ""))
                    End If

                    Dim strAddress1 As String = String.Empty
                    If Not IsDBNull(drSource("UCDBA1")) Then
                        strAddress1 = Trim(drSource("UCDBA1"))
                        If strAddress1.Length > 50 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strAddress1, strAddress1.Substring(0, 50), String.Empty, String.Empty, "Truncating grantee address 1", ConversionSections.Parties.ToString, "Truncation")
                            strAddress1 = strAddress1.Substring(0, 50)
                        End If
                    End If
                    Dim strAddress2 As String = String.Empty
                    If Not IsDBNull(drSource("UCDBA2")) Then
                        strAddress2 = Trim(drSource("UCDBA2"))
                        If strAddress2.Length > 50 Then
                            WriteConversionLog(intNewDocId, strDocNumber, strAddress2, strAddress2.Substring(0, 50), String.Empty, String.Empty, "Truncating grantee address 2", ConversionSections.Parties.ToString, "Truncation")
                            strAddress2 = strAddress2.Substring(0, 50)
                        End If
                    End If
                    Dim strCityState As String = String.Empty
                    Dim strCity As String = String.Empty
                    Dim strState As String = String.Empty
                    If Not IsDBNull(drSource("UCDBCT")) Then
                        strCityState = Trim(drSource("UCDBCT"))
                        If strCityState.Contains(" ") Then
                            ' The same last-space split as in the grantor pass, so "DENVER
                            ' COLORADO" yields city "DENVER" and state text "COLORADO" for lookup.
                            strState = strCityState.Substring(strCityState.LastIndexOf(" "), strCityState.Length - strCityState.LastIndexOf(" "))
                            strCity = strCityState.Substring(0, strCityState.Length - strState.Length)
                            strState = Trim(strState)
                            If strState.Length <> 2 Then
                                strState = GetStateAbbrev(conDest, strState)
                            End If
                            strCity = Trim(strCity)
                            If strCity.EndsWith(",") Then
                                strCity = strCity.Substring(0, strCity.Length - 1)
                            End If
                            If String.IsNullOrEmpty(strState) Then
                                strCity = strCityState
                            End If
                        End If
                    End If
                    Dim strZip5 As String = String.Empty
                    Dim strZip4 As String = String.Empty
                    If Not IsDBNull(drSource("UCDBZP")) Then
                        strZip5 = Trim(drSource("UCDBZP"))
                        If strZip5 = "0" Then
                            strZip5 = String.Empty
                        End If
                        If Not IsDBNull(drSource("UCDBZ4")) Then
                            strZip4 = Trim(drSource("UCDBZ4"))
                            If strZip4 <> "0" Then
                                strZip5 &= "-" & strZip4
                            End If
                        End If
                    End If

                    ' Rows from this pass are reported as debtors in the status line.
                    UpdateStatus("Converting debtors for doc " & strDocNumber, False)

                    ' write this party to the database
                    If Not String.IsNullOrEmpty(strGranteeName) Then
                        ' write parties record
                        Dim party As New Party
                        party.DocumentID = intNewDocId
                        party.PartyName = strGranteeName
                        party.PartyType = PartyTypes.Grantee
                        party.SortOrder = intSortOrder
                        Try
                            ' write record to database
                            Parties.StoreParty(party)
                        Catch ex As Exception
                            WriteConversionLog(intNewDocId, strDocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing grantee record", ConversionSections.Parties.ToString, "Exception")
                            ' Skips the identity query and the address insert for this row after a
                            ' failed party insert.
                            Continue Do
                        End Try

                        strSQL = "SELECT IDENT_CURRENT('Parties')"
                        cmdDest.CommandText = strSQL
                        ' Relies on IDENT_CURRENT in the same way as the grantor pass, directly
                        ' after StoreParty.
                        intPartyId = CInt(Val(cmdDest.ExecuteScalar & ""))
                    End If

                    If intPartyId > 0 AndAlso ((Not String.IsNullOrEmpty(strAddress1)) Or
                        (Not String.IsNullOrEmpty(strAddress2)) Or
                        (Not String.IsNullOrEmpty(strCity)) Or
                        (Not String.IsNullOrEmpty(strCityState)) Or
                        (Not String.IsNullOrEmpty(strState))) Then
                        ' write address record
                        Dim newPartyAddress As New PartyAddress
                        newPartyAddress.PartyID = intPartyId
                        newPartyAddress.Address1 = strAddress1
                        newPartyAddress.Address2 = strAddress2
                        newPartyAddress.City = If(Not String.IsNullOrEmpty(strCity), strCity, strCityState)
                        newPartyAddress.State = strState
                        newPartyAddress.Zip = strZip5

                        Try
                            ' write record to database
                            PartyAddresses.StorePartyAddress(newPartyAddress)
                        Catch ex As Exception
                            WriteConversionLog(intNewDocId, strDocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred writing grantee address", ConversionSections.Parties.ToString, "Exception")
                        End Try
                    End If
                Else
                    ' As in the grantor pass, strGranteeName is still empty at this point.
                    WriteConversionLog(0, strDocNumber, strGranteeName, String.Empty, String.Empty, String.Empty, "No document found for grantee", ConversionSections.Parties.ToString, "No Parent Record")
                End If
            End If
        Loop
        drSource.Close()

        ' Marks the end of both passes in the conversion log.
        WriteConversionLog(0, "", "", "", "", "", "Finished UCC parties", "Conversion", "End section")

        ' Only the commands are disposed, and both connections stay open for the caller.
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Builds one grantee Party for each distinct reception number and grantee pair whose document
    ''' exists and was recorded after the start date. The name stored is the one returned by
    ''' PartyTextCleaner.
    ''' </summary>
    Public Sub ConvertGrantees(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmdSource As New OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim adapter As New OdbcDataAdapter
        Dim drSource As OdbcDataReader
        Dim dt As New DataTable

        Dim lstParties As New List(Of Party)
        Dim strOldValue As String
        Dim strComment As String
        Dim strFieldName As String
        Dim intDocID As Integer
        Dim strDocNumber As String
        Dim strPartyName As String
        Dim intDepartmentID As Integer
        Dim strDepartment As String

        Dim strSelect As String
        Dim strWhere As String = String.Empty

        Dim strStartDate As String
        Dim dtStartDate As Nullable(Of Date)

        strDepartment = "RECORDER"
        ' Looked up from the RECORDER department. The document lookup below goes through GetKeyId,
        ' which is not passed this ID.
        intDepartmentID = GetDepartmentID(conDest, strDepartment)

        cmdSource.Connection = conSrc
        cmdDest.Connection = conDest

        ' Clears the module-level warning flag before this section runs.
        mWarning = False

        Dim prevPartyText As String = String.Empty

        Dim strStartDocNumber As String = frmMain.txtStartDoc.Text
        If Not String.IsNullOrEmpty(strStartDocNumber) Then
            strWhere = " WHERE RECM_RECEPTION_NUMBER > ?"
            ' Val turns the text into a number before it is bound to the positional "?" marker.
            cmdSource.Parameters.AddWithValue("StartDoc", Val(strStartDocNumber))
        End If

        strStartDate = frmMain.txtDate.Text
        dtStartDate = DateValue(strStartDate)

        ' DISTINCT collapses repeated pairs of reception number and grantee text, so each name is
        ' stored once per document. The ordering groups the rows by document.
        strSelect = "SELECT DISTINCT RECM_RECEPTION_NUMBER, RECM_GRANTEE FROM [RECMSTP.csv]" & strWhere & " ORDER BY RECM_RECEPTION_NUMBER, RECM_GRANTEE"
        cmdSource.CommandText = strSelect
        adapter.SelectCommand = cmdSource
        adapter.Fill(dt)

        ' go through source table
        drSource = cmdSource.ExecuteReader
        Do While drSource.Read

            ' get the dirty data we need
            Dim lstDirtyData As New List(Of DirtyFieldData)
            ' Each row's raw values are gathered as DirtyFieldData entries (document number, name,
            ' sort order, type) for PartyTextCleaner.
            Dim data As New DirtyFieldData
            Dim strField As String = "RECM_RECEPTION_NUMBER"
            strDocNumber = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drSource(strField)) Then
                    strDocNumber = Trim(drSource(strField))
                End If
            End If
            data.DataType = ConvertedDataType.String
            data.FieldName = "DocNumber"
            data.SingleValue = strDocNumber
            lstDirtyData.Add(data)

            intDocID = GetKeyId(conDest, strDocNumber)
            If intDocID = 0 Then
                ' Rows whose document number finds no key jump to the label at the end of the loop
                ' body without a log entry.
                GoTo GetNextGrantee
            End If

            ' The same nullable comparison as in ConvertUCCParties applies: a missing date on
            ' either side skips the row silently.
            Dim dtRecordDate = GetRecordDate(conDest, intDocID)

            If dtRecordDate > dtStartDate Then

                strField = "RECM_GRANTEE"
                strPartyName = String.Empty
                If Not String.IsNullOrEmpty(strField) Then
                    If Not IsDBNull(drSource(strField)) Then
                        strPartyName = Trim(drSource(strField))
                    End If
                End If
                data = New DirtyFieldData
                data.DataType = ConvertedDataType.String
                data.FieldName = "PartyName"
                data.SingleValue = strPartyName
                lstDirtyData.Add(data)

                ' The sort order comes from the destination for this document and the grantee type
                ' before the new party is stored.
                Dim intSort = GetPartySort(conDest, intDocID, PartyTypes.Grantee)
                data = New DirtyFieldData
                data.DataType = ConvertedDataType.Numeric
                data.FieldName = "SortOrder"
                data.SingleValue = intSort
                lstDirtyData.Add(data)

                data = New DirtyFieldData
                data.DataType = ConvertedDataType.Numeric
                data.FieldName = "PartyType"
                ' The dirty list carries PartyTypes.None, while the stored party is given
                ' PartyTypes.Grantee directly below.
                data.SingleValue = PartyTypes.None
                lstDirtyData.Add(data)

                ' Only PartyName is taken from the cleaned result. Sort order and type come from
                ' the local values.
                Dim cleanedUpParty = PartyTextCleaner.Clean(lstDirtyData)

                ' prepare for insert into Party table
                Dim newParty = New Party
                newParty.DocumentID = intDocID
                newParty.PartyName = cleanedUpParty.PartyName
                newParty.PartyType = PartyTypes.Grantee
                newParty.SortOrder = intSort
                lstParties.Add(newParty)

                ' The status shows the raw source name, not the cleaned one.
                UpdateStatus("Converting grantee " & strPartyName & " for doc " & strDocNumber, False)

                If intDocID > 0 Then
                    Try
                        ' write record to database
                        Parties.StoreParty(newParty)
                    Catch ex As Exception
                        ' The log entry is built and stored directly rather than through
                        ' WriteConversionLog. The inner exception is left empty, and the section
                        ' is the literal "Parties".
                        Dim strException = ex.Message
                        Dim strInnerException = String.Empty
                        strComment = "Exception occured writing Party record"
                        strFieldName = String.Empty
                        strOldValue = ""
                        Dim strSection = "Parties"
                        Dim strType = "Exception"
                        Dim newLog = New ConversionLog
                        newLog.DocID = intDocID
                        newLog.DocNumber = strDocNumber
                        newLog.Exception = strException
                        newLog.Type = strType
                        newLog.InnerException = String.Empty
                        newLog.OriginalValue = strOldValue
                        newLog.NewValue = String.Empty
                        newLog.Comment = strComment
                        newLog.ConversionSection = strSection
                        ConversionLogProvider.StoreConversionLog(newLog)
                    End Try
                End If

                ' Remembers the raw name of the last grantee handled in the date range.
                prevPartyText = strPartyName
            End If

' Target of the GoTo above. It sits at the end of the loop body, so jumping here moves straight on
' to the next source row.
GetNextGrantee:
        Loop
        drSource.Close()

        ' Marks the end of the grantee section in the conversion log.
        WriteConversionLog(0, "", "", "", "", "", "Finished grantees", "Conversion", "End section")

        ' As in ConvertUCCParties, only the commands are disposed, and the connections stay open
        ' for the caller.
        cmdSource.Dispose()
        cmdDest.Dispose()

    End Sub


End Module
