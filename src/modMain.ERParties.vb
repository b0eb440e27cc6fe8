' Copies grantor and grantee names from a source ODBC data file, named in the main form's data
' file text box, into party records for documents already present in the destination database.
' ConvertERParties reads the file twice, once per party type, with rows sorted by InternalId. It
' resolves each InternalId to a destination document id through GetKeyId and stores one party per
' non-blank name through the ConversionStorage party controller. Names are cut to 70 characters,
' and truncations, store failures and rows with no matching document become conversion log entries
' instead of stopping the run. ConvertFromFile queries a fixed source file and reads every column
' of it into a table.
Partial Module modMain

    ''' <summary>
    ''' Both passes share the same source command and the same sort-order counter, and the grantee
    ''' pass starts only after the grantor reader is closed, so each document gets its grantors
    ''' numbered from 1 and then its grantees numbered from 1.
    ''' </summary>
    Public Sub ConvertERParties(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        'This procedure adds parties for ER documents

        Dim cmdSrc As New Odbc.OdbcCommand, strSQL As String, cmdDest As New SqlClient.SqlCommand, daSrc As New Odbc.OdbcDataAdapter, rsSrc As Odbc.OdbcDataReader
        Dim dt As New DataTable, strDataFile As String

        Dim intCount As Integer

        Dim strDocNumber As String, iDocID As Integer
        Dim strGrantor As String, iSortOrder As Integer
        Dim p As ConversionStorage.Domain.Party, log As ConversionStorage.Domain.ConversionLog

        Dim strGrantee As String
        Dim strLastFileNo As String

        'Get the name of the source data file
        strDataFile = frmMain.txtDataFile.Text

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        'Grantor parties
        strSQL = "SELECT [InternalId], [Doc#], [Grantor] FROM [" & strDataFile & "] ORDER BY [InternalId]"
        cmdSrc.CommandText = strSQL
        daSrc.SelectCommand = cmdSrc
        daSrc.Fill(dt)
        intCount = dt.Rows.Count

        rsSrc = cmdSrc.ExecuteReader()
        strLastFileNo = String.Empty

        Do While rsSrc.Read()

            ' GetKeyId maps the source InternalId to a destination document id, and the lookup
            ' runs for every row, including rows whose grantor is blank.
            Dim internalID As String = Trim(rsSrc("internalId"))
            iDocID = GetKeyId(conDest, internalID)

            strDocNumber = String.Empty
            If Not IsDBNull(rsSrc("Doc#")) Then strDocNumber = Trim(rsSrc("Doc#"))

            strGrantor = String.Empty
            If Not IsDBNull(rsSrc("Grantor")) Then
                strGrantor = Trim(rsSrc("Grantor"))
            End If

            'Trap for grantors that exceed field length
            If strGrantor.Length > 70 Then
                strGrantor = strGrantor.Substring(0, 70)

                log = New ConversionStorage.Domain.ConversionLog
                With log
                    .DocID = iDocID
                    .ConversionSection = "Parties"
                    .DocNumber = strDocNumber
                    .Exception = String.Empty
                    .Comment = "Truncating grantor name"
                    .InnerException = String.Empty
                    .Type = "Truncation"
                    .NewValue = String.Empty
                    .OriginalValue = String.Empty
                End With
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)
            End If

            UpdateStatus("Converting Parties for Doc " & strDocNumber, False)

            'Check for blank
            If Not String.IsNullOrEmpty(strGrantor) Then
                'If we are starting a new document then set party order to 1
                If internalID <> strLastFileNo Then
                    iSortOrder = 0
                End If
                iSortOrder = iSortOrder + 1
                'Save the last document number and ID
                strLastFileNo = internalID

                ' A positive id is taken as a matched document; any other value is logged as a
                ' missing parent with the name kept in OriginalValue, and no party is stored for
                ' that row.
                If iDocID > 0 Then
                    p = New ConversionStorage.Domain.Party
                    With p
                        .DocumentID = iDocID
                        .PartyName = strGrantor
                        .PartyType = ConversionStorage.Domain.PartyTypes.Grantor
                        .SortOrder = iSortOrder
                    End With

                    ' Only a failure inside StoreParty is caught here; it is logged with the
                    ' exception message and the loop moves on to the next row, so one bad record
                    ' does not end the conversion.
                    Try
                        ConversionStorage.DataController.Parties.StoreParty(p)
                    Catch ex As Exception

                        log = New ConversionStorage.Domain.ConversionLog
                        With log
                            .DocID = iDocID
                            .ConversionSection = "Parties"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred writing grantor record"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)

                    End Try

                Else
                    log = New ConversionStorage.Domain.ConversionLog
                    With log
                        .DocID = iDocID
                        .ConversionSection = "Parties"
                        .DocNumber = strDocNumber
                        .Exception = String.Empty
                        .Comment = "No document found for grantor"
                        .InnerException = String.Empty
                        .Type = "Parent record not found"
                        .NewValue = String.Empty
                        .OriginalValue = strGrantor
                    End With
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)
                End If
            End If
        Loop
        ' The reader must be closed before the same command executes again for the grantee pass,
        ' since an OdbcCommand cannot run while its own reader is still open.
        rsSrc.Close()

        strSQL = "SELECT [InternalId], [Doc#], [Grantee] FROM [" & strDataFile & "] ORDER BY [InternalId]"
        cmdSrc.CommandText = strSQL
        daSrc.SelectCommand = cmdSrc
        daSrc.Fill(dt)

        rsSrc = cmdSrc.ExecuteReader()
        ' Clearing the last id makes the first named grantee of each document restart at order 1,
        ' no matter how many grantors that document received.
        strLastFileNo = String.Empty

        Do While rsSrc.Read()

            Dim internalID As String = Trim(rsSrc("internalId"))
            iDocID = GetKeyId(conDest, internalID)

            strDocNumber = String.Empty
            If Not IsDBNull(rsSrc("Doc#")) Then strDocNumber = Trim(rsSrc("Doc#"))

            strGrantee = String.Empty
            If Not IsDBNull(rsSrc("Grantee")) Then
                strGrantee = Trim(rsSrc("Grantee"))
            End If

            'Trap for grantees that exceed field length
            If strGrantee.Length > 70 Then
                strGrantee = strGrantee.Substring(0, 70)

                log = New ConversionStorage.Domain.ConversionLog
                With log
                    .DocID = iDocID
                    .ConversionSection = "Parties"
                    .DocNumber = strDocNumber
                    .Exception = String.Empty
                    .Comment = "Truncating grantee name"
                    .InnerException = String.Empty
                    .Type = "Truncation"
                    .NewValue = String.Empty
                    .OriginalValue = String.Empty
                End With
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)
            End If

            UpdateStatus("Converting Parties for Doc " & strDocNumber, False)

            'Check for blank
            If Not String.IsNullOrEmpty(strGrantee) Then
                'If we are starting a new document then set party order to 1
                If internalID <> strLastFileNo Then
                    iSortOrder = 0
                End If
                iSortOrder = iSortOrder + 1
                'Save the last document number and ID
                strLastFileNo = internalID

                ' Grantees follow the same match rule as grantors: an id that is not positive
                ' produces a parent-not-found log entry holding the grantee name instead of a
                ' party record.
                If iDocID > 0 Then
                    p = New ConversionStorage.Domain.Party
                    With p
                        .DocumentID = iDocID
                        .PartyName = strGrantee
                        .PartyType = ConversionStorage.Domain.PartyTypes.Grantee
                        .SortOrder = iSortOrder
                    End With

                    Try
                        ConversionStorage.DataController.Parties.StoreParty(p)
                    Catch ex As Exception

                        log = New ConversionStorage.Domain.ConversionLog
                        With log
                            .DocID = iDocID
                            .ConversionSection = "Parties"
                            .DocNumber = strDocNumber
                            .Exception = ex.Message
                            .Comment = "Exception occurred writing grantee record"
                            .InnerException = String.Empty
                            .Type = "Exception"
                            .NewValue = String.Empty
                            .OriginalValue = String.Empty
                        End With
                        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)

                    End Try

                Else
                    log = New ConversionStorage.Domain.ConversionLog
                    With log
                        .DocID = iDocID
                        .ConversionSection = "Parties"
                        .DocNumber = strDocNumber
                        .Exception = String.Empty
                        .Comment = "No document found for grantee"
                        .InnerException = String.Empty
                        .Type = "Parent record not found"
                        .NewValue = String.Empty
                        .OriginalValue = strGrantee
                    End With
                    ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(log)
                End If
            End If
        Loop
        rsSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Selects every column of a fixed file name over the same ODBC connection, fills a table with
    ''' all its rows, and then opens a reader over the same query.
    ''' </summary>
    Public Sub ConvertFromFile(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdSrc As New Odbc.OdbcCommand, strSQL As String, cmdDest As New SqlClient.SqlCommand, daSrc As New Odbc.OdbcDataAdapter, rsSrc As Odbc.OdbcDataReader
        Dim dt As New DataTable


        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim intCount As Integer
        strSQL = "SELECT * FROM [JalleMex1996-2011.txt]"
        cmdSrc.CommandText = strSQL
        daSrc.SelectCommand = cmdSrc
        daSrc.Fill(dt)
        intCount = dt.Rows.Count

        rsSrc = cmdSrc.ExecuteReader()

    End Sub

End Module
