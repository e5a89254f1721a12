-- Sales documents: headers, lines, VAT summary rows, their views and procedures.
-- Codes as in Sydadex.Base.Enumerati: DocVendTestata_Tipo 1 DDT, 3 FatturaAccompagnatoria, 4 FatturaImmediata
-- (one series), 5 NoteCredito, 6 NoteDiReso, 7 PreConto, 8 Preventivo; DocVendRiga_Tipo 1 Articolo, 4 Commento.
-- InfoComuni groups added here: 56 sales document types, 57 e-invoice transmission states.

CREATE TABLE dbo.DocVendTestata (
  IDDocVendTestata bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDClienteFatt int NOT NULL DEFAULT -1,
  FatturaPA_CodStatoTrasm smallint NOT NULL DEFAULT 0,
  FatturaPA_NoteTrasm nvarchar(1000) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoInvio nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_ProgressivoPortale nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_IdentificativoSDI nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_Causale nvarchar(1000) NOT NULL DEFAULT '',
  Cliente_Nominativo nvarchar(100) NOT NULL DEFAULT '',
  Cliente_Cognome nvarchar(100) NOT NULL DEFAULT '',
  Cliente_PartitaIVA nvarchar(20) NOT NULL DEFAULT '',
  Cliente_CodiceFiscale nvarchar(20) NOT NULL DEFAULT '',
  Cliente_Indirizzo nvarchar(100) NOT NULL DEFAULT '',
  Cliente_Citta nvarchar(100) NOT NULL DEFAULT '',
  Cliente_Provincia nvarchar(5) NOT NULL DEFAULT '',
  Cliente_CAP nvarchar(10) NOT NULL DEFAULT '',
  Cliente_IDNazione int NOT NULL DEFAULT -1,
  Cliente_IndirizzoEMail nvarchar(100) NOT NULL DEFAULT '',
  Cliente_Telefono nvarchar(50) NOT NULL DEFAULT '',
  Cliente_NotaAllergie nvarchar(1000) NOT NULL DEFAULT '',
  Cliente_Nota nvarchar(1000) NOT NULL DEFAULT '',
  Cliente_FatturaPA_CodTipo smallint NOT NULL DEFAULT 0,
  Cliente_FatturaPA_IDNazione int NOT NULL DEFAULT -1,
  Cliente_FatturaPA_Codice nvarchar(10) NOT NULL DEFAULT '',
  Cliente_FatturaPA_CodEsigibilitaIVA smallint NOT NULL DEFAULT 0,
  Cliente_FatturaPA_IndirizzoPEC nvarchar(100) NOT NULL DEFAULT '',
  ClienteDest_Nominativo nvarchar(100) NOT NULL DEFAULT '',
  ClienteDest_Indirizzo nvarchar(100) NOT NULL DEFAULT '',
  ClienteDest_Citta nvarchar(100) NOT NULL DEFAULT '',
  ClienteDest_Provincia nvarchar(5) NOT NULL DEFAULT '',
  ClienteDest_CAP nvarchar(10) NOT NULL DEFAULT '',
  ClienteDest_IDNazione int NOT NULL DEFAULT -1,
  ClienteDest_IndirizzoEMail nvarchar(100) NOT NULL DEFAULT '',
  ClienteDest_Telefono nvarchar(50) NOT NULL DEFAULT '',
  IDVettore int NOT NULL DEFAULT -1,
  IDClienteFattDest int NOT NULL DEFAULT -1,
  IDSchemaPagClienteFatt int NOT NULL DEFAULT -1,
  IDPVRitiro int NOT NULL DEFAULT -1,
  CodTipo smallint NOT NULL,
  CodStato smallint NOT NULL DEFAULT 0,
  CodAspettoBeni smallint NOT NULL DEFAULT 0,
  CodTipoPorto smallint NOT NULL DEFAULT 0,
  CodTipoTrasporto smallint NOT NULL DEFAULT 0,
  DataTrasporto smalldatetime NOT NULL DEFAULT '19000101',
  CausaleTrasporto nvarchar(100) NOT NULL DEFAULT '',
  Numero bigint NOT NULL,
  Suffisso nvarchar(10) NOT NULL DEFAULT '',
  Data smalldatetime NOT NULL,
  DataConsegna smalldatetime NOT NULL,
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
  Acconto decimal(18,2) NOT NULL DEFAULT 0,
  Peso decimal(18,3) NOT NULL DEFAULT 0,
  NumColli int NOT NULL DEFAULT 1,
  FLIsDocRif bit NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  FLExpClienteFatt bit NOT NULL DEFAULT 0,
  FLEsportaInfoFatturaPA bit NOT NULL DEFAULT 0,
  ECommEsportato bit NOT NULL DEFAULT 0,
  ECommIDOrdine nvarchar(50) NOT NULL DEFAULT '',
  ECommIDCarrello nvarchar(50) NOT NULL DEFAULT '',
  ECommTrackingCode nvarchar(100) NOT NULL DEFAULT '',
  IDPrioritaOrdini int NOT NULL DEFAULT -1,
  CodTipoRitiroOrdine smallint NOT NULL DEFAULT 0,
  FLRichiestaFattura bit NOT NULL DEFAULT 0,
  CodPagato smallint NOT NULL DEFAULT 0,
  IDDocVendTestataImport bigint NOT NULL DEFAULT -1,
  WSID nvarchar(100) NOT NULL DEFAULT '',
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.DocVendRighe (
  IDDocVendTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL DEFAULT 0,
  IDArt int NOT NULL DEFAULT -1,
  IDLotto bigint NOT NULL DEFAULT -1,
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  CodAliquotaIVA nvarchar(10) NOT NULL DEFAULT '',
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Prezzo decimal(18,3) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  CostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoNetto decimal(18,3) NOT NULL DEFAULT 0,
  PezziImballo int NOT NULL DEFAULT 1,
  IDUnitaMisura int NOT NULL DEFAULT -1,
  Quantita int NOT NULL DEFAULT 0,
  QtaMisura decimal(18,3) NOT NULL DEFAULT 0,
  Imponibile decimal(19,8) NOT NULL DEFAULT 0,
  Imposta decimal(19,8) NOT NULL DEFAULT 0,
  IDScontrino bigint NOT NULL DEFAULT -1,
  IDDocVendTestataRif bigint NOT NULL DEFAULT -1,
  NumRigaRif int NOT NULL DEFAULT -1,
  ArtCompostoNumRigaRif int NOT NULL DEFAULT -1,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  QuantitaEvasa int NOT NULL DEFAULT 0,
  QtaMisuraEvasa decimal(18,3) NOT NULL DEFAULT 0,
  FLEvaso bit NOT NULL DEFAULT 0,
  CodOmaggio smallint NOT NULL DEFAULT 0,
  ValVentilazione decimal(18,3) NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocVendTestata, NumRiga)
)
GO

