-- Stand-in schema: the access-control system's two SQL Server databases, multimaxImport (the
-- import tables) and multimax (cardholders, cards, notes), in one SQLite database, with the
-- tables and columns that Banner_Face_Import.DataImporterClass reads and writes. The triggers
-- stand in for the system's import service: a queued import row that reaches RecordStatus 0 is
-- processed at once.

-- multimaxImport
CREATE TABLE MessageTable (RecordStatus INTEGER PRIMARY KEY, Message TEXT);
INSERT INTO MessageTable VALUES (0, 'Waiting to be processed'), (1, 'Processed'),
    (3, 'A new cardholder needs a last name');

CREATE TABLE DataImportTable (RecordCount INTEGER PRIMARY KEY AUTOINCREMENT, BatchReference TEXT,
    ImportNow INTEGER, RecordRequest INTEGER, RecordStatus INTEGER, FaceFile INTEGER DEFAULT 0,
    SignatureFile INTEGER DEFAULT 0, FirstName TEXT, LastName TEXT, CardNumber INTEGER,
    CustomerCode INTEGER, CompanyID INTEGER, BadgeFormatID INTEGER, PersonalData1 TEXT,
    PersonalData2 TEXT, PersonalData3 TEXT, PersonalData4 TEXT);
CREATE TABLE VisitorDataImportTable (RecordCount INTEGER PRIMARY KEY AUTOINCREMENT, BatchReference TEXT,
    ImportNow INTEGER, RecordRequest INTEGER, RecordStatus INTEGER, FaceFile INTEGER DEFAULT 0,
    SignatureFile INTEGER DEFAULT 0, FirstName TEXT, LastName TEXT, CardNumber INTEGER,
    CustomerCode INTEGER, CompanyID INTEGER, BadgeFormatID INTEGER, PersonalData1 TEXT,
    PersonalData2 TEXT, PersonalData3 TEXT, PersonalData4 TEXT);
CREATE TABLE CardFaceImportTable (FaceRecordCount INTEGER PRIMARY KEY AUTOINCREMENT, RecordCount INTEGER, Face BLOB);
CREATE TABLE VisitorCardFaceImportTable (FaceRecordCount INTEGER PRIMARY KEY AUTOINCREMENT, RecordCount INTEGER, Face BLOB);
CREATE TABLE CardSignatureImportTable (SignatureRecordCount INTEGER PRIMARY KEY AUTOINCREMENT, RecordCount INTEGER, Signature BLOB);
CREATE TABLE VisitorCardSignatureImportTable (SignatureRecordCount INTEGER PRIMARY KEY AUTOINCREMENT, RecordCount INTEGER, Signature BLOB);

-- multimax
CREATE TABLE CardHolderTable (CardID INTEGER PRIMARY KEY AUTOINCREMENT, FirstName TEXT, LastName TEXT,
    Visitor INTEGER DEFAULT 0);
CREATE TABLE CardInfoTable (CardInfoID INTEGER PRIMARY KEY AUTOINCREMENT, CardID INTEGER,
    CardNumber INTEGER, CustomerCodeNumber INTEGER, CompanyID INTEGER, BadgeFormatID INTEGER,
    Inactive INTEGER DEFAULT 0, PrintBadge INTEGER DEFAULT 0, StopBadge INTEGER DEFAULT 0,
    CardWatch INTEGER DEFAULT 0, Lost INTEGER DEFAULT 0, SystemCode TEXT, AgencyCode TEXT,
    CardIssueLevel TEXT, CredentialSeriesCode TEXT, OrganisationIdentifier TEXT,
    OrganisationCategory TEXT, OrganisationAssociation TEXT, PersonIdentifier TEXT, CredentialNumber TEXT);
CREATE TABLE PersonalDataXr (Visitor INTEGER, CardID INTEGER, PersonalDataID INTEGER, PersonalDataItem TEXT,
    PRIMARY KEY (Visitor, CardID, PersonalDataID));
CREATE VIEW CardHolderPersonalDataXrTable AS
    SELECT CardID, PersonalDataID, PersonalDataItem FROM PersonalDataXr WHERE Visitor = 0;
