-- Production documents (headers, lines, bill-of-materials components) and stock transfers.
-- Warehouses (IDMagProd) are stores of PuntiVendita. InfoComuni groups: 110 DocProdTestate.Tipo, 111 DocProdTestate.Stato.

CREATE TABLE dbo.DocProdTestata (
  IDDocProdTestata bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDRepProd int NOT NULL DEFAULT -1,
  IDMagProd int NOT NULL DEFAULT -1,
  IDOperatoreProd int NOT NULL DEFAULT -1,
  CodTipo smallint NOT NULL,
  CodStato smallint NOT NULL,
  Numero int NOT NULL,
  Data date NOT NULL,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.DocProdRighe (
  IDDocProdTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL,
  IDArt int NOT NULL DEFAULT -1,
  CodArt nvarchar(50) NOT NULL DEFAULT '',
  DescrArt nvarchar(255) NOT NULL DEFAULT '',
  IDUnitaMisuraArt int NOT NULL DEFAULT -1,
  QuantitaArt int NOT NULL DEFAULT 0,
  QtaMisuraArt decimal(18,3) NOT NULL DEFAULT 0,
  CostoArt decimal(18,3) NOT NULL DEFAULT 0,
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  IDArtDistintaBase int NOT NULL DEFAULT -1,
  TempoOperatore int NOT NULL DEFAULT 0,
  IDCompDistintaBase int NOT NULL DEFAULT -1,
  CodCompDistintaBase nvarchar(50) NOT NULL DEFAULT '',
  DescrCompDistintaBase nvarchar(255) NOT NULL DEFAULT '',
  IDUnitaMisuraCompDistinaBase int NOT NULL DEFAULT -1,
  QuantitaCompDistintaBase decimal(18,3) NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocProdTestata, NumRiga)
)
GO

-- The components go with their line (DocProdRighe.ClearAllRows is a plain DELETE).
CREATE TABLE dbo.DocProdRiga_DistintaBaseComp (
  IDDocProdTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  IDCompDistintaBase int NOT NULL,
  NumRigaDistintaBase int NOT NULL,
  DescrCompDistintaBase nvarchar(255) NOT NULL DEFAULT '',
  CodTipoCompDistintaBase smallint NOT NULL DEFAULT 1,
  IDUnitaMisuraCompDistintaBase int NOT NULL DEFAULT -1,
  QuantitaCompDistintaBase decimal(18,3) NOT NULL DEFAULT 0,
  PercScartoCompDistintaBase decimal(9,3) NOT NULL DEFAULT 0,
  CostoUnitarioCompDistintaBase decimal(18,5) NOT NULL DEFAULT 0,
  CostoCompDistintaBase decimal(18,3) NOT NULL DEFAULT 0,
  FLFissoCompDistintaBase bit NOT NULL DEFAULT 0,
  IDUnitaMisura int NOT NULL DEFAULT -1,
  QtaCalcolataCompDistintaBase decimal(18,3) NOT NULL DEFAULT 0,
  Quantita decimal(18,3) NOT NULL DEFAULT 0,
  QtaLordaScarto decimal(18,3) NOT NULL DEFAULT 0,
  Costo decimal(18,3) NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocProdTestata, NumRiga, IDCompDistintaBase, NumRigaDistintaBase),
  FOREIGN KEY (IDDocProdTestata, NumRiga) REFERENCES dbo.DocProdRighe (IDDocProdTestata, NumRiga) ON DELETE CASCADE
)
GO

CREATE TABLE dbo.DocTrasfMerciTestata (
  IDDocTrasfMerciTestata bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPVSorg int NOT NULL,
  IDPVDest int NOT NULL,
  CodStato smallint NOT NULL DEFAULT 0,
  Numero int NOT NULL,
  Suffisso nvarchar(10) NOT NULL DEFAULT '',
  Data date NOT NULL,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  NumColli int NOT NULL DEFAULT 0,
  FLIsDocRif bit NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  WSID nvarchar(50) NOT NULL DEFAULT '',
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.DocTrasfMerciRighe (
  IDDocTrasfMerciTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL DEFAULT 0,
  IDArt int NOT NULL DEFAULT -1,
  IDLotto bigint NOT NULL DEFAULT -1,
  CodArt nvarchar(50) NOT NULL DEFAULT '',
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Costo decimal(18,3) NOT NULL DEFAULT 0,
  IDUnitaMisura int NOT NULL DEFAULT -1,
  Quantita int NOT NULL DEFAULT 0,
  QtaMisura decimal(18,3) NOT NULL DEFAULT 0,
  IDDocVendTestataRif bigint NOT NULL DEFAULT -1,
  NumRigaRif int NOT NULL DEFAULT -1,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocTrasfMerciTestata, NumRiga)
)
GO