CREATE TABLE dbo.DocVendRiepilogoIVA (
  IDDocVendTestata bigint NOT NULL,
  IDAliquotaIVA int NOT NULL,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocVendTestata, IDAliquotaIVA)
)
GO

-- viewDocVendTestata is in 04_DocRifat_FatturaPA.sql: it also lists the deferred invoices.

CREATE VIEW dbo.viewDocVendRighe AS
SELECT R.*,
  ISNULL(A.CodArt, '') AS CodArt, ISNULL(A.CodTipoVendita, 1) AS CodTipoVendArt,
  ISNULL(A.FLMovMisuraCorpo, CAST(0 AS bit)) AS FLArtMovMisuraCorpo,
  ISNULL(UM.Sigla, '') AS SiglaUnitaMisura, ISNULL(UM.FLImballo, CAST(0 AS bit)) AS UnitaMisuraFLImballo,
  ISNULL(L.Lotto, '') AS Lotto, ISNULL(L.CodTipo, 0) AS CodTipoLotto,
  ISNULL(L.DataLotto, CAST('19000101' AS smalldatetime)) AS DataLotto,
  ISNULL(L.DataScadenza, CAST('19000101' AS smalldatetime)) AS DataScadenzaLotto,
  ISNULL((SELECT TOP 1 FatturaPA_CodNatura FROM dbo.AliquoteIVA WHERE Codice = R.CodAliquotaIVA), 0) AS FatturaPA_CodNatura,
  R.Imponibile + R.Imposta AS Totale,
  ISNULL(RC.CodTipo, 4) AS ArtCompostoRigaRifCodTipo
FROM dbo.DocVendRighe R
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
LEFT JOIN dbo.UnitaMisura UM ON UM.IDUnitaMisura = R.IDUnitaMisura
LEFT JOIN dbo.ArtStoricoLotti L ON L.IDLotto = R.IDLotto
LEFT JOIN dbo.DocVendRighe RC ON RC.IDDocVendTestata = R.IDDocVendTestata AND RC.NumRiga = R.ArtCompostoNumRigaRif
GO

