-- Re-invoices (DocRifat*: headers, lines, VAT summary rows) and received e-invoices (FatturaPA_*).
-- Codes as in Sydadex.Base.Enumerati: DocRifatTestate.Tipo 1 DDT, 2 FatturaDiff; FatturaPA_StatoTrasm as group 57.
-- InfoComuni group added here: 58 re-invoice types.
-- A re-invoice line refers to a re-invoice header (IDDocRifatTestataRif) or to a purchase document as
-- 999000000000000000 + IDDocAcqTestata.

CREATE TABLE dbo.DocRifatTestata (
  IDDocRifatTestata bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDFornitore int NOT NULL DEFAULT -1,
  IDClienteFatt int NOT NULL DEFAULT -1,
  IDSchemaPagClienteFatt int NOT NULL DEFAULT -1,
  FatturaPA_CodStatoTrasm smallint NOT NULL DEFAULT 0,
  FatturaPA_NoteTrasm nvarchar(1000) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoInvio nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoPortale nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_IdentificativoSDI nvarchar(50) NOT NULL DEFAULT '',
  CodTipo smallint NOT NULL,
  Numero bigint NOT NULL DEFAULT 0,
  Suffisso nvarchar(10) NOT NULL DEFAULT '',
  Data datetime NOT NULL,
  SubTotCostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  SubTotCostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  SubTotScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  SubTotScontoPerc decimal(9,3) NOT NULL DEFAULT 0,
  ValCostiScontiSubTot decimal(18,3) NOT NULL DEFAULT 0,
  SpeseTrasportoVal decimal(18,3) NOT NULL DEFAULT 0,
  SpeseTrasportoPerc decimal(9,3) NOT NULL DEFAULT 0,
  SpeseTrasportoIVA decimal(5,2) NOT NULL DEFAULT 0,
  SpeseTrasportoCodIVA nvarchar(10) NOT NULL DEFAULT '',
  Imponibile decimal(15,2) NOT NULL DEFAULT 0,
  Imposta decimal(9,2) NOT NULL DEFAULT 0,
  FLIsDocRif bit NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.DocRifatRighe (
  IDDocRifatTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL,
  IDArt int NOT NULL DEFAULT -1,
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  IDUnitaMisura int NOT NULL DEFAULT -1,
  CodAliquotaIVA nvarchar(10) NOT NULL DEFAULT '',
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Prezzo decimal(18,3) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  CostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoNetto decimal(18,3) NOT NULL DEFAULT 0,
  Quantita decimal(18,3) NOT NULL DEFAULT 0,
  QtaMisura decimal(18,3) NOT NULL DEFAULT 0,
  Imponibile decimal(19,8) NOT NULL DEFAULT 0,
  Imposta decimal(19,8) NOT NULL DEFAULT 0,
  IDDocRifatTestataRif bigint NOT NULL DEFAULT -1,
  NumRigaRif int NOT NULL DEFAULT -1,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  CodOmaggio smallint NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocRifatTestata, NumRiga)
)
GO

CREATE TABLE dbo.DocRifatRiepilogoIVA (
  IDDocRifatTestata bigint NOT NULL,
  IDAliquotaIVA int NOT NULL,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocRifatTestata, IDAliquotaIVA)
)
GO

-- IDsDocRif: the documents that the header's lines refer to, joined with '|'.
CREATE VIEW dbo.viewDocRifatTestata AS
SELECT T.*,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(PV.Descrizione, '') AS DescrPV,
  ISNULL(F.Codice, '') AS CodFornitore, ISNULL(F.RagioneSociale, '') AS DescrFornitore,
  ISNULL(C.RagioneSociale, '') AS ClienteFattRagioneSociale, ISNULL(C.PartitaIVA, '') AS ClienteFattPartitaIVA,
  ISNULL(C.CodiceFiscale, '') AS ClienteFattCodiceFiscale, ISNULL(C.FatturaPA_CodTipo, 0) AS Cliente_FatturaPA_CodTipo,
  CAST(0 AS smallint) AS CodPagato,
  dbo.ufnGetLocDescrInfoComune(1, 58, T.CodTipo) AS DescrTipo,
  dbo.ufnGetLocDescrInfoComune(1, 57, T.FatturaPA_CodStatoTrasm) AS FatturaPA_DescrStatoTrasm,
  dbo.ufnGetLocDescrInfoComune(1, 57, T.FatturaPA_CodStatoTrasm) AS DescrStato,
  ISNULL((SELECT STRING_AGG(CAST(R.IDDocRifatTestataRif AS nvarchar(20)), '|')
          FROM (SELECT DISTINCT IDDocRifatTestataRif FROM dbo.DocRifatRighe
                WHERE IDDocRifatTestata = T.IDDocRifatTestata AND IDDocRifatTestataRif <> -1) R), '') AS IDsDocRif
FROM dbo.DocRifatTestata T
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = T.IDPV
LEFT JOIN dbo.Fornitori F ON F.IDFornitore = T.IDFornitore
LEFT JOIN dbo.ClientiFatt C ON C.IDClienteFatt = T.IDClienteFatt
GO

CREATE VIEW dbo.viewDocRifatRighe AS
SELECT R.*,
  ISNULL(A.CodArt, '') AS CodArt, ISNULL(A.CodTipoVendita, 0) AS CodTipoVendArt,
  ISNULL(UM.Sigla, '') AS SiglaUnitaMisura, ISNULL(UM.FLImballo, CAST(0 AS bit)) AS UnitaMisuraFLImballo,
  R.Imponibile + R.Imposta AS Totale
