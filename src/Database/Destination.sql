-- The destination database RalreTro converts into: the tables and columns its routines, helpers
-- and providers use. Run it once, as one batch, on an empty database.

CREATE TABLE Departments (
    DeptID int IDENTITY(1,1) PRIMARY KEY,
    DeptName nvarchar(50)
);

CREATE TABLE Users (
    UserID int IDENTITY(1,1) PRIMARY KEY,
    UserName nvarchar(50)
);

CREATE TABLE States (
    StateID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50),
    Abbreviation nvarchar(2)
);

CREATE TABLE Races (
    RaceID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50)
);

CREATE TABLE Subdivisions (
    SubdivisionID int IDENTITY(1,1) PRIMARY KEY,
    Code nvarchar(50),
    Name nvarchar(100)
);

CREATE TABLE SubdivisionUnits (
    SubdivisionID int,
    Block nvarchar(50),
    Lot nvarchar(50),
    Notes nvarchar(max)
);

CREATE TABLE Options (
    OptionKey nvarchar(50),
    OptionValue nvarchar(255)
);

CREATE TABLE Instruments (
    InstrumentID int IDENTITY(1,1) PRIMARY KEY,
    Name nvarchar(50),
    Code nvarchar(15),
    BookTypeID int,
    Party1 nvarchar(50),
    Party2 nvarchar(50)
);

CREATE TABLE Documents (
    DocID int IDENTITY(1,1) PRIMARY KEY,
    DocNumber nvarchar(50),
    DocDate datetime,
    RecDateTime datetime,
    DepartmentID int,
    Consideration money,
    Notes nvarchar(max),
    CreatorID int,
    DateCreated datetime,
    DateModified datetime,
    DateReturned datetime,
    DateValidated datetime,
    Pages int,
    CustID int,
    UCCDesc nvarchar(255),
    ReturnTo nvarchar(50),
    ReturnAddress1 nvarchar(50),
    ReturnAddress2 nvarchar(50),
    ReturnCity nvarchar(50),
    ReturnState nvarchar(2),
    ReturnZip nvarchar(10),
    FileNumber nvarchar(50),
    OldDocNumber nvarchar(50),
    Paid money,
    eVendorID int,
    ReceivedFrom nvarchar(50),
    TitleNumber nvarchar(50),
    ReleasedBy nvarchar(50),
    ReceiptID int
);

CREATE TABLE DocInstruments (
    DocID int,
    InstrumentID int,
    Book nvarchar(50),
    Page nvarchar(50)
);

CREATE TABLE ConversionKey (
    DocID int,
    DocumentID nvarchar(50),
    AttachmentID nvarchar(50)
);

CREATE TABLE ConversionLog (
    DocID int,
    DocNumber nvarchar(100),
    OriginalValue nvarchar(max),
    NewValue nvarchar(max),
    Exception nvarchar(max),
    InnerException nvarchar(max),
    Comment nvarchar(max),
    ConversionSection nvarchar(50),
    Type nvarchar(50)
);

CREATE TABLE EventLog (
    Title nvarchar(50),
    Details nvarchar(max),
    ItemType int,
    EventDateTime datetime,
    UserID int,
    ItemID int,
    WorkStation nvarchar(50)
);

CREATE TABLE Receipts (
    ReceiptID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptNumber nvarchar(50),
    ReceiptDateTime datetime,
    Memo nvarchar(255),
    CustomeriD int,
    CustomerName nvarchar(100),
    Amount money,
    Void bit,
    CreateDateTime datetime
);

CREATE TABLE ReceiptItems (
    ReceiptItemID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptID int,
    DocID int,
    InstrumentID int,
    ChargeTotal money
);

CREATE TABLE Transactions (
    ReceiptID int,
    ReceiptItemID int,
    DocID int,
    AccountID int,
    Amount money,
    PaymentType nvarchar(20)
);

CREATE TABLE Parties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    DocumentID int,
    PartyName nvarchar(70),
    PartyType int,
    SortOrder int
);

CREATE TABLE PartyAddresses (
    PartyID int,
    Address1 nvarchar(50),
    Address2 nvarchar(50),
    City nvarchar(50),
    State nvarchar(2),
    Zip nvarchar(10)
);

CREATE TABLE Legals (
    DocID int,
    SubdivisionID int,
    CityID int,
    Block nvarchar(50),
    Lot nvarchar(50),
    Sec nvarchar(50),
    Twp nvarchar(50),
    Rge nvarchar(50),
    Legal nvarchar(max),
    Notes nvarchar(max),
    Custom1 nvarchar(255),
    Custom2 nvarchar(255),
    Custom3 nvarchar(255),
    SurveyName nvarchar(255),
    AbstractNumber int,
    Page int,
    LegalCompare bigint,
    LegalSort int
);

