''' <summary>
''' Helpers the conversion routines share: the status line, the conversion log, and lookups on
''' the destination database through the connection the routine passes in.
''' </summary>
Public Module GlobalMethods

    ''' <summary>
    ''' Shows the message in the status line. A phase message (isPhase) also goes to the log.
    ''' </summary>
    Public Sub UpdateStatus(ByVal msg As String, ByVal isPhase As Boolean)
        frmMain.lblStatus.Text = msg
        If isPhase Then frmMain.WriteLogEntry(msg)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Stores one ConversionLog row. A docID of Nothing stores no document id.
    ''' </summary>
    Public Sub WriteConversionLog(ByVal docID As Integer?, ByVal docNumber As String, ByVal originalValue As String,
                                  ByVal newValue As String, ByVal exception As String, ByVal innerException As String,
                                  ByVal comment As String, ByVal section As String, ByVal type As String)
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLog(New ConversionStorage.Domain.ConversionLog With {
            .DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue, .NewValue = newValue,
            .Exception = exception, .InnerException = innerException, .Comment = comment,
            .ConversionSection = section, .Type = type})
    End Sub

    ''' <summary>
    ''' Doubles single quotes, for text joined into SQL between quotes.
    ''' </summary>
    Public Function SqlSafe(ByVal value As String) As String
        Return (value & String.Empty).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Turns a source date into a short date of the current culture, as CDate and IsDate read
    ''' it: yyyyMMdd ("20140315"), MMddyyyy or MddYYYY ("03152014", "3152014"), or any text
    ''' IsDate accepts. Other text comes back unchanged.
    ''' </summary>
    Public Function FormatDateString(ByVal value As String) As String
        Dim s As String = Trim(value & String.Empty)
        Dim d As Date
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If s Like "#######" OrElse s Like "########" Then
            ' A month first never gives a year from 1800 on when read as yyyyMMdd.
            If s.Length = 8 AndAlso Date.TryParseExact(s, "yyyyMMdd", inv, Globalization.DateTimeStyles.None, d) AndAlso d.Year >= 1800 Then
                Return d.ToShortDateString
            End If
            If Date.TryParseExact(s.PadLeft(8, "0"c), "MMddyyyy", inv, Globalization.DateTimeStyles.None, d) Then
                Return d.ToShortDateString
            End If
        ElseIf IsDate(s) Then
            Return CDate(s).ToShortDateString
        End If
        Return value
    End Function

    Public Function GetMachineName() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' The last identity value of the table, i.e. the row a provider has just stored.
    ''' </summary>
    Public Function GetNewRecordID(ByVal con As SqlClient.SqlConnection, ByVal tableName As String) As Integer
        Return CInt(Val(Lookup(con, "SELECT IDENT_CURRENT(@p0)", tableName) & String.Empty))
    End Function

    ''' <summary>
    ''' The DocID that ConversionKey holds for a source key, or 0.
    ''' </summary>
    Public Function GetKeyId(ByVal con As SqlClient.SqlConnection, ByVal legacyKey As String) As Integer
        Return LookupID(con, "SELECT DocID FROM ConversionKey WHERE DocumentID = @p0", legacyKey)
    End Function

    Public Function GetDocID(ByVal con As SqlClient.SqlConnection, ByVal docNumber As String) As Integer
        Return LookupID(con, "SELECT DocID FROM Documents WHERE DocNumber = @p0", docNumber)
    End Function

    Public Function GetDocID(ByVal con As SqlClient.SqlConnection, ByVal docNumber As String, ByVal deptID As Integer) As Integer
        Return LookupID(con, "SELECT DocID FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, deptID)
    End Function

    Public Function GetDocID(ByVal con As SqlClient.SqlConnection, ByVal book As String, ByVal page As String) As Integer
        Return LookupID(con, "SELECT DocID FROM DocInstruments WHERE Book = @p0 AND Page = @p1", book, page)
    End Function

    Public Function GetDepartmentID(ByVal con As SqlClient.SqlConnection, ByVal deptName As String) As Integer
        Return LookupID(con, "SELECT DeptID FROM Departments WHERE DeptName = @p0", deptName)
    End Function

    Public Function GetDeptName(ByVal con As SqlClient.SqlConnection, ByVal deptID As Integer) As String
        Return Lookup(con, "SELECT DeptName FROM Departments WHERE DeptID = @p0", deptID) & String.Empty
    End Function

    Public Function GetDocNumber(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal deptID As Integer) As String
        Return Lookup(con, "SELECT DocNumber FROM Documents WHERE DocID = @p0 AND DepartmentID = @p1", docID, deptID) & String.Empty
    End Function

    ''' <summary>
    ''' The document's record date, or Nothing when it has none or does not exist.
    ''' </summary>
    Public Function GetRecordDate(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Date?
        Dim value As Object = Lookup(con, "SELECT RecDateTime FROM Documents WHERE DocID = @p0", docID)
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Return CDate(value)
    End Function

    Public Function GetDocNotes(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As String
        Return Lookup(con, "SELECT Notes FROM Documents WHERE DocID = @p0", docID) & String.Empty
    End Function

    Public Function GetDocPageCount(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer) As Integer
        Return LookupID(con, "SELECT Pages FROM Documents WHERE DocID = @p0", docID)
    End Function

    Public Function GetInstID(ByVal con As SqlClient.SqlConnection, ByVal name As String) As Integer
        Return LookupID(con, "SELECT InstrumentID FROM Instruments WHERE Name = @p0", name)
    End Function

    Public Function GetInstIDByCode(ByVal con As SqlClient.SqlConnection, ByVal code As String) As Integer
        Return LookupID(con, "SELECT InstrumentID FROM Instruments WHERE Code = @p0", code)
    End Function

    Public Function GetUserID(ByVal con As SqlClient.SqlConnection, ByVal userName As String) As Integer
        Return LookupID(con, "SELECT UserID FROM Users WHERE UserName = @p0", userName)
    End Function

    Public Function GetReceiptCount(ByVal con As SqlClient.SqlConnection) As Integer
        Return LookupID(con, "SELECT COUNT(*) FROM Receipts")
    End Function

    ''' <summary>
    ''' The id of a state given by name or abbreviation, or 0.
    ''' </summary>
    Public Function GetStateID(ByVal con As SqlClient.SqlConnection, ByVal state As String) As Integer
        Return LookupID(con, "SELECT StateID FROM States WHERE Abbreviation = @p0 OR Name = @p0", Trim(state & String.Empty))
    End Function

    ''' <summary>
    ''' The abbreviation of a state given by name or abbreviation, or "".
    ''' </summary>
    Public Function GetStateAbbrev(ByVal con As SqlClient.SqlConnection, ByVal state As String) As String
        Return Lookup(con, "SELECT Abbreviation FROM States WHERE Abbreviation = @p0 OR Name = @p0", Trim(state & String.Empty)) & String.Empty
    End Function

    Public Function GetRaceID(ByVal con As SqlClient.SqlConnection, ByVal race As String) As Integer
        Return LookupID(con, "SELECT RaceID FROM Races WHERE Name = @p0", race)
    End Function

    Public Function GetSubID(ByVal con As SqlClient.SqlConnection, ByVal name As String) As Integer
        Return LookupID(con, "SELECT SubdivisionID FROM Subdivisions WHERE Name = @p0", name)
    End Function

    Public Function GetSubIDByCode(ByVal con As SqlClient.SqlConnection, ByVal code As String) As Integer
        Return LookupID(con, "SELECT SubdivisionID FROM Subdivisions WHERE Code = @p0", code)
    End Function

    ''' <summary>
    ''' The sort order for the next party of this type on the document: one past the highest.
    ''' </summary>
    Public Function GetPartySort(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal partyType As Integer) As Integer
        Return LookupID(con, "SELECT MAX(SortOrder) FROM Parties WHERE DocumentID = @p0 AND PartyType = @p1", docID, partyType) + 1
    End Function

    ''' <summary>
    ''' True when the document already has this related-document row.
    ''' </summary>
    Public Function CheckRelatedDoc(ByVal con As SqlClient.SqlConnection, ByVal docID As Integer, ByVal relatedDocID As Integer,
                                    ByVal book As String, ByVal page As String) As Boolean
        Return LookupID(con, "SELECT COUNT(*) FROM RelatedDocs WHERE DocID = @p0 AND RelatedDocID = @p1 AND RelatedBook = @p2 AND RelatedPage = @p3",
                        docID, relatedDocID, book, page) > 0
    End Function

    Public Function GetTitleID(ByVal con As SqlClient.SqlConnection, ByVal titleNumber As String) As Integer
        Return LookupID(con, "SELECT ID FROM Titles WHERE Number = @p0", titleNumber)
    End Function

    Public Function GetTitleNumber(ByVal con As SqlClient.SqlConnection, ByVal titleID As Integer) As String
        Return Lookup(con, "SELECT Number FROM Titles WHERE ID = @p0", titleID) & String.Empty
    End Function

    ''' <summary>
    ''' The number of the title this one replaced, or "".
    ''' </summary>
    Public Function GetPriorTitle(ByVal con As SqlClient.SqlConnection, ByVal titleNumber As String) As String
        Return Lookup(con, "SELECT PriorTitle FROM Titles WHERE Number = @p0", titleNumber) & String.Empty
    End Function

    ' The first column of the first row of the query, whose values are @p0, @p1, ...
    Private Function Lookup(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cmd As New SqlClient.SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' The same as a number; no row or NULL gives 0.
    Private Function LookupID(ByVal con As SqlClient.SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Return CInt(Val(Lookup(con, sql, values) & String.Empty))
    End Function

End Module