FROM dbo.DocRifatRighe R
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
LEFT JOIN dbo.UnitaMisura UM ON UM.IDUnitaMisura = R.IDUnitaMisura
GO

CREATE VIEW dbo.viewDocRifatRiepilogoIVA AS
SELECT R.*, ISNULL(I.Aliquota, 0) AS Aliquota, ISNULL(I.FatturaPA_CodNatura, 0) AS FatturaPA_CodNatura,
  ISNULL(I.FatturaPA_RifNormativo, '') AS FatturaPA_RifNormativo
FROM dbo.DocRifatRiepilogoIVA R
LEFT JOIN dbo.AliquoteIVA I ON I.IDAliquotaIVA = R.IDAliquotaIVA
GO

-- IDsDocRif: the sales documents that the header's lines refer to, joined with '|'.
-- FLIsDocEComm: the header came from an e-commerce order.
CREATE VIEW dbo.viewDocVendTestata AS
SELECT T.*,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(PV.PartitaIVA, '') AS PartitaIVAPV, ISNULL(PV.CodiceFiscale, '') AS CodiceFiscalePV,
  ISNULL(PR.Codice, '') AS CodPVRitiro, ISNULL(PR.Descrizione, '') AS DescrPVRitiro,
  ISNULL(C.Codice, '') AS CodClienteFatt, ISNULL(C.RagioneSociale, '') AS DescrClienteFatt,
  ISNULL(C.FLPrezziNettoIVA, CAST(0 AS bit)) AS Cliente_FLPrezziNettoIVA, '' AS CodClienteFattModPag,
  '' AS ClienteDest_Descrizione, '' AS CodVettore,
  ISNULL(N.Sigla, '') AS Cliente_SiglaNazione, ISNULL(NF.Sigla, '') AS Cliente_FatturaPA_SiglaNazione,
  dbo.ufnGetLocDescrInfoComune(1, 56, T.CodTipo) AS DescrTipo,
  dbo.ufnGetLocDescrInfoComune(1, 57, T.FatturaPA_CodStatoTrasm) AS FatturaPA_DescrStatoTrasm,
  CAST(CASE WHEN T.ECommIDOrdine <> '' THEN 1 ELSE 0 END AS bit) AS FLIsDocEComm,
  ISNULL((SELECT STRING_AGG(CAST(R.IDDocVendTestataRif AS nvarchar(20)), '|')
          FROM (SELECT DISTINCT IDDocVendTestataRif FROM dbo.DocVendRighe
                WHERE IDDocVendTestata = T.IDDocVendTestata AND IDDocVendTestataRif <> -1) R), '') AS IDsDocRif
-- Deferred invoices (DocRifatTestata, CodTipo 2) come with their ID negated, the other columns at their defaults.
FROM (SELECT * FROM dbo.DocVendTestata
      UNION ALL
      SELECT -D.IDDocRifatTestata, D.IDPV, D.IDClienteFatt, CAST(0 AS smallint), '', '', '', '', '', '', '',
        '', '', '', '', '', '', -1, '', '', '', '', CAST(0 AS smallint), -1, '', CAST(0 AS smallint), '', '',
        '', '', '', '', -1, '', '', -1, -1, -1, -1, D.CodTipo, CAST(0 AS smallint), CAST(0 AS smallint),
        CAST(0 AS smallint), CAST(0 AS smallint), CAST('19000101' AS smalldatetime), '', D.Numero, D.Suffisso,
        CAST(D.Data AS smalldatetime), CAST('19000101' AS smalldatetime), 0, 0, 0, 0, 0, 0, 0, 0, '',
        D.Imponibile, D.Imposta, 0, 0, 1, CAST(0 AS bit), CAST(0 AS bit), CAST(0 AS bit), CAST(0 AS bit),
        CAST(0 AS bit), '', '', '', -1, CAST(0 AS smallint), CAST(0 AS bit), CAST(0 AS smallint), -1, '', '',
        D.TimeStampCol
      FROM dbo.DocRifatTestata D WHERE D.CodTipo = 2) T
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = T.IDPV
LEFT JOIN dbo.PuntiVendita PR ON PR.IDPV = T.IDPVRitiro
LEFT JOIN dbo.ClientiFatt C ON C.IDClienteFatt = T.IDClienteFatt
LEFT JOIN dbo.Nazioni N ON N.IDNazione = T.Cliente_IDNazione
LEFT JOIN dbo.Nazioni NF ON NF.IDNazione = T.Cliente_FatturaPA_IDNazione
GO

