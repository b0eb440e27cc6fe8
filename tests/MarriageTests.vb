' Marriage licenses: ConvertLWMarriageLicenses (MARRIAGEP.csv), ConvertLWMarriageAmendments
' (MARAMENDP.csv) and ConvertMarriageLicenses (OLE DB source), run from the main window.
Public Class MarriageTests

    ' The columns MARRIAGEP.csv (prefix M) and MARAMENDP.csv (prefix A) share, without the prefix.
    Private Const Cols As String = "RECPNUM,BOOK,PAGE,LICDTAPLD,OFCDTRECD,CRMNYDATE,DATERECRD,CRMNYTYPE,CRMNYCNTY,CRMNYCTY," &
        "BRCNTY,BRADDRS,BRUNTNUM,BRSTDIR,BRRDNUM,BRSTRNAME,BRCTY,BRST,BRBRTHPLC,BRDTBRTH,BRRACE,BRSSN,BRMRNUM,BRMRDTEND,BRMREND,BREDUCELM,BREDUCCLG,BRNAME,BRMDNAME,BRFNAME,BRFTITLE,BRFBTHPLC,BRMMDNAME,BRMBTHPLC," &
        "GRCNTY,GRADDRS,GRUNTNUM,GRSTDIR,GRRDNUM,GRSTRNAME,GRCTY,GRST,GRBRTHPLC,GRDTBRTH,GRRACE,GRSSN,GRMRNUM,GRMRDTEND,GRMREND,GREDUCELM,GREDUCCLG,GRNAME,GRTITLE,GRFNAME,GRFTITLE,GRFBTHPLC,GRMMDNAME,GRMBTHPLC," &
        "WIT1NAME,WIT1CTY,WIT1ST,WIT2NAME,WIT2CTY,WIT2ST,PSNPRFNME,PSNPRFTLE,PSNPRFSTR,PSNPRFCTY,PSNPRFST,PSNPRZIP"

    ' One couple; each row of a test changes a few columns ("NAME=value|NAME=value").
    Private Const Couple As String = "RECPNUM=1234|BOOK=12|PAGE=34|LICDTAPLD=20140301|OFCDTRECD=20140305|CRMNYDATE=20140310|DATERECRD=3152014|CRMNYTYPE=C|CRMNYCNTY=LARAMIE|CRMNYCTY=CHEYENNE|" &
        "BRCNTY=ALBANY|BRADDRS=12|BRUNTNUM=4|BRSTDIR=N|BRSTRNAME=ELM ST|BRCTY=LARAMIE|BRST=WY|BRBRTHPLC=CO|BRDTBRTH=19900102|BRRACE=WHITE|BRSSN=123456789|BRMRNUM=1|BRMRDTEND=20120101|BRMREND=DIV|BREDUCELM=12|BREDUCCLG=4|" &
        "BRNAME=DOE, JANE ANN|BRMDNAME=ROE|BRFNAME=DOE, JOHN Q|BRFTITLE=SR|BRFBTHPLC=NE|BRMMDNAME=KING, MARY|" &
        "GRCNTY=LARAMIE|GRADDRS=9|GRSTRNAME=OAK AVE|GRCTY=CHEYENNE|GRST=WY|GRBRTHPLC=WY|GRDTBRTH=19880515|GRRACE=WHITE|GRSSN=987654321|GRMRNUM=0|GREDUCELM=12|GREDUCCLG=0|" &
        "GRNAME=SMITH, BOB|GRTITLE=JR|GRFNAME=SMITH, ROBERT LEE|GRFBTHPLC=CO|GRMMDNAME=LANE, ANN B|GRMBTHPLC=WY|" &
        "WIT1NAME=BROWN, AL B|WIT1CTY=CASPER|WIT1ST=WY|PSNPRFNME=GRAY, ED|PSNPRFTLE=MR|PSNPRFSTR=1 MAIN|PSNPRFCTY=RAWLINS|PSNPRFST=WY|PSNPRZIP=82301"

    Private Const Parties As String = "SELECT LicenseID, Type, LastName, FirstName, MiddleName, Suffix, SSN, Street, City, State, POB, ResidenceCounty, DOB, RaceID, " &
        "DateEnded, ApproximateEndDate, EndReasonID, MarrigeCount, Education, College, MaidenName FROM MarriageParties ORDER BY PartyID"
    Private Const Parents As String = "SELECT PartyID, Type, FullName, FirstName, MiddleName, LastName, MaidenName, City, State, POB FROM MarriagePartyParents ORDER BY PartyID, Type"
    Private Const Witnesses As String = "SELECT LicenseID, Type, Name, FirstName, LastName, City, State, Title, Street, Zip FROM MarriageWitnesses ORDER BY LicenseID, Type, Name"
    Private Const Logs As String = "SELECT DocID, DocNumber, Comment, ConversionSection, Type FROM ConversionLog WHERE Type <> 'End section'"

    ' A text source folder holding the file: a row of the couple for each change given.
    Private Shared Function Source(ByVal file As String, ByVal ParamArray changes() As String) As String
        Dim names = Cols.Split(","c), prefix = If(file = "MARRIAGEP.csv", "M", "A")
        Dim header = String.Join(",", names.Select(Function(n) prefix & If(prefix = "M", n, If(n = "RECPNUM", "AMRECPNUM", If(n = "BOOK", "AMENDBOOK", If(n = "PAGE", "AMENDPAGE", If(n = "DATERECRD", "AMDATRCRD", n)))))))
        Dim lines = changes.Select(Function(c)
                                       Dim v = names.ToDictionary(Function(n) n, Function(n) "")
                                       For Each pair In (Couple & "|" & c).Split("|"c).Where(Function(p) p.Contains("="))
                                           v(pair.Substring(0, pair.IndexOf("="c))) = pair.Substring(pair.IndexOf("="c) + 1)
                                       Next
                                       Return String.Join(",", names.Select(Function(n) If(v(n) = "", "", """" & v(n) & """")))
                                   End Function)
        Return NewFolder(file, header & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf)
    End Function

    ' A destination with the lookups the marriage routines read.
    Private Shared Function Destination() As String
        Return NewDestination("INSERT INTO Departments (DeptName) VALUES ('RECORDING'), ('MARRIAGE')",
                              "INSERT INTO Instruments (Name) VALUES ('MARRIAGE APPLICATION'), ('MARRIAGE LICENSE')",
                              "INSERT INTO States (Name, Abbreviation) VALUES ('Wyoming', 'WY'), ('Colorado', 'CO'), ('Nebraska', 'NE')",
                              "INSERT INTO Races (Name) VALUES ('BLACK'), ('WHITE')",
                              "INSERT INTO MarriageEndReasons (Reason) VALUES ('DEATH'), ('DIVORCE')")
    End Function

    ' The OLE DB source's tables: the transaction items and the licenses, with each column below
    ' for the groom (A) and the bride (B).
    Private Shared Function LicenseSource() As String
        Dim cols = "Residence,ResidenceCity,ResidenceState,ResidenceZip,ResidenceCounty,BirthCty,BirthState,BirthDate,Race,PrevMarriageCount,PrevMarriageEndDate,PrevMarriageEndReason," &
                   "FirstName,MiddleName,LastName,Suffix,MaidenName,Felony,DadName,DadBirthState,DadResidence,MomName,MomBirthState,MomResidence"
        Return TestEnvironment.Source("CREATE TABLE tblTransactionItem (TransactionItemId int, InstrumentNumber nvarchar(20), MarriageDate datetime, RecordDate datetime, DirectName nvarchar(50), IndirectName nvarchar(50), Text03 nvarchar(50), Text04 nvarchar(50))",
                                      "CREATE TABLE tblMarriageLicense (MarriageLicenseID int, EffectiveDate datetime, IssueDate datetime, A" & cols.Replace(",", " nvarchar(50), A") & " nvarchar(50), B" & cols.Replace(",", " nvarchar(50), B") & " nvarchar(50))")
    End Function

    ' The rows of a query, columns joined by "|" (dates as yyyy-MM-dd, NULL as "").
    Private Shared Function Values(ByVal db As String, ByVal sql As String) As String()
        Return Rows(db, sql).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Date, CDate(v).ToString("yyyy-MM-dd"), v.ToString())))).ToArray()
    End Function

    Private Shared Sub Run(ByVal routine As String, ByVal dest As String, Optional ByVal textFolder As String = "", Optional ByVal srcData As String = "")
        Assert.Contains(routine & " finished", RunRoutine(routine, dest, textFolder:=textFolder, srcData:=srcData))
    End Sub

    ' The couple as both text routines store it. Bride (2) and groom (1): "Last, First Middle"
    ' split, SSN as 3-2-4, "#" before the unit, states by abbreviation, race by name, the end
    ' reason whose name holds "DIV"; the raw names as parties of both documents; fathers with
    ' their title, a mother's name before the comma as her maiden name; a witness and the proxy.
    Private Shared Sub CoupleStored(ByVal dest As String)
        Assert.Equal({"1|2|DOE|JANE|ANN||123-45-6789|12 #4 N ELM ST|LARAMIE|1|2|ALBANY|1990-01-02|2|2012-01-01||2|1|12|4|ROE",
                      "1|1|SMITH|BOB||JR|987-65-4321|9 OAK AVE|CHEYENNE|1|1|LARAMIE|1988-05-15|2|||0|0|12|0|"}, Values(dest, Parties))
        Assert.Equal({"1|DOE, JANE ANN|2", "2|DOE, JANE ANN|2", "1|SMITH, BOB|1", "2|SMITH, BOB|1"}, Values(dest, "SELECT DocumentID, PartyName, PartyType FROM Parties ORDER BY PartyID"))
        Assert.Equal({"1|1|DOE, JOHN Q SR|JOHN|Q|DOE|||0|3", "1|2|KING, MARY|MARY|||KING||0|0", "2|1|SMITH, ROBERT LEE|ROBERT|LEE|SMITH|||0|2", "2|2|LANE, ANN B|ANN|B||LANE||0|1"},
                     Values(dest, Parents))
        Assert.Equal({"1|1|BROWN, AL B|AL|BROWN|CASPER|1|||", "1|4|GRAY, ED|ED|GRAY|RAWLINS|1|MR|1 MAIN|82301"}, Values(dest, Witnesses))
    End Sub

    <Fact>
    Public Sub LWMarriageLicensesStoresBothDocumentsTheLicenseTheCoupleTheirParentsAndWitnesses()
        Dim dest = Destination()
        Run("ConvertLWMarriageLicenses", dest, Source("MARRIAGEP.csv", ""))
        ' The application and its license document ("ML"), each with its instrument, book, page and two events, linked.
        Assert.Equal({"1|00001234|2014-03-01|2|1|12|34", "2|00001234ML|2014-03-05|2|2|12|34"},
                     Values(dest, "SELECT d.DocID, DocNumber, RecDateTime, DepartmentID, InstrumentID, Book, Page FROM Documents d JOIN DocInstruments i ON i.DocID = d.DocID ORDER BY d.DocID"))
        Assert.Equal({"2|1"}, Values(dest, "SELECT DocID, RelatedDocID FROM RelatedDocs"))
        Assert.Equal({"1|Converted", "1|Created", "2|Converted", "2|Created"}, Values(dest, "SELECT ItemID, Title FROM EventLog ORDER BY ItemID, Title"))
        Assert.Equal({"1|1|00001234|1900-01-01|2014-03-01|DORVEVO|LARAMIE|Civil|CHEYENNE|2|2014-03-10|2014-03-15"},
                     Values(dest, "SELECT LicenseID, DocID, LicenseNumber, IssueDate, ApplicationDate, IssuedByCounty, CeremonyCounty, CeremonyType, CeremonyCity, RecordedDocID, MarriageDate, RecordedDate FROM MarriageLicenses"))
        CoupleStored(dest)
        Assert.Equal({"0|Finished marriage licenses|Conversion|End section"}, Values(dest, "SELECT DocID, Comment, ConversionSection, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub LWMarriageAmendmentsStoresTheAmendedLicenseFromItsOwnColumns()
        Dim dest = Destination()
        Run("ConvertLWMarriageAmendments", dest, Source("MARAMENDP.csv", "RECPNUM=77|BOOK=A3|PAGE=9|CRMNYTYPE=R"))
        Assert.Equal({"00000077|2014-03-01|1|A3|9", "00000077ML|2014-03-05|2|A3|9"},
                     Values(dest, "SELECT DocNumber, RecDateTime, InstrumentID, Book, Page FROM Documents d JOIN DocInstruments i ON i.DocID = d.DocID ORDER BY d.DocID"))
        Assert.Equal({"2|1"}, Values(dest, "SELECT DocID, RelatedDocID FROM RelatedDocs"))
        Assert.Equal({"1|00000077|Religious|2|2014-03-01|2014-03-10|2014-03-15"}, Values(dest, "SELECT DocID, LicenseNumber, CeremonyType, RecordedDocID, ApplicationDate, MarriageDate, RecordedDate FROM MarriageLicenses"))
        CoupleStored(dest)
        Assert.Equal({"Finished amended marriage licenses|End section"}, Values(dest, "SELECT Comment, Type FROM ConversionLog"))
    End Sub

    <Fact>
    Public Sub MarriageLicensesStoresEachLicenseRecordedBeforeTheCutoffWithNamedParties()
        ' Source: licence 501 recorded in 2013 (and a second 501 row with no bride last name),
        ' licence 502 recorded in 2014.
        Dim src = LicenseSource()
        Exec(src, "INSERT INTO tblTransactionItem VALUES (501, '2013-000123', '2013-06-15', '2013-06-20', 'SMITH BOB', 'DOE JANE', 'Drivers License', 'Birth Certificate'), (502, '2014-000007', '2014-01-04', '2014-01-06', 'X', 'Y', NULL, NULL)")
        Exec(src, "INSERT INTO tblMarriageLicense (MarriageLicenseID, EffectiveDate, AResidence, AResidenceCity, AResidenceState, AResidenceZip, AResidenceCounty, ABirthCty, ABirthState, ABirthDate, " &
                  "APrevMarriageCount, APrevMarriageEndDate, AFirstName, AMiddleName, ALastName, ASuffix, AFelony, ADadName, ADadBirthState, ADadResidence, AMomName, AMomBirthState, " &
                  "BResidence, BResidenceCity, BResidenceState, BResidenceZip, BResidenceCounty, BBirthCty, BBirthState, BBirthDate, BFirstName, BLastName, BMaidenName, BFelony, BDadName, BDadResidence, BMomName, BMomBirthState) VALUES " &
                  "(501, '2013-06-01', '9 OAK AVE', 'CHEYENNE', 'WY', '82001', 'LARAMIE', 'DENVER', 'CO', '5/15/1988', '1', '1/1/2010', 'BOB', 'LEE', 'SMITH', 'JR', 'N', 'ROBERT SMITH', 'DENVER CO', 'CHEYENNE WY', 'ANN LANE', 'WY', " &
                  "'12 ELM ST', 'LARAMIE', 'WY', '82070', 'ALBANY', 'OMAHA', 'NE', '1/2/1990', 'JANE', 'DOE', 'ROE', 'Y', 'JOHN DOE', 'OMAHA NE', 'MARY DOE', 'LINCOLN NE')")
        Exec(src, "INSERT INTO tblMarriageLicense (MarriageLicenseID, AFirstName, ALastName, BFirstName) VALUES (501, 'AL', 'ONE', 'EVE'), (502, 'CY', 'TWO', 'DI')")
        Exec(src, "UPDATE tblMarriageLicense SET BLastName = 'LATE' WHERE MarriageLicenseID = 502")
        ' Destination: the documents ConvertDocs made for the two transaction items, keyed by their ids.
        Dim dest = Destination()
        Exec(dest, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('2013-000123', 2), ('2014-000007', 2)")
        Exec(dest, "INSERT INTO ConversionKey (DocID, DocumentID) VALUES (1, '501'), (2, '502')")
        Run("ConvertMarriageLicenses", dest, srcData:=src)
        Assert.Equal({"1|1|2013-000123|1900-01-01|2013-06-01|DORVEVO|1|2013-06-15|9 OAK AVE|CHEYENNE|1|82001|2013-06-20"},
                     Values(dest, "SELECT LicenseID, DocID, LicenseNumber, IssueDate, ApplicationDate, IssuedByCounty, RecordedDocID, MarriageDate, ResidenceStreet, ResidenceCity, ResidenceState, ResidenceZip, RecordedDate FROM MarriageLicenses"))
        ' Names from their own columns, one more marriage than before, proof type from the
        ' proof text (Birth 3, Drivers 1), birthplace city and state, felony flag.
        Assert.Equal({"1|2|DOE|JANE|||12 ELM ST|LARAMIE|1|3|ALBANY|OMAHA NE|1990-01-02||1|ROE|3|Birth Certificate|True",
                      "1|1|SMITH|BOB|LEE|2010-01-01|9 OAK AVE|CHEYENNE|1|2|LARAMIE|DENVER CO|1988-05-15||2||1|Drivers License|False"},
                     Values(dest, "SELECT LicenseID, Type, LastName, FirstName, MiddleName, DateEnded, Street, City, State, POB, ResidenceCounty, BirthPlace, DOB, SSN, MarrigeCount, MaidenName, " &
                                  "ProofTypeID, ProofDescription, HasFelonyConviction FROM MarriageParties ORDER BY PartyID"))
        ' Parents: the whole name and residence, states from the residence's and birthplace's
        ' last word only when there are two words or more.
        Assert.Equal({"1|1|JOHN DOE|JOHN DOE|OMAHA NE|OMAHA NE|3|0", "1|2|MARY DOE|MARY DOE|||0|3", "2|1|ROBERT SMITH|ROBERT SMITH|CHEYENNE WY|CHEYENNE WY|1|2", "2|2|ANN LANE|ANN LANE|||0|0"},
                     Values(dest, "SELECT PartyID, Type, FullName, LastName, City, Location, State, POB FROM MarriagePartyParents ORDER BY PartyID, Type"))
    End Sub

    <Fact>
    Public Sub DatesOfZeroAreThe1900PlaceholderMissingOnesStayEmptyAndDateFormsAreRead()
        Dim dest = Destination()
        Run("ConvertLWMarriageLicenses", dest, Source("MARRIAGEP.csv",
            "RECPNUM=1|LICDTAPLD=0|OFCDTRECD=0|CRMNYDATE=0|DATERECRD=2014-03-15|BRDTBRTH=0|BRMRDTEND=0",
            "RECPNUM=2|LICDTAPLD=|OFCDTRECD=|CRMNYDATE=March 10, 2014|DATERECRD=03152014|BRDTBRTH=1/2/1990|BRMRDTEND=1998-2000"))
        ' "0" is 1/1/1900 on both documents and the application date, and leaves the license
        ' unrecorded (RecordedDocID 0); no value leaves no date.
        Assert.Equal({"00000001|1900-01-01", "00000001ML|1900-01-01", "00000002|", "00000002ML|"}, Values(dest, "SELECT DocNumber, RecDateTime FROM Documents ORDER BY DocID"))
        Assert.Equal({"1900-01-01|0||2014-03-15", "|0|2014-03-10|2014-03-15"}, Values(dest, "SELECT ApplicationDate, RecordedDocID, MarriageDate, RecordedDate FROM MarriageLicenses ORDER BY LicenseID"))
        ' A span of years is kept as the approximate end date.
        Assert.Equal({"||", "1990-01-02||1998-2000"}, Values(dest, "SELECT DOB, DateEnded, ApproximateEndDate FROM MarriageParties WHERE Type = 2 ORDER BY PartyID"))
    End Sub

    <Theory, InlineData("ConvertLWMarriageLicenses", "MARRIAGEP.csv"), InlineData("ConvertLWMarriageAmendments", "MARAMENDP.csv")>
    Public Sub NamesAreSplitOnlyAtACommaAndUnknownLookupsGiveZero(ByVal routine As String, ByVal file As String)
        Dim dest = Destination()
        Run(routine, dest, Source(file,
            "BRNAME=JANE DOE|BRSSN=12345|BRMRNUM=2 PRIOR|BRMREND=ANNULLED|BRRACE=PURPLE|BRST=Wyoming|BRBRTHPLC=|BRFNAME=DOE JOHN|BRMMDNAME=|WIT1NAME=AL BROWN|WIT2NAME=CY WEST|WIT2CTY=CODY|PSNPRFNME=ED GRAY",
            "RECPNUM=2|WIT1NAME=DOE,|WIT2NAME=DOE,|PSNPRFNME="))
        Assert.Equal("1|2|||||12345|12 #4 N ELM ST|LARAMIE|1|0|ALBANY|1990-01-02|0|2012-01-01||0|2|12|4|ROE", Values(dest, Parties)(0))
        Assert.Equal({"1|JANE DOE", "2|JANE DOE"}, Values(dest, "SELECT DocumentID, PartyName FROM Parties WHERE PartyType = 2 AND DocumentID < 3 ORDER BY PartyID"))
        Assert.Equal({"1|1|DOE JOHN SR||||", "1|2|||||"}, Values(dest, "SELECT PartyID, Type, FullName, FirstName, MiddleName, LastName, MaidenName FROM MarriagePartyParents WHERE PartyID = 1 ORDER BY Type"))
        ' A witness or the proxy without a comma keeps the whole name, unsplit; a witness "DOE," is not stored.
        Assert.Equal({"1|1|AL BROWN|||CASPER|1|||", "1|1|CY WEST|||CODY|0|||", "1|4|ED GRAY|||RAWLINS|1|MR|1 MAIN|82301"}, Values(dest, Witnesses))
    End Sub

    ' The destination refuses a second license number or party last name. Record 2 repeats
    ' license number 1, record 3 the bride DOE and record 4 the groom SMITH: each failure is
    ' logged against the record's application document, and nothing that hangs on the failed row
    ' (parties, parents, witnesses) is stored under another record's ID.
    <Theory, InlineData("ConvertLWMarriageLicenses", "MARRIAGEP.csv"), InlineData("ConvertLWMarriageAmendments", "MARAMENDP.csv")>
    Public Sub LicenseOrPartyThatCannotBeStoredIsLoggedAndTheRestOfItsRecordSkipped(ByVal routine As String, ByVal file As String)
        Dim dest = Destination()
        Exec(dest, "CREATE UNIQUE INDEX LicenseNumbers ON MarriageLicenses (LicenseNumber)")
        Exec(dest, "CREATE UNIQUE INDEX PartyNames ON MarriageParties (LastName)")
        Run(routine, dest, Source(file, "RECPNUM=1", "RECPNUM=1|BRNAME=ROSE, ANN|GRNAME=LAKE, TOM", "RECPNUM=3", "RECPNUM=4|BRNAME=WEST, AMY"))
        Assert.Equal({"3|00000001|Exception occurred writing marriage license record|Marriage Licenses|Conversion", "5|00000003|Exception occurred writing bride record|Marriage Licenses|Conversion",
                      "7|00000004|Exception occurred writing groom record|Marriage Licenses|Conversion"}, Values(dest, Logs))
        Assert.Equal({"1|DOE", "1|SMITH", "3|WEST"}, Values(dest, "SELECT LicenseID, LastName FROM MarriageParties ORDER BY PartyID"))
        Assert.Equal({"1", "1", "2", "2", "3", "3"}, Values(dest, "SELECT PartyID FROM MarriagePartyParents ORDER BY PartyID"))
        Assert.Equal({"1", "1"}, Values(dest, "SELECT LicenseID FROM MarriageWitnesses"))
    End Sub

    ' The same refusals in the OLE DB routine (licenses 601-604), and a bride's father whose name
    ' is already stored: each is logged with the license number, the father's record goes on.
    <Fact>
    Public Sub MarriageLicenseOrPartyThatCannotBeStoredIsLoggedAndTheRestOfItsRecordSkipped()
        Dim src = LicenseSource()
        Exec(src, "INSERT INTO tblTransactionItem (TransactionItemId, InstrumentNumber, RecordDate) VALUES (601, '2013-000001', '2013-06-20'), (602, '2013-000001', '2013-06-20'), (603, '2013-000003', '2013-06-20'), (604, '2013-000004', '2013-06-20')")
        Exec(src, "INSERT INTO tblMarriageLicense (MarriageLicenseID, ALastName, BLastName, BDadName, ADadName) VALUES (601, 'SMITH', 'DOE', 'JOHN DOE', 'ROBERT SMITH'), " &
                  "(602, 'LAKE', 'ROSE', NULL, NULL), (603, 'ONE', 'DOE', NULL, NULL), (604, 'SMITH', 'WEST', 'JOHN DOE', NULL)")
        Dim dest = Destination()
        Exec(dest, "CREATE UNIQUE INDEX LicenseNumbers ON MarriageLicenses (LicenseNumber)")
        Exec(dest, "CREATE UNIQUE INDEX PartyNames ON MarriageParties (LastName)")
        Exec(dest, "CREATE UNIQUE INDEX ParentNames ON MarriagePartyParents (FullName)")
        Run("ConvertMarriageLicenses", dest, srcData:=src)
        Assert.Equal({"0|2013-000001|Exception occurred writing marriage license record|Marriage Licenses|Exception", "0|2013-000003|Exception occurred writing bride record|Marriage Licenses|Exception",
                      "0|2013-000004|Exception occurred writing bride father record|Marriage Licenses|Exception", "0|2013-000004|Exception occurred writing groom record|Marriage Licenses|Exception"}, Values(dest, Logs))
        Assert.Equal({"1|DOE", "1|SMITH", "3|WEST"}, Values(dest, "SELECT LicenseID, LastName FROM MarriageParties ORDER BY PartyID"))
        Assert.Equal({"1|JOHN DOE", "2|ROBERT SMITH"}, Values(dest, "SELECT PartyID, FullName FROM MarriagePartyParents ORDER BY PartyID"))
    End Sub

End Class
