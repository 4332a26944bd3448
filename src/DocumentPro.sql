-- The destination database that MelbeLix converts into: every table the conversions, modConversion
-- and DataController read or write. Run it once on an empty database.

CREATE TABLE [Options] ([OptionKey] nvarchar(100) NOT NULL PRIMARY KEY, [OptionValue] nvarchar(500) NULL)
GO
CREATE TABLE [Departments] ([DepartmentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] nvarchar(100) NOT NULL)
GO
CREATE TABLE [Users] ([UserID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [UserName] nvarchar(100) NOT NULL)
GO
CREATE TABLE [States] ([StateID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] nvarchar(10) NOT NULL, [Name] nvarchar(100) NULL)
GO
CREATE TABLE [Subdivisions] ([SubdivisionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Code] nvarchar(100) NOT NULL, [Name] nvarchar(200) NULL)
GO
CREATE TABLE [Documents] ([DocID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocNumber] nvarchar(50) NOT NULL,
    [DepartmentID] int NOT NULL, [DocDate] datetime NULL, [RecordDateTime] datetime NULL, [CreateDateTime] datetime NULL,
    [DateModified] datetime NULL, [DateReturned] datetime NULL, [DateValidated] datetime NULL, [Consideration] money NULL,
    [Notes] nvarchar(4000) NULL, [CreatorID] int NULL, [Pages] int NULL, [CustID] int NULL, [UCCDesc] nvarchar(500) NULL,
    [ReturnTo] nvarchar(200) NULL, [ReturnAddress1] nvarchar(200) NULL, [ReturnAddress2] nvarchar(200) NULL,
    [ReturnCity] nvarchar(100) NULL, [ReturnState] nvarchar(50) NULL, [ReturnZip] nvarchar(20) NULL,
    [FileNumber] nvarchar(50) NULL, [OldDocNumber] nvarchar(50) NULL, [Paid] money NULL, [eVendorID] int NULL,
    [ReceivedFrom] nvarchar(200) NULL, [TitleNumber] nvarchar(50) NULL, [ReleasedBy] nvarchar(200) NULL, [ReceiptID] int NULL)
GO
CREATE TABLE [Instruments] ([InstrumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] nvarchar(100) NOT NULL,
    [Code] nvarchar(50) NULL, [BookTypeID] int NULL, [Party1] nvarchar(50) NULL, [Party2] nvarchar(50) NULL,
    [IsDocumentType] bit NOT NULL DEFAULT 1, [Active] bit NOT NULL DEFAULT 1, [CanRelease] bit NOT NULL DEFAULT 0)
GO
CREATE TABLE [DocInstruments] ([DocInstrumentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NOT NULL,
    [InstrumentID] int NOT NULL, [Book] nvarchar(20) NULL, [Page] nvarchar(20) NULL, [IsPrimary] bit NOT NULL DEFAULT 1)
GO
CREATE TABLE [EventLog] ([EventLogID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Title] nvarchar(100) NOT NULL, [UserID] int NOT NULL,
    [EventDateTime] datetime NOT NULL, [Details] nvarchar(1000) NULL, [ItemType] int NOT NULL, [ItemID] int NOT NULL,
    [Workstation] nvarchar(100) NULL)
GO
CREATE TABLE [Receipts] ([ReceiptID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptNumber] nvarchar(20) NOT NULL,
    [ReceiptDateTime] datetime NULL, [Memo] nvarchar(500) NULL, [CustomerID] int NULL, [CustomerName] nvarchar(200) NULL,
    [Amount] money NOT NULL)
GO
CREATE TABLE [ReceiptItems] ([ReceiptItemID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptID] int NOT NULL, [DocID] int NOT NULL,
    [InstrumentID] int NULL, [ChargeTotal] money NOT NULL)
GO
CREATE TABLE [Transactions] ([TransactionID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [ReceiptID] int NOT NULL,
    [ReceiptItemID] int NOT NULL, [DocID] int NOT NULL, [AccountID] int NOT NULL, [Amount] money NOT NULL,
    [PaymentType] nvarchar(20) NOT NULL)
GO
CREATE TABLE [Legals] ([LegalID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NOT NULL, [CityID] int NULL,
    [SubdivisionID] int NULL, [Lot] nvarchar(50) NULL, [Block] nvarchar(50) NULL, [Twp] nvarchar(10) NULL, [Rge] nvarchar(10) NULL,
    [Sec] nvarchar(10) NULL, [Legal] nvarchar(1000) NULL, [Notes] nvarchar(4000) NULL, [Custom1] nvarchar(100) NULL,
    [Custom2] nvarchar(100) NULL, [Custom3] nvarchar(100) NULL, [LegalSort] int NOT NULL, [SurveyName] nvarchar(100) NULL,
    [AbstractNumber] int NULL, [Page] int NULL, [LegalCompare] bigint NULL)
GO
CREATE TABLE [Parties] ([PartyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NOT NULL, [PartyName] nvarchar(300) NOT NULL,
    [PartyType] int NOT NULL, [SortOrder] int NOT NULL)
GO
CREATE TABLE [PartyAddresses] ([PartyAddressID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [PartyID] int NOT NULL,
    [Address1] nvarchar(200) NULL, [Address2] nvarchar(200) NULL, [City] nvarchar(100) NULL, [State] nvarchar(50) NULL,
    [Zip] nvarchar(20) NULL)
GO
CREATE TABLE [Customers] ([CustomerID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Name] nvarchar(200) NOT NULL,
    [Address1] nvarchar(200) NULL, [Address2] nvarchar(200) NULL, [City] nvarchar(100) NULL, [State] nvarchar(50) NULL,
    [Zip] nvarchar(20) NULL, [Phone] nvarchar(30) NULL, [Email] nvarchar(200) NULL, [Credit] money NOT NULL, [Debit] money NOT NULL,
    [Active] bit NOT NULL, [PrintReturnLabels] bit NOT NULL, [Contact] nvarchar(200) NULL, [ExternalID] nvarchar(50) NULL)
GO
CREATE TABLE [RelatedDocs] ([RelatedDocsID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [RelatedDocID] int NOT NULL, [DocID] int NOT NULL,
    [RelatedDocNumber] nvarchar(50) NULL, [RelatedBook] nvarchar(20) NULL, [RelatedPage] nvarchar(20) NULL,
    [PartialRelease] bit NOT NULL, [FullRelease] bit NOT NULL, [Released] bit NOT NULL)
GO
CREATE TABLE [AssessorNumbers] ([AssessorNumberID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NOT NULL,
    [AssessorNumber] nvarchar(50) NOT NULL, [FromReceipt] bit NOT NULL)
GO
CREATE TABLE [Images] ([ImageID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NOT NULL, [RelativePath] nvarchar(500) NOT NULL,
    [FileName] nvarchar(200) NOT NULL, [PageNumber] int NOT NULL)
GO
CREATE TABLE [MarriageLicenses] ([LicenseID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [DocID] int NULL, [ReceiptID] int NULL,
    [LicenseNumber] nvarchar(50) NOT NULL, [IssuedBy] int NULL, [ApplicationDate] datetime NULL, [IssuedByCounty] nvarchar(100) NULL,
    [CeremonyCounty] nvarchar(100) NULL, [CeremonyType] nvarchar(50) NULL, [RecordedDocID] int NULL, [AreApplicantsRelated] bit NULL,
    [HowRelated] nvarchar(100) NULL, [IssuedByTitle] nvarchar(100) NULL, [MarriageLocation] nvarchar(200) NULL,
    [CeremonyCity] nvarchar(100) NULL, [CeremonyState] nvarchar(50) NULL, [RecordeByTitle] nvarchar(100) NULL,
    [MarriageDate] datetime NULL, [ResidenceStreet] nvarchar(200) NULL, [ResidenceCity] nvarchar(100) NULL,
    [ResidenceState] int NULL, [ResidenceZip] nvarchar(20) NULL, [RecordedDate] datetime NULL)
GO
CREATE TABLE [MarriageParties] ([PartyID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [LicenseID] int NOT NULL, [Type] int NOT NULL,
    [LastName] nvarchar(100) NULL, [FirstName] nvarchar(100) NULL, [MiddleName] nvarchar(100) NULL, [MarrigeCount] int NULL,
    [CourtType] nvarchar(50) NULL, [ResidenceCounty] nvarchar(100) NULL, [BirthPlace] nvarchar(100) NULL, [RaceID] int NULL,
    [DateEnded] datetime NULL, [EndReasonID] int NULL, [MaidenName] nvarchar(100) NULL, [MaritalStatus] nvarchar(50) NULL,
    [ProofDescription] nvarchar(200) NULL, [MaritalStatusID] int NULL, [SSN] nvarchar(20) NULL,
    [PreviousMarriageLocation] nvarchar(100) NULL, [FatherBirthLocation] nvarchar(100) NULL, [FatherName] nvarchar(200) NULL,
    [FatherPOB] int NULL, [MotherBirthLocation] nvarchar(100) NULL, [MotherName] nvarchar(200) NULL, [MotherPOB] int NULL,
    [Street] nvarchar(200) NULL, [City] nvarchar(100) NULL, [State] int NULL, [Zip] nvarchar(20) NULL, [AltCity] nvarchar(100) NULL,
    [AltCounty] nvarchar(100) NULL, [BirthName] nvarchar(100) NULL, [AltFirstName] nvarchar(100) NULL,
    [AltMiddleName] nvarchar(100) NULL, [AltLastName] nvarchar(100) NULL, [FelonyLocation] nvarchar(100) NULL,
    [HasFelonyConviction] bit NULL)
GO
CREATE TABLE [MarriageEndReasons] ([EndReasonID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Reason] nvarchar(100) NOT NULL, [Active] bit NOT NULL)
GO
CREATE TABLE [MarriageRaces] ([RaceID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [Race] nvarchar(100) NOT NULL, [Active] bit NOT NULL)
GO
CREATE TABLE [MarriagePartyParents] ([ParentID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [PartyID] int NOT NULL,
    [FirstName] nvarchar(100) NULL, [MiddleName] nvarchar(100) NULL, [LastName] nvarchar(100) NOT NULL, [Type] int NOT NULL)
GO
CREATE TABLE [MarriageWitnesses] ([WitnessID] int IDENTITY(1,1) NOT NULL PRIMARY KEY, [LicenseID] int NOT NULL, [Name] nvarchar(200) NULL,
    [Title] nvarchar(100) NULL, [Street] nvarchar(200) NULL, [Type] int NOT NULL, [CredentialsRecorded] nvarchar(200) NULL)
GO