-- A deferred invoice (CodTipo 2) takes the next number of its store and year, whatever @Numero holds.
CREATE PROCEDURE dbo.uspInsDocRifatTestata
  @IDPV int, @IDFornitore int, @IDClienteFatt int, @IDSchemaPagClienteFatt int, @CodTipo smallint,
  @Numero nvarchar(20), @Suffisso nvarchar(10), @Data datetime, @SubTotCostoAggVal decimal(18,3),
  @SubTotCostoAggPerc decimal(9,3), @SubTotScontoVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @ValCostiScontiSubTot decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @SpeseTrasportoCodIVA nvarchar(10), @Imponibile decimal(15,2),
  @Imposta decimal(9,2), @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDDocRifatTestata bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @Num bigint
  IF @CodTipo = 2
    SELECT @Num = ISNULL(MAX(Numero), 0) + 1 FROM dbo.DocRifatTestata
    WHERE IDPV = @IDPV AND CodTipo = 2 AND CONVERT(CHAR(4), Data, 112) = CONVERT(CHAR(4), @Data, 112)
  ELSE
    SET @Num = CAST(ISNULL(@Numero, '') AS bigint)
  INSERT INTO dbo.DocRifatTestata (IDPV, IDFornitore, IDClienteFatt, IDSchemaPagClienteFatt, CodTipo, Numero,
    Suffisso, Data, SubTotCostoAggVal, SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc, ValCostiScontiSubTot,
    SpeseTrasportoVal, SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA, Imponibile, Imposta, Nota)
  VALUES (@IDPV, @IDFornitore, @IDClienteFatt, @IDSchemaPagClienteFatt, @CodTipo, @Num, ISNULL(@Suffisso, ''),
    @Data, @SubTotCostoAggVal, @SubTotCostoAggPerc, @SubTotScontoVal, @SubTotScontoPerc, @ValCostiScontiSubTot,
    @SpeseTrasportoVal, @SpeseTrasportoPerc, @SpeseTrasportoIVA, ISNULL(@SpeseTrasportoCodIVA, ''), @Imponibile,
    @Imposta, ISNULL(@Nota, ''))
  SET @IDDocRifatTestata = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocRifatTestata WHERE IDDocRifatTestata = @IDDocRifatTestata
END
GO

CREATE PROCEDURE dbo.uspUpdDocRifatTestata
  @IDDocRifatTestata bigint,
  @IDPV int, @IDFornitore int, @IDClienteFatt int, @IDSchemaPagClienteFatt int, @CodTipo smallint,
  @Numero nvarchar(20), @Suffisso nvarchar(10), @Data datetime, @SubTotCostoAggVal decimal(18,3),
  @SubTotCostoAggPerc decimal(9,3), @SubTotScontoVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @ValCostiScontiSubTot decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @SpeseTrasportoCodIVA nvarchar(10), @Imponibile decimal(15,2),
  @Imposta decimal(9,2), @Nota nvarchar(1000),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocRifatTestata SET IDPV = @IDPV, IDFornitore = @IDFornitore, IDClienteFatt = @IDClienteFatt,
    IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt, CodTipo = @CodTipo, Numero = CAST(ISNULL(@Numero, '') AS bigint),
    Suffisso = ISNULL(@Suffisso, ''), Data = @Data, SubTotCostoAggVal = @SubTotCostoAggVal,
    SubTotCostoAggPerc = @SubTotCostoAggPerc, SubTotScontoVal = @SubTotScontoVal, SubTotScontoPerc = @SubTotScontoPerc,
    ValCostiScontiSubTot = @ValCostiScontiSubTot, SpeseTrasportoVal = @SpeseTrasportoVal,
    SpeseTrasportoPerc = @SpeseTrasportoPerc, SpeseTrasportoIVA = @SpeseTrasportoIVA,
    SpeseTrasportoCodIVA = ISNULL(@SpeseTrasportoCodIVA, ''), Imponibile = @Imponibile, Imposta = @Imposta,
    Nota = ISNULL(@Nota, '')
  WHERE IDDocRifatTestata = @IDDocRifatTestata AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocRifatTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocRifatTestata WHERE IDDocRifatTestata = @IDDocRifatTestata
END
GO

CREATE PROCEDURE dbo.uspDelDocRifatTestata
  @IDDocRifatTestata bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocRifatTestata WHERE IDDocRifatTestata = @IDDocRifatTestata AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocRifatTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  DELETE FROM dbo.DocRifatRighe WHERE IDDocRifatTestata = @IDDocRifatTestata
  DELETE FROM dbo.DocRifatRiepilogoIVA WHERE IDDocRifatTestata = @IDDocRifatTestata
END
GO

-- Re-aligns FLIsDocRif of the listed re-invoices and purchase documents (comma lists): set while a
-- re-invoice line still refers to them.
CREATE PROCEDURE dbo.uspCheckDocRifatRifConsistence
  @IDsDocRifatTestate nvarchar(4000), @IDsDocAcqTestata nvarchar(4000)
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocRifatTestata SET FLIsDocRif = 0
  WHERE IDDocRifatTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocRifatTestate, ',') WHERE value <> '')
    AND IDDocRifatTestata NOT IN (SELECT IDDocRifatTestataRif FROM dbo.DocRifatRighe)
  UPDATE dbo.DocRifatTestata SET FLIsDocRif = 1
  WHERE IDDocRifatTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocRifatTestate, ',') WHERE value <> '')
    AND IDDocRifatTestata IN (SELECT IDDocRifatTestataRif FROM dbo.DocRifatRighe)
  IF ISNULL(@IDsDocAcqTestata, '') <> ''
  BEGIN
    UPDATE dbo.DocAcqTestata SET FLIsDocRif = 0
    WHERE IDDocAcqTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocAcqTestata, ',') WHERE value <> '')
      AND IDDocAcqTestata + 999000000000000000 NOT IN (SELECT IDDocRifatTestataRif FROM dbo.DocRifatRighe)
    UPDATE dbo.DocAcqTestata SET FLIsDocRif = 1
    WHERE IDDocAcqTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocAcqTestata, ',') WHERE value <> '')
      AND IDDocAcqTestata + 999000000000000000 IN (SELECT IDDocRifatTestataRif FROM dbo.DocRifatRighe)
  END