CREATE VIEW dbo.viewDocVendRiepilogoIVA AS
SELECT R.IDDocVendTestata, R.IDAliquotaIVA, R.Imponibile, R.Imposta, R.TimeStampCol,
  ISNULL(A.Codice, '') AS CodAliquotaIVA, ISNULL(A.Aliquota, 0) AS AliquotaIVA, ISNULL(A.Descrizione, '') AS DescrAliquotaIVA
FROM dbo.DocVendRiepilogoIVA R
LEFT JOIN dbo.AliquoteIVA A ON A.IDAliquotaIVA = R.IDAliquotaIVA
GO

-- The article lines of customer orders (pre-bills) with ordered and fulfilled quantities.
CREATE VIEW dbo.viewOrdiniClienteEvasioneArticoli AS
SELECT R.IDDocVendTestata, R.NumRiga, T.IDPV, T.Numero, T.Data, T.DataConsegna, T.IDClienteFatt, T.CodStato,
  R.IDArt, ISNULL(A.CodArt, '') AS CodArt, R.Descrizione, R.IDUnitaMisura, R.Quantita, R.QtaMisura,
  R.QuantitaEvasa, R.QtaMisuraEvasa, R.FLEvaso
FROM dbo.DocVendRighe R
INNER JOIN dbo.DocVendTestata T ON T.IDDocVendTestata = R.IDDocVendTestata
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
WHERE T.CodTipo = 7 AND R.CodTipo = 1
GO