-- No Totale: DocProdTestate.ItemList adds it.
CREATE VIEW dbo.viewDocProdTestata AS
SELECT T.IDDocProdTestata, T.IDPV, T.IDRepProd, T.IDMagProd, T.IDOperatoreProd, T.CodTipo, T.CodStato,
  T.Numero, T.Data, T.Imponibile, T.Imposta, T.Nota, T.TimeStampCol,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(PV.Descrizione, '') AS DescrPV,
  ISNULL(PV.RagioneSociale, '') AS RagioneSocialePV, ISNULL(PV.PartitaIVA, '') AS PartitaIVAPV,
  ISNULL(PV.CodiceFiscale, '') AS CodiceFiscalePV, ISNULL(PV.Indirizzo, '') AS IndirizzoPV,
  ISNULL(PV.Localita, '') AS LocalitaPV, ISNULL(PV.IndirizzoSede, '') AS IndirizzoPVSede,
  ISNULL(PV.LocalitaSede, '') AS LocalitaPVSede,
  dbo.ufnGetLocDescrInfoComune(1, 110, T.CodTipo) AS DescrTipo,
  dbo.ufnGetLocDescrInfoComune(1, 111, T.CodStato) AS DescrStato,
  '' AS DescrRepProd, ISNULL(MP.Descrizione, '') AS DescrMagProd, '' AS DescrOperatoreProd
FROM dbo.DocProdTestata T
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = T.IDPV
LEFT JOIN dbo.PuntiVendita MP ON MP.IDPV = T.IDMagProd
GO

-- No Totale: DocProdRighe.ItemList adds it.
CREATE VIEW dbo.viewDocProdRighe AS
SELECT R.IDDocProdTestata, R.NumRiga, R.CodTipo, R.IDArt, R.CodArt, R.DescrArt, R.IDUnitaMisuraArt,
  ISNULL(UA.Sigla, '') AS SiglaUMArt, R.QuantitaArt, R.QtaMisuraArt, R.CostoArt, R.AliquotaIVA,
  R.Imponibile, R.Imposta, R.IDArtDistintaBase, ISNULL(AD.CodArt, '') AS CodArtDistintaBase,
  ISNULL(AD.DescrEstesa, '') AS DescrEstesaArtDistintaBase, R.TempoOperatore, R.IDCompDistintaBase,
  R.CodCompDistintaBase, R.DescrCompDistintaBase, R.IDUnitaMisuraCompDistinaBase,
  ISNULL(UC.Sigla, '') AS SiglaUMCompDistintaBase, R.QuantitaCompDistintaBase,
  T.CodTipo AS CodTipoTestata, CAST(1 AS smallint) AS CodTipoUtilizoCompDistintaBase,
  R.Nota, R.TimeStampCol
FROM dbo.DocProdRighe R
INNER JOIN dbo.DocProdTestata T ON T.IDDocProdTestata = R.IDDocProdTestata
LEFT JOIN dbo.UnitaMisura UA ON UA.IDUnitaMisura = R.IDUnitaMisuraArt
LEFT JOIN dbo.UnitaMisura UC ON UC.IDUnitaMisura = R.IDUnitaMisuraCompDistinaBase
LEFT JOIN dbo.Articoli AD ON AD.IDArt = R.IDArtDistintaBase
GO