END
GO

CREATE PROCEDURE dbo.uspInsDocRifatRighe
  @IDDocRifatTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @Descrizione nvarchar(255),
  @IDUnitaMisura int, @CodAliquotaIVA nvarchar(10), @AliquotaIVA decimal(5,2), @Prezzo decimal(18,3),
  @ScontoVal decimal(18,3), @ScontoPerc nvarchar(50), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3),
  @PrezzoNetto decimal(18,3), @Quantita decimal(18,3), @QtaMisura decimal(18,3), @Imponibile decimal(19,8),
  @Imposta decimal(19,8), @IDDocRifatTestataRif bigint, @NumRigaRif int, @Nota nvarchar(1000), @CodOmaggio smallint,
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocRifatRighe (IDDocRifatTestata, NumRiga, CodTipo, IDArt, Descrizione, IDUnitaMisura,
    CodAliquotaIVA, AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, Quantita,
    QtaMisura, Imponibile, Imposta, IDDocRifatTestataRif, NumRigaRif, Nota, CodOmaggio)
  VALUES (@IDDocRifatTestata, @NumRiga, @CodTipo, @IDArt, ISNULL(@Descrizione, ''), @IDUnitaMisura,
    ISNULL(@CodAliquotaIVA, ''), @AliquotaIVA, @Prezzo, @ScontoVal, ISNULL(@ScontoPerc, ''), @CostoAggVal,
    @CostoAggPerc, @PrezzoNetto, @Quantita, @QtaMisura, @Imponibile, @Imposta, @IDDocRifatTestataRif, @NumRigaRif,
    ISNULL(@Nota, ''), @CodOmaggio)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocRifatRighe WHERE IDDocRifatTestata = @IDDocRifatTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspUpdDocRifatRighe
  @IDDocRifatTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @Descrizione nvarchar(255),
  @IDUnitaMisura int, @CodAliquotaIVA nvarchar(10), @AliquotaIVA decimal(5,2), @Prezzo decimal(18,3),
  @ScontoVal decimal(18,3), @ScontoPerc nvarchar(50), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3),
  @PrezzoNetto decimal(18,3), @Quantita decimal(18,3), @QtaMisura decimal(18,3), @Imponibile decimal(19,8),
  @Imposta decimal(19,8), @IDDocRifatTestataRif bigint, @NumRigaRif int, @Nota nvarchar(1000), @CodOmaggio smallint,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocRifatRighe SET CodTipo = @CodTipo, IDArt = @IDArt, Descrizione = ISNULL(@Descrizione, ''),
    IDUnitaMisura = @IDUnitaMisura, CodAliquotaIVA = ISNULL(@CodAliquotaIVA, ''), AliquotaIVA = @AliquotaIVA,
    Prezzo = @Prezzo, ScontoVal = @ScontoVal, ScontoPerc = ISNULL(@ScontoPerc, ''), CostoAggVal = @CostoAggVal,
    CostoAggPerc = @CostoAggPerc, PrezzoNetto = @PrezzoNetto, Quantita = @Quantita, QtaMisura = @QtaMisura,
    Imponibile = @Imponibile, Imposta = @Imposta, IDDocRifatTestataRif = @IDDocRifatTestataRif,
    NumRigaRif = @NumRigaRif, Nota = ISNULL(@Nota, ''), CodOmaggio = @CodOmaggio
  WHERE IDDocRifatTestata = @IDDocRifatTestata AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocRifatRighe: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocRifatRighe WHERE IDDocRifatTestata = @IDDocRifatTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelDocRifatRighe
  @IDDocRifatTestata bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocRifatRighe
  WHERE IDDocRifatTestata = @IDDocRifatTestata AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('DocRifatRighe: modificata o cancellata da un altro utente.', 16, 1)
END
GO

CREATE PROCEDURE dbo.uspInsDocRifatRiepilogoIVA
  @IDDocRifatTestata bigint, @IDAliquotaIVA int, @Imponibile decimal(18,2), @Imposta decimal(18,2),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocRifatRiepilogoIVA (IDDocRifatTestata, IDAliquotaIVA, Imponibile, Imposta)
  VALUES (@IDDocRifatTestata, @IDAliquotaIVA, @Imponibile, @Imposta)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocRifatRiepilogoIVA
  WHERE IDDocRifatTestata = @IDDocRifatTestata AND IDAliquotaIVA = @IDAliquotaIVA
END
GO

