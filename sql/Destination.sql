-- The county records database: the tables the conversions write and read, and the rows they need.
-- Plain T-SQL, one statement after another. Run it once on an empty database.

CREATE TABLE Departments (DeptID INT IDENTITY(1,1) PRIMARY KEY, DeptName NVARCHAR(50) NOT NULL);

CREATE TABLE Options (ID INT IDENTITY(1,1) PRIMARY KEY, OptionKey NVARCHAR(50) NOT NULL, OptionValue NVARCHAR(255) NULL);

CREATE TABLE States (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50) NOT NULL, Abbreviation NVARCHAR(2) NOT NULL);

CREATE TABLE Instruments (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(50) NOT NULL, Code NVARCHAR(15) NULL);

CREATE TABLE Subdivisions (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(100) NOT NULL, Code NVARCHAR(20) NULL);

CREATE TABLE Customers (ID INT IDENTITY(1,1) PRIMARY KEY, CustName NVARCHAR(50) NOT NULL, CustAddress1 NVARCHAR(50) NULL,
    CustAddress2 NVARCHAR(50) NULL, CustCity NVARCHAR(50) NULL, CustState NVARCHAR(2) NULL, CustZip NVARCHAR(10) NULL,
    CustPhone NVARCHAR(50) NULL, CustFax NVARCHAR(50) NULL, CustEmail NVARCHAR(100) NULL, CustCredit BIT NULL,
    CustDebit BIT NULL, CustPrintReturnLabels BIT NULL, ExternalID NVARCHAR(20) NULL, Contact NVARCHAR(50) NULL,
    Notes NVARCHAR(MAX) NULL);

CREATE TABLE Documents (DocID INT IDENTITY(1,1) PRIMARY KEY, DocNumber NVARCHAR(20) NOT NULL, DocDate DATETIME NULL,
    RecDateTime DATETIME NOT NULL, DepartmentID INT NULL, CustID INT NULL, ReceivedFrom NVARCHAR(50) NULL,
    ReturnTo NVARCHAR(50) NULL, ReturnAddress1 NVARCHAR(50) NULL, ReturnAddress2 NVARCHAR(50) NULL,
    ReturnCity NVARCHAR(50) NULL, ReturnState NVARCHAR(2) NULL, ReturnZip NVARCHAR(10) NULL, DateReturned DATETIME NULL,
    Pages INT NULL, Paid DECIMAL(18,2) NULL, Notes NVARCHAR(MAX) NULL, Consideration DECIMAL(18,2) NULL,
    UCCDesc NVARCHAR(40) NULL, ReleasedBy NVARCHAR(20) NULL, FileNumber NVARCHAR(20) NULL, TitleNumber NVARCHAR(10) NULL,
    DateCreated DATETIME NULL, CreatorID INT NULL, LastModID INT NULL, DateModified DATETIME NULL);

CREATE TABLE DocumentInstruments (ID INT IDENTITY(1,1) PRIMARY KEY, DocumentId INT NOT NULL, InstrumentId INT NULL,
    Book NVARCHAR(30) NULL, Page NVARCHAR(10) NULL, VolCert NVARCHAR(10) NULL);

CREATE TABLE Legals (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NOT NULL, SubdivisionID INT NULL, Block NVARCHAR(50) NULL,
    Lot NVARCHAR(50) NULL, Township NVARCHAR(50) NULL, Range NVARCHAR(50) NULL, Section NVARCHAR(50) NULL,
    LegalDescription NVARCHAR(MAX) NULL, Notes NVARCHAR(MAX) NULL, Custom1 NVARCHAR(50) NULL, Custom2 NVARCHAR(50) NULL,
    Custom3 NVARCHAR(50) NULL, Page INT NULL, SurveyName NVARCHAR(100) NULL);

CREATE TABLE Parties (ID INT IDENTITY(1,1) PRIMARY KEY, DocumentID INT NOT NULL, PartyName NVARCHAR(200) NOT NULL,
    PartyType INT NOT NULL, SortOrder INT NULL);

CREATE TABLE Images (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NOT NULL, FileName NVARCHAR(50) NOT NULL,
    RelativePath NVARCHAR(100) NULL, PageNumber INT NOT NULL);

CREATE TABLE HistoricalIndexListings (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(100) NOT NULL, ParentID INT NOT NULL,
    Restricted BIT NULL);

CREATE TABLE HistoricalIndexImages (ID INT IDENTITY(1,1) PRIMARY KEY, HistoricalIndexListingID INT NOT NULL,
    RelativePath NVARCHAR(30) NULL, FileName NVARCHAR(30) NULL, PageNumber INT NULL);

