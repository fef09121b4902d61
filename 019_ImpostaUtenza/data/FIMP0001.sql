-- Archivio delle personalizzazioni (FIMP0001.MDB) per questa macchina: file SQLite.
CREATE TABLE PROGREXT (
  sCodUt TEXT,
  sDescrizione TEXT,
  sPercorso TEXT,
  nTipo SMALLINT
);
-- Neri è già integrato con il connettore di studio.
INSERT INTO PROGREXT VALUES ('MED03', 'Servizi SAU', 'valvivex.IntegraDOGE.Connector.StudioBridge', 1);
CREATE TABLE PERSRICSSN (
  sTipoMod TEXT,
  sCodUtente TEXT,
  sCodReg TEXT,
  nCodVar SMALLINT,
  sFontName TEXT,
  nFontSize SMALLINT,
  lFontBold BIT,
  lFontItalic BIT,
  lFontUnder BIT,
  lCasella BIT,
  nLargCasel SMALLINT,
  nWidth SMALLINT,
  nHeight SMALLINT,
  nLeft SINGLE,
  nTop SINGLE
);
-- Ancoraggi (nCodVar 3): modello nazionale e modello personale di Rossi.
INSERT INTO PERSRICSSN VALUES ('NN', '', '99', 3, 'Arial', 10, 0, 0, 0, 0, 0, 30, 5, 10, 20);
INSERT INTO PERSRICSSN VALUES ('U', 'MED01', '', 3, 'Arial', 10, 0, 0, 0, 0, 0, 30, 5, 12.5, 7.5);