-- Received e-invoices. Cedente is the supplier (IDFornitore), Committente the store (IDPV).
-- Dates of 1753-01-01 mean "none"; CodStato 999 means "unknown".
CREATE TABLE dbo.FatturaPA_Testata (
  IDFatturaPA bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodStato smallint NOT NULL DEFAULT 999,
  CodTipo smallint NOT NULL,
  Data date NOT NULL,
  Numero nvarchar(20) NOT NULL,
  Divisa nvarchar(3) NOT NULL DEFAULT 'EUR',
  MaggiorazioneVal decimal(18,2) NOT NULL DEFAULT 0,
  MaggiorazionePerc decimal(9,2) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,2) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  ImponibileTotale decimal(18,2) NOT NULL DEFAULT 0,
  ImpostaTotale decimal(18,2) NOT NULL DEFAULT 0,
  ImportoTotale decimal(18,2) NOT NULL DEFAULT 0,
  Arrotondamento decimal(18,2) NOT NULL DEFAULT 0,
  Causale nvarchar(1000) NOT NULL DEFAULT '',
  FLArt73 bit NOT NULL DEFAULT 0,
  Trasmittente_IDPaese int NOT NULL DEFAULT -1,
  Trasmittente_IDCodice nvarchar(28) NOT NULL DEFAULT '',
  Trasmittente_Telefono nvarchar(12) NOT NULL DEFAULT '',
  Trasmittente_EMail nvarchar(256) NOT NULL DEFAULT '',
  ProgressivoInvio nvarchar(10) NOT NULL DEFAULT '',
  Destinatario_Codice nvarchar(7) NOT NULL DEFAULT '',
  Destinatario_IndirizzoPEC nvarchar(256) NOT NULL DEFAULT '',
  IDFornitore int NOT NULL DEFAULT -1,
  IDSchemaPagForn int NOT NULL DEFAULT -1,
  Cedente_IDPaese int NOT NULL DEFAULT -1,
  Cedente_IDCodice nvarchar(28) NOT NULL DEFAULT '',
  Cedente_CodiceFiscale nvarchar(16) NOT NULL DEFAULT '',
  Cedente_Denominazione nvarchar(80) NOT NULL DEFAULT '',
  Cedente_Nome nvarchar(60) NOT NULL DEFAULT '',
  Cedente_Cognome nvarchar(60) NOT NULL DEFAULT '',
  Cedente_Titolo nvarchar(10) NOT NULL DEFAULT '',
  Cedente_SedeIndirizzo nvarchar(60) NOT NULL DEFAULT '',
  Cedente_SedeCAP nvarchar(5) NOT NULL DEFAULT '',
  Cedente_SedeComune nvarchar(60) NOT NULL DEFAULT '',
  Cedente_SedeProvincia nvarchar(2) NOT NULL DEFAULT '',
  Cedente_SedeIDNazione int NOT NULL DEFAULT -1,
  IDPV int NOT NULL DEFAULT -1,
  Committente_IDPaese int NOT NULL DEFAULT -1,
  Committente_IDCodice nvarchar(28) NOT NULL DEFAULT '',
  Committente_CodiceFiscale nvarchar(16) NOT NULL DEFAULT '',
  Committente_Denominazione nvarchar(80) NOT NULL DEFAULT '',
  Committente_Nome nvarchar(60) NOT NULL DEFAULT '',
  Committente_Cognome nvarchar(60) NOT NULL DEFAULT '',
  Committente_Titolo nvarchar(10) NOT NULL DEFAULT '',
  Committente_SedeIndirizzo nvarchar(60) NOT NULL DEFAULT '',
  Committente_SedeCAP nvarchar(5) NOT NULL DEFAULT '',
  Committente_SedeComune nvarchar(60) NOT NULL DEFAULT '',
  Committente_SedeProvincia nvarchar(2) NOT NULL DEFAULT '',
  Committente_SedeIDNazione int NOT NULL DEFAULT -1,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.FatturaPA_Pagamento (
  IDFatturaPAPagamento bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDFatturaPA bigint NOT NULL,
  CodCondizione smallint NOT NULL,
  Beneficiario nvarchar(200) NOT NULL DEFAULT '',
  CodModalita smallint NOT NULL,
  DataRifTermini date NOT NULL,
  GGTermini smallint NOT NULL DEFAULT 0,
  DataScadenza date NOT NULL,
  Importo decimal(18,2) NOT NULL DEFAULT 0,
  IBAN nvarchar(34) NOT NULL DEFAULT '',
  ABI nvarchar(5) NOT NULL DEFAULT '',
  CAB nvarchar(5) NOT NULL DEFAULT '',
  ScontoPagAnticipato decimal(18,2) NOT NULL DEFAULT 0,
  DataLimitePagAnticipato date NOT NULL,
  PenalitaPagRitardato decimal(18,2) NOT NULL DEFAULT 0,
  DataDecorrenzaPenale date NOT NULL,
  Codice nvarchar(60) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.FatturaPA_Riga (
  IDFatturaPA bigint NOT NULL,
  NumRiga int NOT NULL,
  CodiceArt nvarchar(35) NOT NULL DEFAULT '',
  CodiceEAN nvarchar(35) NOT NULL DEFAULT '',
  Descrizione nvarchar(1000) NOT NULL DEFAULT '',
  Quantita decimal(18,3) NOT NULL DEFAULT 0,
  UnitaMisura nvarchar(10) NOT NULL DEFAULT '',
  DataInizioPeriodo date NOT NULL,
  DataFinePeriodo date NOT NULL,
  PrezzoUnitario decimal(18,3) NOT NULL DEFAULT 0,
  MaggiorazioneVal decimal(18,3) NOT NULL DEFAULT 0,
  MaggiorazionePerc decimal(9,2) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  PrezzoTotale decimal(18,2) NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDFatturaPA, NumRiga)
)
GO

-- No payment state is kept: CodPagato is FatturaPA_Pagamento.NonPagata (0).
CREATE VIEW dbo.viewFatturaPA_Testata AS
SELECT T.*, CAST(0 AS smallint) AS CodPagato
FROM dbo.FatturaPA_Testata T
GO