-- No CostoScarto/QtaScarto: ItemList adds them.
CREATE VIEW dbo.viewDocProdRiga_DistintaBaseComp AS
SELECT C.IDDocProdTestata, C.NumRiga, C.IDCompDistintaBase, C.NumRigaDistintaBase, C.DescrCompDistintaBase,
  C.CodTipoCompDistintaBase, CASE C.CodTipoCompDistintaBase WHEN 1 THEN 'Articolo' ELSE '' END AS DescrTipoCompDistintaBase,
  C.IDUnitaMisuraCompDistintaBase, ISNULL(UC.Sigla, '') AS SiglaUMCompDistintaBase,
  ISNULL(UC.Sigla, '') AS SiglaUMRifCompDistintaBase, ISNULL(UC.CoefConvUMRif, 1) AS CoefConvUMRifCompDistintaBase,
  C.QuantitaCompDistintaBase, C.PercScartoCompDistintaBase, C.CostoUnitarioCompDistintaBase,
  C.CostoCompDistintaBase, C.FLFissoCompDistintaBase, C.IDUnitaMisura, ISNULL(U.Sigla, '') AS SiglaUM,
  C.QtaCalcolataCompDistintaBase, C.Quantita, C.QtaLordaScarto, C.Costo, C.Nota, C.TimeStampCol
FROM dbo.DocProdRiga_DistintaBaseComp C
LEFT JOIN dbo.UnitaMisura UC ON UC.IDUnitaMisura = C.IDUnitaMisuraCompDistintaBase
LEFT JOIN dbo.UnitaMisura U ON U.IDUnitaMisura = C.IDUnitaMisura
GO

CREATE VIEW dbo.viewDocTrasfMerciTestata AS
SELECT T.IDDocTrasfMerciTestata, T.IDPVSorg, T.IDPVDest, T.CodStato, T.Numero, T.Suffisso, T.Data,
  T.Imponibile, T.Imposta, T.NumColli, T.FLIsDocRif, T.FLEsportato, T.WSID, T.Nota, T.TimeStampCol,
  ISNULL(PS.Codice, '') AS CodPVSorg, ISNULL(PD.Codice, '') AS CodPVDest,
  CAST(-1 AS bigint) AS IDDocVendTestataImport
FROM dbo.DocTrasfMerciTestata T
LEFT JOIN dbo.PuntiVendita PS ON PS.IDPV = T.IDPVSorg
LEFT JOIN dbo.PuntiVendita PD ON PD.IDPV = T.IDPVDest
GO

-- The line amounts follow DocTrasfMerciRighe.Item2DataRow.
CREATE VIEW dbo.viewDocTrasfMerciRighe AS
SELECT X.*, X.Imponibile + X.Imposta AS Totale
FROM (
SELECT R.IDDocTrasfMerciTestata, R.NumRiga, R.CodTipo, R.IDArt, R.IDLotto, R.CodArt, R.Descrizione,
  R.AliquotaIVA, R.Costo, R.IDUnitaMisura, ISNULL(UM.Sigla, '') AS SiglaUnitaMisura, R.Quantita, R.QtaMisura,
  R.IDDocVendTestataRif, R.NumRigaRif, R.Nota, R.TimeStampCol,
  ISNULL(A.FLAbilitaGestLotti, CAST(0 AS bit)) AS FLAbilitaGestLotti, L.Lotto, L.CodTipo AS CodTipoLotto,
  L.DataLotto, L.DataScadenza AS DataScadenzaLotto,
  CASE WHEN R.QtaMisura = 0 THEN R.Costo * R.Quantita ELSE R.Costo * R.QtaMisura * R.Quantita END AS Imponibile,
  CASE WHEN R.AliquotaIVA = 0 THEN 0
    ELSE ROUND(CASE WHEN R.QtaMisura = 0 THEN R.Costo * R.Quantita ELSE R.Costo * R.QtaMisura * R.Quantita END * R.AliquotaIVA / 100, 2) END AS Imposta
FROM dbo.DocTrasfMerciRighe R
LEFT JOIN dbo.UnitaMisura UM ON UM.IDUnitaMisura = R.IDUnitaMisura
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
LEFT JOIN dbo.ArtStoricoLotti L ON L.IDLotto = R.IDLotto
) X
GO

