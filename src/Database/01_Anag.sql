-- Master data (Sydadex.Anag): tables, views, procedures and the reference rows jobs look up.
-- IDs are int IDENTITY unless noted; -1 means "none" in every ID column that refers to another table.
--
--   UnitaMisura        IDUnitaMisura, Sigla, Descrizione, FLImballo, CoefConvUMRif       rows PZ, CT (packaging), KG, LT
--   AliquoteIVA        IDAliquotaIVA, Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo
--                      rows 22, 10, 4, N2 (0 %)
--   Nazioni            IDNazione, Sigla, Descrizione                                      rows IT, SM, FR, DE, AT, CH, ES
--   ClusterPrezzi      IDClusterPrezzi, Codice, Descrizione
--   PuntiVendita       IDPV, Codice, Descrizione, RagioneSociale, PartitaIVA, CodiceFiscale, Indirizzo, Localita, CAP,
--                      Provincia, IndirizzoSede, LocalitaSede, IDClusterPrezzi, FLMagEsterno, DocVendSuffisso*
--   Fornitori          IDFornitore, Codice, RagioneSociale, PartitaIVA, CodiceFiscale, CodPriorita
--   FornPuntiVendita   (IDFornitore, IDPV), CodPrioritaForn, OrdiniMF_PercCorrettiva
--   RepartiCassa       IDRepartoCassa, Codice (int), Descrizione, IDAliquotaIVA
--   Categorie          IDCategoria, Codice, Descrizione
--   Classi             IDClasse, IDCategoria, Codice, Descrizione
--   SottoClassi        IDSottoClasse, IDClasse, Codice, Descrizione
--   Produttori         IDProduttore, Codice, Descrizione
--   Articoli           IDArt, CodArt, CodVendita (till code), CodLetturaTerm, Descrizione, DescrEstesa, CodTipo, CodStato,
--                      CodTipoVendita (Articolo_TipoVend), FLMovMisuraCorpo, FLEvidenziaDocAcq, FLAbilitaGestLotti,
--                      NumPezzi, IDUnitaMisura, IDAliquotaIVA, IDRepartoCassa, IDCategoria, IDClasse, IDSottoClasse,
--                      IDProduttore, DataInserimento
--   ArtStoricoLotti    IDLotto (bigint), IDArt, Lotto, CodTipo (ArtStoricoLotti_Tipo), DataLotto, DataScadenza,
--                      FLConservazioneATM, CodBilancia
--   ArticoliForn       IDArtForn (bigint), IDArt, IDFornitore, CodArtForn, DescrArtForn, PezziCartone, DataInserimento
--   ArticoliFornPV     (IDArtForn, IDPV), IDDepositoForn, FLAttivo, FLOrdinabile, DataNPO ('19000101' = none)
--   ArtFornPrezziListino  IDArtFornPrezzoListino (bigint), IDArtForn, IDClusterPrezzi, CodTipo (ArtFornPrezzoListino_Tipo),
--                      DataInizioValidita, DataFineValidita ('19000101' = open), Prezzo, CostoAggVal, CostoAggPerc,
--                      ScontoVal, ScontoPerc (text), PrezzoNetto
--   ArtPrezziVendCluster  (IDArt, IDClusterPrezzi), PrezzoAcq, PrezzoVend, PercRicarico, PrezzoVendIvato and the
--                      alternative lists PrezzoVend2..5, PercRicarico2..5, PrezzoVendIvato2..5 (0 = not set)
--   ClientiFatt        IDClienteFatt, Codice, RagioneSociale, Cognome, PartitaIVA, CodiceFiscale, Indirizzo, Citta,
--                      Provincia, CAP, IDNazione, IndirizzoEMail, Telefono, FatturaPA_CodTipo, FatturaPA_IDNazione,
--                      FatturaPA_Codice, FatturaPA_CodEsigibilitaIVA, FatturaPA_IndirizzoPEC, IDSchemaPagClienteFatt,
--                      IDClusterPrezzi, CodPrezzo (price list 1-5), FLPrezziNettoIVA, TimeStampCol
--   InfoComuni         (CodGruppo, Codice, CodLingua), Descrizione: what dbo.ufnGetLocDescrInfoComune returns.
--                      Groups here: 1 article states, 55 sales header states, 60 purchase document types;
--                      other scripts add their own.
-- Views: viewArticoliFornPV, viewArtFornPrezziListino. Function: dbo.ufnGetLocDescrInfoComune.
-- Procedures: uspGet* (the reads of the Anag classes), uspInsClienteFatt, uspUpdClienteFatt (TimeStampCol check).