-- @Numero -1: the next number of the store, type and year of @Data (the two invoice types share one series).
CREATE PROCEDURE dbo.uspInsDocVendTestata
  @IDPV int, @IDClienteFatt int, @FatturaPA_CodStatoTrasm smallint, @FatturaPA_Causale nvarchar(1000),
  @Cliente_Nominativo nvarchar(100), @Cliente_Cognome nvarchar(100), @Cliente_PartitaIVA nvarchar(20),
  @Cliente_CodiceFiscale nvarchar(20), @Cliente_Indirizzo nvarchar(100), @Cliente_Citta nvarchar(100),
  @Cliente_Provincia nvarchar(5), @Cliente_CAP nvarchar(10), @Cliente_IDNazione int,
  @Cliente_IndirizzoEMail nvarchar(100), @Cliente_Telefono nvarchar(50), @Cliente_NotaAllergie nvarchar(1000),
  @Cliente_Nota nvarchar(1000), @Cliente_FatturaPA_CodTipo smallint, @Cliente_FatturaPA_IDNazione int,
  @Cliente_FatturaPA_Codice nvarchar(10), @Cliente_FatturaPA_CodEsigibilitaIVA smallint,
  @Cliente_FatturaPA_IndirizzoPEC nvarchar(100), @ClienteDest_Nominativo nvarchar(100),
  @ClienteDest_Indirizzo nvarchar(100), @ClienteDest_Citta nvarchar(100), @ClienteDest_Provincia nvarchar(5),
  @ClienteDest_CAP nvarchar(10), @ClienteDest_IDNazione int, @ClienteDest_IndirizzoEMail nvarchar(100),
  @ClienteDest_Telefono nvarchar(50), @IDVettore int, @IDClienteFattDest int, @IDSchemaPagClienteFatt int,
  @IDPVRitiro int, @CodTipo smallint, @CodStato smallint, @CodAspettoBeni smallint, @CodTipoPorto smallint,
  @CodTipoTrasporto smallint, @DataTrasporto smalldatetime, @CausaleTrasporto nvarchar(100), @Numero bigint,
  @Suffisso nvarchar(10), @Data smalldatetime, @DataConsegna smalldatetime, @SubTotCostoAggVal decimal(18,3),
  @SubTotCostoAggPerc decimal(9,3), @SubTotScontoVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @ValCostiScontiSubTot decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @SpeseTrasportoCodIVA nvarchar(10), @Imponibile decimal(15,2),
  @Imposta decimal(9,2), @Acconto decimal(18,2), @Peso decimal(18,3), @NumColli int, @FLIsDocRif bit,
  @FLEsportato bit, @ECommEsportato bit, @ECommIDOrdine nvarchar(50), @ECommIDCarrello nvarchar(50),
  @ECommTrackingCode nvarchar(100), @IDPrioritaOrdini int, @CodTipoRitiroOrdine smallint,
  @FLRichiestaFattura bit, @WSID nvarchar(100), @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDDocVendTestata bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  IF @Numero = -1
    SELECT @Numero = ISNULL(MAX(Numero), 0) + 1 FROM dbo.DocVendTestata
    WHERE IDPV = @IDPV AND CONVERT(CHAR(4), Data, 112) = CONVERT(CHAR(4), @Data, 112)
      AND (CodTipo = @CodTipo OR (@CodTipo IN (3, 4) AND CodTipo IN (3, 4)))
  INSERT INTO dbo.DocVendTestata (IDPV, IDClienteFatt, FatturaPA_CodStatoTrasm, FatturaPA_Causale,
    Cliente_Nominativo, Cliente_Cognome, Cliente_PartitaIVA, Cliente_CodiceFiscale, Cliente_Indirizzo,
    Cliente_Citta, Cliente_Provincia, Cliente_CAP, Cliente_IDNazione, Cliente_IndirizzoEMail, Cliente_Telefono,
    Cliente_NotaAllergie, Cliente_Nota, Cliente_FatturaPA_CodTipo, Cliente_FatturaPA_IDNazione,
    Cliente_FatturaPA_Codice, Cliente_FatturaPA_CodEsigibilitaIVA, Cliente_FatturaPA_IndirizzoPEC,
    ClienteDest_Nominativo, ClienteDest_Indirizzo, ClienteDest_Citta, ClienteDest_Provincia, ClienteDest_CAP,
    ClienteDest_IDNazione, ClienteDest_IndirizzoEMail, ClienteDest_Telefono, IDVettore, IDClienteFattDest,
    IDSchemaPagClienteFatt, IDPVRitiro, CodTipo, CodStato, CodAspettoBeni, CodTipoPorto, CodTipoTrasporto,
    DataTrasporto, CausaleTrasporto, Numero, Suffisso, Data, DataConsegna, SubTotCostoAggVal,
    SubTotCostoAggPerc, SubTotScontoVal, SubTotScontoPerc, ValCostiScontiSubTot, SpeseTrasportoVal,
    SpeseTrasportoPerc, SpeseTrasportoIVA, SpeseTrasportoCodIVA, Imponibile, Imposta, Acconto, Peso, NumColli,
    FLIsDocRif, FLEsportato, ECommEsportato, ECommIDOrdine, ECommIDCarrello, ECommTrackingCode,
    IDPrioritaOrdini, CodTipoRitiroOrdine, FLRichiestaFattura, WSID, Nota)
  VALUES (@IDPV, @IDClienteFatt, @FatturaPA_CodStatoTrasm, ISNULL(@FatturaPA_Causale, ''),
    ISNULL(@Cliente_Nominativo, ''), ISNULL(@Cliente_Cognome, ''), ISNULL(@Cliente_PartitaIVA, ''),
    ISNULL(@Cliente_CodiceFiscale, ''), ISNULL(@Cliente_Indirizzo, ''), ISNULL(@Cliente_Citta, ''),
    ISNULL(@Cliente_Provincia, ''), ISNULL(@Cliente_CAP, ''), @Cliente_IDNazione, ISNULL(@Cliente_IndirizzoEMail, ''),
    ISNULL(@Cliente_Telefono, ''), ISNULL(@Cliente_NotaAllergie, ''), ISNULL(@Cliente_Nota, ''),
    @Cliente_FatturaPA_CodTipo, @Cliente_FatturaPA_IDNazione, ISNULL(@Cliente_FatturaPA_Codice, ''),
    @Cliente_FatturaPA_CodEsigibilitaIVA, ISNULL(@Cliente_FatturaPA_IndirizzoPEC, ''),
    ISNULL(@ClienteDest_Nominativo, ''), ISNULL(@ClienteDest_Indirizzo, ''), ISNULL(@ClienteDest_Citta, ''),
    ISNULL(@ClienteDest_Provincia, ''), ISNULL(@ClienteDest_CAP, ''), @ClienteDest_IDNazione,
    ISNULL(@ClienteDest_IndirizzoEMail, ''), ISNULL(@ClienteDest_Telefono, ''), @IDVettore, @IDClienteFattDest,
    @IDSchemaPagClienteFatt, @IDPVRitiro, @CodTipo, @CodStato, @CodAspettoBeni, @CodTipoPorto, @CodTipoTrasporto,
    @DataTrasporto, ISNULL(@CausaleTrasporto, ''), @Numero, ISNULL(@Suffisso, ''), @Data, @DataConsegna,
    @SubTotCostoAggVal, @SubTotCostoAggPerc, @SubTotScontoVal, @SubTotScontoPerc, @ValCostiScontiSubTot,
    @SpeseTrasportoVal, @SpeseTrasportoPerc, @SpeseTrasportoIVA, ISNULL(@SpeseTrasportoCodIVA, ''), @Imponibile,
    @Imposta, @Acconto, @Peso, @NumColli, @FLIsDocRif, @FLEsportato, @ECommEsportato, ISNULL(@ECommIDOrdine, ''),
    ISNULL(@ECommIDCarrello, ''), ISNULL(@ECommTrackingCode, ''), @IDPrioritaOrdini, @CodTipoRitiroOrdine,
    @FLRichiestaFattura, ISNULL(@WSID, ''), ISNULL(@Nota, ''))
  SET @IDDocVendTestata = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocVendTestata WHERE IDDocVendTestata = @IDDocVendTestata
