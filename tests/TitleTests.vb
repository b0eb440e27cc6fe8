Imports System.Security.Cryptography

''' <summary>
''' The title, lien and marriage SSN routines: CorrectBrandCodes, EncryptMarriageSSN, LinkLienDocs,
''' CancelGapTitles, UpdateGapLiens, CorrectLienDocs and ConvertLiens. They read TTLRTITLE.csv as
''' the text source and open their own OLE DB source, here a database of source tables on the stand-in.
''' </summary>
Public Class TitleTests

    ' Runs the routine from the window and checks that it ran to its end.
    Private Shared Function Run(ByVal routine As String, ByVal dest As String, Optional ByVal textFolder As String = "", Optional ByVal srcData As String = "", Optional ByVal startDoc As String = "") As List(Of String)
        Dim log = RunRoutine(routine, dest, textFolder:=textFolder, srcData:=If(srcData = "", NewDatabase("Src"), srcData), startDoc:=startDoc)
        Assert.True(log.Contains(routine & " finished"), String.Join(vbLf, log))
        Return log
    End Function

    Private Shared Function Titles(ByVal ParamArray lines() As String) As String
        Return NewFolder("TTLRTITLE.csv", String.Join(vbCrLf, lines) & vbCrLf)
    End Function

    Private Shared Function Decrypt(ByVal b64 As String) As String
        Dim all = Convert.FromBase64String(b64)
        Using aes As New AesManaged(), sha = SHA256.Create()
            aes.Key = sha.ComputeHash(Text.Encoding.UTF8.GetBytes("ENCRYPTION_KEY_PLACEHOLDER"))
            aes.IV = all.Take(16).ToArray()
            Return Text.Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(all, 16, all.Length - 16))
        End Using
    End Function

    ' The damage letter goes to BrandAlpha with its code; the title "02-01318938" is found as
    ' "02-1318938" (the fourth character dropped); a number of any other length changes nothing.
    <Fact>
    Public Sub BrandCodesFromTheDamageLetter()
        Dim dest = NewDestination("INSERT INTO Titles (Number) VALUES ('02-1318938'), ('02-1318939'), ('02-1318940'), ('02-1318941'), ('')")
        Run("CorrectBrandCodes", dest, Titles("TTL_TITLE_NBR,TTL_DMGE_CODE", "02-01318938,D", "02-01318939,X", "02-01318940,N", "02-01318941,", "02-0131894,S"))
        Assert.Equal({"02-1318938|D|51", "02-1318939|X|99", "02-1318940|N|0", "02-1318941||0", "||"},
                     Values(dest, "SELECT Number, BrandAlpha, BrandCode FROM Titles ORDER BY ID"))
    End Sub

    Private Const Licenses As String = "CREATE TABLE MarriageLicenses (LicenseID int, ApplicationDate datetime)"
    Private Const Parties As String = "CREATE TABLE MarriageParties (PartyID int, LicenseID int, LastName nvarchar(50), SSN nvarchar(20))"

    <Fact>
    Public Sub EncryptMarriageSSNWritesTheCipherText()
        Dim src = Source(Licenses, Parties, "INSERT INTO MarriageLicenses VALUES (1, '10/12/2014')", "INSERT INTO MarriageParties VALUES (1, 1, 'SMITH', '123-45-6789')")
        Dim dest = NewDestination("INSERT INTO MarriageParties (LastName, SSN) VALUES ('SMITH', '123-45-6789')")
        Run("EncryptMarriageSSN", dest, srcData:=src)
        Dim ssn = Scalar(dest, "SELECT SSN FROM MarriageParties WHERE PartyID = 1").ToString()
        Assert.NotEqual("123-45-6789", ssn)
        Assert.Equal("123-45-6789", Decrypt(ssn))
    End Sub

    ' Only licenses applied for before 10/13/2014 (compared as dates: 12/1/2013 is before), and no
    ' SSN of '0' or NULL.
    <Fact>
    Public Sub SSNOfZeroAndLicensesFromTheLimitOnStayPlain()
        Dim src = Source(Licenses, Parties, "INSERT INTO MarriageLicenses VALUES (1, '10/12/2014'), (2, '10/13/2014'), (3, '12/1/2013')",
                         "INSERT INTO MarriageParties VALUES (1, 1, 'A', '0'), (2, 2, 'B', '222-22-2222'), (3, 3, 'C', '333-33-3333'), (4, 1, 'D', NULL)")
        Dim dest = NewDestination("INSERT INTO MarriageParties (LastName, SSN) VALUES ('A', '0'), ('B', '222-22-2222'), ('C', '333-33-3333'), ('D', NULL)")
        Run("EncryptMarriageSSN", dest, srcData:=src)
        Dim ssn = Values(dest, "SELECT SSN FROM MarriageParties ORDER BY PartyID")
        Assert.Equal({"0", "222-22-2222"}, ssn.Take(2))
        Assert.Equal("333-33-3333", Decrypt(ssn(2)))
        Assert.Equal("", ssn(3))
    End Sub

    ' A lien number under 9 characters is found by file number, title number and instrument name;
    ' a longer one by document number; a lien with no document found stays unlinked.
    <Fact>
    Public Sub LinkLienDocsSetsTheDocument()
        Dim src = Source("CREATE TABLE TitleLiens (ID int, TitleID int, Number nvarchar(50), Line3 nvarchar(100), DocID int)",
                         "INSERT INTO TitleLiens VALUES (1, 1, 'U1234', 'UCC LIEN', NULL), (2, 1, '201400123', 'UCC LIEN', NULL), (3, 1, 'U9999', 'UCC LIEN', NULL), (4, 1, 'U1234', 'UCC LIEN', 5)")
        Dim dest = NewDestination("INSERT INTO Titles (Number) VALUES ('02-1318938')", "INSERT INTO Instruments (Name) VALUES ('UCC LIEN')",
                                  "INSERT INTO Documents (DocNumber, FileNumber, TitleNumber) VALUES ('201400050', 'U1234', '02-1318938'), ('201400123', NULL, NULL)",
                                  "INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (1, 1)",
                                  "INSERT INTO TitleLiens (TitleID, Number) VALUES (1, 'U1234'), (1, '201400123'), (1, 'U9999'), (1, 'U1234')")
        Run("LinkLienDocs", dest, srcData:=src)
        Assert.Equal({"1", "2", "", ""}, Values(dest, "SELECT DocID FROM TitleLiens ORDER BY ID"))
        Assert.Equal({"1|U1234|Lien Doc Found|Update", "2|201400123|Lien Doc Found|Update"}, Values(dest, "SELECT DocID, DocNumber, Comment, Type FROM ConversionLog ORDER BY DocID"))
    End Sub

    <Fact>
    Public Sub CancelGapTitlesMarksTheTitle()
        Dim dest = NewDestination("INSERT INTO Titles (Number) VALUES ('02-100'), ('02-101')")
        Run("CancelGapTitles", dest, Titles("TTL_TITLE_NBR,TTL_INACTIVE_DATE,TTL_TRAN_CD", "02-0100,20140305,CA"))
        Assert.Equal({"02-100|True|3/5/2014|CA", "02-101|||"}, Values(dest, "SELECT Number, Cancelled, CancelledDateTime, CancelledDescription FROM Titles ORDER BY ID"))
        Assert.Equal({"02-100|Cancelled title 02-100 per data from gap conversion|Titles"}, Values(dest, "SELECT DocNumber, Comment, ConversionSection FROM ConversionLog"))
    End Sub

    ' Inactive dates 20140101 to 20141013 only, the latest row of a title last; RA cancels the prior
    ' title only when it starts with "02-", the other codes cancel the prior title; codes not listed
    ' are left out.
    <Fact>
    Public Sub CancelGapTitlesByCodeAndDate()
        Dim dest = NewDestination("INSERT INTO Titles (Number, PriorTitle) VALUES ('02-1', NULL), ('02-2', '02-50'), ('02-3', 'TX-7'), ('02-4', 'TX-8'), " &
                                  "('02-50', NULL), ('TX-7', NULL), ('TX-8', NULL), ('02-5', NULL), ('02-6', NULL), ('02-7', NULL)")
        Run("CancelGapTitles", dest, Titles("TTL_TITLE_NBR,TTL_INACTIVE_DATE,TTL_TRAN_CD", "02-01,20141013,CA", "02-01,20140101,CA", "02-02,20140601,RA",
                                            "02-03,20140601,RA", "02-04,20140602,TR", "02-05,20141014,CA", "02-06,20131231,CA", "02-07,20140601,XX"))
        Assert.Equal({"02-1|10/13/2014|CA", "02-50|6/1/2014|RA", "TX-8|6/2/2014|TR"},
                     Values(dest, "SELECT Number, CancelledDateTime, CancelledDescription FROM Titles WHERE Cancelled = 1 ORDER BY ID"))
    End Sub

    Private Const Master As String = "CREATE TABLE UCCMST (UCMINS nvarchar(20), UCMDTF nvarchar(8), UCMNBR nvarchar(20), UCMTTL nvarchar(20), UCMVIN nvarchar(20), " &
        "UCMAMT decimal(12,2), UCMTYP nvarchar(2), UCMTMD nvarchar(8), UCMSDT nvarchar(8), UCMEXD nvarchar(8), UCMTMI nvarchar(8))"
    Private Const Secured As String = "CREATE TABLE UCCSCP (UCSPIN nvarchar(20), UCSPSQ nvarchar(2), UCSPNM nvarchar(60), UCSPA1 nvarchar(60), UCSPA2 nvarchar(60), UCSPCT nvarchar(30), UCSPZP nvarchar(10))"

    ' The UCC source: the lien title lists, the masters and parties given, and the source documents
    ' (instrument 93) the masters must be among.
    Private Shared Function UccSource(ByVal ParamArray sql() As String) As String
        Return Source({Master, Secured, "CREATE TABLE ThreeLienTitles (Title nvarchar(20))", "CREATE TABLE TwoLienTitles (Title nvarchar(20))",
                       "CREATE TABLE OneLienTitles (Title nvarchar(20))", "CREATE TABLE Documents (DocID int, DocNumber nvarchar(20))",
                       "CREATE TABLE DocInstruments (DocID int, InstrumentID int)", "INSERT INTO Documents VALUES (1, '201400123'), (2, '201400200'), (3, '201400300'), (4, '201400400'), (5, '201400500')",
                       "INSERT INTO DocInstruments VALUES (1, 93), (2, 100), (3, 102), (4, 93), (5, 50)"}.Concat(sql).ToArray())
    End Function

    Private Const LienSeed As String = "INSERT INTO Instruments (Name, Code) VALUES ('UCC LIEN', '1')"

    <Fact>
    Public Sub UpdateGapLiensAddsALien()
        Dim src = UccSource("INSERT INTO OneLienTitles VALUES ('02-01318938')",
                            "INSERT INTO UCCMST VALUES ('201400123', '20140102', '123', '02-01318938', 'VIN1', 1500, '1', '0', '', '', '')",
                            "INSERT INTO UCCSCP VALUES ('201400123', '1', 'FIRST BANK', '1 MAIN', '', 'TOWN', '80000')")
        Dim dest = NewDestination(LienSeed, "INSERT INTO Titles (Number) VALUES ('02-1318938')", "INSERT INTO Documents (DocNumber) VALUES ('201400123')")
        Run("UpdateGapLiens", dest, srcData:=src)
        Assert.Equal({"1|201400123|False||1/2/2014 $1,500.00 U-123|FIRST BANK|UCC LIEN|DORVEVO COUNTY - Jane Q. Sample|1500.0000|1"},
                     Values(dest, "SELECT TitleID, Number, Released, ReleaseDateTime, Line1, Line2, Line3, Line4, Amount, DocID FROM TitleLiens"))
        Assert.Equal({"1|201400123|Added lien 201400123 for title 02-1318938|Liens|Created"}, Values(dest, "SELECT DocID, DocNumber, Comment, ConversionSection, Type FROM ConversionLog"))
    End Sub

    ' A lien the title has already is only released, when UCMTMD holds a date (not 0 or 99999999);
    ' a new lien with a release date comes released, with no amount two spaces in its first line.
    ' Masters of another type, with no first party or outside 20140101-20141010 are left out.
    <Fact>
    Public Sub UpdateGapLiensReleaseDatesAndPasses()
        Dim src = UccSource("INSERT INTO ThreeLienTitles VALUES ('02-01')", "INSERT INTO TwoLienTitles VALUES ('02-02')", "INSERT INTO OneLienTitles VALUES ('02-03')",
                            "INSERT INTO UCCMST VALUES ('201400123', '20130102', '', '02-01', '', 10, '1', '20140915', '', '', ''), " &
                            "('201400200', '20140301', '', '02-02', '', 20, '5', '99999999', '', '', ''), ('201400300', '20140301', '7', '02-03', '', NULL, '6', '20140401', '', '', ''), " &
                            "('201400123', '20140301', '', '02-03', '', 30, '2', '0', '', '', ''), ('201400400', '20140301', '', '02-03', '', 40, '1', '0', '', '', ''), " &
                            "('201400500', '20140301', '', '02-03', '', 50, '1', '0', '', '', ''), ('201400300', '20141011', '', '02-01', '', 60, '1', '0', '', '', '')",
                            "INSERT INTO UCCSCP VALUES ('201400123', '1', 'A', '', '', '', ''), ('201400200', '1', 'B', '', '', '', ''), ('201400300', '1', 'C', '', '', '', ''), " &
                            "('201400400', '2', 'D', '', '', '', ''), ('201400500', '1', 'E', '', '', '', '')")
        Dim dest = NewDestination(LienSeed, "INSERT INTO Titles (Number) VALUES ('02-1'), ('02-2'), ('02-3')",
                                  "INSERT INTO TitleLiens (TitleID, Number, Released, Line1) VALUES (1, '201400123', 0, 'OLD'), (2, '201400200', 0, 'OLD')")
        Run("UpdateGapLiens", dest, srcData:=src)
        Assert.Equal({"1|201400123|True|9/15/2014|OLD|", "2|201400200|False||OLD|", "3|201400300|True|4/1/2014|3/1/2014  U-7|"},
                     Values(dest, "SELECT TitleID, Number, Released, ReleaseDateTime, Line1, Amount FROM TitleLiens ORDER BY ID"))
        Assert.Equal({"||9/15/2014|Updated Lien 201400123 for Title 02-1|Update", "|||Added lien 201400300 for title 02-3|Created"},
                     Values(dest, "SELECT DocID, OriginalValue, NewValue, Comment, Type FROM ConversionLog"))
    End Sub

    ' Each lien of a title takes the document of its own TTLLIEN file number (a filed or release
    ' date that is no date is no obstacle); then the lien whose number is a UCC instrument of the
    ' title takes that instrument's document. A start title leaves it and the titles before it.
    <Fact>
    Public Sub CorrectLienDocsRelinksTheTitlesLiens()
        Dim src = Source(Master, Secured, "CREATE TABLE TTLLIEN (TLN_TITLE_NBR nvarchar(20), TLN_LIEN_U_NBR nvarchar(20), TLN_VIN nvarchar(20), TLN_REL_DATE nvarchar(8), " &
                         "TLN_FILED_DATE nvarchar(8), TLN_LIEN_AMT decimal(12,2), TLN_REL_ID nvarchar(40))",
                         "INSERT INTO TTLLIEN VALUES ('02-01318938', 'U777', 'VIN1', '0', '20140102', 1500, 'BANK'), ('02-01318938', 'U778', 'VIN2', '00000000', '0', 900, NULL), " &
                         "('02-01318939', 'U888', 'VIN3', '20140501', '20140301', NULL, NULL)",
                         "INSERT INTO UCCMST VALUES ('201400123', '20140102', '5', '02-01318938', '', 1500, '1', '0', '', '', '')",
                         "INSERT INTO UCCSCP VALUES ('201400123', '1', 'FIRST BANK', '', '', '', '')")
        Dim dest = NewDestination(LienSeed, "INSERT INTO Titles (Number) VALUES ('02-1318938'), ('02-1318939')",
                                  "INSERT INTO Documents (DocNumber, FileNumber, TitleNumber) VALUES ('X1', 'U777', '02-1318938'), ('201400123', NULL, NULL), ('X2', 'U778', '02-1318938'), ('X3', 'U888', '02-1318939')",
                                  "INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (1, 93), (2, 100), (3, 93), (4, 102)",
                                  "INSERT INTO TitleLiens (TitleID, Number, DocID) VALUES (1, '201400123', NULL), (1, 'OLD', 99), (1, 'U777', NULL), (1, 'U778', NULL), (2, 'U888', NULL)")
        Dim text = Titles("TTL_TITLE_NBR", "02-01318938", "02-01318939")
        Run("CorrectLienDocs", dest, text, src, startDoc:="02-01318938")
        Assert.Equal({"201400123|", "OLD|99", "U777|", "U778|", "U888|4"}, Values(dest, "SELECT Number, DocID FROM TitleLiens ORDER BY ID"))
        Run("CorrectLienDocs", dest, text, src)
        Assert.Equal({"201400123|2", "OLD|99", "U777|1", "U778|3", "U888|4"}, Values(dest, "SELECT Number, DocID FROM TitleLiens ORDER BY ID"))
    End Sub

    ' Unfinished in the first commit: it opens its source and ends.
    <Fact>
    Public Sub ConvertLiensRunsToItsEnd()
        Dim dest = NewDestination()
        Run("ConvertLiens", dest)
        Assert.Equal(0, CInt(Scalar(dest, "SELECT COUNT(*) FROM TitleLiens")))
    End Sub

End Class
