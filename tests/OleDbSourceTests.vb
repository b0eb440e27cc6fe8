''' <summary>
''' The routines that read an OLE DB source (SQLOLEDB): ConvertSubUnits, ConvertLegals,
''' ConvertCollateral and ConvertRelatedDocsRB, each on source tables of its own on the stand-in.
''' </summary>
Public Class OleDbSourceTests

    ''' <summary>
    ''' SUBDIVP rows are matched to destination Subdivisions by SubCode with its leading zeros
    ''' dropped: '0042' finds code '42', the second subdivision added, so its units carry
    ''' SubdivisionID 2.
    ''' </summary>
    Private Const SubdivP As String = "CREATE TABLE SUBDIVP (SubCode nvarchar(10), Category nvarchar(5), Value nvarchar(200), SubdivisionName nvarchar(100))"
    Private Const Items As String = "CREATE TABLE tblTransactionItem (TransactionItemId int, InstrumentNumber nvarchar(20), DocLink nvarchar(20), RecordDate datetime)"
    ''' <summary>
    ''' In the test below, the xx columns are filled in but do not show in the expected output:
    ''' xxCity 'TOWN' still leaves CityID 0.
    ''' </summary>
    Private Const DocLegal As String = "CREATE TABLE tblDocLegal (TransactionItemId int, xxInstrumentNumber nvarchar(20), xxCity nvarchar(50), Subdivision nvarchar(100), Block nvarchar(20), Lot nvarchar(50), PropertySection nvarchar(20), Township nvarchar(20), Range nvarchar(20), LegalDescription nvarchar(max), SubdivisionComment nvarchar(max))"

    ''' <summary>
    ''' The query casts Lot to int so that lots sort by number. That works only because every lot
    ''' these tests expect is numeric.
    ''' </summary>
    Private Shared Function Units(ByVal dest As String) As List(Of String)
        Return Values(dest, "SELECT SubdivisionID, Block, Lot, Notes FROM SubdivisionUnits ORDER BY SubdivisionID, Block, CAST(Lot AS int)")
    End Function

    <Fact>
    Public Sub SubUnitsExpandALotRange()
        Dim src = Source(SubdivP, "INSERT INTO SUBDIVP VALUES ('0042', '01', '1   5   8   R', 'OAK HILLS')")
        Dim dest = NewDestination("INSERT INTO Subdivisions (Code, Name) VALUES ('7', 'ELM'), ('42', 'OAK HILLS')")
        Dim log = RunRoutine("ConvertSubUnits", dest, srcData:=src)
        Assert.Contains("ConvertSubUnits finished", log)
        ' '1   5   8   R' reads as block 1, lots 5 to 8 and status R. One row is made for each
        ' lot, so there are four rows, and R becomes the note REPLAT.
        Assert.Equal({"2|1|5|REPLAT", "2|1|6|REPLAT", "2|1|7|REPLAT", "2|1|8|REPLAT"}, Units(dest))
        ' The only ConversionLog row is the end-of-section marker, so a well-formed range logs
        ' nothing.
        Assert.Equal({"Finished Subdivision Units|End section"}, Values(dest, "SELECT Comment, Type FROM ConversionLog"))
    End Sub

    ' Several 13-character entries in one value: a block range (one row per block), a lot range
    ' written inside the lot field, a status other than R or V kept as it is, a block range that
    ' is not numeric (logged, skipped); rows of category 00, a listed code or a ",/" value are left out.
    <Fact>
    Public Sub SubUnitsUnpackEntriesAndRanges()
        ' The first value is three 13-character entries. '2-3 7       V' is blocks 2 to 3 with lot
        ' 7 and status V. '4   1-3     X' is block 4 with lots 1 to 3 and status X. 'A-C 9
        ' R' has a block range that is not a number.
        Dim src = Source(SubdivP, "INSERT INTO SUBDIVP VALUES ('7', '01', '2-3 7       V4   1-3     XA-C 9       R', 'ELM'), " &
                         "('7', '00', '9   9       R', 'ELM'), ('0012', '01', '9   9       R', 'ELM'), ('7', '02', '9   1,2/3   R', 'ELM')")
        Dim dest = NewDestination("INSERT INTO Subdivisions (Code, Name) VALUES ('7', 'ELM')")
        Dim log = RunRoutine("ConvertSubUnits", dest, srcData:=src)
        ' The message is prefixed with the subdivision name, ELM, taken from the source row.
        Assert.Contains("ELM > Unable to parse range of block entry text A-C", log)
        ' All five rows belong to ELM, SubdivisionID 1. V turns into VACATED, X is stored
        ' unchanged, and the A-C entry adds no row.
        Assert.Equal({"1|2|7|VACATED", "1|3|7|VACATED", "1|4|1|X", "1|4|2|X", "1|4|3|X"}, Units(dest))
    End Sub

    <Fact>
    Public Sub LegalsOneRecordPerSourceRow()
        ' 'OAK HILLS 12' is resolved by its trailing number to code '12', the second subdivision,
        ' so SubdivisionID is 2 even though that subdivision is named 'OAK'.
        Dim src = Source(Items, DocLegal, "INSERT INTO tblTransactionItem VALUES (5, 'R-5', NULL, '3/1/2012')",
                         "INSERT INTO tblDocLegal VALUES (5, 'R-5', 'TOWN', 'OAK HILLS 12', '4', '7', '', '2N', '68W', 'EAST HALF', 'CORNER')")
        ' This ConversionKey row maps TransactionItemId 5 to DocID 55, which is the DocID the
        ' expected Legals row carries.
        Dim dest = NewDestination("INSERT INTO Subdivisions (Code, Name) VALUES ('9', 'ELM'), ('12', 'OAK')", "INSERT INTO ConversionKey VALUES (55, '5', 'RECORDER')")
        Dim log = RunRoutine("ConvertLegals", dest, srcData:=src)
        Assert.Contains("ConvertLegals finished", log)
        ' Legal is LegalDescription, then a newline, then SubdivisionComment behind the
        ' 'SUBDIVISION COMMENT: ' prefix. LegalSort starts at 1.
        Assert.Equal({"55|2|0|4|7||2N|68W||EAST HALF" & Environment.NewLine & "SUBDIVISION COMMENT: CORNER|1"},
                     Values(dest, "SELECT DocID, SubdivisionID, CityID, Block, Lot, Sec, Twp, Rge, Legal, Notes, LegalSort FROM Legals"))
    End Sub

    ' Lists in Lot or PropertySection split on ",", "&" (and "*" dropped) into one record each; a
    ' field over its length is blanked and logged as a truncation; lists in both give one blank
    ' record and an Invalid Entry log; a subdivision found by name when its code is unknown.
    <Fact>
    Public Sub LegalsSplitListsAndLogCuts()
        Dim src = Source(Items, DocLegal, "INSERT INTO tblTransactionItem VALUES (1, 'R-1', NULL, '3/1/2012'), (2, 'R-2', NULL, '3/1/2012'), (3, 'R-3', NULL, '3/1/2012')",
                         "INSERT INTO tblDocLegal VALUES (1, 'R-1', NULL, 'OAK 99', 'ABCD', '1&2*, 3', '12', '2N', '68W', 'D1', NULL), " &
                         "(2, 'R-2', NULL, NULL, '4', 'LOT 12345 X', '1,2', '2N', '68W', NULL, NULL), (3, 'R-3', NULL, NULL, '4', '1,2', '3,4', '2N', '68W', 'D3', NULL)")
        Dim dest = NewDestination("INSERT INTO Subdivisions (Code, Name) VALUES ('5', 'OAK')", "INSERT INTO ConversionKey VALUES (11, '1', 'RECORDER'), (12, '2', 'RECORDER'), (13, '3', 'RECORDER')")
        RunRoutine("ConvertLegals", dest, srcData:=src)
        ' Item 1 gives lots 1, 2 and 3, each with Sec 12 and a blanked Block. Item 2 gives
        ' sections 1 and 2 with Block 4 and a blanked Lot. Item 3 gives one record in which even
        ' Block '4' is blank.
        Assert.Equal({"11|1|1||1|12", "11|1|2||2|12", "11|1|3||3|12", "12|0|1|4||1", "12|0|2|4||2", "13|0|1|||"},
                     Values(dest, "SELECT DocID, SubdivisionID, LegalSort, Block, Lot, Sec FROM Legals ORDER BY DocID, LegalSort"))
        ' OriginalValue names the field and its text. InnerException holds the row's
        ' LegalDescription, which is empty where that column is NULL.
        Assert.Equal({"11|R-1|Truncation|Block: ABCD. |D1", "12|R-2|Truncation|Lot: LOT 12345 X. |", "13|R-3|Invalid Entry||D3"},
                     Values(dest, "SELECT DocID, DocNumber, Type, OriginalValue, InnerException FROM ConversionLog ORDER BY DocID"))
    End Sub

    ''' <summary>
    ''' The Instruments rows map InstrumentID 1 to code '1', 2 to '15' and 3 to '2'. In these tests,
    ''' source documents with DepartmentID 2 are the UCC ones.
    ''' </summary>
    Private Const Titles As String = "CREATE TABLE Documents (DocID int, DocNumber nvarchar(20), DepartmentID int, TitleNumber nvarchar(20), FileNumber nvarchar(20), UCCDesc nvarchar(100)); " &
        "CREATE TABLE DocInstruments (DocID int, InstrumentID int); CREATE TABLE Instruments (InstrumentID int, Code nvarchar(5)); " &
        "CREATE TABLE Titles (Number nvarchar(20), [Year] nvarchar(4), Make1 nvarchar(20), Model nvarchar(20), Vin nvarchar(20)); " &
        "INSERT INTO Instruments VALUES (1, '1'), (2, '15'), (3, '2')"

    <Fact>
    Public Sub CollateralFromTheTitleOfAUccDocument()
        ' TitleNumber 'AB12345678' has no dash, yet it finds title 'AB-12345678'. The expected row
        ' shows Model stored in Notes as 'Model: F150'.
        Dim src = Source(Titles, "INSERT INTO Documents VALUES (7, 'U100', 2, 'AB12345678', NULL, 'TRUCK')", "INSERT INTO DocInstruments VALUES (7, 1)",
                         "INSERT INTO Titles VALUES ('AB-12345678', '1999', 'FORD', 'F150', '1FTVIN')")
        Dim dest = NewDestination("INSERT INTO Departments (DeptName) VALUES ('RECORDER'), ('UCC')")
        Dim log = RunRoutine("ConvertCollateral", dest, srcData:=src)
        Assert.Contains("ConvertCollateral finished", log)
        Assert.Equal({"7|1999|FORD|Model: F150|1FTVIN"}, Values(dest, "SELECT DocID, Yr, Make, Notes, VIN FROM Collateral"))
    End Sub

    <Fact>
    Public Sub CollateralThatCannotBeStoredIsLogged()
        Dim src = Source(Titles, "INSERT INTO Documents VALUES (7, 'U100', 2, 'AB-1', NULL, '')", "INSERT INTO DocInstruments VALUES (7, 1)",
                         "INSERT INTO Titles VALUES ('AB-1', '1999', 'FORD', NULL, 'V1')")
        ' Dropping the Collateral table makes the write fail. The failure lands in ConversionLog
        ' under the Documents section.
        Dim dest = NewDestination("INSERT INTO Departments (DeptName) VALUES ('RECORDER'), ('UCC')", "DROP TABLE Collateral")
        RunRoutine("ConvertCollateral", dest, srcData:=src)
        Assert.Equal({"7|Exception occurred writing collateral record|Documents|Exception"}, Values(dest, "SELECT DocID, Comment, ConversionSection, Type FROM ConversionLog WHERE Type <> 'End section'"))
    End Sub

    ' The start number resumes after that document; only UCC documents of instrument code 1 or
    ' 15 whose title number has a dash (or gets one) are looked up.
    <Fact>
    Public Sub CollateralResumesAfterTheStartDocument()
        ' With startDoc U100, document 1 is skipped. Document 3 has code '2', 'IJ4' has no dash,
        ' and document 5 is in department 1, so only document 2 remains.
        Dim src = Source(Titles, "INSERT INTO Documents VALUES (1, 'U100', 2, 'CD-1', NULL, ''), (2, 'U200', 2, 'EF-2', NULL, ''), (3, 'U300', 2, 'GH-3', NULL, ''), " &
                         "(4, 'U400', 2, 'IJ4', NULL, ''), (5, 'U500', 1, 'KL-5', NULL, '')", "INSERT INTO DocInstruments VALUES (1, 1), (2, 2), (3, 3), (4, 1), (5, 1)",
                         "INSERT INTO Titles VALUES ('CD-1', '2001', 'A', NULL, 'V1'), ('EF-2', '2002', 'B', NULL, 'V2'), ('GH-3', '2003', 'C', NULL, 'V3'), " &
                         "('IJ4', '2004', 'D', NULL, 'V4'), ('KL-5', '2005', 'E', NULL, 'V5')")
        Dim dest = NewDestination("INSERT INTO Departments (DeptName) VALUES ('RECORDER'), ('UCC')")
        RunRoutine("ConvertCollateral", dest, srcData:=src, startDoc:="U100")
        ' Model is NULL here, so Notes comes out empty rather than carrying the 'Model: ' prefix.
        Assert.Equal({"2|2002|B||V2"}, Values(dest, "SELECT DocID, Yr, Make, Notes, VIN FROM Collateral"))
    End Sub

    <Fact>
    Public Sub RelatedDocsFollowTheDocLink()
        ' Item 1 has no link. Item 2 links R-1, which is keyed as 101. Item 3 links ZZ-9, which is
        ' not present. Item 4 links R-2 but has no ConversionKey row of its own.
        Dim src = Source(Items, "INSERT INTO tblTransactionItem VALUES (1, 'R-1', NULL, '1/5/2012'), (2, 'R-2', 'R-1', '1/6/2012'), " &
                         "(3, 'R-3', 'ZZ-9', '1/7/2012'), (4, 'R-4', 'R-2', '1/8/2012')")
        Dim dest = NewDestination("INSERT INTO ConversionKey VALUES (101, '1', 'RECORDER'), (102, '2', 'RECORDER'), (103, '3', 'RECORDER')")
        Dim log = RunRoutine("ConvertRelatedDocsRB", dest, srcData:=src)
        Assert.Contains("ConvertRelatedDocsRB finished", log)
        ' Item 4 is only logged, not stored, and the text after 'related doc' is empty.
        Assert.Contains("DocNumber R-4 no document found for related doc .", log)
        ' An unmatched link is kept as RelatedDocID 0 with its number. The three release flags are
        ' stored as False.
        Assert.Equal({"102|101|||||False|False|False", "103|0|ZZ-9||||False|False|False"}, Values(dest, "SELECT DocID, RelatedDocID, RelatedDocNumber, RelatedBook, RelatedPage, RelatedVolCert, " &
                                                                           "PartialRelease, FullRelease, Released FROM RelatedDocs ORDER BY DocID"))
    End Sub

    ' Both routines take the source rows from 12/10/2011 on: legals from that day (>=), links
    ' only after it (>).
    <Fact>
    Public Sub HardCodedCutoffDates()
        ' Item 1 falls before the cutoff and is read by neither routine. Item 2, at midnight on
        ' 12/10/2011, is read by the legals routine only. Item 3 is read by both.
        Dim src = Source(Items, DocLegal, "INSERT INTO tblTransactionItem VALUES (1, 'R-1', 'R-9', '12/9/2011 4:00 PM'), (2, 'R-2', 'R-9', '12/10/2011'), (3, 'R-3', 'R-9', '12/11/2011')",
                         "INSERT INTO tblDocLegal (TransactionItemId, Lot) VALUES (1, '1'), (2, '2'), (3, '3')")
        Dim dest = NewDestination("INSERT INTO ConversionKey VALUES (101, '1', 'RECORDER'), (102, '2', 'RECORDER'), (103, '3', 'RECORDER')")
        RunRoutine("ConvertLegals", dest, srcData:=src)
        RunRoutine("ConvertRelatedDocsRB", dest, srcData:=src)
        ' Legals come only from items 2 and 3, even though tblDocLegal has rows for all three
        ' items.
        Assert.Equal({"102|2", "103|3"}, Values(dest, "SELECT DocID, Lot FROM Legals ORDER BY DocID"))
        ' Only item 3 links to R-9. The unmatched number is stored as text.
        Assert.Equal({"103|R-9"}, Values(dest, "SELECT DocID, RelatedDocNumber FROM RelatedDocs"))
    End Sub

End Class
