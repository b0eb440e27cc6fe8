''' <summary>
''' The ER export routines (modMain.ERDocuments, modMain.ERMapsLegalsAndRelatedDocs): documents, map documents, legals and related
''' documents from text files, run through the main window.
''' </summary>
Public Class ERTests

    ''' <summary>
    ''' Header row of the ER document source, with 18 columns. Each test row must carry 17 commas in
    ''' this order, and each line ends in vbLf, not vbCrLf.
    ''' </summary>
    Private Const DocHead As String = "InternalId,Doc#,DocDate,RecDate,Return1,Return2,Return3,Return4,CreatedBy,DocType,DocDesc,Consid# $,Notes,Remarks,#Pages,TotalFees,CreateDate,BookPage" & vbLf

    ''' <summary>
    ''' Base destination: the Recording department, two users and the WD instrument. Going by the
    ''' tests below, these get ID 1 for the department, CreatorID 2 for the second user and
    ''' InstrumentID 1 for the instrument. Statements in more run after these, so a test can drop
    ''' and rebuild a table or add rows that point at these IDs.
    ''' </summary>
    Private Shared Function Dest(ByVal ParamArray more() As String) As String
        Return NewDestination({"INSERT INTO Departments (DeptName) VALUES ('Recording')",
                               "INSERT INTO Users (UserName) VALUES ('docupro'), ('jsmith')",
                               "INSERT INTO Instruments (Name, Code, BookTypeID) VALUES ('WARRANTY DEED', 'WD', 1)"}.Concat(more).ToArray())
    End Function

    ''' <summary>
    ''' Writes DocHead plus the given lines to ER.csv in a fresh folder and runs ConvertERDocs on it
    ''' for the Recording department. It returns the routine's log lines, which the tests search
    ''' with Assert.Contains.
    ''' </summary>
    Private Shared Function RunDocs(ByVal db As String, ByVal lines As String) As List(Of String)
        Return RunRoutine("ConvertERDocs", db, textFolder:=NewFolder("ER.csv", DocHead & lines), dataFile:="ER.csv", department:="Recording")
    End Function

    <Fact>
    Public Sub ERDocsStoresTheFirstRowOfEachDocNumber()
        Dim db = Dest()
        ' The second DOC7 row repeats the first row's InternalId with empty fields. Together with
        ' the PAR9 row, it must leave exactly one stored document.
        Dim log = RunDocs(db, "DOC7,2004-0001,3/1/2004,3/5/2004 2:15:00 PM,JOHN DOE,1 MAIN ST,APT 2,SPRINGFIELD,jsmith,WD,WARRANTY DEED,1500.00,Note A,Rem B,2,,3/5/2004 3:00:00 PM,B:123 P:45" & vbLf &
                              "DOC7,2004-0001,,,,,,,,,,,,,,,," & vbLf &
                              "PAR9,2004-0009,3/1/2004,3/5/2004,,,,,,,WARRANTY DEED,,,,,,," & vbLf)
        Assert.Contains("ConvertERDocs finished", log)
        Dim d = Rows(db, "SELECT * FROM Documents")
        Assert.Equal(1, d.Count)
        Assert.Equal("2004-0001", d(0)("DocNumber"))
        Assert.Equal(#3/1/2004#, d(0)("DocDate"))
        ' The time of day in RecDate is kept. DateCreated comes from the CreateDate column, not
        ' from the record date.
        Assert.Equal(#3/5/2004 2:15:00 PM#, d(0)("RecDateTime"))
        Assert.Equal(#3/5/2004 3:00:00 PM#, d(0)("DateCreated"))
        Assert.Equal(1, d(0)("DepartmentID"))
        ' The CreatedBy value in the row matches the second user Dest inserts, so the expected
        ' creator ID is 2.
        Assert.Equal(2, d(0)("CreatorID"))
        Assert.Equal(1500D, CDec(d(0)("Consideration")))
        ' Notes and Remarks are joined by Environment.NewLine, and the remark gets a "REMARKS: "
        ' label.
        Assert.Equal("Note A" & Environment.NewLine & "REMARKS: Rem B", d(0)("Notes"))
        Assert.Equal(2, d(0)("Pages"))
        Assert.Equal({"JOHN DOE", "1 MAIN ST", "APT 2", "SPRINGFIELD"}, {d(0)("ReturnTo"), d(0)("ReturnAddress1"), d(0)("ReturnAddress2"), d(0)("ReturnCity")})
        Dim k = Rows(db, "SELECT * FROM ConversionKey")
        ' ConversionKey ties the new DocID to the row's InternalId, with "ER" as the attachment
        ' id.
        Assert.Equal({1, "DOC7", "ER"}, {k(0)("DocID"), k(0)("DocumentID"), k(0)("AttachmentID")})
        Dim ev = Rows(db, "SELECT Title, ItemID, ItemType FROM EventLog ORDER BY Title")
        Assert.Equal({"Converted", "Created"}, ev.Cast(Of DataRow).Select(Function(r) r("Title")))
        ' Both events point at document 1 with item type 2.
        Assert.All(ev.Cast(Of DataRow), Sub(r) Assert.Equal({1, 2}, {r("ItemID"), r("ItemType")}))
        Dim di = Rows(db, "SELECT * FROM DocInstruments")
        ' "B:123 P:45" is split into Book "123" and Page "45", both stored as text.
        Assert.Equal({1, 1, "123", "45"}, {di(0)("DocID"), di(0)("InstrumentID"), di(0)("Book"), di(0)("Page")})
        ' With TotalFees empty, no receipt is written.
        Assert.Equal(0, Scalar(db, "SELECT COUNT(*) FROM Receipts"))
    End Sub

    <Fact>
    Public Sub ERDocsStoresFeesAsAReceiptWithAnItemAndTwoTransactions()
        Dim db = Dest()
        ' A receipt CO000001 is stored first. The new receipt therefore gets ReceiptID 2, and the
        ' test expects the next number, CO000002.
        Exec(db, "INSERT INTO Receipts (ReceiptNumber, Amount) VALUES ('CO000001', 5)")
        RunDocs(db, "DOC1,2004-0002,,4/2/2004 9:00:00 AM,,,,,,WD,WARRANTY DEED,,,,1,25.00,,B:0 P:0" & vbLf)
        Dim rc = Rows(db, "SELECT * FROM Receipts WHERE ReceiptID = 2")
        Assert.Equal({"CO000002", #4/2/2004 9:00:00 AM#, 25D}, {rc(0)("ReceiptNumber"), rc(0)("ReceiptDateTime"), CDec(rc(0)("Amount"))})
        Dim ri = Rows(db, "SELECT * FROM ReceiptItems")
        Assert.Equal({1, 2, 1, 1, 25D}, {ri(0)("ReceiptItemID"), ri(0)("ReceiptID"), ri(0)("DocID"), ri(0)("InstrumentID"), CDec(ri(0)("ChargeTotal"))})
        ' Ordering by AccountID puts the Cash transaction (account 0, +25) ahead of the Charge
        ' (account 1, -25). The two amounts cancel out.
        Dim tr = Rows(db, "SELECT * FROM Transactions ORDER BY AccountID")
        Assert.Equal({2, 1, 1, 0, 25D, "Cash"}, {tr(0)("ReceiptID"), tr(0)("ReceiptItemID"), tr(0)("DocID"), tr(0)("AccountID"), CDec(tr(0)("Amount")), tr(0)("PaymentType")})
        Assert.Equal({2, 1, 1, 1, -25D, "Charge"}, {tr(1)("ReceiptID"), tr(1)("ReceiptItemID"), tr(1)("DocID"), tr(1)("AccountID"), CDec(tr(1)("Amount")), tr(1)("PaymentType")})
        ' A book and page of 0 are stored empty.
        Assert.Equal({"", ""}, {Scalar(db, "SELECT Book FROM DocInstruments"), Scalar(db, "SELECT Page FROM DocInstruments")})
    End Sub

    <Fact>
    Public Sub ERDocsCutsLongValuesToTheirColumnsAndAddsAMissingInstrumentOnce()
        Dim db = Dest()
        ' longName is 60 characters against the 50-character ReturnTo column. longDesc is also
        ' longer than 50, so it is cut when it becomes an instrument name.
        Dim longName = New String("R"c, 60), longDesc = "MEMORANDUM OF AGREEMENT AND DECLARATION OF COVENANTS RESTRICTIONS"
        Dim log = RunDocs(db, "DOC1,2004-0003,,,""" & longName & """,,,,,MEMORANDUM-AGREEMENT,""" & longDesc & """,,,,,,," & vbLf &
                              "DOC2,2004-0004,,,,,,,,MEMORANDUM-AGREEMENT,""" & longDesc & """,,,,,,," & vbLf)
        Assert.Equal(New String("R"c, 50), Scalar(db, "SELECT ReturnTo FROM Documents WHERE DocNumber = '2004-0003'"))
        Dim cl = Rows(db, "SELECT * FROM ConversionLog")
        ' Only the ReturnTo cut reaches ConversionLog. The instrument name cut shows up only in
        ' the run log checked below.
        Assert.Equal(1, cl.Count)
        Assert.Equal({"2004-0003", "Truncation", "Truncating ReturnTo", longName, New String("R"c, 50)}, {cl(0)("DocNumber"), cl(0)("Type"), cl(0)("Comment"), cl(0)("OriginalValue"), cl(0)("NewValue")})
        Dim inst = Rows(db, "SELECT * FROM Instruments WHERE InstrumentID > 1")
        Assert.Equal(1, inst.Count)
        ' The unknown DocType becomes the instrument code, cut to 15 characters:
        ' "MEMORANDUM-AGREEMENT" becomes "MEMORANDUM-AGRE".
        Assert.Equal({longDesc.Substring(0, 50), "MEMORANDUM-AGRE"}, {inst(0)("Name"), inst(0)("Code")})
        ' The second document finds the instrument added for the first, so both rows use
        ' InstrumentID 2 and only one instrument is added.
        Assert.Equal({2, 2}, Rows(db, "SELECT InstrumentID FROM DocInstruments").Cast(Of DataRow).Select(Function(r) r(0)))
        Assert.Contains("2004-0003> Instrument not found. Added new instrument " & longDesc.Substring(0, 50), log)
        ' A null record date becomes 1/1/1900.
        Assert.Equal(#1/1/1900#, Scalar(db, "SELECT RecDateTime FROM Documents WHERE DocNumber = '2004-0004'"))
    End Sub

    ''' <summary>
    ''' The rebuilt ReceiptItems table rejects a ChargeTotal of 100 or more, so DOC3's fee of 150.00
    ''' fails on insert.
    ''' </summary>
    <Fact>
    Public Sub ERDocsStoreFailureIsLoggedAndWhatHangsOnItsIdIsSkipped()
        ' Fees of 100 or more break a rule of the receipt items table.
        Dim db = Dest("DROP TABLE ReceiptItems",
                      "CREATE TABLE ReceiptItems (ReceiptItemID int IDENTITY(1,1) PRIMARY KEY, ReceiptID int, DocID int, InstrumentID int, ChargeTotal money CHECK (ChargeTotal < 100))")
        ' 2004-0002's created date (year 204) cannot be stored; its second row is not a new document.
        RunDocs(db, "DOC1,2004-0001,,4/2/2004,,,,,,WD,WARRANTY DEED,,,,1,25.00,,B:1 P:1" & vbLf &
                    "DOC2,2004-0002,,4/3/2004,,,,,,WD,WARRANTY DEED,,,,1,,4/3/0204,B:2 P:2" & vbLf &
                    "DOC2,2004-0002,,,,,,,,,,,,,,,," & vbLf &
                    "DOC3,2004-0003,,4/4/2004,,,,,,WD,WARRANTY DEED,,,,1,150.00,,B:3 P:3" & vbLf)
        ' DOC2 is never stored, so DOC3 takes DocID 2. IDs only go to documents that are stored.
        Assert.Equal({"1|2004-0001", "2|2004-0003"}, Values(db, "SELECT DocID, DocNumber FROM Documents ORDER BY DocID"))
        Assert.Equal({"1|DOC1", "2|DOC3"}, Values(db, "SELECT DocID, DocumentID FROM ConversionKey ORDER BY DocID"))
        ' Each stored document gets two events, and the failed DOC2 gets none.
        Assert.Equal({"1", "1", "2", "2"}, Values(db, "SELECT ItemID FROM EventLog ORDER BY ItemID"))
        ' DOC3 keeps its book and page even though its receipt item failed.
        Assert.Equal({"1|1|1", "2|3|3"}, Values(db, "SELECT DocID, Book, Page FROM DocInstruments ORDER BY DocID"))
        ' The failed document is logged under DocID 0, since it has no ID. DOC3's receipt failure
        ' is logged under its own DocID. DOC2's repeated row adds no second log entry.
        Assert.Equal({"0|2004-0002|Documents|Exception", "2|2004-0003|Documents|Exception"}, Values(db, "SELECT DocID, DocNumber, ConversionSection, Type FROM ConversionLog ORDER BY DocID"))
        ' 2004-0003's item was not stored, so it gets no transactions (not ones on 2004-0001's item).
        Assert.Equal({"1|1|1", "1|1|1"}, Values(db, "SELECT ReceiptItemID, DocID, ReceiptID FROM Transactions"))
    End Sub

    <Fact>
    Public Sub ERMapDataStoresADocumentPerMap()
        Dim db = Dest()
        ' The PLAT MAP instrument gets ID 2, and the maps reach it through DocDesc.
        Exec(db, "INSERT INTO Instruments (Name, Code) VALUES ('PLAT MAP', 'PM')")
        ' In these rows BookPage holds the page ("Page: 45") and DecBookPage holds the book
        ' ("Book: 7").
        Dim src = NewFolder("RioMapData.txt", "InternalId,MapId,RecDate,DocDesc,#Pages,BookPage,DecBookPage,DecRecep,MapType,MapName,DrawerPlatBook" & vbLf &
                                              "MAP1,M-100,6/1/1999 10:00:00 AM,PLAT MAP,3,Page: 45,Book: 7,5512,SUBDIVISION,ORIGINAL TOWN,D3" & vbLf &
                                              "MAP2,M-200,UNKNOWN,PLAT MAP,1,Page: 46,Book: 7,,,," & vbLf &
                                              "MAP3,,,,1,Page: 47,Book: 7,,,," & vbLf)
        ' Called without dataFile, unlike the other ER routines; the folder holds only
        ' RioMapData.txt.
        Dim log = RunRoutine("ConvertERMapData", db, textFolder:=src)
        Assert.Contains("ConvertERMapData finished", log)
        Dim d = Rows(db, "SELECT * FROM Documents")
        ' Maps take creator 1 and department 1, and Pages comes from #Pages.
        Assert.Equal({"M-100", #6/1/1999 10:00:00 AM#, 1, 3, 1}, {d(0)("DocNumber"), d(0)("RecDateTime"), d(0)("DepartmentID"), d(0)("Pages"), d(0)("CreatorID")})
        ' Notes are built from DecRecep, MapType, MapName and DrawerPlatBook, each with its own
        ' label, joined by newlines.
        Assert.Equal(String.Join(Environment.NewLine, "Dec Recep: 5512", "Map Type: SUBDIVISION", "Map Name: ORIGINAL TOWN", "Drawer Plat Book: D3"), d(0)("Notes"))
        Dim k = Rows(db, "SELECT * FROM ConversionKey")
        Assert.Equal({1, "MAP1", "ER"}, {k(0)("DocID"), k(0)("DocumentID"), k(0)("AttachmentID")})
        Assert.Equal(2L, CLng(Scalar(db, "SELECT COUNT(*) FROM EventLog WHERE ItemID = 1 AND ItemType = 2")))
        Dim di = Rows(db, "SELECT * FROM DocInstruments")
        ' Book "7" comes from DecBookPage and page "45" from BookPage.
        Assert.Equal({1, 2, "7", "45"}, {di(0)("DocID"), di(0)("InstrumentID"), di(0)("Book"), di(0)("Page")})
        ' A record date that is no date: the map is logged and nothing is stored for it. Empty map
        ' id, record date and description are stored empty.
        Assert.Equal({"1|M-100", "2|"}, Values(db, "SELECT DocID, DocNumber FROM Documents ORDER BY DocID"))
        ' MAP3's empty record date is stored as NULL. ERDocs instead stores 1/1/1900 for a null
        ' date.
        Assert.Equal({"2"}, Values(db, "SELECT DocID FROM Documents WHERE RecDateTime IS NULL"))
        Assert.Equal({"1|MAP1", "2|MAP3"}, Values(db, "SELECT DocID, DocumentID FROM ConversionKey ORDER BY DocID"))
        Assert.Equal({"1", "1", "2", "2"}, Values(db, "SELECT ItemID FROM EventLog ORDER BY ItemID"))
        ' MAP3 has no description, so it gets InstrumentID 0.
        Assert.Equal({"1|2|45", "2|0|47"}, Values(db, "SELECT DocID, InstrumentID, Page FROM DocInstruments ORDER BY DocID"))
        ' M-200's record date "UNKNOWN" is logged under DocID 0. It gets no document, key or
        ' events.
        Assert.Equal({"0|M-200|Documents|Exception"}, Values(db, "SELECT DocID, DocNumber, ConversionSection, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub ERLegalsStoresEachLegalWithItsSortRestartingPerDocument()
        ' The keys map DOC1 to DocID 11 and DOC2 to 12 without any Documents rows. DOC3 has no
        ' key, so its legal is not among the four stored.
        Dim db = Dest("INSERT INTO Subdivisions (Code, Name) VALUES ('OT', 'ORIGINAL TOWN')",
                      "INSERT INTO ConversionKey (DocID, DocumentID, AttachmentID) VALUES (11, 'DOC1', 'ER'), (12, 'DOC2', 'ER')")
        ' The rows of one document are not next to each other, yet LegalSort still counts 1, 2
        ' within each DocID. The last line has no trailing vbLf.
        Dim src = NewFolder("Legal.csv", "InternalId,Doc#,PlattedLegal,PLSSLegal,Mineral,Parcel,LegalRemarks" & vbLf &
                                         "DOC2,2004-0002,,12-3N-45W,,,NE4" & vbLf &
                                         "DOC1,2004-0001,Lot: 5 Block: 2 Sub: ORIGINAL TOWN,,,," & vbLf &
                                         "DOC3,2004-0003,,,M1,P1," & vbLf &
                                         "DOC1,2004-0001,,S: 12 T: 3N R: 45W,,," & vbLf &
                                         "DOC2,2004-0002,,PT OF NE4,,,")
        RunRoutine("ConvertERLegals", db, textFolder:=src, dataFile:="Legal.csv")
        Dim l = Rows(db, "SELECT * FROM Legals ORDER BY DocID, LegalSort")
        Assert.Equal(4, l.Count)
        ' "Lot: 5 Block: 2 Sub: ORIGINAL TOWN" gives Lot 5 and Block 2. The subdivision name is
        ' looked up to SubdivisionID 1.
        Assert.Equal({11, 1, 1, "5", "2", ""}, {l(0)("DocID"), l(0)("LegalSort"), l(0)("SubdivisionID"), l(0)("Lot"), l(0)("Block"), l(0)("Sec")})
        ' The labelled PLSS text fills Sec, Twp and Rge. With no subdivision, SubdivisionID is 0.
        Assert.Equal({11, 2, 0, "12", "3N", "45W"}, {l(1)("DocID"), l(1)("LegalSort"), l(1)("SubdivisionID"), l(1)("Sec"), l(1)("Twp"), l(1)("Rge")})
        ' The unlabelled "12-3N-45W" is taken apart too, and the LegalRemarks value NE4 goes into
        ' Notes.
        Assert.Equal({12, 1, "12", "3N", "45W", "NE4"}, {l(2)("DocID"), l(2)("LegalSort"), l(2)("Sec"), l(2)("Twp"), l(2)("Rge"), l(2)("Notes")})
        ' Legal text the cleaner cannot take apart is kept whole in the notes.
        Assert.Equal({12, 2, "", "PT OF NE4"}, {l(3)("DocID"), l(3)("LegalSort"), l(3)("Sec"), l(3)("Notes")})
    End Sub

    <Fact>
    Public Sub ERRelatedDocsLinksByNumberThenByBookAndPage()
        ' Only document 3 has a book and page (12, 34), so the book-and-page link can reach
        ' nothing else. DOC1 and DOC2 have keys; DOC9 has none.
        Dim db = Dest("INSERT INTO Documents (DocNumber) VALUES ('2004-0001'), ('2004-0002'), ('1990-0005')",
                      "INSERT INTO ConversionKey (DocID, DocumentID, AttachmentID) VALUES (1, 'DOC1', 'ER'), (2, 'DOC2', 'ER')",
                      "INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (3, 1, '12', '34')")
        Dim src = NewFolder("Rel.csv", "InternalId,Doc#,RelDoc#,RelBookPage" & vbLf &
                                       "DOC1,2004-0001,2004-0002," & vbLf &
                                       "DOC1,2004-0001,,B: 12 P: 34" & vbLf &
                                       "DOC2,2004-0002,1980-0001,B: 99 P: 1" & vbLf &
                                       "DOC2,2004-0002,,," & vbLf &
                                       "DOC9,2004-0009,1970-0001," & vbLf)
        Dim log = RunRoutine("ConvertERRelatedDocs", db, textFolder:=src, dataFile:="Rel.csv")
        ' Sorting RelatedDocID descending puts DOC1's book-and-page link (3) before its number
        ' link (2).
        Dim r = Rows(db, "SELECT * FROM RelatedDocs ORDER BY DocID, RelatedDocID DESC")
        ' DOC2's row with no number and no book/page stores nothing. DOC9 has no key and is only
        ' logged.
        Assert.Equal(3, r.Count)
        ' When the related document is found, its number, book and page are stored empty.
        Assert.Equal({1, 3, "", "", ""}, {r(0)("DocID"), r(0)("RelatedDocID"), r(0)("RelatedDocNumber"), r(0)("RelatedBook"), r(0)("RelatedPage")})
        Assert.Equal({1, 2, "", "", ""}, {r(1)("DocID"), r(1)("RelatedDocID"), r(1)("RelatedDocNumber"), r(1)("RelatedBook"), r(1)("RelatedPage")})
        ' When no related document is found, RelatedDocID is 0 and the number, book and page are
        ' kept as given.
        Assert.Equal({2, 0, "1980-0001", "99", "1"}, {r(2)("DocID"), r(2)("RelatedDocID"), r(2)("RelatedDocNumber"), r(2)("RelatedBook"), r(2)("RelatedPage")})
        Assert.Contains("DocNumber 2004-0009 no document found for related doc 1970-0001.", log)
    End Sub

End Class