-- Unit purchase cost of an article on @Data: the net price of the supplier price list valid that day in the
-- cluster of the warehouse store (latest start first), else the cluster's purchase price, else 0.
CREATE FUNCTION dbo.ufnComputeCostoUnitarioCompDistintaBase (@Data smalldatetime, @IDRepProd int, @IDMagProd int, @IDCompDistintaBase int)
RETURNS decimal(18,5)
AS
BEGIN
  DECLARE @IDClusterPrezzi int, @Costo decimal(18,5)
  SELECT @IDClusterPrezzi = IDClusterPrezzi FROM dbo.PuntiVendita WHERE IDPV = @IDMagProd
  SELECT TOP 1 @Costo = L.PrezzoNetto FROM dbo.viewArtFornPrezziListino L
  WHERE L.IDArt = @IDCompDistintaBase AND L.IDClusterPrezzi = ISNULL(@IDClusterPrezzi, -1) AND L.DataInizioValidita <= @Data
    AND (L.DataFineValidita = '19000101' OR L.DataFineValidita >= @Data)
  ORDER BY L.DataInizioValidita DESC, L.CodTipo DESC
  IF @Costo IS NULL
    SELECT @Costo = PrezzoAcq FROM dbo.ArtPrezziVendCluster
    WHERE IDArt = @IDCompDistintaBase AND IDClusterPrezzi = ISNULL(@IDClusterPrezzi, -1)
  RETURN ISNULL(@Costo, 0)
END
GO

-- Cost of @Quantita in unit @IDUM: the unit cost is per the article's unit, converted through CoefConvUMRif.
CREATE FUNCTION dbo.ufnComputeCostoCompDistintaBase (@Data smalldatetime, @IDRepProd int, @IDMagProd int, @IDCompDistintaBase int, @IDUM int, @Quantita decimal(18,4))
RETURNS decimal(18,3)
AS
BEGIN
  DECLARE @CoefUM decimal(18,6), @CoefArt decimal(18,6)
  SELECT @CoefUM = CoefConvUMRif FROM dbo.UnitaMisura WHERE IDUnitaMisura = @IDUM
  SELECT @CoefArt = U.CoefConvUMRif FROM dbo.Articoli A
  INNER JOIN dbo.UnitaMisura U ON U.IDUnitaMisura = A.IDUnitaMisura WHERE A.IDArt = @IDCompDistintaBase
  RETURN ROUND(dbo.ufnComputeCostoUnitarioCompDistintaBase(@Data, @IDRepProd, @IDMagProd, @IDCompDistintaBase)
    * @Quantita * ISNULL(@CoefUM, 1) / ISNULL(@CoefArt, 1), 3)
END
GO

-- @Numero -1: the next number of the store.
CREATE PROCEDURE dbo.uspInsDocProdTestata
  @IDPV int, @IDRepProd int, @IDMagProd int, @IDOperatoreProd int, @CodTipo smallint, @CodStato smallint,
  @Numero int, @Data date, @Imponibile decimal(18,2), @Imposta decimal(18,2), @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDDocProdTestata bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  IF @Numero = -1
    SELECT @Numero = ISNULL(MAX(Numero), 0) + 1 FROM dbo.DocProdTestata WHERE IDPV = @IDPV
  INSERT INTO dbo.DocProdTestata (IDPV, IDRepProd, IDMagProd, IDOperatoreProd, CodTipo, CodStato, Numero, Data,
    Imponibile, Imposta, Nota)
  VALUES (@IDPV, @IDRepProd, @IDMagProd, @IDOperatoreProd, @CodTipo, @CodStato, @Numero, @Data,
    @Imponibile, @Imposta, ISNULL(@Nota, ''))
  SET @IDDocProdTestata = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocProdTestata WHERE IDDocProdTestata = @IDDocProdTestata
END
GO

CREATE PROCEDURE dbo.uspUpdDocProdTestata
  @IDDocProdTestata bigint, @IDPV int, @IDRepProd int, @IDMagProd int, @IDOperatoreProd int, @CodTipo smallint,
  @CodStato smallint, @Numero int, @Data date, @Imponibile decimal(18,2), @Imposta decimal(18,2),
  @Nota nvarchar(1000), @Original_TimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocProdTestata SET IDPV = @IDPV, IDRepProd = @IDRepProd, IDMagProd = @IDMagProd,
    IDOperatoreProd = @IDOperatoreProd, CodTipo = @CodTipo, CodStato = @CodStato, Numero = @Numero,
    Data = @Data, Imponibile = @Imponibile, Imposta = @Imposta, Nota = ISNULL(@Nota, '')
  WHERE IDDocProdTestata = @IDDocProdTestata AND TimeStampCol = @Original_TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocProdTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocProdTestata WHERE IDDocProdTestata = @IDDocProdTestata