CREATE TABLE BirthAndDeath (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NOT NULL, RecordType NVARCHAR(10) NOT NULL,
    LastName NVARCHAR(50) NULL, FirstName NVARCHAR(50) NULL, MiddleName NVARCHAR(50) NULL, FatherName NVARCHAR(100) NULL,
    MotherName NVARCHAR(100) NULL, Gender NVARCHAR(10) NULL, BirthDate DATETIME NULL, DeathDate DATETIME NULL,
    City NVARCHAR(50) NULL, County NVARCHAR(50) NULL, SSN NVARCHAR(11) NULL, PlaceOfDeath NVARCHAR(100) NULL,
    Cemetery NVARCHAR(100) NULL, Plot NVARCHAR(50) NULL, Informant NVARCHAR(100) NULL);

CREATE TABLE ConversionKeys (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NOT NULL, DocumentID NVARCHAR(50) NOT NULL,
    Department NVARCHAR(50) NULL, AttachmentID NVARCHAR(50) NULL);

CREATE TABLE EventLogs (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NOT NULL, DocNumber NVARCHAR(50) NULL,
    EventType INT NOT NULL, UserID INT NOT NULL, EventDate DATETIME NOT NULL);

CREATE TABLE ConversionLogs (ID INT IDENTITY(1,1) PRIMARY KEY, DocID INT NULL, DocNumber NVARCHAR(50) NULL,
    OriginalValue NVARCHAR(MAX) NULL, NewValue NVARCHAR(MAX) NULL, Exception NVARCHAR(MAX) NULL,
    InnerException NVARCHAR(MAX) NULL, Comment NVARCHAR(255) NULL, ConversionSection NVARCHAR(50) NULL,
    Type NVARCHAR(50) NULL);

-- CorrectBDImages looks Birth up as department 5 and Death as 7.
SET IDENTITY_INSERT Departments ON;
INSERT INTO Departments (DeptID, DeptName) VALUES (1, 'Recording'), (2, 'Military'), (3, 'Marriage'),
    (4, 'Birth and Death'), (5, 'Birth'), (7, 'Death');
SET IDENTITY_INSERT Departments OFF;

-- The folder the destination images go to (in its Images subfolder). Point it at a folder of this machine.
INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', 'Resources');

-- UNKNOWN takes a document whose instrument is not found. The others are the instruments the
-- military, marriage, birth and death conversions name.
INSERT INTO Instruments (Name, Code) VALUES ('UNKNOWN', 'UNKNOWN'), ('DD214', 'DD214'),
    ('MARRIAGE LICENSE', 'ML'), ('BIRTH CERTIFICATE', 'BC'), ('DEATH CERTIFICATE', 'DC');

INSERT INTO States (Name, Abbreviation) VALUES ('Alabama', 'AL'), ('Alaska', 'AK'), ('Arizona', 'AZ'),
    ('Arkansas', 'AR'), ('California', 'CA'), ('Colorado', 'CO'), ('Connecticut', 'CT'), ('Delaware', 'DE'),
    ('District of Columbia', 'DC'), ('Florida', 'FL'), ('Georgia', 'GA'), ('Hawaii', 'HI'), ('Idaho', 'ID'),
    ('Illinois', 'IL'), ('Indiana', 'IN'), ('Iowa', 'IA'), ('Kansas', 'KS'), ('Kentucky', 'KY'),
    ('Louisiana', 'LA'), ('Maine', 'ME'), ('Maryland', 'MD'), ('Massachusetts', 'MA'), ('Michigan', 'MI'),
    ('Minnesota', 'MN'), ('Mississippi', 'MS'), ('Missouri', 'MO'), ('Montana', 'MT'), ('Nebraska', 'NE'),
    ('Nevada', 'NV'), ('New Hampshire', 'NH'), ('New Jersey', 'NJ'), ('New Mexico', 'NM'), ('New York', 'NY'),
    ('North Carolina', 'NC'), ('North Dakota', 'ND'), ('Ohio', 'OH'), ('Oklahoma', 'OK'), ('Oregon', 'OR'),
    ('Pennsylvania', 'PA'), ('Rhode Island', 'RI'), ('South Carolina', 'SC'), ('South Dakota', 'SD'),
    ('Tennessee', 'TN'), ('Texas', 'TX'), ('Utah', 'UT'), ('Vermont', 'VT'), ('Virginia', 'VA'),
    ('Washington', 'WA'), ('West Virginia', 'WV'), ('Wisconsin', 'WI'), ('Wyoming', 'WY');