CREATE VIEW dbo.viewFatturaPA_Pagamento AS
SELECT P.* FROM dbo.FatturaPA_Pagamento P
GO

CREATE VIEW dbo.viewFatturaPA_Riga AS
SELECT R.* FROM dbo.FatturaPA_Riga R
GO

CREATE PROCEDURE dbo.uspInsFatturaPATestata
  @CodStato smallint, @CodTipo smallint, @Data date, @Numero nvarchar(20), @Divisa nvarchar(3),
  @MaggiorazioneVal decimal(18,2), @MaggiorazionePerc decimal(9,2), @ScontoVal decimal(18,2), @ScontoPerc nvarchar(50),
  @ImponibileTotale decimal(18,2), @ImpostaTotale decimal(18,2), @ImportoTotale decimal(18,2),
  @Arrotondamento decimal(18,2), @Causale nvarchar(1000), @FLArt73 bit, @Trasmittente_IDPaese int,
  @Trasmittente_IDCodice nvarchar(28), @Trasmittente_Telefono nvarchar(12), @Trasmittente_EMail nvarchar(256),
  @ProgressivoInvio nvarchar(10), @Destinatario_Codice nvarchar(7), @Destinatario_IndirizzoPEC nvarchar(256),
  @IDFornitore int, @IDSchemaPagForn int, @Cedente_IDPaese int, @Cedente_IDCodice nvarchar(28),
  @Cedente_CodiceFiscale nvarchar(16), @Cedente_Denominazione nvarchar(80), @Cedente_Nome nvarchar(60),
  @Cedente_Cognome nvarchar(60), @Cedente_Titolo nvarchar(10), @Cedente_SedeIndirizzo nvarchar(60),
  @Cedente_SedeCAP nvarchar(5), @Cedente_SedeComune nvarchar(60), @Cedente_SedeProvincia nvarchar(2),
  @Cedente_SedeIDNazione int, @IDPV int, @Committente_IDPaese int, @Committente_IDCodice nvarchar(28),
  @Committente_CodiceFiscale nvarchar(16), @Committente_Denominazione nvarchar(80), @Committente_Nome nvarchar(60),
  @Committente_Cognome nvarchar(60), @Committente_Titolo nvarchar(10), @Committente_SedeIndirizzo nvarchar(60),
  @Committente_SedeCAP nvarchar(5), @Committente_SedeComune nvarchar(60), @Committente_SedeProvincia nvarchar(2),
  @Committente_SedeIDNazione int,
  @TimeStampCol binary(8) OUTPUT, @IDFatturaPA bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.FatturaPA_Testata (CodStato, CodTipo, Data, Numero, Divisa, MaggiorazioneVal, MaggiorazionePerc,
    ScontoVal, ScontoPerc, ImponibileTotale, ImpostaTotale, ImportoTotale, Arrotondamento, Causale, FLArt73,
    Trasmittente_IDPaese, Trasmittente_IDCodice, Trasmittente_Telefono, Trasmittente_EMail, ProgressivoInvio,
    Destinatario_Codice, Destinatario_IndirizzoPEC, IDFornitore, IDSchemaPagForn, Cedente_IDPaese, Cedente_IDCodice,
    Cedente_CodiceFiscale, Cedente_Denominazione, Cedente_Nome, Cedente_Cognome, Cedente_Titolo,
    Cedente_SedeIndirizzo, Cedente_SedeCAP, Cedente_SedeComune, Cedente_SedeProvincia, Cedente_SedeIDNazione, IDPV,
    Committente_IDPaese, Committente_IDCodice, Committente_CodiceFiscale, Committente_Denominazione,
    Committente_Nome, Committente_Cognome, Committente_Titolo, Committente_SedeIndirizzo, Committente_SedeCAP,
    Committente_SedeComune, Committente_SedeProvincia, Committente_SedeIDNazione)
  VALUES (@CodStato, @CodTipo, @Data, ISNULL(@Numero, ''), ISNULL(@Divisa, 'EUR'), @MaggiorazioneVal,
    @MaggiorazionePerc, @ScontoVal, ISNULL(@ScontoPerc, ''), @ImponibileTotale, @ImpostaTotale, @ImportoTotale,
    @Arrotondamento, ISNULL(@Causale, ''), @FLArt73, @Trasmittente_IDPaese, ISNULL(@Trasmittente_IDCodice, ''),
    ISNULL(@Trasmittente_Telefono, ''), ISNULL(@Trasmittente_EMail, ''), ISNULL(@ProgressivoInvio, ''),
    ISNULL(@Destinatario_Codice, ''), ISNULL(@Destinatario_IndirizzoPEC, ''), @IDFornitore, @IDSchemaPagForn,
    @Cedente_IDPaese, ISNULL(@Cedente_IDCodice, ''), ISNULL(@Cedente_CodiceFiscale, ''),
    ISNULL(@Cedente_Denominazione, ''), ISNULL(@Cedente_Nome, ''), ISNULL(@Cedente_Cognome, ''),
    ISNULL(@Cedente_Titolo, ''), ISNULL(@Cedente_SedeIndirizzo, ''), ISNULL(@Cedente_SedeCAP, ''),
    ISNULL(@Cedente_SedeComune, ''), ISNULL(@Cedente_SedeProvincia, ''), @Cedente_SedeIDNazione, @IDPV,
    @Committente_IDPaese, ISNULL(@Committente_IDCodice, ''), ISNULL(@Committente_CodiceFiscale, ''),
    ISNULL(@Committente_Denominazione, ''), ISNULL(@Committente_Nome, ''), ISNULL(@Committente_Cognome, ''),
    ISNULL(@Committente_Titolo, ''), ISNULL(@Committente_SedeIndirizzo, ''), ISNULL(@Committente_SedeCAP, ''),
    ISNULL(@Committente_SedeComune, ''), ISNULL(@Committente_SedeProvincia, ''), @Committente_SedeIDNazione)
  SET @IDFatturaPA = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.FatturaPA_Testata WHERE IDFatturaPA = @IDFatturaPA
