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

    ' Checks the parties stored and the ConversionLog rows written (other than the end of section).
    Private Shared Sub Stored(ByVal db As String, ByVal parties As String, ByVal logs As String)
        Assert.Equal(parties, PartyRows(db))
        Assert.Equal(logs, Text(db, "SELECT DocID, DocNumber, OriginalValue, NewValue, Comment, ConversionSection, Type FROM ConversionLog WHERE Type <> 'End section'"))
    End Sub

    ' Documents 6001 and 6002 keyed as DocIDs 1 and 2, and document 9 at book 1234 page 56.
    Private Shared Function RelatedDest() As String
        Dim db = Dest({}, "6001|1", "6002|2")
        Exec(db, "INSERT INTO DocInstruments (DocID, Book, Page) VALUES (9, '1234', '56')")
        Return db
    End Function

    Private Shared Function Related(ByVal db As String) As String
        Return Text(db, "SELECT DocID, RelatedDocID, RelatedBook, RelatedPage FROM RelatedDocs")
    End Function

    ' Runs the routine from the window and checks that it ran to its end.
    Private Shared Sub Run(ByVal routine As String, ByVal db As String, ByVal src As String, Optional ByVal cutoff As String = "",
                           Optional ByVal startDoc As String = "", Optional ByVal dataFile As String = "")
        Assert.Contains(routine & " finished", RunRoutine(routine, db, textFolder:=src, startDoc:=startDoc, cutoff:=cutoff, dataFile:=dataFile))
    End Sub

    <Fact>
    Public Sub UCCPartiesStoresSecuredPartiesAndDebtorsWithAddresses()
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2009-01-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,FIRST BANK,1,100 MAIN ST,SUITE 2,""DENVER, CO"",80202,1234", "1002,OLD BANK,1,,,,0,0"),
                            "UCCDBT.csv", Csv(DBT, "1001,JOHN DOE,2,PO BOX 9,,GREELEY CO,80631,0"))
        Run("ConvertUCCParties", db, src, cutoff:="1/1/2010")
        ' 1002 was recorded before the cutoff.
        Stored(db, "1|FIRST BANK|1|1;1|JOHN DOE|2|2", "0|1002|||No document found for grantor|Parties|No Parent Record")
        Assert.Equal("1|100 MAIN ST|SUITE 2|DENVER|CO|80202-1234;2|PO BOX 9||GREELEY|CO|80631", Text(db, "SELECT * FROM PartyAddresses ORDER BY PartyID"))
    End Sub

    <Fact>
    Public Sub GranteesStoresEachDistinctGranteeOnceInNameOrder()
        Dim db = Dest({"5001|2|2012-03-01", "5002|2|2009-01-01"}, "5001|1", "5002|2")
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "5001,SMITH JOHN,0,0,0,0", "5001,ADAMS ANN,0,0,0,0", "5001,ADAMS ANN,0,0,0,0", "5002,EARLY PARTY,0,0,0,0", "5003,NO KEY,0,0,0,0"))
        Run("ConvertGrantees", db, src, cutoff:="1/1/2010")
        Stored(db, "1|ADAMS ANN|2|1;1|SMITH JOHN|2|2", "")
    End Sub

    <Fact>
    Public Sub ERPartiesStoresGrantorsThenGranteesNumberedPerDocument()
        Dim db = Dest({}, "DOC1|1", "DOC2|2")
        Dim src = NewFolder("ER.csv", Csv(ER, "DOC1,2001,ANN,BOB", "DOC1,2001,AMY,", "DOC2,2002,CAL,DAN", "DOC9,2009,,EVE"))
        Run("ConvertERParties", db, src, dataFile:="ER.csv")
        Stored(db, "1|ANN|1|1;1|AMY|1|2;2|CAL|1|1;1|BOB|2|1;2|DAN|2|1", "0|2009|EVE||No document found for grantee|Parties|Parent record not found")
    End Sub

    <Fact>
    Public Sub UCCRelatedDocsLinksLaterFilingsToTheFirstOfTheirGroup()
        Dim db = Dest({}, "3001|1", "3002|2", "3005|5")
        Dim src = NewFolder("UCCMST.csv", Csv("UCMNBR,UCMINS,UCMDTF", "77,3003,20120105", "77,3001,20120101", "77,3002,20120102", "78,3004,20120101", "78,3005,20120102"))
        Run("ConvertUCCRelatedDocs", db, src)
        ' 3002 has a key and is linked by id, 3003 has none and is kept by number; 3004, the
        ' first of 78, has no key, so its group is passed over.
        Assert.Equal("1|2||;1|0|3003|", Text(db, "SELECT DocID, RelatedDocID, RelatedDocNumber, RelatedBook FROM RelatedDocs"))
    End Sub

    <Fact>
    Public Sub RelatedDocsLinksAssignReleaseAndCorrectBookPages()
        Dim db = RelatedDest()
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "6001,A,11110001,12340056,20000007,", "6002,B,11110002,0,,30000123"))
        Run("ConvertRelatedDocs", db, src)
        ' Book 1234 page 56 is document 9; the others are kept as book and page. An empty column
        ' is no reference.
        Assert.Equal("1|9||;1|0|2000|7;2|0|3000|123", Related(db))
    End Sub

    <Fact>
    Public Sub UCCRelatedDocThatCannotBeStoredIsLogged()
        Dim db = Dest({}, "3001|1", "3002|2")
        Exec(db, "DROP TABLE RelatedDocs")
        Run("ConvertUCCRelatedDocs", db, NewFolder("UCCMST.csv", Csv("UCMNBR,UCMINS,UCMDTF", "77,3001,20120101", "77,3002,20120102")))
        Assert.Equal("1|3002|Exception occurred writing related doc record|Related|Exception", Text(db, "SELECT DocID, DocNumber, Comment, ConversionSection, Type FROM ConversionLog WHERE Type <> 'End section'"))
    End Sub

    <Fact>
    Public Sub FromFileOpensItsFileAndEnds()
        Dim db = Dest({})
        Run("ConvertFromFile", db, NewFolder("JalleMex1996-2011.txt", Csv("A,B", "1,2")))
        Assert.Equal("", Text(db, "SELECT * FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub PartyNamesOver70AreCutAndLogged()
        ' UCC secured party: cut in the routine, logged with both names.
        Dim db = Dest({"1001|1|2012-03-01"})
        Run("ConvertUCCParties", db, NewFolder("UCCSCP.csv", Csv(SCP, "1001," & Long75 & ",1,,,,0,0"), "UCCDBT.csv", Csv(DBT)), cutoff:="1/1/2010")
        Stored(db, "1|" & Long75.Substring(0, 70) & "|1|1", "1|1001|" & Long75 & "|" & Long75.Substring(0, 70) & "|Truncating Grantor name|Parties|Truncation")
        ' Grantee: cut by PartyTextCleaner, which logs without the DocID.
        db = Dest({"5001|2|2012-03-01"}, "5001|1")
        Run("ConvertGrantees", db, NewFolder("RECMSTP.csv", Csv(RECM, "5001," & Long75 & ",0,0,0,0")), cutoff:="1/1/2010")
        Stored(db, "1|" & Long75.Substring(0, 70) & "|2|1", "0|5001|" & Long75 & "|" & Long75.Substring(0, 70) & "|Truncating party name|Parties|Truncation")
        ' ER grantor: cut in the routine, logged without the names.
        db = Dest({}, "DOC1|1")
        Run("ConvertERParties", db, NewFolder("ER.csv", Csv(ER, "DOC1,2001," & Long75 & ",")), dataFile:="ER.csv")
        Stored(db, "1|" & Long75.Substring(0, 70) & "|1|1", "1|2001|||Truncating grantor name|Parties|Truncation")
    End Sub

    <Fact>
    Public Sub CityAndStateSplitAtTheLastSpace()
        Dim db = Dest({"1001|1|2012-03-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,,,SALT LAKE CITY UTAH,0,0", "1001,B,2,,,SPRINGFIELD NOWHERE,0,0", "1001,C,3,,,DENVER,0,0"),
                            "UCCDBT.csv", Csv(DBT))
        Run("ConvertUCCParties", db, src, cutoff:="1/1/2010")
        ' A state name is looked up for its abbreviation; an unknown one leaves the whole text as the city.
        Assert.Equal("1|SALT LAKE CITY|UT;2|SPRINGFIELD NOWHERE|;3|DENVER|", Text(db, "SELECT PartyID, City, State FROM PartyAddresses ORDER BY PartyID"))
    End Sub

    <Fact>
    Public Sub SortOrderStartsAtOneForEachDocumentAndPartyType()
        ' One party a row, grantees listed first: each document's grantors and grantees count from 1.
        Dim db = Dest({}, "DOC1|1", "DOC2|2")
        Dim src = NewFolder("ER.csv", Csv(ER, "DOC1,2001,,BOB", "DOC1,2001,ANN,", "DOC1,2001,AMY,", "DOC2,2002,,DAN", "DOC2,2002,CAL,"))
        Run("ConvertERParties", db, src, dataFile:="ER.csv")
        Assert.Equal("1|ANN|1|1;1|AMY|1|2;2|CAL|1|1;1|BOB|2|1;2|DAN|2|1", PartyRows(db))
        ' A single document: its grantees also start at 1 after its grantors.
        db = Dest({}, "DOC1|1")
        Run("ConvertERParties", db, NewFolder("ER.csv", Csv(ER, "DOC1,2001,ANN,", "DOC1,2001,AMY,BOB")), dataFile:="ER.csv")
        Assert.Equal("1|ANN|1|1;1|AMY|1|2;1|BOB|2|1", PartyRows(db))
    End Sub

    <Fact>
    Public Sub StartNumberResumesARun()
        ' UCC parties: the one start number filters both the secured parties and the debtors.
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2012-03-01"})
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,,,,0,0", "1002,B,1,,,,0,0"), "UCCDBT.csv", Csv(DBT, "1001,C,1,,,,0,0", "1002,D,1,,,,0,0"))
        Run("ConvertUCCParties", db, src, cutoff:="1/1/2010", startDoc:="1001")
        Assert.Equal("2|B|1|1;2|D|2|1", PartyRows(db))
        ' Grantees: a document stored in part before the stop goes on after its last grantee.
        db = Dest({"5001|2|2012-03-01", "5002|2|2012-03-01"}, "5001|1", "5002|2")
        Exec(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (2, 'ADAMS ANN', 2, 1)")
        Run("ConvertGrantees", db, NewFolder("RECMSTP.csv", Csv(RECM, "5001,DONE,0,0,0,0", "5002,BAKER BEN,0,0,0,0", "5002,COLE CY,0,0,0,0")),
                   cutoff:="1/1/2010", startDoc:="5001")
        Assert.Equal("2|ADAMS ANN|2|1;2|BAKER BEN|2|2;2|COLE CY|2|3", PartyRows(db))
    End Sub

    <Fact>
    Public Sub RelatedDocsRunAgainAddsNoDuplicates()
        Dim db = RelatedDest()
        Dim src = NewFolder("RECMSTP.csv", Csv(RECM, "6001,A,1,12340056,0,0", "6002,B,2,0,20000007,123"))
        Run("ConvertRelatedDocs", db, src, startDoc:="6001")
        Assert.Equal("2|0|2000|7", Related(db))
        ' The whole file again: 6001 is added, 6002 is not stored twice, and 123 (not 8 long) never.
        Run("ConvertRelatedDocs", db, src)
        Assert.Equal("2|0|2000|7;1|9||", Related(db))
    End Sub

    <Fact>
    Public Sub AddressThatCannotBeStoredIsLoggedAndTheRunGoesOn()
        Dim db = Dest({"1001|1|2012-03-01", "1002|1|2012-03-01"})
        Exec(db, "DROP TABLE PartyAddresses")
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,1 MAIN,,,0,0", "1002,B,1,2 MAIN,,,0,0"), "UCCDBT.csv", Csv(DBT))
        Run("ConvertUCCParties", db, src, cutoff:="1/1/2010")
        Stored(db, "1|A|1|1;2|B|1|1", "1|1001|||Exception occurred writing grantor address|Parties|Exception;2|1002|||Exception occurred writing grantor address|Parties|Exception")
    End Sub

    ' A second party of the same sequence on a document, which the destination refuses: it is
    ' logged, and its address is not given to the party stored before it.
    <Fact>
    Public Sub PartyThatCannotBeStoredIsLoggedAndGetsNoAddress()
        Dim db = Dest({"1001|1|2012-03-01"})
        Exec(db, "CREATE UNIQUE INDEX PartySequence ON Parties (DocumentID, PartyType, SortOrder)")
        Dim src = NewFolder("UCCSCP.csv", Csv(SCP, "1001,A,1,1 MAIN,,,0,0", "1001,B,1,2 MAIN,,,0,0"), "UCCDBT.csv", Csv(DBT, "1001,C,1,3 MAIN,,,0,0", "1001,D,1,4 MAIN,,,0,0"))
        Run("ConvertUCCParties", db, src, cutoff:="1/1/2010")
        Stored(db, "1|A|1|1;1|C|2|1", "1|1001|||Exception occurred writing grantor record|Parties|Exception;1|1001|||Exception occurred writing grantee record|Parties|Exception")
        Assert.Equal("1|1 MAIN;2|3 MAIN", Text(db, "SELECT PartyID, Address1 FROM PartyAddresses ORDER BY PartyID"))
    End Sub

End Class
