-- The service's own database (connection string RSSQL): the tables and columns that the code
-- reads or writes, in T-SQL.
CREATE TABLE DAT_Service_UserName (
    id INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(50) NOT NULL,
    Password NVARCHAR(100) NOT NULL
);
CREATE TABLE DAT_Service_Token (
    id INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(50) NOT NULL,
    Token NVARCHAR(50) NOT NULL,
    Expexpires DATETIME NOT NULL
);
CREATE TABLE tbl_oss_upload_ftp (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer INT NULL,
    OSSKundenr NVARCHAR(20), Projectname NVARCHAR(50), Kundeordrenr NVARCHAR(50),
    OpretDato DATETIME, SalgsDato DATETIME,
    Fejlbeskrivelse NVARCHAR(MAX), FejlKode NVARCHAR(50),
    Model NVARCHAR(100), Type NVARCHAR(100), Producent NVARCHAR(100), Imei NVARCHAR(50),
    Serialnr NVARCHAR(50), Laasekode NVARCHAR(50), Tilbehor NVARCHAR(255),
    Forsikringsnr NVARCHAR(50), Forsikringselskab NVARCHAR(100), ForsikringsEmail NVARCHAR(100),
    Maxpris NVARCHAR(50), Selvrisiko NVARCHAR(50),
    EjerNavn NVARCHAR(100), EjerAdresse NVARCHAR(255), EjerPostnr NVARCHAR(20), EjerBy NVARCHAR(100),
    EjerTlf NVARCHAR(50), EjerEmail NVARCHAR(100), Garanti BIT, Returslutkunde BIT,
    Kunderefnr NVARCHAR(50), Shopnavn NVARCHAR(100), ShopAdresse NVARCHAR(255), ShopPostnr NVARCHAR(20),
    ShopBy NVARCHAR(100), ShopTlf NVARCHAR(50), ShopEmail NVARCHAR(100),
    Levnavn NVARCHAR(100), levadresse NVARCHAR(255), levco NVARCHAR(100), levpostnr NVARCHAR(20),
    levby NVARCHAR(100), LeveringEmail NVARCHAR(100), Komentar NVARCHAR(MAX)
);
GO
-- Orders posted through api/ordre land in tbl_oss_upload_ftp; this view is where PostOrdre
-- looks for an order that is already created.
CREATE VIEW DAT_service_ordre AS
    SELECT id, Ordrenummer, Kundeordrenr AS CustomerOrderNumber FROM tbl_oss_upload_ftp;