END
GO

CREATE PROCEDURE dbo.uspUpdFatturaPATestata
  @IDFatturaPA bigint,
  @CodStato smallint, @CodTipo smallint, @Data date, @Numero nvarchar(20), @Divisa nvarchar(3),
  @MaggiorazioneVal decimal(18,2), @MaggiorazionePerc decimal(9,2), @ScontoVal decimal(18,2), @ScontoPerc nvarchar(50),
  @ImponibileTotale decimal(18,2), @ImpostaTotale decimal(18,2), @ImportoTotale decimal(18,2),
  @Arrotondamento decimal(18,2), @Causale nvarchar(1000), @FLArt73 bit, @Trasmittente_IDPaese int,
  @Trasmittente_IDCodice nvarchar(28), @Trasmittente_Telefono nvarchar(12), @Trasmittente_EMail nvarchar(256),
  @ProgressivoInvio nvarchar(10), @Destinatario_Codice nvarchar(7), @Destinatario_IndirizzoPEC nvarchar(256),
  @IDFornitore int, @IDSchemaPagForn int, @Cedente_IDPaese int, @Cedente_IDCodice nvarchar(28),
  @Cedente_CodiceFiscale nvarchar(16), @Cedente_Denominazione nvarchar(80), @Cedente_Nome nvarchar(60),
  @Cedente_Cognome nvarchar(60), @Cedente_Titolo nvarchar(10), @Cedente_SedeIndirizzo nvarchar(60),
  @Cedente_SedeCAP nvarchar(5), @Cedente_SedeComune nvarchar(60), @Cedente_SedeProvincia nvarchar(2),
  @Cedente_SedeIDNazione int, @IDPV int, @Committente_IDPaese int, @Committente_IDCodice nvarchar(28),
  @Committente_CodiceFiscale nvarchar(16), @Committente_Denominazione nvarchar(80), @Committente_Nome nvarchar(60),
  @Committente_Cognome nvarchar(60), @Committente_Titolo nvarchar(10), @Committente_SedeIndirizzo nvarchar(60),
  @Committente_SedeCAP nvarchar(5), @Committente_SedeComune nvarchar(60), @Committente_SedeProvincia nvarchar(2),
  @Committente_SedeIDNazione int,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.FatturaPA_Testata SET CodStato = @CodStato, CodTipo = @CodTipo, Data = @Data,
    Numero = ISNULL(@Numero, ''), Divisa = ISNULL(@Divisa, 'EUR'), MaggiorazioneVal = @MaggiorazioneVal,
    MaggiorazionePerc = @MaggiorazionePerc, ScontoVal = @ScontoVal, ScontoPerc = ISNULL(@ScontoPerc, ''),
    ImponibileTotale = @ImponibileTotale, ImpostaTotale = @ImpostaTotale, ImportoTotale = @ImportoTotale,
    Arrotondamento = @Arrotondamento, Causale = ISNULL(@Causale, ''), FLArt73 = @FLArt73,
    Trasmittente_IDPaese = @Trasmittente_IDPaese, Trasmittente_IDCodice = ISNULL(@Trasmittente_IDCodice, ''),
    Trasmittente_Telefono = ISNULL(@Trasmittente_Telefono, ''), Trasmittente_EMail = ISNULL(@Trasmittente_EMail, ''),
    ProgressivoInvio = ISNULL(@ProgressivoInvio, ''), Destinatario_Codice = ISNULL(@Destinatario_Codice, ''),
    Destinatario_IndirizzoPEC = ISNULL(@Destinatario_IndirizzoPEC, ''), IDFornitore = @IDFornitore,
    IDSchemaPagForn = @IDSchemaPagForn, Cedente_IDPaese = @Cedente_IDPaese,
    Cedente_IDCodice = ISNULL(@Cedente_IDCodice, ''), Cedente_CodiceFiscale = ISNULL(@Cedente_CodiceFiscale, ''),
    Cedente_Denominazione = ISNULL(@Cedente_Denominazione, ''), Cedente_Nome = ISNULL(@Cedente_Nome, ''),
    Cedente_Cognome = ISNULL(@Cedente_Cognome, ''), Cedente_Titolo = ISNULL(@Cedente_Titolo, ''),
    Cedente_SedeIndirizzo = ISNULL(@Cedente_SedeIndirizzo, ''), Cedente_SedeCAP = ISNULL(@Cedente_SedeCAP, ''),
    Cedente_SedeComune = ISNULL(@Cedente_SedeComune, ''), Cedente_SedeProvincia = ISNULL(@Cedente_SedeProvincia, ''),
    Cedente_SedeIDNazione = @Cedente_SedeIDNazione, IDPV = @IDPV, Committente_IDPaese = @Committente_IDPaese,
    Committente_IDCodice = ISNULL(@Committente_IDCodice, ''),
    Committente_CodiceFiscale = ISNULL(@Committente_CodiceFiscale, ''),
    Committente_Denominazione = ISNULL(@Committente_Denominazione, ''), Committente_Nome = ISNULL(@Committente_Nome, ''),
    Committente_Cognome = ISNULL(@Committente_Cognome, ''), Committente_Titolo = ISNULL(@Committente_Titolo, ''),
    Committente_SedeIndirizzo = ISNULL(@Committente_SedeIndirizzo, ''),
    Committente_SedeCAP = ISNULL(@Committente_SedeCAP, ''), Committente_SedeComune = ISNULL(@Committente_SedeComune, ''),
    Committente_SedeProvincia = ISNULL(@Committente_SedeProvincia, ''),
    Committente_SedeIDNazione = @Committente_SedeIDNazione
  WHERE IDFatturaPA = @IDFatturaPA AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('FatturaPA_Testata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.FatturaPA_Testata WHERE IDFatturaPA = @IDFatturaPA
END
GO

CREATE PROCEDURE dbo.uspInsFatturaPAPagamento
  @IDFatturaPA bigint, @CodCondizione smallint, @Beneficiario nvarchar(200), @CodModalita smallint,
  @DataRifTermini date, @GGTermini smallint, @DataScadenza date, @Importo decimal(18,2), @IBAN nvarchar(34),
  @ABI nvarchar(5), @CAB nvarchar(5), @ScontoPagAnticipato decimal(18,2), @DataLimitePagAnticipato date,
  @PenalitaPagRitardato decimal(18,2), @DataDecorrenzaPenale date, @Codice nvarchar(60),
  @TimeStampCol binary(8) OUTPUT, @IDFatturaPAPagamento bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.FatturaPA_Pagamento (IDFatturaPA, CodCondizione, Beneficiario, CodModalita, DataRifTermini,
    GGTermini, DataScadenza, Importo, IBAN, ABI, CAB, ScontoPagAnticipato, DataLimitePagAnticipato,
    PenalitaPagRitardato, DataDecorrenzaPenale, Codice)
  VALUES (@IDFatturaPA, @CodCondizione, ISNULL(@Beneficiario, ''), @CodModalita, @DataRifTermini, @GGTermini,
    @DataScadenza, @Importo, ISNULL(@IBAN, ''), ISNULL(@ABI, ''), ISNULL(@CAB, ''), @ScontoPagAnticipato,
    @DataLimitePagAnticipato, @PenalitaPagRitardato, @DataDecorrenzaPenale, ISNULL(@Codice, ''))
  SET @IDFatturaPAPagamento = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.FatturaPA_Pagamento WHERE IDFatturaPAPagamento = @IDFatturaPAPagamento
END
GO

CREATE PROCEDURE dbo.uspInsFatturaPARiga
  @IDFatturaPA bigint, @NumRiga int, @CodiceArt nvarchar(35), @CodiceEAN nvarchar(35), @Descrizione nvarchar(1000),
  @Quantita decimal(18,3), @UnitaMisura nvarchar(10), @DataInizioPeriodo date, @DataFinePeriodo date,
  @PrezzoUnitario decimal(18,3), @MaggiorazioneVal decimal(18,3), @MaggiorazionePerc decimal(9,2),
  @ScontoVal decimal(18,3), @ScontoPerc nvarchar(50), @AliquotaIVA decimal(5,2), @PrezzoTotale decimal(18,2),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.FatturaPA_Riga (IDFatturaPA, NumRiga, CodiceArt, CodiceEAN, Descrizione, Quantita, UnitaMisura,
    DataInizioPeriodo, DataFinePeriodo, PrezzoUnitario, MaggiorazioneVal, MaggiorazionePerc, ScontoVal, ScontoPerc,
    AliquotaIVA, PrezzoTotale)
  VALUES (@IDFatturaPA, @NumRiga, ISNULL(@CodiceArt, ''), ISNULL(@CodiceEAN, ''), ISNULL(@Descrizione, ''), @Quantita,
    ISNULL(@UnitaMisura, ''), @DataInizioPeriodo, @DataFinePeriodo, @PrezzoUnitario, @MaggiorazioneVal,
    @MaggiorazionePerc, @ScontoVal, ISNULL(@ScontoPerc, ''), @AliquotaIVA, @PrezzoTotale)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.FatturaPA_Riga WHERE IDFatturaPA = @IDFatturaPA AND NumRiga = @NumRiga
END
GO

-- The VAT summary of an e-invoice's lines: per rate the taxable amount and the tax rounded to cents.
CREATE PROCEDURE dbo.uspGetFatturaPARiepilogoIVA
  @IDFatturaPA bigint
AS
BEGIN
  SET NOCOUNT ON
  SELECT AliquotaIVA, SUM(PrezzoTotale) AS Imponibile,
    CAST(ROUND(SUM(PrezzoTotale) * AliquotaIVA / 100, 2) AS decimal(18,2)) AS Imposta
  FROM dbo.FatturaPA_Riga
  WHERE IDFatturaPA = @IDFatturaPA
  GROUP BY AliquotaIVA
  ORDER BY AliquotaIVA DESC
END
GO

INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (58, 1, 1, 'DDT')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (58, 2, 1, 'Fattura differita')
GO