END
GO

-- The lines and their components go with the header.
CREATE PROCEDURE dbo.uspDelDocProdTestata @IDDocProdTestata bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocProdTestata WHERE IDDocProdTestata = @IDDocProdTestata AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocProdTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  DELETE FROM dbo.DocProdRighe WHERE IDDocProdTestata = @IDDocProdTestata
END
GO

CREATE PROCEDURE dbo.uspInsDocProdRighe
  @IDDocProdTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @CodArt nvarchar(50), @DescrArt nvarchar(255),
  @IDUnitaMisuraArt int, @QuantitaArt int, @QtaMisuraArt decimal(18,3), @CostoArt decimal(18,3),
  @AliquotaIVA decimal(5,2), @Imponibile decimal(18,2), @Imposta decimal(18,2), @IDArtDistintaBase int,
  @TempoOperatore int, @IDCompDistintaBase int, @CodCompDistintaBase nvarchar(50),
  @DescrCompDistintaBase nvarchar(255), @IDUnitaMisuraCompDistinaBase int, @QuantitaCompDistintaBase decimal(18,3),
  @Nota nvarchar(1000), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocProdRighe (IDDocProdTestata, NumRiga, CodTipo, IDArt, CodArt, DescrArt, IDUnitaMisuraArt,
    QuantitaArt, QtaMisuraArt, CostoArt, AliquotaIVA, Imponibile, Imposta, IDArtDistintaBase, TempoOperatore,
    IDCompDistintaBase, CodCompDistintaBase, DescrCompDistintaBase, IDUnitaMisuraCompDistinaBase,
    QuantitaCompDistintaBase, Nota)
  VALUES (@IDDocProdTestata, @NumRiga, @CodTipo, @IDArt, ISNULL(@CodArt, ''), ISNULL(@DescrArt, ''), @IDUnitaMisuraArt,
    @QuantitaArt, @QtaMisuraArt, @CostoArt, @AliquotaIVA, @Imponibile, @Imposta, @IDArtDistintaBase, @TempoOperatore,
    @IDCompDistintaBase, ISNULL(@CodCompDistintaBase, ''), ISNULL(@DescrCompDistintaBase, ''),
    @IDUnitaMisuraCompDistinaBase, @QuantitaCompDistintaBase, ISNULL(@Nota, ''))
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocProdRighe WHERE IDDocProdTestata = @IDDocProdTestata AND NumRiga = @NumRiga
END
GO

-- @IDCompDistinaBase (sic) is the name DocProdRighe.UpdItem sends.
CREATE PROCEDURE dbo.uspUpdDocProdRighe
  @IDDocProdTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @CodArt nvarchar(50), @DescrArt nvarchar(255),
  @IDUnitaMisuraArt int, @QuantitaArt int, @QtaMisuraArt decimal(18,3), @CostoArt decimal(18,3),
  @AliquotaIVA decimal(5,2), @Imponibile decimal(18,2), @Imposta decimal(18,2), @IDArtDistintaBase int,
  @TempoOperatore int, @IDCompDistinaBase int, @CodCompDistintaBase nvarchar(50),
  @DescrCompDistintaBase nvarchar(255), @IDUnitaMisuraCompDistinaBase int, @QuantitaCompDistintaBase decimal(18,3),
  @Nota nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocProdRighe SET CodTipo = @CodTipo, IDArt = @IDArt, CodArt = ISNULL(@CodArt, ''),
    DescrArt = ISNULL(@DescrArt, ''), IDUnitaMisuraArt = @IDUnitaMisuraArt, QuantitaArt = @QuantitaArt,
    QtaMisuraArt = @QtaMisuraArt, CostoArt = @CostoArt, AliquotaIVA = @AliquotaIVA, Imponibile = @Imponibile,
    Imposta = @Imposta, IDArtDistintaBase = @IDArtDistintaBase, TempoOperatore = @TempoOperatore,
    IDCompDistintaBase = @IDCompDistinaBase, CodCompDistintaBase = ISNULL(@CodCompDistintaBase, ''),
    DescrCompDistintaBase = ISNULL(@DescrCompDistintaBase, ''),
    IDUnitaMisuraCompDistinaBase = @IDUnitaMisuraCompDistinaBase,
    QuantitaCompDistintaBase = @QuantitaCompDistintaBase, Nota = ISNULL(@Nota, '')
  WHERE IDDocProdTestata = @IDDocProdTestata AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocProdRighe: riga modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocProdRighe WHERE IDDocProdTestata = @IDDocProdTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelDocProdRighe @IDDocProdTestata bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocProdRighe
  WHERE IDDocProdTestata = @IDDocProdTestata AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('DocProdRighe: riga modificata o cancellata da un altro utente.', 16, 1)