END
GO

CREATE PROCEDURE dbo.uspUpdDocVendTestata
  @IDDocVendTestata bigint,
  @IDPV int, @IDClienteFatt int, @FatturaPA_CodStatoTrasm smallint, @FatturaPA_Causale nvarchar(1000),
  @Cliente_Nominativo nvarchar(100), @Cliente_Cognome nvarchar(100), @Cliente_PartitaIVA nvarchar(20),
  @Cliente_CodiceFiscale nvarchar(20), @Cliente_Indirizzo nvarchar(100), @Cliente_Citta nvarchar(100),
  @Cliente_Provincia nvarchar(5), @Cliente_CAP nvarchar(10), @Cliente_IDNazione int,
  @Cliente_IndirizzoEMail nvarchar(100), @Cliente_Telefono nvarchar(50), @Cliente_NotaAllergie nvarchar(1000),
  @Cliente_Nota nvarchar(1000), @Cliente_FatturaPA_CodTipo smallint, @Cliente_FatturaPA_IDNazione int,
  @Cliente_FatturaPA_Codice nvarchar(10), @Cliente_FatturaPA_CodEsigibilitaIVA smallint,
  @Cliente_FatturaPA_IndirizzoPEC nvarchar(100), @ClienteDest_Nominativo nvarchar(100),
  @ClienteDest_Indirizzo nvarchar(100), @ClienteDest_Citta nvarchar(100), @ClienteDest_Provincia nvarchar(5),
  @ClienteDest_CAP nvarchar(10), @ClienteDest_IDNazione int, @ClienteDest_IndirizzoEMail nvarchar(100),
  @ClienteDest_Telefono nvarchar(50), @IDVettore int, @IDClienteFattDest int, @IDSchemaPagClienteFatt int,
  @IDPVRitiro int, @CodTipo smallint, @CodStato smallint, @CodAspettoBeni smallint, @CodTipoPorto smallint,
  @CodTipoTrasporto smallint, @DataTrasporto smalldatetime, @CausaleTrasporto nvarchar(100), @Numero bigint,
  @Suffisso nvarchar(10), @Data smalldatetime, @DataConsegna smalldatetime, @SubTotCostoAggVal decimal(18,3),
  @SubTotCostoAggPerc decimal(9,3), @SubTotScontoVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @ValCostiScontiSubTot decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @SpeseTrasportoCodIVA nvarchar(10), @Imponibile decimal(15,2),
  @Imposta decimal(9,2), @Acconto decimal(18,2), @Peso decimal(18,3), @NumColli int, @FLIsDocRif bit,
  @FLEsportato bit, @ECommEsportato bit, @ECommIDOrdine nvarchar(50), @ECommIDCarrello nvarchar(50),
  @ECommTrackingCode nvarchar(100), @IDPrioritaOrdini int, @CodTipoRitiroOrdine smallint,
  @FLRichiestaFattura bit, @Nota nvarchar(1000),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocVendTestata SET IDPV = @IDPV, IDClienteFatt = @IDClienteFatt,
    FatturaPA_CodStatoTrasm = @FatturaPA_CodStatoTrasm, FatturaPA_Causale = ISNULL(@FatturaPA_Causale, ''),
    Cliente_Nominativo = ISNULL(@Cliente_Nominativo, ''), Cliente_Cognome = ISNULL(@Cliente_Cognome, ''),
    Cliente_PartitaIVA = ISNULL(@Cliente_PartitaIVA, ''), Cliente_CodiceFiscale = ISNULL(@Cliente_CodiceFiscale, ''),
    Cliente_Indirizzo = ISNULL(@Cliente_Indirizzo, ''), Cliente_Citta = ISNULL(@Cliente_Citta, ''),
    Cliente_Provincia = ISNULL(@Cliente_Provincia, ''), Cliente_CAP = ISNULL(@Cliente_CAP, ''),
    Cliente_IDNazione = @Cliente_IDNazione, Cliente_IndirizzoEMail = ISNULL(@Cliente_IndirizzoEMail, ''),
    Cliente_Telefono = ISNULL(@Cliente_Telefono, ''), Cliente_NotaAllergie = ISNULL(@Cliente_NotaAllergie, ''),
    Cliente_Nota = ISNULL(@Cliente_Nota, ''), Cliente_FatturaPA_CodTipo = @Cliente_FatturaPA_CodTipo,
    Cliente_FatturaPA_IDNazione = @Cliente_FatturaPA_IDNazione,
    Cliente_FatturaPA_Codice = ISNULL(@Cliente_FatturaPA_Codice, ''),
    Cliente_FatturaPA_CodEsigibilitaIVA = @Cliente_FatturaPA_CodEsigibilitaIVA,
    Cliente_FatturaPA_IndirizzoPEC = ISNULL(@Cliente_FatturaPA_IndirizzoPEC, ''),
    ClienteDest_Nominativo = ISNULL(@ClienteDest_Nominativo, ''), ClienteDest_Indirizzo = ISNULL(@ClienteDest_Indirizzo, ''),
    ClienteDest_Citta = ISNULL(@ClienteDest_Citta, ''), ClienteDest_Provincia = ISNULL(@ClienteDest_Provincia, ''),
    ClienteDest_CAP = ISNULL(@ClienteDest_CAP, ''), ClienteDest_IDNazione = @ClienteDest_IDNazione,
    ClienteDest_IndirizzoEMail = ISNULL(@ClienteDest_IndirizzoEMail, ''), ClienteDest_Telefono = ISNULL(@ClienteDest_Telefono, ''),
    IDVettore = @IDVettore, IDClienteFattDest = @IDClienteFattDest, IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt,
    IDPVRitiro = @IDPVRitiro, CodTipo = @CodTipo, CodStato = @CodStato, CodAspettoBeni = @CodAspettoBeni,
    CodTipoPorto = @CodTipoPorto, CodTipoTrasporto = @CodTipoTrasporto, DataTrasporto = @DataTrasporto,
    CausaleTrasporto = ISNULL(@CausaleTrasporto, ''), Numero = @Numero, Suffisso = ISNULL(@Suffisso, ''),
    Data = @Data, DataConsegna = @DataConsegna, SubTotCostoAggVal = @SubTotCostoAggVal,
    SubTotCostoAggPerc = @SubTotCostoAggPerc, SubTotScontoVal = @SubTotScontoVal, SubTotScontoPerc = @SubTotScontoPerc,
    ValCostiScontiSubTot = @ValCostiScontiSubTot, SpeseTrasportoVal = @SpeseTrasportoVal,
    SpeseTrasportoPerc = @SpeseTrasportoPerc, SpeseTrasportoIVA = @SpeseTrasportoIVA,
    SpeseTrasportoCodIVA = ISNULL(@SpeseTrasportoCodIVA, ''), Imponibile = @Imponibile, Imposta = @Imposta,
    Acconto = @Acconto, Peso = @Peso, NumColli = @NumColli, FLIsDocRif = @FLIsDocRif, FLEsportato = @FLEsportato,
    ECommEsportato = @ECommEsportato, ECommIDOrdine = ISNULL(@ECommIDOrdine, ''),
    ECommIDCarrello = ISNULL(@ECommIDCarrello, ''), ECommTrackingCode = ISNULL(@ECommTrackingCode, ''),
    IDPrioritaOrdini = @IDPrioritaOrdini, CodTipoRitiroOrdine = @CodTipoRitiroOrdine,
    FLRichiestaFattura = @FLRichiestaFattura, Nota = ISNULL(@Nota, '')
  WHERE IDDocVendTestata = @IDDocVendTestata AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocVendTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocVendTestata WHERE IDDocVendTestata = @IDDocVendTestata
