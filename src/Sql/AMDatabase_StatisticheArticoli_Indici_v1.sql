/* ============================================================
   FidoGest Autofficina / AMDatabase
   Indici statistiche articoli (v1)
   Eseguito da DatabaseUpdater.exe, suddiviso sulle righe GO.

   Script idempotente:
   - ogni indice viene creato solo se la tabella e le colonne esistono
     e se un indice con lo stesso nome non è già presente.
   ============================================================ */

/* TabDocumenti_Dettaglio
   Supporta le statistiche per articolo sulle righe dei documenti. */
IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDarticolo') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'IDDocumento') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'Scarica') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti_Dettaglio', N'PrezzoUnitario') IS NOT NULL
AND NOT EXISTS
(
    SELECT 1
    FROM sys.indexes
    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti_Dettaglio')
      AND name = N'IX_AM_Dettaglio_Articolo_Documento'
)
BEGIN
    CREATE NONCLUSTERED INDEX IX_AM_Dettaglio_Articolo_Documento
    ON dbo.TabDocumenti_Dettaglio
    (
        IDarticolo,
        IDDocumento
    )
    INCLUDE
    (
        Scarica,
        PrezzoUnitario
    );
END;

GO

/* TabDocumenti
   Supporta il filtro per tipo documento e periodo. */
IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti', N'TipoDocumento') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti', N'DataDocumento') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti', N'IDDocumento') IS NOT NULL
AND COL_LENGTH(N'dbo.TabDocumenti', N'IDAnagrafica') IS NOT NULL
AND NOT EXISTS
(
    SELECT 1
    FROM sys.indexes
    WHERE object_id = OBJECT_ID(N'dbo.TabDocumenti')
      AND name = N'IX_AM_TabDocumenti_Tipo_Data'
)
BEGIN
    CREATE NONCLUSTERED INDEX IX_AM_TabDocumenti_Tipo_Data
    ON dbo.TabDocumenti
    (
        TipoDocumento,
        DataDocumento
    )
    INCLUDE
    (
        IDDocumento,
        IDAnagrafica
    );
END;

GO

/* Aggiornamento statistiche delle tabelle toccate. */
IF OBJECT_ID(N'dbo.TabDocumenti_Dettaglio', N'U') IS NOT NULL
BEGIN
    UPDATE STATISTICS dbo.TabDocumenti_Dettaglio;
END;

IF OBJECT_ID(N'dbo.TabDocumenti', N'U') IS NOT NULL
BEGIN
    UPDATE STATISTICS dbo.TabDocumenti;
END;
GO