CREATE VIEW VisitorPersonalDataXrTable AS
    SELECT CardID, PersonalDataID, PersonalDataItem FROM PersonalDataXr WHERE Visitor = 1;
CREATE TABLE CardPersonalDataTitleTable (CompanyID INTEGER, PersonalDataID INTEGER, Title TEXT, Mandatory INTEGER DEFAULT 0);
CREATE TABLE VisitorPersonalDataTitleTable (CompanyID INTEGER, PersonalDataID INTEGER, Title TEXT, Mandatory INTEGER DEFAULT 0);
CREATE TABLE VersionTable (ReleaseVersion TEXT, BuildLevel TEXT);
INSERT INTO VersionTable VALUES ('8.1', '(123)');
CREATE TABLE NotesTable (NotesID INTEGER PRIMARY KEY AUTOINCREMENT, ScreenID INTEGER,
    ScreenAttributeID INTEGER, Notes BLOB, CompanyID INTEGER);
CREATE TABLE NotesFilesTable (NotesFilesID INTEGER PRIMARY KEY AUTOINCREMENT, NotesID INTEGER,
    Filename TEXT, NotesFile BLOB);
CREATE TABLE Card (id INTEGER PRIMARY KEY AUTOINCREMENT, status INTEGER, cardType INTEGER,
    cardIdentifier TEXT, fingerPrints BLOB, enterDate TEXT, CardHolderId INTEGER);
CREATE TABLE CredentialCodeTable (NextCode INTEGER);
INSERT INTO CredentialCodeTable VALUES (1000);

-- Stored procedures, run by name when called over RPC.
CREATE TABLE Procedures (Name TEXT PRIMARY KEY, Body TEXT);
INSERT INTO Procedures VALUES ('NextCredentialCodeQuery',
    'UPDATE CredentialCodeTable SET NextCode = NextCode + 1; SELECT NextCode - 1 AS CredentialCode FROM CredentialCodeTable');

-- The import service. A row of either import table that reaches RecordStatus 0 is copied to
-- PendingImport, whose trigger processes it: a card is matched by card number and customer code.
CREATE TABLE PendingImport (Visitor INTEGER, RecordCount INTEGER, RecordRequest INTEGER, FirstName TEXT,
    LastName TEXT, CardNumber INTEGER, CustomerCode INTEGER, CompanyID INTEGER, BadgeFormatID INTEGER,
    PersonalData1 TEXT, PersonalData2 TEXT, PersonalData3 TEXT, PersonalData4 TEXT);
CREATE TRIGGER DataImportQueued AFTER INSERT ON DataImportTable WHEN NEW.RecordStatus = 0 BEGIN
    INSERT INTO PendingImport VALUES (0, NEW.RecordCount, NEW.RecordRequest, NEW.FirstName, NEW.LastName,
        NEW.CardNumber, NEW.CustomerCode, NEW.CompanyID, NEW.BadgeFormatID, NEW.PersonalData1,
        NEW.PersonalData2, NEW.PersonalData3, NEW.PersonalData4);
END;
CREATE TRIGGER DataImportReleased AFTER UPDATE OF RecordStatus ON DataImportTable WHEN NEW.RecordStatus = 0 BEGIN
    INSERT INTO PendingImport VALUES (0, NEW.RecordCount, NEW.RecordRequest, NEW.FirstName, NEW.LastName,
        NEW.CardNumber, NEW.CustomerCode, NEW.CompanyID, NEW.BadgeFormatID, NEW.PersonalData1,
        NEW.PersonalData2, NEW.PersonalData3, NEW.PersonalData4);
END;
CREATE TRIGGER VisitorDataImportQueued AFTER INSERT ON VisitorDataImportTable WHEN NEW.RecordStatus = 0 BEGIN
    INSERT INTO PendingImport VALUES (1, NEW.RecordCount, NEW.RecordRequest, NEW.FirstName, NEW.LastName,
        NEW.CardNumber, NEW.CustomerCode, NEW.CompanyID, NEW.BadgeFormatID, NEW.PersonalData1,
        NEW.PersonalData2, NEW.PersonalData3, NEW.PersonalData4);
