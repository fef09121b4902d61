-- Prontuario (database "prontuario"): marcatore frm_fildb, tabelle frm_* lette dalle ricerche,
-- tab_fildb e seltaren_cancellazioni scritte da Record_Prontuario e record di configurazione alla
-- versione corrente (13), nella forma T-SQL piu' semplice che SQL Server accetta.
CREATE TABLE seltaren_config (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID(),
    codice int NOT NULL PRIMARY KEY,
    versione int NULL,
    hasc1 varchar(max) NULL,
    hasc2 varchar(max) NULL,
    tabelle_sincronizzate varchar(max) NULL,
    forza_download_record_postazione varchar(max) NULL,
    aggiornamento_forzato varchar(max) NULL,
    controllo_accessi varchar(max) NULL,
    ultima_sincronizzazione datetime NULL,
    ultimo_backup datetime NULL,
    titolare_archivio varchar(max) NULL
)
GO
CREATE TABLE frm_fildb (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    codice_prodotto varchar(max) NULL,
    descrizione varchar(max) NULL,
    prezzo_1_in_euro float NULL,
    atc_gmp varchar(max) NULL,
    principio_attivo varchar(max) NULL,
    commercio varchar(max) NULL,
    regime_ssn_1 varchar(max) NULL,
    regime_ssn_desc varchar(max) NULL,
    classe_1 varchar(max) NULL,
    tipo_ricetta_1 varchar(max) NULL,
    tipo_ricetta_desc varchar(max) NULL,
    prescrivibilita_1 varchar(max) NULL,
    prescrivibilita_desc varchar(max) NULL,
    note_sulla_prescrizione_1 varchar(max) NULL,
    note_sulla_prescrizione_desc varchar(max) NULL,
    tipo_prodotto varchar(max) NULL,
    tipo_prodotto_desc varchar(max) NULL,
    note varchar(max) NULL,
    prezzo_massimo_rimborso_euro float NULL,
    aggiornamento_data datetime NULL,
    aggiornamento_medico varchar(max) NULL,
    token_postazione varchar(max) NULL,
    ultima_sincronizzazione datetime NULL
)
GO
CREATE TABLE tab_fildb (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    codice_prodotto varchar(max) NULL,
    descrizione varchar(max) NULL,
    prezzo_1_in_euro float NULL,
    atc_gmp varchar(max) NULL,
    principio_attivo varchar(max) NULL,
    commercio varchar(max) NULL,
    regime_ssn_1 varchar(max) NULL,
    regime_ssn_desc varchar(max) NULL,
    classe_1 varchar(max) NULL,
    tipo_ricetta_1 varchar(max) NULL,
    tipo_ricetta_desc varchar(max) NULL,
    prescrivibilita_1 varchar(max) NULL,
    prescrivibilita_desc varchar(max) NULL,
    note_sulla_prescrizione_1 varchar(max) NULL,
    note_sulla_prescrizione_desc varchar(max) NULL,
    tipo_prodotto varchar(max) NULL,
    tipo_prodotto_desc varchar(max) NULL,
    note varchar(max) NULL,
    prezzo_massimo_rimborso_euro float NULL,
    aggiornamento_data datetime NULL,
    aggiornamento_medico varchar(max) NULL,
    token_postazione varchar(max) NULL,
    ultima_sincronizzazione datetime NULL
)
GO
CREATE TABLE seltaren_cancellazioni (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    tabella varchar(max) NULL,
    rowguid_cancellato uniqueidentifier NULL,
    inserimento_data datetime NULL,
    inserimento_medico varchar(max) NULL,
    tipo_cancellazione varchar(max) NULL,
    aggiornamento_data datetime NULL,
    aggiornamento_medico varchar(max) NULL,
    ultima_sincronizzazione datetime NULL,
    token_postazione varchar(max) NULL
)
GO
CREATE TABLE frm_tab17 (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    codice varchar(max) NULL,
    descrizione varchar(max) NULL,
    descrizione_estesa varchar(max) NULL,
    elemento_attivo varchar(max) NULL,
    descrizione_fotocopie varchar(max) NULL,
    numero_massi_pezzi int NULL,
    tdl varchar(max) NULL
)
GO
CREATE TABLE frm_tab29 (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    codice varchar(max) NULL,
    descrizione varchar(max) NULL,
    descrizione_estesa varchar(max) NULL,
    elemento_attivo varchar(max) NULL
)
GO
CREATE TABLE frm_tab39 (
    rowguid uniqueidentifier NOT NULL DEFAULT NEWID() PRIMARY KEY,
    codice varchar(max) NULL,
    codice_istat varchar(max) NULL,
    elemento_attivo varchar(max) NULL,
    distribuzione_diretta_1 varchar(max) NULL,
    distribuzione_diretta_2 varchar(max) NULL,
    distribuzione_diretta_3 varchar(max) NULL,
    distribuzione_diretta_4 varchar(max) NULL,
    distribuzione_diretta_5 varchar(max) NULL,
    distribuzione_diretta_6 varchar(max) NULL,
    distribuzione_diretta_7 varchar(max) NULL,
    distribuzione_diretta_8 varchar(max) NULL,
    distribuzione_diretta_9 varchar(max) NULL,
    distribuzione_diretta_10 varchar(max) NULL,
    distribuzione_per_conto_1 varchar(max) NULL,
    distribuzione_per_conto_2 varchar(max) NULL,
    distribuzione_per_conto_3 varchar(max) NULL,
    distribuzione_per_conto_4 varchar(max) NULL,
    distribuzione_per_conto_5 varchar(max) NULL,
    distribuzione_per_conto_6 varchar(max) NULL,
    distribuzione_per_conto_7 varchar(max) NULL,
    distribuzione_per_conto_8 varchar(max) NULL,
    distribuzione_per_conto_9 varchar(max) NULL,
    distribuzione_per_conto_10 varchar(max) NULL
)
GO
INSERT INTO seltaren_config (rowguid, codice, versione, controllo_accessi) VALUES (NEWID(), 1, 13, 'N')
GO
