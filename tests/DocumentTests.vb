''' <summary>
''' The document and receipt routines (modMain.vb, UpdateBookPage of modMain.SubUnitsAndBookPages.vb, modMain.Documents.vb)
''' run from the main window on small text-file sources, and the rules they rest on.
''' </summary>
Public Class DocumentTests

    Private Const MstHead As String = "RECM_RECEPTION_NUMBER,RECM_DOCUMENT_DATE,RECM_AMOUNT,RECM_RECEPTION_DATE,RECM_BOOK_PAGE,RECM_DOCUMENT_CODE,RECM_DOCUMENT_TYPE,RECM_REMARKS,RECM_LEGAL_SW"
    Private Const ImgHead As String = "RECI_RECEPTION_NUMBER,RECI_NUMBER_OF_PAGES,RECI_BOOK,RECI_PAGE,RECI_DOCUMENT_CODE,RECI_DOCUMENT_TYPE,RECI_RECEPTION_DATE,RECI_RECEPTION_TIME,RECI_AM_PM,RECI_RECEIVED_FROM,RECI_DELIVER_TO,RECI_ADDRESS_1,RECI_CITY_STATE_ZIP"

    ' A destination with the departments (RECORDER 1, UCC 2) and the instrument the routines look
    ' up, and the documents given as number, department, record date, notes; each with its
    ' ConversionKey row and a DocInstruments row of instrument 1.
    Private Function Dest(ByVal ParamArray docs()() As Object) As String
        Dim db = NewDestination("INSERT INTO Departments (DeptName) VALUES ('RECORDER'), ('UCC')",
                                "INSERT INTO Instruments (Name, Code) VALUES ('WARRANTY DEED', 'WD')")
        For Each d In docs
            Exec(db, "INSERT INTO Documents (DocNumber, DepartmentID, RecDateTime, Notes) VALUES (@p0, @p1, @p2, @p3)", d(0), d(1), CDate(d(2)), d(3))
            Exec(db, "INSERT INTO ConversionKey (DocID, DocumentID, AttachmentID) SELECT MAX(DocID), @p0, 'RECORDER' FROM Documents", d(0))
            Exec(db, "INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) SELECT MAX(DocID), 1, '', '' FROM Documents")
        Next
        Return db
    End Function

    Private Function Csv(ByVal ParamArray lines() As String) As String
        Return String.Join(vbCrLf, lines) & vbCrLf
    End Function

    ' The rows of a query as text: values joined by ",", rows by "|", dates as yyyy-MM-dd HH:mm:ss.
    Private Function Text(ByVal db As String, ByVal sql As String) As String
        Return String.Join("|", Rows(db, sql).Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd HH:mm:ss"), CStr(v & ""))))))
    End Function

    <Fact>
    Public Sub ConvertDocs_StoresDocumentKeyEventsBookPageAndRemarks()
        Dim src = NewFolder("RECMSTP.csv", Csv(MstHead, "1001,3152021,12550,3162021,1230045,WD,WARRANTY DEED,SEE PLAT,0", "1002,12012020,95,12022020,,WD,WARRANTY DEED,LOT 4,1"),
                            "RECIMGP.csv", Csv(ImgHead, "1001,3,,,WD,WARRANTY DEED,20210316,915,AM,TITLE CO,JOHN DOE,1 MAIN ST,DENVER CO 80202", "1002,2,77,12,WD,WARRANTY DEED,20201202,1130,PM,,,,"))
        Dim db = Dest()
        Assert.Contains("ConvertDocs finished", RunRoutine("ConvertDocs", db, textFolder:=src, cutoff:="1/1/2000"))
        ' MDDYYYY and MMDDYYYY document dates, YYYYMMDD reception dates with HMM/HHMM and AM/PM,
        ' amounts over 100 in cents; the remark of legal switch 0 joins the notes, switch 1 not.
        Assert.Equal("1001,2021-03-15 00:00:00,2021-03-16 09:15:00,1,125.5000,DOCUMENT TYPE: WARRANTY DEED" & Environment.NewLine & "SEE PLAT,3,JOHN DOE,1 MAIN ST,DENVER CO 80202|" &
                     "1002,2020-12-01 00:00:00,2020-12-02 23:30:00,1,95.0000,DOCUMENT TYPE: WARRANTY DEED,2,,,",
                     Text(db, "SELECT DocNumber, DocDate, RecDateTime, DepartmentID, Consideration, Notes, Pages, ReturnTo, ReturnAddress1, ReturnCity FROM Documents ORDER BY DocID"))
        Assert.Equal("1,1001,RECORDER|2,1002,RECORDER", Text(db, "SELECT * FROM ConversionKey"))
        Assert.Equal("Converted,1,2|Created,1,2|Converted,2,2|Created,2,2", Text(db, "SELECT Title, ItemID, ItemType FROM EventLog"))
        ' Book and page from RECM_BOOK_PAGE (last four digits the page), else from the image row.
        Assert.Equal("1,1,123,45|2,1,77,12", Text(db, "SELECT * FROM DocInstruments"))
        Assert.Equal("TITLE CO|", Text(db, "SELECT ReceivedFrom FROM Documents ORDER BY DocID"))
    End Sub

    <Fact>
    Public Sub ConvertDocs_ResumesAfterStartNumberAndLogsDocumentsUpToTheCutoff()
        ' 1003 has no image row: its record date comes from RECM_RECEPTION_DATE, before the cutoff.
        ' The month 13 of 1002's document date is no date and stores none.
        Dim src = NewFolder("RECMSTP.csv", Csv(MstHead, "1001,3152021,0,3152021,,WD,WARRANTY DEED,OLD,0", "1002,13012021,0,3152021,,WD,WARRANTY DEED,NEW,0", "1003,1011999,0,1021999,,WD,WARRANTY DEED,,0"),
                            "RECIMGP.csv", Csv(ImgHead, "1002,1,,,,,20210315,1000,AM,,,,"))
        Dim db = Dest()
        RunRoutine("ConvertDocs", db, textFolder:=src, cutoff:="1/2/1999", startDoc:="1001")
        Assert.Equal("1002,,2021-03-15 10:00:00,DOCUMENT TYPE: WARRANTY DEED" & Environment.NewLine & "NEW", Text(db, "SELECT DocNumber, DocDate, RecDateTime, Notes FROM Documents"))
        Assert.Equal("1003,Document 1003 was previously converted,Doc Exists|,Finished documents,End section", Text(db, "SELECT DocNumber, Comment, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub ConvertDocs_CutsTextAtItsColumnLengthAndLogsTheCut()
        Dim long60 = New String("A"c, 50) & "BCDEFGHIJK"
        Dim src = NewFolder("RECMSTP.csv", Csv(MstHead, "1001,3152021,0,3152021,,WD,WARRANTY DEED,,1"),
                            "RECIMGP.csv", Csv(ImgHead, "1001,1,,,,,20210315,1000,AM,," & long60 & ",1 MAIN ST,C" & long60))
        Dim db = Dest()
        RunRoutine("ConvertDocs", db, textFolder:=src, cutoff:="1/1/2000")
        Assert.Equal(long60.Substring(0, 50) & ",C" & long60.Substring(0, 49), Text(db, "SELECT ReturnTo, ReturnCity FROM Documents"))
        ' The routine's own cut logs under the new DocID; the cleaner's (the city) under 0.
        Assert.Equal("1,1001," & long60 & "," & long60.Substring(0, 50) & ",Truncating ReturnTo,Documents,Truncation|" &
                     "0,1001,C" & long60 & ",C" & long60.Substring(0, 49) & ",Truncating ReturnCity,Documents,Truncation",
                     Text(db, "SELECT DocID, DocNumber, OriginalValue, NewValue, Comment, ConversionSection, Type FROM ConversionLog WHERE Type = 'Truncation' ORDER BY DocID DESC"))
    End Sub

    <Fact>
    Public Sub ConvertDocNotes_AppendsLegalRemarksToDocumentsAfterTheCutoff()
        Dim src = NewFolder("RECMSTP.csv", Csv("RECM_RECEPTION_NUMBER,RECM_REMARKS,RECM_LEGAL_SW", "1001,LOT 1 BLK 2,1", "1001,LOT 3 BLK 2,1", "1002,NOT LEGAL,0", "1003,LOT 9,1", "1004,OLD,1"))
        Dim db = Dest({"1001", 1, "3/1/2021", Nothing}, {"1002", 1, "3/1/2021", "X"}, {"1003", 1, "3/1/2021", "DOCUMENT TYPE: DEED"}, {"1004", 1, "3/1/1999", "Y"})
        RunRoutine("ConvertDocNotes", db, textFolder:=src, cutoff:="1/1/2000")
        Assert.Equal("LEGAL REMARKS: LOT 1 BLK 2" & Environment.NewLine & "LOT 3 BLK 2|X|DOCUMENT TYPE: DEED" & Environment.NewLine & "LEGAL REMARKS: LOT 9|Y", Text(db, "SELECT Notes FROM Documents ORDER BY DocID"))
    End Sub

    <Fact>
    Public Sub ConvertUCCReceipts_WritesReceiptItemAndTransactionsPerFee()
        ' Dates YYYYMMDD, MMDDYYYY and MDDYYYY; an empty receipt number takes the document number,
        ' one of more than 7 characters stays as it is; a zero fee is skipped.
        Dim src = NewFolder("UCCRCT.csv", Csv("UCRINS,UCRCPT,UCRDTF,UCRTPD", "2001,4512,20210316,15.5", "2002,,03172021,7", "2003,123456789,3182021,8", "2004,5,20210318,0"))
        Dim db = Dest({"2001", 2, "3/1/2021", Nothing}, {"2002", 2, "3/1/2021", Nothing}, {"2003", 2, "3/1/2021", Nothing}, {"2004", 2, "3/1/2021", Nothing})
        RunRoutine("ConvertUCCReceipts", db, textFolder:=src, cutoff:="1/1/2000")
        Assert.Equal("1,U0004512,2021-03-16 00:00:00,15.5000,False|2,U0002002,2021-03-17 00:00:00,7.0000,False|3,123456789,2021-03-18 00:00:00,8.0000,False",
                     Text(db, "SELECT ReceiptID, ReceiptNumber, ReceiptDateTime, Amount, Void FROM Receipts"))
        Assert.Equal("1|2|3|", Text(db, "SELECT ReceiptID FROM Documents ORDER BY DocID"))
        Assert.Equal("1,1,1,1,15.5000|2,2,2,1,7.0000|3,3,3,1,8.0000", Text(db, "SELECT * FROM ReceiptItems"))
        Assert.Equal("1,1,1,1,-15.5000,Charge|1,1,1,0,15.5000,Cash|2,2,2,1,-7.0000,Charge|2,2,2,0,7.0000,Cash|3,3,3,1,-8.0000,Charge|3,3,3,0,8.0000,Cash",
                     Text(db, "SELECT * FROM Transactions"))
    End Sub

    <Fact>
    Public Sub ConvertReceipts_PadsNumbersReadsTimesAndVoidsAfterTheStartNumber()
        ' Times HMMSS and HHMMSS; four digits give midnight; "Y" voids; 1000 is before the start.
        Dim src = NewFolder("RECFEEP.csv", Csv("RFEE_RECEPTION_NUMBER,RFEE_RECEIPT_NUMBER,RFEE_RECORDED_DATE,RFEE_RECORDED_TIME,RFEE_VOID_SWITCH,RFEE_FEES",
                                               "1000,1,3162021,93015,N,3", "1001,987,3162021,93015,N,40", "1002,12345678,03172021,143005,Y,12.25", "1003,,20210318,0930,,5"))
        Dim db = Dest({"1000", 1, "3/1/2021", Nothing}, {"1001", 1, "3/1/2021", Nothing}, {"1002", 1, "3/1/2021", Nothing}, {"1003", 1, "3/1/2021", Nothing})
        RunRoutine("ConvertReceipts", db, textFolder:=src, cutoff:="1/1/2000", startDoc:="1000")
        Assert.Equal("C0000987,2021-03-16 09:30:15,40.0000,False,2|12345678,2021-03-17 14:30:05,12.2500,True,3|C0001003,2021-03-18 00:00:00,5.0000,False,4",
                     Text(db, "SELECT ReceiptNumber, ReceiptDateTime, Amount, Void, DocID FROM Receipts JOIN Documents ON Documents.ReceiptID = Receipts.ReceiptID"))
        Assert.Equal("2,1,-40.0000,Charge|2,0,40.0000,Cash|3,1,-12.2500,Charge|3,0,12.2500,Cash|4,1,-5.0000,Charge|4,0,5.0000,Cash",
                     Text(db, "SELECT DocID, AccountID, Amount, PaymentType FROM Transactions"))
    End Sub

    ' A receipt number that is already stored (the destination takes each number once): the
    ' receipt is logged and its document gets no receipt, item or transactions of another's.
    <Fact>
    Public Sub Receipts_ReceiptThatCannotBeStoredIsLoggedAndLinksNothing()
        Dim db = Dest({"2001", 2, "3/1/2021", Nothing}, {"2002", 2, "3/1/2021", Nothing})
        Exec(db, "CREATE UNIQUE INDEX ReceiptNumbers ON Receipts (ReceiptNumber)")
        RunRoutine("ConvertUCCReceipts", db, textFolder:=NewFolder("UCCRCT.csv", Csv("UCRINS,UCRCPT,UCRDTF,UCRTPD", "2001,4512,20210316,15.5", "2002,4512,20210317,7")), cutoff:="1/1/2000")
        Assert.Equal("1|", Text(db, "SELECT ReceiptID FROM Documents ORDER BY DocID"))
        Assert.Equal("1,1,1,1,15.5000", Text(db, "SELECT * FROM ReceiptItems"))
        Assert.Equal("1,1,1|1,1,1", Text(db, "SELECT ReceiptID, ReceiptItemID, DocID FROM Transactions"))
        Assert.Equal("2,2002,Exception occurred writing receipt record,Documents", Text(db, "SELECT DocID, DocNumber, Comment, ConversionSection FROM ConversionLog WHERE Type = 'Exception'"))
        db = Dest({"1001", 1, "3/1/2021", Nothing}, {"1002", 1, "3/1/2021", Nothing})
        Exec(db, "CREATE UNIQUE INDEX ReceiptNumbers ON Receipts (ReceiptNumber)")
        RunRoutine("ConvertReceipts", db, textFolder:=NewFolder("RECFEEP.csv", Csv("RFEE_RECEPTION_NUMBER,RFEE_RECEIPT_NUMBER,RFEE_RECORDED_DATE,RFEE_RECORDED_TIME,RFEE_VOID_SWITCH,RFEE_FEES",
                                                                                 "1001,987,3162021,93015,N,40", "1002,987,3172021,93015,N,12")), cutoff:="1/1/2000")
        Assert.Equal("1|", Text(db, "SELECT ReceiptID FROM Documents ORDER BY DocID"))
        Assert.Equal("1,1,1,1,40.0000", Text(db, "SELECT * FROM ReceiptItems"))
        Assert.Equal("1,1,1|1,1,1", Text(db, "SELECT ReceiptID, ReceiptItemID, DocID FROM Transactions"))
        Assert.Equal("2,1002,Exception occurred writing receipt record,Documents", Text(db, "SELECT DocID, DocNumber, Comment, ConversionSection FROM ConversionLog WHERE Type = 'Exception'"))
    End Sub

    <Fact>
    Public Sub UpdateBookPage_SplitsBookAndPageOfEachDocument()
        ' The last four characters are the page; 8 characters or more are left out.
        Dim src = NewFolder("RECMSTP.csv", Csv(MstHead, "1001,1,0,1,1230045,WD,X,,0", "1002,1,0,1,120034,WD,X,,0", "1003,1,0,1,12345678,WD,X,,0"),
                            "RECIMGP.csv", Csv(ImgHead, "1001,1,,,,,,,,,,,"))
        Dim db = Dest({"1001", 1, "3/1/2021", Nothing}, {"1002", 1, "3/1/2021", Nothing}, {"1003", 1, "3/1/2021", Nothing})
        RunRoutine("UpdateBookPage", db, textFolder:=src)
        Assert.Equal("1,123,45|2,12,34|3,,", Text(db, "SELECT DocID, Book, Page FROM DocInstruments"))
    End Sub

End Class