GO
CREATE TABLE ExternData (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer INT NOT NULL,
    Vendernr NVARCHAR(50), EdiHentet BIT NULL, dato DATETIME, Remark NVARCHAR(MAX),
    Producent NVARCHAR(100), Model NVARCHAR(100), Nokiaprod NVARCHAR(100), Tilbehør NVARCHAR(255)
);
CREATE TABLE tbl_repairOrder (
    Ordrenummer INT IDENTITY(1,1) PRIMARY KEY,
    ButikKundeNummer NVARCHAR(255),
    Butik NVARCHAR(255),
    AltButikNr NVARCHAR(255),
    ButikAdresse NVARCHAR(255),
    ButikAdresse2 NVARCHAR(255),
    BytikCo NVARCHAR(255),
    ButikPost NVARCHAR(255),
    ButikBy NVARCHAR(255),
    ButikLandeKode NVARCHAR(255),
    ButikEmail NVARCHAR(255),
    ButikOrdreNummer NVARCHAR(255),
    AltButikReference NVARCHAR(255),
    AftaleNr NVARCHAR(255),
    Levertil NVARCHAR(255),
    LeverTilAdresse NVARCHAR(255),
    LeverTilAdresse2 NVARCHAR(255),
    LeverTilCo NVARCHAR(255),
    LeverTilPost NVARCHAR(255),
    LeverTilBy NVARCHAR(255),
    LeverTilLandekode NVARCHAR(255),
    EjerNavn NVARCHAR(255),
    EjerAdresse NVARCHAR(255),
    EjerAdresse2 NVARCHAR(255),
    EjerPost NVARCHAR(255),
    EjerBy NVARCHAR(255),
    EjerLandekode NVARCHAR(255),
    EjerMobil NVARCHAR(255),
    EjerEmail NVARCHAR(255),
    LeveringsForm NVARCHAR(255),
    Producent NVARCHAR(255),
    Model NVARCHAR(255),
    Type NVARCHAR(255),
    ProductKode NVARCHAR(255),
    ImeiInd NVARCHAR(255),
    ImeiUd NVARCHAR(255),
    SerialnrInd NVARCHAR(255),
    SerialnrUd NVARCHAR(255),
    Komentar NVARCHAR(255),
    Fejlbeskrivelse NVARCHAR(255),
    Udførtarb NVARCHAR(255),
    Salgsdato DATETIME,
    BetalingsForm NVARCHAR(255),
    OpretDato DATETIME,
    AfslutDato DATETIME,
    LastupDate DATETIME,
    OrdreStatus NVARCHAR(255),
    Status INT,
    PakkenrInd NVARCHAR(255),
    PakkenrUd NVARCHAR(255),
    Policenr NVARCHAR(255),
    PoliceDato DATETIME,
    OpretteAF NVARCHAR(255),
    Tekniker NVARCHAR(255),
    BoxNR NVARCHAR(255),
    Afdeling INT,
    ArbejdesLøn REAL,
    ResDelePris REAL,
    FragtPris REAL,
    OptagetAfBruger NVARCHAR(255),
    Laast INT,
    Totalpris REAL NOT NULL DEFAULT 0,
    Externkundenr NVARCHAR(255),
    Maxpris NVARCHAR(255),
    SkadeAarsag NVARCHAR(255),
    KundeBem NVARCHAR(255),
    Tilbehor NVARCHAR(255),
    Operatør NVARCHAR(255),
    OprettetAfMail NVARCHAR(255),
    EAN NVARCHAR(255),
    Forsikring BIT,
    FirstAidType NVARCHAR(255),
    oprettetAfBruger NVARCHAR(255),
    Forsikringselskab NVARCHAR(255),
    Betalesaf NVARCHAR(255),
    Selvrisiko REAL,
    Repfuldfort BIT,
    HDRetur BIT,
    laasekode NVARCHAR(255),
    SelvrisikoEjsend BIT,
    UrlsID NVARCHAR(255),
    GSXSoldTo NVARCHAR(255),
    Liquid NVARCHAR(255),
    Xpos NVARCHAR(255)
);
CREATE TABLE tbl_repairOrder_status (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer INT NOT NULL, Status INT, UrlsStatus NVARCHAR(20), beskrivelse NVARCHAR(255), status_date DATETIME
);
CREATE TABLE Tilbud (
    tilbudnr INT IDENTITY(1,1) PRIMARY KEY,
    OrderNr INT NOT NULL, Tilbudtekst NVARCHAR(MAX)
);
CREATE TABLE Skadebilleder (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenr INT NOT NULL, Guid NVARCHAR(100)
);
CREATE TABLE Tbl_repairorder_lineparts (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer INT NOT NULL, varenummer NVARCHAR(50), varetekst NVARCHAR(255), antal INT, Garanti BIT
);
CREATE TABLE tbl_LorvaNo_pakkeliste (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer NVARCHAR(50), ButikOrdreNummer NVARCHAR(50), Levertil NVARCHAR(100), EdiHentet BIT NULL, dato DATETIME
);
CREATE TABLE LorvaNo_Serivceorder (
    id INT IDENTITY(1,1) PRIMARY KEY,
    CustomerOrderNumber NVARCHAR(50), CustFaultDescription NVARCHAR(MAX), OrderDate DATETIME, PurchaseDate DATETIME,
    ImeiNumber NVARCHAR(50), LOCK_CODE NVARCHAR(50), ObjectName NVARCHAR(100), BrandName NVARCHAR(100),
    ModelCode NVARCHAR(100), SerialNumber NVARCHAR(50), OrderType NVARCHAR(50), INSURANCE_CASE_NO NVARCHAR(50),
    Address NVARCHAR(255), Town NVARCHAR(100), DeliveryMethod NVARCHAR(20), EmailAddress NVARCHAR(100),
    Name NVARCHAR(100), PostalCode NVARCHAR(20), MobilePhoneNr NVARCHAR(50), FromScCode NVARCHAR(50)
);
CREATE TABLE DAT_service_Status (
    id INT IDENTITY(1,1) PRIMARY KEY,
    StatusNo NVARCHAR(20), StatusDate NVARCHAR(50), StatusDescription NVARCHAR(255),
    WorkDescCode NVARCHAR(50), WorkDescription NVARCHAR(MAX), ParcelNo NVARCHAR(50), OrderResult NVARCHAR(50),
    NewIMEI NVARCHAR(50), OfferPrice NVARCHAR(50), OfferPayBy NVARCHAR(50), OfferDescription NVARCHAR(MAX),
    Ordrenummer INT, DatOrdrenummer NVARCHAR(50), ImageLink NVARCHAR(MAX)
);
CREATE TABLE DAT_service_Status_parts (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Statusid INT NOT NULL, partNo NVARCHAR(50), partDescription NVARCHAR(255), partQty NVARCHAR(20), Warranty NVARCHAR(20)
);
CREATE TABLE ExternStatus (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Ordrenummer INT, EventDateTime DATETIME, EventType NVARCHAR(20), EventInformation NVARCHAR(255), Externordrenr NVARCHAR(50)
);
CREATE TABLE DAT_service_Offerreply (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Offerreply NVARCHAR(50), Price NVARCHAR(50), [DateTime] DATETIME, Comment NVARCHAR(MAX)
);
CREATE TABLE Booking (
    id INT IDENTITY(1,1) PRIMARY KEY,
    Afdeling INT NOT NULL, dato DATETIME NOT NULL, tid DATETIME NOT NULL
);
CREATE TABLE GLS_Login (
    id INT IDENTITY(1,1) PRIMARY KEY,
    GLSType NVARCHAR(20), UserName NVARCHAR(50), Password NVARCHAR(50), Contactid NVARCHAR(50), Customerid NVARCHAR(50)
);
CREATE TABLE Afdeling (
    AfdelingsKode NVARCHAR(20) PRIMARY KEY,
    AfdelingsNavn NVARCHAR(100), AfdelingsAdresse NVARCHAR(255), Afdelingspost NVARCHAR(20), AfdelingsBy NVARCHAR(100)
);
CREATE TABLE PakkeNummer (
    id INT IDENTITY(1,1) PRIMARY KEY,
    pakkenr NVARCHAR(50), Postdk_nummer NVARCHAR(50), Post_type NVARCHAR(50), Brugt BIT, Dato DATETIME,
    SCID NVARCHAR(50), Akut_type NVARCHAR(50), AkutOrdrenr NVARCHAR(50),
    Sendt_til NVARCHAR(100), Sendt_til_adresse NVARCHAR(255), Sendt_til_post NVARCHAR(20), Sendt_til_by NVARCHAR(100), Sendt_til_land NVARCHAR(10),
    Sendt_fra NVARCHAR(100), sendt_fra_adresse NVARCHAR(255), Sendt_fra_post NVARCHAR(20), Sendt_fra_by NVARCHAR(100), Sendt_fra_land NVARCHAR(10),
    SMS NVARCHAR(10), SMSnr NVARCHAR(100), Afding NVARCHAR(20), tek NVARCHAR(20), Email NVARCHAR(100), EDI BIT NULL
);
CREATE TABLE SSCC_nr (
    SSCC BIGINT NOT NULL
);
CREATE TABLE Bruger (
    Initialer NVARCHAR(10) PRIMARY KEY,
    Navn NVARCHAR(100), Niveau INT NOT NULL DEFAULT 0
);