CREATE TABLE RelatedDocs (
    DocID int,
    RelatedDocID int,
    RelatedDocNumber nvarchar(50),
    RelatedBook nvarchar(50),
    RelatedPage nvarchar(50),
    RelatedVolCert nvarchar(50),
    PartialRelease bit,
    FullRelease bit,
    Released bit
);

CREATE TABLE Collateral (
    DocID int,
    Yr nvarchar(10),
    Make nvarchar(50),
    Notes nvarchar(max),
    VIN nvarchar(50)
);

CREATE TABLE Images (
    ImageID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    RelativePath nvarchar(255),
    FileName nvarchar(255),
    PageNumber int,
    ImageTypeID int
);

CREATE TABLE MarriageLicenses (
    LicenseID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    ReceiptID int,
    LicenseNumber nvarchar(50),
    IssuedBy int,
    IssueDate datetime,
    ApplicationDate datetime,
    IssuedByCounty nvarchar(50),
    CeremonyCounty nvarchar(50),
    CeremonyType nvarchar(20),
    RecordedDocID int,
    AreApplicantsRelated bit,
    HowRelated nvarchar(100),
    IssuedByTitle nvarchar(100),
    MarriageLocation nvarchar(100),
    CeremonyCity nvarchar(50),
    CeremonyState int,
    RecordeByTitle nvarchar(100),
    MarriageDate datetime,
    ResidenceStreet nvarchar(100),
    ResidenceCity nvarchar(50),
    ResidenceState int,
    ResidenceZip nvarchar(20),
    RecordedDate datetime
);

CREATE TABLE MarriageParties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    LicenseID int,
    Type int,
    LastName nvarchar(50),
    FirstName nvarchar(50),
    MiddleName nvarchar(50),
    Suffix nvarchar(20),
    MarrigeCount int,
    CourtType int,
    College int,
    ProofTypeID int,
    Education int,
    ApproximateEndDate nvarchar(50),
    ResidenceCounty nvarchar(50),
    BirthPlace nvarchar(100),
    DOB datetime,
    POB int,
    RaceID int,
    DateEnded datetime,
    EndReasonID int,
    MaidenName nvarchar(50),
    MaritalStatus nvarchar(50),
    ProofDescription nvarchar(100),
    MaritalStatusID int,
    SSN nvarchar(100),
    PreviousMarriageLocation nvarchar(100),
    FatherBirthLocation nvarchar(100),
    FatherName nvarchar(100),
    FatherPOB int,
    MotherBirthLocation nvarchar(100),
    MotherName nvarchar(100),
    MotherPOB int,
    Street nvarchar(100),
    City nvarchar(50),
    State int,
    Zip nvarchar(20),
    AltCity nvarchar(50),
    AltCounty nvarchar(50),
    BirthName nvarchar(50),
    AltFirstName nvarchar(50),
    AltMiddleName nvarchar(50),
    AltLastName nvarchar(50),
    FelonyLocation nvarchar(100),
    HasFelonyConviction bit
);

CREATE TABLE MarriagePartyParents (
    PartyID int,
    Type int,
    FullName nvarchar(100),
    FirstName nvarchar(100),
    MiddleName nvarchar(100),
    LastName nvarchar(100),
    MaidenName nvarchar(100),
    City nvarchar(100),
    State int,
    POB int,
    Location nvarchar(100)
);

CREATE TABLE MarriageWitnesses (
    LicenseID int,
    Type int,
    Name nvarchar(100),
    FirstName nvarchar(50),
    LastName nvarchar(50),
    Title nvarchar(50),
    Street nvarchar(100),
    City nvarchar(50),
    State int,
    Zip nvarchar(20)
);

CREATE TABLE MarriageEndReasons (
    ReasonID int IDENTITY(1,1) PRIMARY KEY,
    Reason nvarchar(50)
);

CREATE TABLE Titles (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Number nvarchar(20),
    PriorTitle nvarchar(20),
    BrandAlpha nvarchar(1),
    BrandCode int,
    Cancelled bit,
    CancelledDateTime datetime,
    CancelledDescription nvarchar(10)
);

CREATE TABLE TitleLiens (
    ID int IDENTITY(1,1) PRIMARY KEY,
    TitleID int,
    Number nvarchar(50),
    Released bit,
    ReleaseDateTime datetime,
    Notes nvarchar(max),
    Line1 nvarchar(100),
    Line2 nvarchar(100),
    Line3 nvarchar(100),
    Line4 nvarchar(100),
    Amount money,
    DocID int
);
