-- Archivio documenti ACN2009 (ACN2009Db): le tre tabelle lette da AcnViewerControl (RetrieveData.cs),
-- con le colonne che le sue query usano. Una istruzione per comando (SQL Server Compact esegue un
-- comando alla volta); lo stesso testo crea il catalogo ACN2009Db sul SQL Server.
CREATE TABLE Documenti (
    IdDocumento nvarchar(50) NOT NULL PRIMARY KEY,
    Tipo nvarchar(50) NOT NULL,
    StatoSAC int NOT NULL,
    DataCreazione datetime NOT NULL,
    CodiceFiscaleAutore nvarchar(16) NOT NULL,
    CodiceFiscaleDataEnterer nvarchar(16) NULL,
    CognomePaziente nvarchar(100) NULL,
    NomePaziente nvarchar(100) NULL,
    CodiceFiscalePaziente nvarchar(16) NULL
);
CREATE TABLE DocumentMetadata (
    DocumentId nvarchar(50) NOT NULL,
    MetadataName nvarchar(50) NOT NULL,
    MetadataValue nvarchar(4000) NULL,
    CONSTRAINT PK_DocumentMetadata PRIMARY KEY (DocumentId, MetadataName)
);
CREATE TABLE DocumentBlobs (
    ContentId nvarchar(50) NOT NULL PRIMARY KEY,
    Content image NOT NULL
);
