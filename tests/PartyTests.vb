' Parties and related documents: ConvertUCCParties, ConvertGrantees, ConvertERParties,
' ConvertUCCRelatedDocs, ConvertRelatedDocs and ConvertFromFile, run from the main window.
Public Class PartyTests

    Private Const SCP = "UCSPIN,UCSPNM,UCSPSQ,UCSPA1,UCSPA2,UCSPCT,UCSPZP,UCSPZ4"
    Private Const DBT = "UCDBIN,UCDBNM,UCDBSQ,UCDBA1,UCDBA2,UCDBCT,UCDBZP,UCDBZ4"
    Private Const RECM = "RECM_RECEPTION_NUMBER,RECM_GRANTEE,RECM_BOOK_PAGE,RECM_ASSIGN_BOOK_PAGE,RECM_RELEASE_BOOK_PAGE,RECM_CORRECT_BOOK_PAGE"
    Private Const ER = "InternalId,Doc#,Grantor,Grantee"
    Private Shared ReadOnly Long75 As String = New String("N"c, 70) & "TAILS"

    ' A destination with the UCC and RECORDER departments, Utah, documents "DocNumber|DeptID|RecDateTime"
    ' (DocIDs 1, 2, ... in order) and ConversionKey rows "DocumentID|DocID".
    Private Shared Function Dest(ByVal docs() As String, ParamArray keys() As String) As String
        Dim db = NewDestination("INSERT INTO Departments (DeptName) VALUES ('UCC'), ('RECORDER')",
                                "INSERT INTO States (Name, Abbreviation) VALUES ('Utah', 'UT')")
        For Each d In docs
            Exec(db, "INSERT INTO Documents (DocNumber, DepartmentID, RecDateTime) VALUES (@p0, @p1, @p2)", d.Split("|"c)(0), CInt(d.Split("|"c)(1)), CDate(d.Split("|"c)(2)))
        Next
        For Each k In keys
            Exec(db, "INSERT INTO ConversionKey (DocumentID, DocID) VALUES (@p0, @p1)", k.Split("|"c)(0), CInt(k.Split("|"c)(1)))
        Next
        Return db
    End Function

    Private Shared Function Csv(ParamArray lines() As String) As String
        Return String.Join(vbLf, lines) & vbLf
    End Function

    ' The rows of a query, columns joined by "|" and rows by ";".
    Private Shared Function Text(ByVal db As String, ByVal sql As String) As String
        Return String.Join(";", Rows(db, sql).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    Private Shared Function PartyRows(ByVal db As String) As String
        Return Text(db, "SELECT DocumentID, PartyName, PartyType, SortOrder FROM Parties ORDER BY PartyID")
    End Function

    Private Shared Function LogRows(ByVal db As String) As String
        Return Text(db, "SELECT DocID, DocNumber, OriginalValue, NewValue, Comment, ConversionSection, Type FROM ConversionLog WHERE Type <> 'End section'")
    End Function

    <Fact>
    Public Sub UCCPartiesStoresSecuredPartiesAndDebtorsWithAddresses()
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2009-01-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,FIRST BANK,1,100 MAIN ST,SUITE 2,""DENVER, CO"",80202,1234", "1002,OLD BANK,1,,,,0,0"),
                            "UCCDBT.csv", Csv(DBT, "1001,JOHN DOE,2,PO BOX 9,,GREELEY CO,80631,0"))
        Dim log = RunRoutine("ConvertUCCParties", db, textFolder:=src, cutoff:="1/1/2010")
        Assert.Contains("ConvertUCCParties finished", log)
        Assert.Equal("1|FIRST BANK|1|1;1|JOHN DOE|2|2", PartyRows(db))
        Assert.Equal("1|100 MAIN ST|SUITE 2|DENVER|CO|80202-1234;2|PO BOX 9||GREELEY|CO|80631", Text(db, "SELECT * FROM PartyAddresses ORDER BY PartyID"))
        ' 1002 was recorded before the cutoff.
        Assert.Equal("0|1002|||No document found for grantor|Parties|No Parent Record", LogRows(db))
    End Sub

    <Fact>
    Public Sub GranteesStoresEachDistinctGranteeOnceInNameOrder()
        Dim db = Dest({"5001|2|2012-03-01", "5002|2|2009-01-01"}, "5001|1", "5002|2")
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "5001,SMITH JOHN,0,0,0,0", "5001,ADAMS ANN,0,0,0,0", "5001,ADAMS ANN,0,0,0,0", "5002,EARLY PARTY,0,0,0,0", "5003,NO KEY,0,0,0,0"))
        Dim log = RunRoutine("ConvertGrantees", db, textFolder:=src, cutoff:="1/1/2010")
        Assert.Contains("ConvertGrantees finished", log)
        Assert.Equal("1|ADAMS ANN|2|1;1|SMITH JOHN|2|2", PartyRows(db))
        Assert.Equal("", LogRows(db))
    End Sub

    <Fact>
    Public Sub ERPartiesStoresGrantorsThenGranteesNumberedPerDocument()
        Dim db = Dest({}, "DOC1|1", "DOC2|2")
        Dim src = NewFolder("ER.csv", Csv(ER, "DOC1,2001,ANN,BOB", "DOC1,2001,AMY,", "DOC2,2002,CAL,DAN", "DOC9,2009,,EVE"))
        Dim log = RunRoutine("ConvertERParties", db, textFolder:=src, dataFile:="ER.csv")
        Assert.Contains("ConvertERParties finished", log)
        Assert.Equal("1|ANN|1|1;1|AMY|1|2;2|CAL|1|1;1|BOB|2|1;2|DAN|2|1", PartyRows(db))
        Assert.Equal("0|2009|EVE||No document found for grantee|Parties|Parent record not found", LogRows(db))
    End Sub

    <Fact>
    Public Sub UCCRelatedDocsLinksLaterFilingsToTheFirstOfTheirGroup()
        Dim db = Dest({}, "3001|1", "3002|2", "3005|5")
        Dim src = NewFolder("UCCMST.csv", Csv("UCMNBR,UCMINS,UCMDTF", "77,3003,20120105", "77,3001,20120101", "77,3002,20120102", "78,3004,20120101", "78,3005,20120102"))
        Dim log = RunRoutine("ConvertUCCRelatedDocs", db, textFolder:=src)
        Assert.Contains("ConvertUCCRelatedDocs finished", log)
        ' 3002 has a key and is linked by id, 3003 has none and is kept by number; 3004, the
        ' first of 78, has no key, so its group is passed over.
        Assert.Equal("1|2||;1|0|3003|", Text(db, "SELECT DocID, RelatedDocID, RelatedDocNumber, RelatedBook FROM RelatedDocs"))
    End Sub

    <Fact>
    Public Sub RelatedDocsLinksAssignReleaseAndCorrectBookPages()
        Dim db = Dest({}, "6001|1", "6002|2")
        Exec(db, "INSERT INTO DocInstruments (DocID, Book, Page) VALUES (9, '1234', '56')")
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "6001,A,11110001,12340056,20000007,0", "6002,B,11110002,0,0,30000123"))
        Dim log = RunRoutine("ConvertRelatedDocs", db, textFolder:=src)
        Assert.Contains("ConvertRelatedDocs finished", log)
        ' Book 1234 page 56 is document 9; the others are kept as book and page.
        Assert.Equal("1|9||;1|0|2000|7;2|0|3000|123", Text(db, "SELECT DocID, RelatedDocID, RelatedBook, RelatedPage FROM RelatedDocs"))
    End Sub

    <Fact>
    Public Sub FromFileOpensItsFileAndEnds()
        Dim db = Dest({})
        Dim log = RunRoutine("ConvertFromFile", db, textFolder:=NewFolder("JalleMex1996-2011.txt", Csv("A,B", "1,2")))
        Assert.Equal({"Starting ConvertFromFile", "ConvertFromFile finished"}, log)
        Assert.Equal("", Text(db, "SELECT * FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub PartyNamesOver70AreCutAndLogged()
        ' UCC secured party: cut in the routine, logged with both names.
        Dim db = Dest({"1001|1|2012-03-01"})
        RunRoutine("ConvertUCCParties", db, textFolder:=NewFolder("UCCSCP.csv", Csv(SCP, "1001," & Long75 & ",1,,,,0,0"), "UCCDBT.csv", Csv(DBT)), cutoff:="1/1/2010")
        Assert.Equal("1|" & Long75.Substring(0, 70) & "|1|1", PartyRows(db))
        Assert.Equal("1|1001|" & Long75 & "|" & Long75.Substring(0, 70) & "|Truncating Grantor name|Parties|Truncation", LogRows(db))
        ' Grantee: cut by PartyTextCleaner, which logs without the DocID.
        db = Dest({"5001|2|2012-03-01"}, "5001|1")
        RunRoutine("ConvertGrantees", db, textFolder:=NewFolder("RECMSTP.csv", Csv(RECM, "5001," & Long75 & ",0,0,0,0")), cutoff:="1/1/2010")
        Assert.Equal("1|" & Long75.Substring(0, 70) & "|2|1", PartyRows(db))
        Assert.Equal("0|5001|" & Long75 & "|" & Long75.Substring(0, 70) & "|Truncating party name|Parties|Truncation", LogRows(db))
        ' ER grantor: cut in the routine, logged without the names.
        db = Dest({}, "DOC1|1")
        RunRoutine("ConvertERParties", db, textFolder:=NewFolder("ER.csv", Csv(ER, "DOC1,2001," & Long75 & ",")), dataFile:="ER.csv")
        Assert.Equal("1|" & Long75.Substring(0, 70) & "|1|1", PartyRows(db))
        Assert.Equal("1|2001|||Truncating grantor name|Parties|Truncation", LogRows(db))
    End Sub

    <Fact>
    Public Sub CityAndStateSplitAtTheLastSpace()
        Dim db = Dest({"1001|1|2012-03-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,,,SALT LAKE CITY UTAH,0,0", "1001,B,2,,,SPRINGFIELD NOWHERE,0,0", "1001,C,3,,,DENVER,0,0"),
                            "UCCDBT.csv", Csv(DBT))
        RunRoutine("ConvertUCCParties", db, textFolder:=src, cutoff:="1/1/2010")
        ' A state name is looked up for its abbreviation; an unknown one leaves the whole text as the city.
        Assert.Equal("1|SALT LAKE CITY|UT;2|SPRINGFIELD NOWHERE|;3|DENVER|", Text(db, "SELECT PartyID, City, State FROM PartyAddresses ORDER BY PartyID"))
    End Sub

    <Fact>
    Public Sub SortOrderStartsAtOneForEachDocumentAndPartyType()
        ' One party a row, grantees listed first: each document's grantors and grantees count from 1.
        Dim db = Dest({}, "DOC1|1", "DOC2|2")
        Dim src = NewFolder("ER.csv", Csv(ER, "DOC1,2001,,BOB", "DOC1,2001,ANN,", "DOC1,2001,AMY,", "DOC2,2002,,DAN", "DOC2,2002,CAL,"))
        RunRoutine("ConvertERParties", db, textFolder:=src, dataFile:="ER.csv")
        Assert.Equal("1|ANN|1|1;1|AMY|1|2;2|CAL|1|1;1|BOB|2|1;2|DAN|2|1", PartyRows(db))
        ' A single document: its grantees also start at 1 after its grantors.
        db = Dest({}, "DOC1|1")
        RunRoutine("ConvertERParties", db, textFolder:=NewFolder("ER.csv", Csv(ER, "DOC1,2001,ANN,", "DOC1,2001,AMY,BOB")), dataFile:="ER.csv")
        Assert.Equal("1|ANN|1|1;1|AMY|1|2;1|BOB|2|1", PartyRows(db))
    End Sub

    <Fact>
    Public Sub StartNumberResumesARun()
        ' UCC parties: the one start number filters both the secured parties and the debtors.
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2012-03-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,,,,0,0", "1002,B,1,,,,0,0"), "UCCDBT.csv", Csv(DBT, "1001,C,1,,,,0,0", "1002,D,1,,,,0,0"))
        RunRoutine("ConvertUCCParties", db, textFolder:=src, cutoff:="1/1/2010", startDoc:="1001")
        Assert.Equal("2|B|1|1;2|D|2|1", PartyRows(db))
        ' Grantees: a document stored in part before the stop goes on after its last grantee.
        db = Dest({"5001|2|2012-03-01", "5002|2|2012-03-01"}, "5001|1", "5002|2")
        Exec(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (2, 'ADAMS ANN', 2, 1)")
        RunRoutine("ConvertGrantees", db, textFolder:=NewFolder("RECMSTP.csv", Csv(RECM, "5001,DONE,0,0,0,0", "5002,BAKER BEN,0,0,0,0", "5002,COLE CY,0,0,0,0")),
                   cutoff:="1/1/2010", startDoc:="5001")
        Assert.Equal("2|ADAMS ANN|2|1;2|BAKER BEN|2|2;2|COLE CY|2|3", PartyRows(db))
    End Sub

    <Fact>
    Public Sub RelatedDocsRunAgainAddsNoDuplicates()
        Dim db = Dest({}, "6001|1", "6002|2")
        Exec(db, "INSERT INTO DocInstruments (DocID, Book, Page) VALUES (9, '1234', '56')")
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "6001,A,1,12340056,0,0", "6002,B,2,0,20000007,123"))
        RunRoutine("ConvertRelatedDocs", db, textFolder:=src, startDoc:="6001")
        Assert.Equal("2|0|2000|7", Text(db, "SELECT DocID, RelatedDocID, RelatedBook, RelatedPage FROM RelatedDocs"))
        ' The whole file again: 6001 is added, 6002 is not stored twice, and 123 (not 8 long) never.
        RunRoutine("ConvertRelatedDocs", db, textFolder:=src)
        Assert.Equal("2|0|2000|7;1|9||", Text(db, "SELECT DocID, RelatedDocID, RelatedBook, RelatedPage FROM RelatedDocs"))
    End Sub

    <Fact>
    Public Sub AddressThatCannotBeStoredIsLoggedAndTheRunGoesOn()
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2012-03-01"})
        Exec(db, "DROP TABLE PartyAddresses")
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,1 MAIN,,,0,0", "1002,B,1,2 MAIN,,,0,0"), "UCCDBT.csv", Csv(DBT))
        Dim log = RunRoutine("ConvertUCCParties", db, textFolder:=src, cutoff:="1/1/2010")
        Assert.Contains("ConvertUCCParties finished", log)
        Assert.Equal("1|A|1|1;2|B|1|1", PartyRows(db))
        Assert.Equal("1|1001|||Exception occurred writing grantor address|Parties|Exception;2|1002|||Exception occurred writing grantor address|Parties|Exception", LogRows(db))
    End Sub

End Class