END
GO

-- The lines and the VAT summary rows go with their header.
CREATE PROCEDURE dbo.uspDelDocVendTestata
  @IDDocVendTestata bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocVendTestata WHERE IDDocVendTestata = @IDDocVendTestata AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocVendTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  DELETE FROM dbo.DocVendRighe WHERE IDDocVendTestata = @IDDocVendTestata
  DELETE FROM dbo.DocVendRiepilogoIVA WHERE IDDocVendTestata = @IDDocVendTestata
END
GO

-- Re-aligns FLIsDocRif of the listed sales documents (comma list): set while a sales line still refers to them.
-- Transfer documents are referred to as 999000000000000000 + their ID (DocTrasfMerciTestata, a later script).
CREATE PROCEDURE dbo.uspCheckDocVendRifConsistence
  @IDsDocVendTestate nvarchar(4000), @IDsDocTrasfMerciTestata nvarchar(4000)
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocVendTestata SET FLIsDocRif = 0
  WHERE IDDocVendTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocVendTestate, ',') WHERE value <> '')
    AND IDDocVendTestata NOT IN (SELECT IDDocVendTestataRif FROM dbo.DocVendRighe)
  UPDATE dbo.DocVendTestata SET FLIsDocRif = 1
  WHERE IDDocVendTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocVendTestate, ',') WHERE value <> '')
    AND IDDocVendTestata IN (SELECT IDDocVendTestataRif FROM dbo.DocVendRighe)
  IF ISNULL(@IDsDocTrasfMerciTestata, '') <> ''
  BEGIN
    UPDATE dbo.DocTrasfMerciTestata SET FLIsDocRif = 0
    WHERE IDDocTrasfMerciTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocTrasfMerciTestata, ',') WHERE value <> '')
      AND IDDocTrasfMerciTestata + 999000000000000000 NOT IN (SELECT IDDocVendTestataRif FROM dbo.DocVendRighe)
    UPDATE dbo.DocTrasfMerciTestata SET FLIsDocRif = 1
    WHERE IDDocTrasfMerciTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocTrasfMerciTestata, ',') WHERE value <> '')
      AND IDDocTrasfMerciTestata + 999000000000000000 IN (SELECT IDDocVendTestataRif FROM dbo.DocVendRighe)
  END
