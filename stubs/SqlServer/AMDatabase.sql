/* Stand-in for SQL Server: seed of the AMDatabase catalog (FidoGest Autofficina).
   The four tables that the index SQL of DatabaseUpdater names, with the columns it checks;
   no Sconto4 and Sconto5, which Autofficina lacks. */
CREATE TABLE dbo.ARTICOLI_CLIENTE
(
    ID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_ARTICOLI_CLIENTE PRIMARY KEY,
    IDAnagrafica int NULL,
    IDArticolo int NULL,
    IDMagazzino int NULL,
    Abilita bit NULL,
    CodArticoloASS nvarchar(50) NULL,
    Prezzo decimal(18,4) NULL,
    PrezzoScontatoASS decimal(18,4) NULL,
    IDCodiceIVA int NULL,
    Sconto1ASS decimal(5,2) NULL,
    Sconto2ASS decimal(5,2) NULL,
    Sconto3ASS decimal(5,2) NULL
);
GO
CREATE TABLE dbo.TabListiniPrezzi
(
    ID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_TabListiniPrezzi PRIMARY KEY,
    IDListino int NOT NULL,
    IDArticolo int NOT NULL,
    Prezzo decimal(18,4) NULL,
    PrezzoIvato decimal(18,4) NULL,
    IDCodiceIva int NULL,
    sconto1 decimal(5,2) NULL,
    sconto2 decimal(5,2) NULL,
    sconto3 decimal(5,2) NULL
);
GO
CREATE TABLE dbo.TabDocumenti
(
    IDDocumento int IDENTITY(1,1) NOT NULL CONSTRAINT PK_TabDocumenti PRIMARY KEY,
    IDAnagrafica int NULL,
    TipoDocumento nvarchar(10) NULL,
    DataDocumento datetime NULL
);
GO
CREATE TABLE dbo.TabDocumenti_Dettaglio
(
    IDRiga int IDENTITY(1,1) NOT NULL CONSTRAINT PK_TabDocumenti_Dettaglio PRIMARY KEY,
    IDDocumento int NOT NULL,
    IDAnagrafica int NULL,
    IDarticolo int NULL,
    IDTipoDocumento int NULL,
    Scarica bit NULL,
    PrezzoUnitario decimal(18,4) NULL,
    IDCodiceIva int NULL,
    Sconto1 decimal(5,2) NULL,
    Sconto2 decimal(5,2) NULL,
    Sconto3 decimal(5,2) NULL
);
GO