CREATE TABLE dbo.UnitaMisura (
  IDUnitaMisura int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Sigla nvarchar(10) NOT NULL,
  Descrizione nvarchar(50) NOT NULL DEFAULT '',
  FLImballo bit NOT NULL DEFAULT 0,
  CoefConvUMRif decimal(18,6) NOT NULL DEFAULT 1
)
GO

CREATE TABLE dbo.AliquoteIVA (
  IDAliquotaIVA int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(10) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT '',
  Aliquota decimal(5,2) NOT NULL,
  FatturaPA_CodNatura smallint NOT NULL DEFAULT 0,
  FatturaPA_RifNormativo nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.Nazioni (
  IDNazione int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Sigla nvarchar(2) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.ClusterPrezzi (
  IDClusterPrezzi int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.PuntiVendita (
  IDPV int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT '',
  RagioneSociale nvarchar(100) NOT NULL DEFAULT '',
  PartitaIVA nvarchar(20) NOT NULL DEFAULT '',
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT '',
  Indirizzo nvarchar(100) NOT NULL DEFAULT '',
  Localita nvarchar(100) NOT NULL DEFAULT '',
  CAP nvarchar(10) NOT NULL DEFAULT '',
  Provincia nvarchar(5) NOT NULL DEFAULT '',
  IndirizzoSede nvarchar(100) NOT NULL DEFAULT '',
  LocalitaSede nvarchar(100) NOT NULL DEFAULT '',
  IDClusterPrezzi int NOT NULL DEFAULT -1,
  FLMagEsterno bit NOT NULL DEFAULT 0,
  DocVendSuffissoDDT nvarchar(10) NOT NULL DEFAULT '',
  DocVendSuffissoFattAcc nvarchar(10) NOT NULL DEFAULT '',
  DocVendSuffissoNotaCredito nvarchar(10) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.Fornitori (
  IDFornitore int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  RagioneSociale nvarchar(100) NOT NULL DEFAULT '',
  PartitaIVA nvarchar(20) NOT NULL DEFAULT '',
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT '',
  CodPriorita smallint NOT NULL DEFAULT 0
)
GO

-- CodPrioritaForn > 0: the supplier takes part in the store's multi-supplier orders.
CREATE TABLE dbo.FornPuntiVendita (
  IDFornitore int NOT NULL,
  IDPV int NOT NULL,
  CodPrioritaForn smallint NOT NULL DEFAULT 0,
  OrdiniMF_PercCorrettiva decimal(9,3) NOT NULL DEFAULT 0,
  PRIMARY KEY (IDFornitore, IDPV)
)
GO

CREATE TABLE dbo.RepartiCassa (
  IDRepartoCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice int NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT '',
  IDAliquotaIVA int NOT NULL DEFAULT -1
)
GO

CREATE TABLE dbo.Categorie (
  IDCategoria int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.Classi (
  IDClasse int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDCategoria int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.SottoClassi (
  IDSottoClasse int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDClasse int NOT NULL,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.Produttori (
  IDProduttore int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.Articoli (
  IDArt int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodArt nvarchar(50) NOT NULL,
  CodVendita nvarchar(50) NOT NULL DEFAULT '',
  CodLetturaTerm nvarchar(50) NOT NULL DEFAULT '',
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  DescrEstesa nvarchar(500) NOT NULL DEFAULT '',
  CodTipo smallint NOT NULL DEFAULT 1,
  CodStato smallint NOT NULL DEFAULT 1,
  CodTipoVendita smallint NOT NULL DEFAULT 1,
  FLMovMisuraCorpo bit NOT NULL DEFAULT 0,
  FLEvidenziaDocAcq bit NOT NULL DEFAULT 0,
  FLAbilitaGestLotti bit NOT NULL DEFAULT 0,
  NumPezzi int NOT NULL DEFAULT 1,
  IDUnitaMisura int NOT NULL DEFAULT -1,
  IDAliquotaIVA int NOT NULL DEFAULT -1,
  IDRepartoCassa int NOT NULL DEFAULT -1,
  IDCategoria int NOT NULL DEFAULT -1,
  IDClasse int NOT NULL DEFAULT -1,
  IDSottoClasse int NOT NULL DEFAULT -1,
  IDProduttore int NOT NULL DEFAULT -1,
  DataInserimento smalldatetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE dbo.ArtStoricoLotti (
  IDLotto bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDArt int NOT NULL,
  Lotto nvarchar(50) NOT NULL,
  CodTipo smallint NOT NULL DEFAULT 0,
  DataLotto smalldatetime NOT NULL DEFAULT '19000101',
  DataScadenza smalldatetime NOT NULL DEFAULT '19000101',
  FLConservazioneATM bit NOT NULL DEFAULT 0,
  CodBilancia nvarchar(20) NOT NULL DEFAULT ''
)
GO

CREATE TABLE dbo.ArticoliForn (
  IDArtForn bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDArt int NOT NULL,
  IDFornitore int NOT NULL,
  CodArtForn nvarchar(50) NOT NULL,
  DescrArtForn nvarchar(255) NOT NULL DEFAULT '',
  PezziCartone int NOT NULL DEFAULT 1,
  DataInserimento datetime NOT NULL DEFAULT GETDATE()
)
GO

CREATE TABLE dbo.ArticoliFornPV (
  IDArtForn bigint NOT NULL,
  IDPV int NOT NULL,
  IDDepositoForn int NOT NULL DEFAULT -1,
  FLAttivo bit NOT NULL DEFAULT 1,
  FLOrdinabile bit NOT NULL DEFAULT 1,
  DataNPO smalldatetime NOT NULL DEFAULT '19000101',
  PRIMARY KEY (IDArtForn, IDPV)
)
GO

CREATE TABLE dbo.ArtFornPrezziListino (
  IDArtFornPrezzoListino bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDArtForn bigint NOT NULL,
  IDClusterPrezzi int NOT NULL,
  CodTipo smallint NOT NULL DEFAULT 1,
  DataInizioValidita smalldatetime NOT NULL,
  DataFineValidita smalldatetime NOT NULL DEFAULT '19000101',
  Prezzo decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  PrezzoNetto decimal(18,3) NOT NULL DEFAULT 0
)
GO

CREATE TABLE dbo.ArtPrezziVendCluster (
  IDArt int NOT NULL,
  IDClusterPrezzi int NOT NULL,
  PrezzoAcq decimal(18,3) NOT NULL DEFAULT 0,
  PrezzoVend decimal(18,3) NOT NULL DEFAULT 0,
  PercRicarico decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato decimal(18,2) NOT NULL DEFAULT 0,
  PrezzoVend2 decimal(18,3) NOT NULL DEFAULT 0,
  PercRicarico2 decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato2 decimal(18,2) NOT NULL DEFAULT 0,
  PrezzoVend3 decimal(18,3) NOT NULL DEFAULT 0,
  PercRicarico3 decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato3 decimal(18,2) NOT NULL DEFAULT 0,
  PrezzoVend4 decimal(18,3) NOT NULL DEFAULT 0,
  PercRicarico4 decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato4 decimal(18,2) NOT NULL DEFAULT 0,
  PrezzoVend5 decimal(18,3) NOT NULL DEFAULT 0,
  PercRicarico5 decimal(9,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato5 decimal(18,2) NOT NULL DEFAULT 0,
  PRIMARY KEY (IDArt, IDClusterPrezzi)
)
GO

CREATE TABLE dbo.ClientiFatt (
  IDClienteFatt int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL DEFAULT '',
  RagioneSociale nvarchar(100) NOT NULL DEFAULT '',
  Cognome nvarchar(100) NOT NULL DEFAULT '',
  PartitaIVA nvarchar(20) NOT NULL DEFAULT '',
  CodiceFiscale nvarchar(20) NOT NULL DEFAULT '',
  Indirizzo nvarchar(100) NOT NULL DEFAULT '',
  Citta nvarchar(100) NOT NULL DEFAULT '',
  Provincia nvarchar(5) NOT NULL DEFAULT '',
  CAP nvarchar(10) NOT NULL DEFAULT '',
  IDNazione int NOT NULL DEFAULT -1,
  IndirizzoEMail nvarchar(100) NOT NULL DEFAULT '',
  Telefono nvarchar(50) NOT NULL DEFAULT '',
  FatturaPA_CodTipo smallint NOT NULL DEFAULT 0,
  FatturaPA_IDNazione int NOT NULL DEFAULT -1,
  FatturaPA_Codice nvarchar(10) NOT NULL DEFAULT '',
  FatturaPA_CodEsigibilitaIVA smallint NOT NULL DEFAULT 0,
  FatturaPA_IndirizzoPEC nvarchar(100) NOT NULL DEFAULT '',
  IDSchemaPagClienteFatt int NOT NULL DEFAULT -1,
  IDClusterPrezzi int NOT NULL DEFAULT -1,
  CodPrezzo smallint NOT NULL DEFAULT 1,
  FLPrezziNettoIVA bit NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.InfoComuni (
  CodGruppo int NOT NULL,
  Codice smallint NOT NULL,
  CodLingua int NOT NULL,
  Descrizione nvarchar(100) NOT NULL,
  PRIMARY KEY (CodGruppo, Codice, CodLingua)
)
GO

-- The description in the language asked for, else ''.
CREATE FUNCTION dbo.ufnGetLocDescrInfoComune (@CodLingua int, @CodGruppo int, @Codice smallint)
RETURNS nvarchar(100)
AS
BEGIN
  DECLARE @Descrizione nvarchar(100)
  SELECT @Descrizione = Descrizione FROM dbo.InfoComuni
  WHERE CodGruppo = @CodGruppo AND Codice = @Codice AND CodLingua = @CodLingua
  RETURN ISNULL(@Descrizione, '')
END
GO

CREATE VIEW dbo.viewArticoliFornPV AS
SELECT AP.IDArtForn, AP.IDPV, AP.IDDepositoForn, AP.FLAttivo, AP.FLOrdinabile, AP.DataNPO,
  AF.IDArt, AF.IDFornitore, AF.CodArtForn, AF.DataInserimento AS ArtFornDataInserimento
FROM dbo.ArticoliFornPV AP
INNER JOIN dbo.ArticoliForn AF ON AF.IDArtForn = AP.IDArtForn
GO

CREATE VIEW dbo.viewArtFornPrezziListino AS
SELECT L.IDArtFornPrezzoListino, L.IDArtForn, L.IDClusterPrezzi, L.CodTipo, L.DataInizioValidita,
  L.DataFineValidita, L.Prezzo, L.CostoAggVal, L.CostoAggPerc, L.ScontoVal, L.ScontoPerc, L.PrezzoNetto,
  AF.IDArt, AF.IDFornitore, AF.CodArtForn
FROM dbo.ArtFornPrezziListino L
INNER JOIN dbo.ArticoliForn AF ON AF.IDArtForn = L.IDArtForn
GO

CREATE PROCEDURE dbo.uspGetArticolo @IDArt int
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDArt, IDAliquotaIVA FROM dbo.Articoli WHERE IDArt = @IDArt
END
GO

CREATE PROCEDURE dbo.uspGetArticoloForn @IDArtForn bigint
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDArtForn, IDArt, IDFornitore, CodArtForn, PezziCartone FROM dbo.ArticoliForn WHERE IDArtForn = @IDArtForn
END
GO

CREATE PROCEDURE dbo.uspGetArticoloFornIDArt @IDFornitore int, @CodArtForn nvarchar(50)
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDArt FROM dbo.ArticoliForn
  WHERE IDFornitore = @IDFornitore AND CodArtForn = @CodArtForn
  ORDER BY IDArtForn
END
GO

CREATE PROCEDURE dbo.uspGetArticoloFornPV @IDArtForn bigint, @IDPV int
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDDepositoForn, FLOrdinabile FROM dbo.ArticoliFornPV WHERE IDArtForn = @IDArtForn AND IDPV = @IDPV
END
GO

CREATE PROCEDURE dbo.uspGetArtFornPrezzoListino @IDArtFornPrezzoListino bigint
AS
BEGIN
  SET NOCOUNT ON
  SELECT * FROM dbo.viewArtFornPrezziListino WHERE IDArtFornPrezzoListino = @IDArtFornPrezzoListino
END
GO

-- The price of the supplier article valid on @Data in the cluster: latest start first, then the higher type.
CREATE PROCEDURE dbo.uspGetArtFornPrezzoListinoValidoID @IDArtForn bigint, @IDClusterPrezzi int, @Data smalldatetime
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDArtFornPrezzoListino FROM dbo.ArtFornPrezziListino
  WHERE IDArtForn = @IDArtForn AND IDClusterPrezzi = @IDClusterPrezzi AND DataInizioValidita <= @Data
    AND (DataFineValidita = '19000101' OR DataFineValidita >= @Data)
  ORDER BY DataInizioValidita DESC, CodTipo DESC
END
GO

-- For the articles on the lines of a purchase order: per supplier article the price valid on the order's
-- date in the store's cluster, for the active, orderable supplier articles of the store's suppliers
-- (CodPrioritaForn > 0). Reads DocAcqTestata and DocAcqRighe (02_DocAcq.sql) when it runs.
CREATE PROCEDURE dbo.uspGetArtFornPrezziListinoDocAcq @IDDocAcqTestata bigint
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @Data smalldatetime, @IDPV int, @IDClusterPrezzi int
  SELECT @Data = Data, @IDPV = IDPV FROM dbo.DocAcqTestata WHERE IDDocAcqTestata = @IDDocAcqTestata
  SELECT @IDClusterPrezzi = IDClusterPrezzi FROM dbo.PuntiVendita WHERE IDPV = @IDPV;
  WITH P AS (
    SELECT L.IDArtFornPrezzoListino, L.IDArtForn, L.IDClusterPrezzi, L.CodTipo, L.DataInizioValidita,
      L.DataFineValidita, L.Prezzo, L.CostoAggVal, L.CostoAggPerc, L.ScontoVal, L.ScontoPerc, L.PrezzoNetto,
      L.IDArt, L.IDFornitore, L.CodArtForn,
      ROW_NUMBER() OVER (PARTITION BY L.IDArtForn ORDER BY L.DataInizioValidita DESC, L.CodTipo DESC) AS RN
    FROM dbo.viewArtFornPrezziListino L
    INNER JOIN dbo.ArticoliFornPV AP ON AP.IDArtForn = L.IDArtForn AND AP.IDPV = @IDPV
    INNER JOIN dbo.FornPuntiVendita FP ON FP.IDFornitore = L.IDFornitore AND FP.IDPV = @IDPV
    WHERE L.IDClusterPrezzi = @IDClusterPrezzi AND L.DataInizioValidita <= @Data
      AND (L.DataFineValidita = '19000101' OR L.DataFineValidita >= @Data)
      AND AP.FLAttivo = 1 AND AP.FLOrdinabile = 1 AND (AP.DataNPO = '19000101' OR AP.DataNPO > @Data)
      AND FP.CodPrioritaForn > 0
      AND L.IDArt IN (SELECT IDArt FROM dbo.DocAcqRighe WHERE IDDocAcqTestata = @IDDocAcqTestata)
  )
  SELECT IDArtFornPrezzoListino, IDArtForn, IDClusterPrezzi, CodTipo, DataInizioValidita, DataFineValidita,
    Prezzo, CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, PrezzoNetto, IDArt, IDFornitore, CodArtForn
  FROM P WHERE RN = 1
END
GO

CREATE PROCEDURE dbo.uspGetArtPrezzoVendCluster @IDArt int, @IDClusterPrezzi int
AS
BEGIN
  SET NOCOUNT ON
  SELECT PrezzoVendIvato, PrezzoVendIvato2, PrezzoVendIvato3, PrezzoVendIvato4, PrezzoVendIvato5
  FROM dbo.ArtPrezziVendCluster WHERE IDArt = @IDArt AND IDClusterPrezzi = @IDClusterPrezzi
END
GO

-- One row per article of @IDArts (comma list) with its prices in the cluster (0 when none) and the
-- date of its latest purchase in a purchase document that is not an order (types 1, 2), '19000101' if none.
-- Reads DocAcqTestata and DocAcqRighe (02_DocAcq.sql) when it runs.
CREATE PROCEDURE dbo.uspGetInfoGestionePrzVendArt @IDClusterPrezzi int, @IDArts nvarchar(max)
AS
BEGIN
  SET NOCOUNT ON
  SELECT A.IDArt, A.CodTipo, A.NumPezzi, ISNULL(I.Aliquota, 0) AS AliquotaIVA,
    ISNULL(P.PrezzoAcq, 0) AS PrezzoAcq, ISNULL(P.PrezzoVend, 0) AS PrezzoVend,
    ISNULL(P.PercRicarico, 0) AS PercRicarico, ISNULL(P.PrezzoVendIvato, 0) AS PrezzoVendIvato,
    ISNULL(P.PrezzoVend2, 0) AS PrezzoVend2, ISNULL(P.PercRicarico2, 0) AS PercRicarico2, ISNULL(P.PrezzoVendIvato2, 0) AS PrezzoVendIvato2,
    ISNULL(P.PrezzoVend3, 0) AS PrezzoVend3, ISNULL(P.PercRicarico3, 0) AS PercRicarico3, ISNULL(P.PrezzoVendIvato3, 0) AS PrezzoVendIvato3,
    ISNULL(P.PrezzoVend4, 0) AS PrezzoVend4, ISNULL(P.PercRicarico4, 0) AS PercRicarico4, ISNULL(P.PrezzoVendIvato4, 0) AS PrezzoVendIvato4,
    ISNULL(P.PrezzoVend5, 0) AS PrezzoVend5, ISNULL(P.PercRicarico5, 0) AS PercRicarico5, ISNULL(P.PrezzoVendIvato5, 0) AS PrezzoVendIvato5,
    ISNULL((SELECT MAX(T.Data) FROM dbo.DocAcqRighe R
            INNER JOIN dbo.DocAcqTestata T ON T.IDDocAcqTestata = R.IDDocAcqTestata
            WHERE R.IDArt = A.IDArt AND T.CodTipo NOT IN (1, 2)), CAST('19000101' AS smalldatetime)) AS DataUltimoAcqAssoluta
  FROM dbo.Articoli A
  LEFT JOIN dbo.ArtPrezziVendCluster P ON P.IDArt = A.IDArt AND P.IDClusterPrezzi = @IDClusterPrezzi
  LEFT JOIN dbo.AliquoteIVA I ON I.IDAliquotaIVA = A.IDAliquotaIVA
  WHERE A.IDArt IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@IDArts, ','))
END
GO

CREATE PROCEDURE dbo.uspGetUnitaMisura @IDUnitaMisura int
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDUnitaMisura, Sigla, FLImballo FROM dbo.UnitaMisura WHERE IDUnitaMisura = @IDUnitaMisura
END
GO

CREATE PROCEDURE dbo.uspGetUnitaMisuraID @Sigla nvarchar(10)
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDUnitaMisura FROM dbo.UnitaMisura WHERE Sigla = @Sigla ORDER BY IDUnitaMisura
END
GO

CREATE PROCEDURE dbo.uspGetAliquotaIVA @IDAliquotaIVA int
AS
BEGIN
  SET NOCOUNT ON
  SELECT Codice, Aliquota FROM dbo.AliquoteIVA WHERE IDAliquotaIVA = @IDAliquotaIVA
END
GO

-- @Codice NULL: any code.
CREATE PROCEDURE dbo.uspGetAliquotaIVAID @Aliquota decimal(5,2), @Codice nvarchar(10) = NULL
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDAliquotaIVA FROM dbo.AliquoteIVA
  WHERE Aliquota = @Aliquota AND (@Codice IS NULL OR Codice = @Codice)
  ORDER BY IDAliquotaIVA
END
GO

CREATE PROCEDURE dbo.uspGetPuntoVendita @IDPV int
AS
BEGIN
  SET NOCOUNT ON
  SELECT IDPV, IDClusterPrezzi, FLMagEsterno, DocVendSuffissoDDT, DocVendSuffissoFattAcc, DocVendSuffissoNotaCredito
  FROM dbo.PuntiVendita WHERE IDPV = @IDPV
END
GO

CREATE PROCEDURE dbo.uspGetNazioneID @Sigla nvarchar(2)
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDNazione FROM dbo.Nazioni WHERE Sigla = @Sigla ORDER BY IDNazione
END
GO

CREATE PROCEDURE dbo.uspGetClienteFatt @IDClienteFatt int
AS
BEGIN
  SET NOCOUNT ON
  SELECT * FROM dbo.ClientiFatt WHERE IDClienteFatt = @IDClienteFatt
END
GO

CREATE PROCEDURE dbo.uspGetClienteFattID @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20)
AS
BEGIN
  SET NOCOUNT ON
  SELECT TOP 1 IDClienteFatt FROM dbo.ClientiFatt
  WHERE PartitaIVA = @PartitaIVA AND CodiceFiscale = @CodiceFiscale
  ORDER BY IDClienteFatt
END
GO

CREATE PROCEDURE dbo.uspInsClienteFatt
  @RagioneSociale nvarchar(100), @Cognome nvarchar(100), @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20),
  @Indirizzo nvarchar(100), @Citta nvarchar(100), @Provincia nvarchar(5), @CAP nvarchar(10), @IDNazione int,
  @IndirizzoEMail nvarchar(100), @Telefono nvarchar(50), @FatturaPA_CodTipo smallint, @FatturaPA_IDNazione int,
  @FatturaPA_Codice nvarchar(10), @FatturaPA_CodEsigibilitaIVA smallint, @FatturaPA_IndirizzoPEC nvarchar(100),
  @IDSchemaPagClienteFatt int, @IDClusterPrezzi int, @CodPrezzo smallint,
  @TimeStampCol binary(8) OUTPUT, @IDClienteFatt bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.ClientiFatt (RagioneSociale, Cognome, PartitaIVA, CodiceFiscale, Indirizzo, Citta, Provincia, CAP,
    IDNazione, IndirizzoEMail, Telefono, FatturaPA_CodTipo, FatturaPA_IDNazione, FatturaPA_Codice,
    FatturaPA_CodEsigibilitaIVA, FatturaPA_IndirizzoPEC, IDSchemaPagClienteFatt, IDClusterPrezzi, CodPrezzo)
  VALUES (ISNULL(@RagioneSociale, ''), ISNULL(@Cognome, ''), ISNULL(@PartitaIVA, ''), ISNULL(@CodiceFiscale, ''),
    ISNULL(@Indirizzo, ''), ISNULL(@Citta, ''), ISNULL(@Provincia, ''), ISNULL(@CAP, ''), @IDNazione,
    ISNULL(@IndirizzoEMail, ''), ISNULL(@Telefono, ''), @FatturaPA_CodTipo, @FatturaPA_IDNazione,
    ISNULL(@FatturaPA_Codice, ''), @FatturaPA_CodEsigibilitaIVA, ISNULL(@FatturaPA_IndirizzoPEC, ''),
    @IDSchemaPagClienteFatt, @IDClusterPrezzi, @CodPrezzo)
  SET @IDClienteFatt = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.ClientiFatt WHERE IDClienteFatt = @IDClienteFatt
END
GO

CREATE PROCEDURE dbo.uspUpdClienteFatt
  @IDClienteFatt int,
  @RagioneSociale nvarchar(100), @Cognome nvarchar(100), @PartitaIVA nvarchar(20), @CodiceFiscale nvarchar(20),
  @Indirizzo nvarchar(100), @Citta nvarchar(100), @Provincia nvarchar(5), @CAP nvarchar(10), @IDNazione int,
  @IndirizzoEMail nvarchar(100), @Telefono nvarchar(50), @FatturaPA_CodTipo smallint, @FatturaPA_IDNazione int,
  @FatturaPA_Codice nvarchar(10), @FatturaPA_CodEsigibilitaIVA smallint, @FatturaPA_IndirizzoPEC nvarchar(100),
  @IDSchemaPagClienteFatt int, @IDClusterPrezzi int, @CodPrezzo smallint,
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.ClientiFatt SET RagioneSociale = ISNULL(@RagioneSociale, ''), Cognome = ISNULL(@Cognome, ''),
    PartitaIVA = ISNULL(@PartitaIVA, ''), CodiceFiscale = ISNULL(@CodiceFiscale, ''),
    Indirizzo = ISNULL(@Indirizzo, ''), Citta = ISNULL(@Citta, ''), Provincia = ISNULL(@Provincia, ''),
    CAP = ISNULL(@CAP, ''), IDNazione = @IDNazione, IndirizzoEMail = ISNULL(@IndirizzoEMail, ''),
    Telefono = ISNULL(@Telefono, ''), FatturaPA_CodTipo = @FatturaPA_CodTipo,
    FatturaPA_IDNazione = @FatturaPA_IDNazione, FatturaPA_Codice = ISNULL(@FatturaPA_Codice, ''),
    FatturaPA_CodEsigibilitaIVA = @FatturaPA_CodEsigibilitaIVA,
    FatturaPA_IndirizzoPEC = ISNULL(@FatturaPA_IndirizzoPEC, ''), IDSchemaPagClienteFatt = @IDSchemaPagClienteFatt,
    IDClusterPrezzi = @IDClusterPrezzi, CodPrezzo = @CodPrezzo
  WHERE IDClienteFatt = @IDClienteFatt AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('ClientiFatt: cliente modificato da un altro utente o inesistente', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.ClientiFatt WHERE IDClienteFatt = @IDClienteFatt
END
GO

-- Reference rows
INSERT INTO dbo.UnitaMisura (Sigla, Descrizione, FLImballo, CoefConvUMRif) VALUES ('PZ', 'Pezzo', 0, 1)
INSERT INTO dbo.UnitaMisura (Sigla, Descrizione, FLImballo, CoefConvUMRif) VALUES ('CT', 'Cartone', 1, 1)
INSERT INTO dbo.UnitaMisura (Sigla, Descrizione, FLImballo, CoefConvUMRif) VALUES ('KG', 'Chilogrammo', 0, 1)
INSERT INTO dbo.UnitaMisura (Sigla, Descrizione, FLImballo, CoefConvUMRif) VALUES ('LT', 'Litro', 0, 1)
GO

INSERT INTO dbo.AliquoteIVA (Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo) VALUES ('22', 'IVA 22%', 22, 0, '')
INSERT INTO dbo.AliquoteIVA (Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo) VALUES ('10', 'IVA 10%', 10, 0, '')
INSERT INTO dbo.AliquoteIVA (Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo) VALUES ('4', 'IVA 4%', 4, 0, '')
INSERT INTO dbo.AliquoteIVA (Codice, Descrizione, Aliquota, FatturaPA_CodNatura, FatturaPA_RifNormativo) VALUES ('N2', 'Non soggetta', 0, 2, 'Art. 2 DPR 633/72')
GO

INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('IT', 'Italia')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('SM', 'San Marino')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('FR', 'Francia')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('DE', 'Germania')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('AT', 'Austria')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('CH', 'Svizzera')
INSERT INTO dbo.Nazioni (Sigla, Descrizione) VALUES ('ES', 'Spagna')
GO

-- Group 1: Articolo_CodStato; group 55: DocVendTestata_Stato; group 60: DocAcqTestata_Tipo.
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (1, 0, 1, 'Proposto')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (1, 1, 1, 'Attivo')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (55, 0, 1, 'Preordine')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (55, 1, 1, 'Ordine')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (55, 2, 1, 'Ordine evaso')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 1, 1, 'Ordine')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 2, 1, 'Ordine manuale')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 3, 1, 'DDT')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 4, 1, 'Fattura')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 5, 1, 'Nota di credito')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 6, 1, 'Consegna materiale IB')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (60, 7, 1, 'Consegna materiale TB')
GO