END
GO

-- The VAT breakdown of a document's lines: one row per rate.
CREATE PROCEDURE dbo.uspGetDocVendCastellettoIVA
  @IDDocVendTestata bigint
AS
BEGIN
  SET NOCOUNT ON
  SELECT CodAliquotaIVA, AliquotaIVA, SUM(Imponibile) AS Imponibile, SUM(Imposta) AS Imposta,
    SUM(Imponibile + Imposta) AS Totale
  FROM dbo.DocVendRighe
  WHERE IDDocVendTestata = @IDDocVendTestata AND CodAliquotaIVA <> ''
  GROUP BY CodAliquotaIVA, AliquotaIVA
  ORDER BY AliquotaIVA DESC
END
GO

-- The sales documents that the lines of this one refer to.
CREATE PROCEDURE dbo.uspGetElencoDocVendRif
  @IDDocVendTestata bigint
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDDocVendTestata, CodTipo, DescrTipo, Numero, Suffisso, Data, IDClienteFatt, Cliente_Nominativo,
    Imponibile, Imposta
  FROM dbo.viewDocVendTestata
  WHERE IDDocVendTestata IN (SELECT IDDocVendTestataRif FROM dbo.DocVendRighe
                             WHERE IDDocVendTestata = @IDDocVendTestata AND IDDocVendTestataRif <> -1)
  ORDER BY Data, Numero
END
GO

