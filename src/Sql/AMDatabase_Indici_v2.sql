/* ============================================================
   FidoGest Autofficina / AMDatabase
   Indici di ricerca per articolo e per documento (v2)
   Eseguito da DatabaseUpdater.exe, suddiviso sulle righe GO.

   Script idempotente:
   - ogni indice viene creato solo se la tabella e le colonne esistono
     e se un indice con lo stesso nome non è già presente.
   ============================================================ */

/* TabDocumenti_Dettaglio
   Supporta la lettura delle righe di un documento. */
IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDDocumento') IS NOT NULL
AND NOT EXISTS
(
    SELECT 1
    FROM sys.indexes
    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti_Dettaglio')
      AND name = N'IX_AM_TabDocumenti_Dettaglio_Documento'
)
BEGIN
    CREATE NONCLUSTERED INDEX IX_AM_TabDocumenti_Dettaglio_Documento
    ON dbo.TabDocumenti_Dettaglio
    (
        IDDocumento
    );
END;

GO

/* ARTICOLI_CLIENTE
   Supporta la ricerca dei clienti di un articolo. */
IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDArticolo') IS NOT NULL
AND COL_LENGTH(N'dbo.ARTICOLI_CLIENTE', N'IDAnagrafica') IS NOT NULL
AND NOT EXISTS
(
    SELECT 1
    FROM sys.indexes
    WHERE object_id = OBJECT_ID(N'dbo.ARTICOLI_CLIENTE')
      AND name = N'IX_AM_ARTICOLI_CLIENTE_Articolo'
)
BEGIN
    CREATE NONCLUSTERED INDEX IX_AM_ARTICOLI_CLIENTE_Articolo
    ON dbo.ARTICOLI_CLIENTE
    (
        IDArticolo
    )
    INCLUDE
    (
        IDAnagrafica
    );
END;

GO

/* TabListiniPrezzi
   Supporta la ricerca dei listini di un articolo. */
IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDArticolo') IS NOT NULL
AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'IDListino') IS NOT NULL
AND COL_LENGTH(N'dbo.TabListiniPrezzi', N'Prezzo') IS NOT NULL
AND NOT EXISTS
(
    SELECT 1
    FROM sys.indexes
    WHERE object_id = OBJECT_ID(N'dbo.TabListiniPrezzi')
      AND name = N'IX_AM_TabListiniPrezzi_Articolo'
)
BEGIN
    CREATE NONCLUSTERED INDEX IX_AM_TabListiniPrezzi_Articolo
    ON dbo.TabListiniPrezzi
    (
        IDArticolo
    )
    INCLUDE
    (
        IDListino,
        Prezzo
    );
END;

GO

/* Aggiornamento statistiche delle tabelle toccate. */
IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL
BEGIN
    UPDATE STATISTICS dbo.TabDocumenti_Dettaglio;
END;

IF OBJECT_ID(N'dbo.ARTICOLI_CLIENTE', N'U') IS NOT NULL
BEGIN
    UPDATE STATISTICS dbo.ARTICOLI_CLIENTE;
END;

IF OBJECT_ID(N'dbo.TabListiniPrezzi', N'U') IS NOT NULL
BEGIN
    UPDATE STATISTICS dbo.TabListiniPrezzi;
END;
GO
