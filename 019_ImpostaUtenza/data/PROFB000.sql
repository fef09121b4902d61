-- Archivio di base del programma di studio (PROFB000.MDB) per questa macchina: su Linux un file
-- SQLite letto dallo stand-in ADODB. Tipi di colonna come in Access (INT = Long, SINGLE, BIT).
CREATE TABLE UTENTI (
  rec_id INT PRIMARY KEY,
  codice_ut TEXT,
  sCodFisc TEXT,
  sNumReg TEXT,
  sCognUten TEXT,
  sNomeUten TEXT,
  sLivello TEXT,
  sCodCatalogo TEXT,
  sCodCatalogoIntegrato TEXT
);
INSERT INTO UTENTI VALUES (1, 'MED01', 'RSSMRA60A01H501U', '123456', 'Rossi', 'Mario', '0', '', '');
INSERT INTO UTENTI VALUES (2, 'MED02', 'BNCLCU65B41F205X', '654321', 'Bianchi', 'Lucia', '0', '', '');
INSERT INTO UTENTI VALUES (3, 'SEG01', 'VRDPLA70C10L219K', NULL, 'Verdi', 'Paolo', '1', '', '');
INSERT INTO UTENTI VALUES (4, 'MED03', 'NRIGNN55D15A662P', '111222', 'Neri', 'Giovanni', '0', 'ALT', '');