CREATE PROCEDURE dbo.uspInsDocVendRighe
  @IDDocVendTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint,
  @Descrizione nvarchar(255), @CodAliquotaIVA nvarchar(10), @AliquotaIVA decimal(5,2), @Prezzo decimal(18,3),
  @ScontoVal decimal(18,3), @ScontoPerc nvarchar(50), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3),
  @PrezzoNetto decimal(18,3), @PezziImballo int, @IDUnitaMisura int, @Quantita int, @QtaMisura decimal(18,3),
  @Imponibile decimal(19,8), @Imposta decimal(19,8), @IDScontrino bigint, @IDDocVendTestataRif bigint,
  @NumRigaRif int, @ArtCompostoNumRigaRif int, @Nota nvarchar(1000), @QuantitaEvasa int,
  @QtaMisuraEvasa decimal(18,3), @FLEvaso bit, @CodOmaggio smallint, @ValVentilazione decimal(18,3),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocVendRighe (IDDocVendTestata, NumRiga, CodTipo, IDArt, IDLotto, Descrizione, CodAliquotaIVA,
    AliquotaIVA, Prezzo, ScontoVal, ScontoPerc, CostoAggVal, CostoAggPerc, PrezzoNetto, PezziImballo,
    IDUnitaMisura, Quantita, QtaMisura, Imponibile, Imposta, IDScontrino, IDDocVendTestataRif, NumRigaRif,
    ArtCompostoNumRigaRif, Nota, QuantitaEvasa, QtaMisuraEvasa, FLEvaso, CodOmaggio, ValVentilazione)
  VALUES (@IDDocVendTestata, @NumRiga, @CodTipo, @IDArt, @IDLotto, ISNULL(@Descrizione, ''), ISNULL(@CodAliquotaIVA, ''),
    @AliquotaIVA, @Prezzo, @ScontoVal, ISNULL(@ScontoPerc, ''), @CostoAggVal, @CostoAggPerc, @PrezzoNetto, @PezziImballo,
    @IDUnitaMisura, @Quantita, @QtaMisura, @Imponibile, @Imposta, @IDScontrino, @IDDocVendTestataRif, @NumRigaRif,
    @ArtCompostoNumRigaRif, ISNULL(@Nota, ''), @QuantitaEvasa, @QtaMisuraEvasa, @FLEvaso, @CodOmaggio, @ValVentilazione)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocVendRighe WHERE IDDocVendTestata = @IDDocVendTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspUpdDocVendRighe
  @IDDocVendTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint,
  @Descrizione nvarchar(255), @CodAliquotaIVA nvarchar(10), @AliquotaIVA decimal(5,2), @Prezzo decimal(18,3),
  @ScontoVal decimal(18,3), @ScontoPerc nvarchar(50), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3),
  @PrezzoNetto decimal(18,3), @PezziImballo int, @IDUnitaMisura int, @Quantita int, @QtaMisura decimal(18,3),
  @Imponibile decimal(19,8), @Imposta decimal(19,8), @IDScontrino bigint, @IDDocVendTestataRif bigint,
  @NumRigaRif int, @ArtCompostoNumRigaRif int, @Nota nvarchar(1000), @QuantitaEvasa int,
  @QtaMisuraEvasa decimal(18,3), @FLEvaso bit, @CodOmaggio smallint, @ValVentilazione decimal(18,3),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocVendRighe SET CodTipo = @CodTipo, IDArt = @IDArt, IDLotto = @IDLotto,
    Descrizione = ISNULL(@Descrizione, ''), CodAliquotaIVA = ISNULL(@CodAliquotaIVA, ''), AliquotaIVA = @AliquotaIVA,
    Prezzo = @Prezzo, ScontoVal = @ScontoVal, ScontoPerc = ISNULL(@ScontoPerc, ''), CostoAggVal = @CostoAggVal,
    CostoAggPerc = @CostoAggPerc, PrezzoNetto = @PrezzoNetto, PezziImballo = @PezziImballo,
    IDUnitaMisura = @IDUnitaMisura, Quantita = @Quantita, QtaMisura = @QtaMisura, Imponibile = @Imponibile,
    Imposta = @Imposta, IDScontrino = @IDScontrino, IDDocVendTestataRif = @IDDocVendTestataRif,
    NumRigaRif = @NumRigaRif, ArtCompostoNumRigaRif = @ArtCompostoNumRigaRif, Nota = ISNULL(@Nota, ''),
    QuantitaEvasa = @QuantitaEvasa, QtaMisuraEvasa = @QtaMisuraEvasa, FLEvaso = @FLEvaso,
    CodOmaggio = @CodOmaggio, ValVentilazione = @ValVentilazione
  WHERE IDDocVendTestata = @IDDocVendTestata AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocVendRighe: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocVendRighe WHERE IDDocVendTestata = @IDDocVendTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelDocVendRighe
  @IDDocVendTestata bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocVendRighe
  WHERE IDDocVendTestata = @IDDocVendTestata AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('DocVendRighe: modificata o cancellata da un altro utente.', 16, 1)
END
GO

CREATE PROCEDURE dbo.uspInsDocVendRiepilogoIVA
  @IDDocVendTestata bigint, @IDAliquotaIVA int, @Imponibile decimal(18,2), @Imposta decimal(18,2),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocVendRiepilogoIVA (IDDocVendTestata, IDAliquotaIVA, Imponibile, Imposta)
  VALUES (@IDDocVendTestata, @IDAliquotaIVA, @Imponibile, @Imposta)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocVendRiepilogoIVA
  WHERE IDDocVendTestata = @IDDocVendTestata AND IDAliquotaIVA = @IDAliquotaIVA
END
GO

INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 1, 1, 'DDT')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 3, 1, 'Fattura accompagnatoria')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 4, 1, 'Fattura immediata')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 5, 1, 'Nota di credito')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 6, 1, 'Nota di reso')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 7, 1, 'Preconto')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (56, 8, 1, 'Preventivo')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (57, 0, 1, 'Da inviare')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (57, 1, 1, 'Da trasmettere')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (57, 2, 1, 'Errore SDI')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (57, 3, 1, 'Warning SDI')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (57, 4, 1, 'Trasmesso')
GO