END;
CREATE TRIGGER VisitorDataImportReleased AFTER UPDATE OF RecordStatus ON VisitorDataImportTable WHEN NEW.RecordStatus = 0 BEGIN
    INSERT INTO PendingImport VALUES (1, NEW.RecordCount, NEW.RecordRequest, NEW.FirstName, NEW.LastName,
        NEW.CardNumber, NEW.CustomerCode, NEW.CompanyID, NEW.BadgeFormatID, NEW.PersonalData1,
        NEW.PersonalData2, NEW.PersonalData3, NEW.PersonalData4);
END;
-- RecordRequest 42 deletes the card, 2 makes it inactive, any other adds or modifies it.
CREATE TRIGGER ProcessImport AFTER INSERT ON PendingImport BEGIN
    UPDATE DataImportTable SET RecordStatus = CASE WHEN NEW.RecordRequest NOT IN (2, 42)
        AND ifnull(NEW.LastName, '') = '' AND NOT EXISTS (SELECT 1 FROM CardInfoTable
        WHERE CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0))
        THEN 3 ELSE 1 END WHERE NEW.Visitor = 0 AND RecordCount = NEW.RecordCount;
    UPDATE VisitorDataImportTable SET RecordStatus = CASE WHEN NEW.RecordRequest NOT IN (2, 42)
        AND ifnull(NEW.LastName, '') = '' AND NOT EXISTS (SELECT 1 FROM CardInfoTable
        WHERE CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0))
        THEN 3 ELSE 1 END WHERE NEW.Visitor = 1 AND RecordCount = NEW.RecordCount;
    DELETE FROM CardInfoTable WHERE NEW.RecordRequest = 42
        AND CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0);
    UPDATE CardInfoTable SET Inactive = 1 WHERE NEW.RecordRequest = 2
        AND CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0);
    UPDATE CardHolderTable SET FirstName = ifnull(NEW.FirstName, FirstName), LastName = ifnull(NEW.LastName, LastName)
        WHERE NEW.RecordRequest NOT IN (2, 42) AND CardID IN (SELECT CardID FROM CardInfoTable
        WHERE CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0));
    UPDATE CardInfoTable SET CompanyID = ifnull(NEW.CompanyID, CompanyID), BadgeFormatID = ifnull(NEW.BadgeFormatID, BadgeFormatID)
        WHERE NEW.RecordRequest NOT IN (2, 42)
        AND CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0);
    INSERT INTO CardHolderTable (FirstName, LastName, Visitor) SELECT NEW.FirstName, NEW.LastName, NEW.Visitor
        WHERE NEW.RecordRequest NOT IN (2, 42) AND ifnull(NEW.LastName, '') <> '' AND NOT EXISTS (SELECT 1
        FROM CardInfoTable WHERE CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0));
    INSERT INTO CardInfoTable (CardID, CardNumber, CustomerCodeNumber, CompanyID, BadgeFormatID)
        SELECT last_insert_rowid(), ifnull(NEW.CardNumber, 0), ifnull(NEW.CustomerCode, 0), ifnull(NEW.CompanyID, 0), NEW.BadgeFormatID
        WHERE NEW.RecordRequest NOT IN (2, 42) AND ifnull(NEW.LastName, '') <> '' AND NOT EXISTS (SELECT 1
        FROM CardInfoTable WHERE CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0));
    INSERT OR REPLACE INTO PersonalDataXr SELECT NEW.Visitor, CardID, Id, Item FROM CardInfoTable,
        (SELECT 0 AS Id, NEW.PersonalData1 AS Item UNION ALL SELECT 1, NEW.PersonalData2
         UNION ALL SELECT 2, NEW.PersonalData3 UNION ALL SELECT 3, NEW.PersonalData4)
        WHERE Item IS NOT NULL AND NEW.RecordRequest NOT IN (2, 42)
        AND CardNumber = NEW.CardNumber AND CustomerCodeNumber = ifnull(NEW.CustomerCode, 0);
    DELETE FROM PendingImport;
END;