END
GO

CREATE PROCEDURE dbo.uspInsDocProdRigaDistintaBaseComp
  @IDDocProdTestata bigint, @NumRiga int, @IDCompDistintaBase int, @NumRigaDistintaBase int,
  @DescrCompDistintaBase nvarchar(255), @CodTipoCompDistintaBase smallint, @IDUnitaMisuraCompDistintaBase int,
  @QuantitaCompDistintaBase decimal(18,3), @PercScartoCompDistintaBase decimal(9,3),
  @CostoUnitarioCompDistintaBase decimal(18,5), @CostoCompDistintaBase decimal(18,3), @FLFissoCompDistintaBase bit,
  @IDUnitaMisura int, @QtaCalcolataCompDistintaBase decimal(18,3), @Quantita decimal(18,3),
  @QtaLordaScarto decimal(18,3), @Costo decimal(18,3), @Nota nvarchar(1000), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocProdRiga_DistintaBaseComp (IDDocProdTestata, NumRiga, IDCompDistintaBase, NumRigaDistintaBase,
    DescrCompDistintaBase, CodTipoCompDistintaBase, IDUnitaMisuraCompDistintaBase, QuantitaCompDistintaBase,
    PercScartoCompDistintaBase, CostoUnitarioCompDistintaBase, CostoCompDistintaBase, FLFissoCompDistintaBase,
    IDUnitaMisura, QtaCalcolataCompDistintaBase, Quantita, QtaLordaScarto, Costo, Nota)
  VALUES (@IDDocProdTestata, @NumRiga, @IDCompDistintaBase, @NumRigaDistintaBase,
    ISNULL(@DescrCompDistintaBase, ''), @CodTipoCompDistintaBase, @IDUnitaMisuraCompDistintaBase, @QuantitaCompDistintaBase,
    @PercScartoCompDistintaBase, @CostoUnitarioCompDistintaBase, @CostoCompDistintaBase, @FLFissoCompDistintaBase,
    @IDUnitaMisura, @QtaCalcolataCompDistintaBase, @Quantita, @QtaLordaScarto, @Costo, ISNULL(@Nota, ''))
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocProdRiga_DistintaBaseComp
  WHERE IDDocProdTestata = @IDDocProdTestata AND NumRiga = @NumRiga AND IDCompDistintaBase = @IDCompDistintaBase
    AND NumRigaDistintaBase = @NumRigaDistintaBase
END
GO

-- @Numero -1: the next number of the source store and suffix.
CREATE PROCEDURE dbo.uspInsDocTrasfMerciTestata
  @IDPVSorg int, @IDPVDest int, @CodStato smallint, @Numero int, @Suffisso nvarchar(10), @Data date,
  @Imponibile decimal(18,2), @Imposta decimal(18,2), @NumColli int, @FLIsDocRif bit, @WSID nvarchar(50),
  @Nota nvarchar(1000), @TimeStampCol binary(8) OUTPUT, @IDDocTrasfMerciTestata bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  IF @Numero = -1
    SELECT @Numero = ISNULL(MAX(Numero), 0) + 1 FROM dbo.DocTrasfMerciTestata
    WHERE IDPVSorg = @IDPVSorg AND Suffisso = ISNULL(@Suffisso, '')
  INSERT INTO dbo.DocTrasfMerciTestata (IDPVSorg, IDPVDest, CodStato, Numero, Suffisso, Data, Imponibile, Imposta,
    NumColli, FLIsDocRif, WSID, Nota)
  VALUES (@IDPVSorg, @IDPVDest, @CodStato, @Numero, ISNULL(@Suffisso, ''), @Data, @Imponibile, @Imposta,
    @NumColli, @FLIsDocRif, ISNULL(@WSID, ''), ISNULL(@Nota, ''))
  SET @IDDocTrasfMerciTestata = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata
END
GO

CREATE PROCEDURE dbo.uspUpdDocTrasfMerciTestata
  @IDDocTrasfMerciTestata bigint, @IDPVSorg int, @IDPVDest int, @CodStato smallint, @Numero int,
  @Suffisso nvarchar(10), @Data date, @Imponibile decimal(18,2), @Imposta decimal(18,2), @NumColli int,
  @FLIsDocRif bit, @Nota nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocTrasfMerciTestata SET IDPVSorg = @IDPVSorg, IDPVDest = @IDPVDest, CodStato = @CodStato,
    Numero = @Numero, Suffisso = ISNULL(@Suffisso, ''), Data = @Data, Imponibile = @Imponibile, Imposta = @Imposta,
    NumColli = @NumColli, FLIsDocRif = @FLIsDocRif, Nota = ISNULL(@Nota, '')
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocTrasfMerciTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata
END
GO

-- The lines go with the header.
CREATE PROCEDURE dbo.uspDelDocTrasfMerciTestata @IDDocTrasfMerciTestata bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocTrasfMerciTestata
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocTrasfMerciTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  DELETE FROM dbo.DocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata
END
GO

CREATE PROCEDURE dbo.uspInsDocTrasfMerciRighe
  @IDDocTrasfMerciTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint, @CodArt nvarchar(50),
  @Descrizione nvarchar(255), @AliquotaIVA decimal(5,2), @Costo decimal(18,3), @IDUnitaMisura int, @Quantita int,
  @QtaMisura decimal(18,3), @IDDocVendTestataRif bigint, @NumRigaRif int, @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocTrasfMerciRighe (IDDocTrasfMerciTestata, NumRiga, CodTipo, IDArt, IDLotto, CodArt, Descrizione,
    AliquotaIVA, Costo, IDUnitaMisura, Quantita, QtaMisura, IDDocVendTestataRif, NumRigaRif, Nota)
  VALUES (@IDDocTrasfMerciTestata, @NumRiga, @CodTipo, @IDArt, ISNULL(@IDLotto, -1), ISNULL(@CodArt, ''),
    ISNULL(@Descrizione, ''), @AliquotaIVA, @Costo, @IDUnitaMisura, @Quantita, @QtaMisura, @IDDocVendTestataRif,
    @NumRigaRif, ISNULL(@Nota, ''))
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocTrasfMerciRighe
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspUpdDocTrasfMerciRighe
  @IDDocTrasfMerciTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint, @CodArt nvarchar(50),
  @Descrizione nvarchar(255), @AliquotaIVA decimal(5,2), @Costo decimal(18,3), @IDUnitaMisura int, @Quantita int,
  @QtaMisura decimal(18,3), @IDDocVendTestataRif bigint, @NumRigaRif int, @Nota nvarchar(1000),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocTrasfMerciRighe SET CodTipo = @CodTipo, IDArt = @IDArt, IDLotto = ISNULL(@IDLotto, -1),
    CodArt = ISNULL(@CodArt, ''), Descrizione = ISNULL(@Descrizione, ''), AliquotaIVA = @AliquotaIVA, Costo = @Costo,
    IDUnitaMisura = @IDUnitaMisura, Quantita = @Quantita, QtaMisura = @QtaMisura,
    IDDocVendTestataRif = @IDDocVendTestataRif, NumRigaRif = @NumRigaRif, Nota = ISNULL(@Nota, '')
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocTrasfMerciRighe: riga modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocTrasfMerciRighe
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelDocTrasfMerciRighe @IDDocTrasfMerciTestata bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocTrasfMerciRighe
  WHERE IDDocTrasfMerciTestata = @IDDocTrasfMerciTestata AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('DocTrasfMerciRighe: riga modificata o cancellata da un altro utente.', 16, 1)
END
GO

INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (110, 1, 1, 'Uscita Mag Caricamento Materie Prime')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (110, 2, 1, 'Entrata Mag Scarico Materie Prime')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (111, 1, 1, 'Bloccato')
INSERT INTO dbo.InfoComuni (CodGruppo, Codice, CodLingua, Descrizione) VALUES (111, 999, 1, 'Da verificare')
GO
