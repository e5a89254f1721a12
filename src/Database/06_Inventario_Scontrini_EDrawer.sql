-- Inventories (headers, count lists, list articles), till receipts with their lines, and
-- cash-drawer transactions with their details. Children go with their parent.

CREATE TABLE dbo.Inventario (
  IDInventario bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  CodTipo smallint NOT NULL,
  CodStato smallint NOT NULL DEFAULT 0,
  Numero int NOT NULL,
  Data date NOT NULL,
  IDUtenteAtt int NOT NULL DEFAULT -1,
  DataAtt datetime NOT NULL DEFAULT '19000101',
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  FLEsportato bit NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.Inventario_Liste (
  IDListaInv bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDInventario bigint NOT NULL REFERENCES dbo.Inventario (IDInventario) ON DELETE CASCADE,
  Codice nvarchar(20) NOT NULL,
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.Inventario_Lista_Articoli (
  IDArtListaInv bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDListaInv bigint NOT NULL REFERENCES dbo.Inventario_Liste (IDListaInv) ON DELETE CASCADE,
  IDArt int NOT NULL,
  NumRiga int NOT NULL,
  CodCassa nvarchar(50) NOT NULL DEFAULT '',
  CodLetturaTerm nvarchar(50) NOT NULL DEFAULT '',
  QtaConf decimal(18,3) NOT NULL DEFAULT 1,
  IDUnitaMisuraConf int NOT NULL DEFAULT -1,
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Quantita decimal(18,3) NOT NULL DEFAULT 0,
  PrezzoAcq decimal(18,3) NOT NULL DEFAULT 0,
  PrezzoVendIvato decimal(18,2) NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL
)
GO

CREATE VIEW dbo.viewInventario AS
SELECT I.IDInventario, I.IDPV, I.CodTipo, I.CodStato, I.Numero, I.Data, I.IDUtenteAtt, I.DataAtt,
  I.Nota, I.FLEsportato, I.TimeStampCol,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(PV.Descrizione, '') AS DescrPV,
  ISNULL((SELECT COUNT(*) FROM dbo.Inventario_Liste L
          INNER JOIN dbo.Inventario_Lista_Articoli A ON A.IDListaInv = L.IDListaInv
          WHERE L.IDInventario = I.IDInventario), 0) AS NumArt,
  ISNULL((SELECT SUM(A.Quantita * A.PrezzoAcq) FROM dbo.Inventario_Liste L
          INNER JOIN dbo.Inventario_Lista_Articoli A ON A.IDListaInv = L.IDListaInv
          WHERE L.IDInventario = I.IDInventario), 0) AS ValoreTotale
FROM dbo.Inventario I
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = I.IDPV
GO

CREATE VIEW dbo.viewInventario_Lista_Articoli AS
SELECT R.IDArtListaInv, R.IDListaInv, R.IDArt, R.NumRiga, R.CodCassa, R.CodLetturaTerm, R.QtaConf,
  R.IDUnitaMisuraConf, R.Descrizione, R.AliquotaIVA, R.Quantita, R.PrezzoAcq, R.PrezzoVendIvato,
  R.Nota, R.TimeStampCol,
  ISNULL(A.CodArt, '') AS CodArt, ISNULL(A.CodStato, 0) AS CodStatoArt,
  dbo.ufnGetLocDescrInfoComune(1, 1, ISNULL(A.CodStato, 0)) AS DescrStatoArt,
  ISNULL(UM.Sigla, '') AS SiglaUnitaMisuraConf,
  ISNULL(CAST(RC.Codice AS int), 0) AS CodRepartoCassa, ISNULL(RC.Descrizione, '') AS DescrRepartoCassa,
  ISNULL(CA.Codice, '') AS CodCategoria, ISNULL(CA.Descrizione, '') AS DescrCategoria,
  ISNULL(CL.Codice, '') AS CodClasse, ISNULL(CL.Descrizione, '') AS DescrClasse,
  ISNULL(SC.Codice, '') AS CodSottoClasse, ISNULL(SC.Descrizione, '') AS DescrSottoClasse
FROM dbo.Inventario_Lista_Articoli R
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
LEFT JOIN dbo.UnitaMisura UM ON UM.IDUnitaMisura = R.IDUnitaMisuraConf
LEFT JOIN dbo.RepartiCassa RC ON RC.IDRepartoCassa = A.IDRepartoCassa
LEFT JOIN dbo.Categorie CA ON CA.IDCategoria = A.IDCategoria
LEFT JOIN dbo.Classi CL ON CL.IDClasse = A.IDClasse
LEFT JOIN dbo.SottoClassi SC ON SC.IDSottoClasse = A.IDSottoClasse
GO

-- @Numero -1: the next number of the store.
CREATE PROCEDURE dbo.uspInsInventario
  @IDPV int, @CodTipo smallint, @CodStato smallint, @Numero int, @Data date, @IDUtenteAtt int,
  @DataAtt datetime, @Nota nvarchar(1000), @TimeStampCol binary(8) OUTPUT, @IDInventario bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  IF @Numero = -1
    SELECT @Numero = ISNULL(MAX(Numero), 0) + 1 FROM dbo.Inventario WHERE IDPV = @IDPV
  INSERT INTO dbo.Inventario (IDPV, CodTipo, CodStato, Numero, Data, IDUtenteAtt, DataAtt, Nota)
  VALUES (@IDPV, @CodTipo, @CodStato, @Numero, @Data, @IDUtenteAtt, @DataAtt, ISNULL(@Nota, ''))
  SET @IDInventario = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario WHERE IDInventario = @IDInventario
END
GO

CREATE PROCEDURE dbo.uspUpdInventario
  @IDInventario bigint, @IDPV int, @CodTipo smallint, @CodStato smallint, @Numero int, @Data date,
  @IDUtenteAtt int, @DataAtt datetime, @Nota nvarchar(1000),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.Inventario SET IDPV = @IDPV, CodTipo = @CodTipo, CodStato = @CodStato, Numero = @Numero,
    Data = @Data, IDUtenteAtt = @IDUtenteAtt, DataAtt = @DataAtt, Nota = ISNULL(@Nota, '')
  WHERE IDInventario = @IDInventario AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Inventario: modificato o cancellato da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario WHERE IDInventario = @IDInventario
END
GO

CREATE PROCEDURE dbo.uspDelInventario
  @IDInventario bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.Inventario WHERE IDInventario = @IDInventario AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Inventario: modificato o cancellato da un altro utente.', 16, 1)
END
GO

-- The counted stock becomes the inventory's stock at its date: the inventory turns Attivo (1).
CREATE PROCEDURE dbo.uspAttualizzaInventario
  @IDInventario bigint
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.Inventario SET CodStato = 1, DataAtt = GETDATE() WHERE IDInventario = @IDInventario
  RETURN 0
END
GO

-- Purchase price of an article at store @IDPV on @Data: the net price of the supplier price list valid
-- that day in the store's cluster (latest start first), else the cluster's purchase price, else 0.
CREATE FUNCTION dbo.ufnGetPrezzoAcqInventario (@IDPV int, @IDArt int, @Data date)
RETURNS decimal(18,3)
AS
BEGIN
  DECLARE @IDClusterPrezzi int, @Prezzo decimal(18,3)
  SELECT @IDClusterPrezzi = IDClusterPrezzi FROM dbo.PuntiVendita WHERE IDPV = @IDPV
  SELECT TOP 1 @Prezzo = L.PrezzoNetto FROM dbo.viewArtFornPrezziListino L
  WHERE L.IDArt = @IDArt AND L.IDClusterPrezzi = ISNULL(@IDClusterPrezzi, -1) AND L.DataInizioValidita <= @Data
    AND (L.DataFineValidita = '19000101' OR L.DataFineValidita >= @Data)
  ORDER BY L.DataInizioValidita DESC, L.CodTipo DESC
  IF @Prezzo IS NULL
    SELECT @Prezzo = PrezzoAcq FROM dbo.ArtPrezziVendCluster WHERE IDArt = @IDArt AND IDClusterPrezzi = ISNULL(@IDClusterPrezzi, -1)
  RETURN ISNULL(@Prezzo, 0)
END
GO

-- The purchase price of each article of the inventory's lists at its store and date.
CREATE PROCEDURE dbo.uspAggiornaValAcqInventario
  @IDInventario bigint
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @IDPV int, @Data date
  SELECT @IDPV = IDPV, @Data = Data FROM dbo.Inventario WHERE IDInventario = @IDInventario
  UPDATE dbo.Inventario_Lista_Articoli SET PrezzoAcq = dbo.ufnGetPrezzoAcqInventario(@IDPV, IDArt, @Data)
  WHERE IDListaInv IN (SELECT IDListaInv FROM dbo.Inventario_Liste WHERE IDInventario = @IDInventario)
END
GO

-- An empty @Codice gets the list's ID, so it is unique in the inventory.
CREATE PROCEDURE dbo.uspInsListaInventario
  @IDInventario bigint, @Codice nvarchar(20), @Descrizione nvarchar(255), @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDListaInv bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.Inventario_Liste (IDInventario, Codice, Descrizione, Nota)
  VALUES (@IDInventario, ISNULL(@Codice, ''), ISNULL(@Descrizione, ''), ISNULL(@Nota, ''))
  SET @IDListaInv = SCOPE_IDENTITY()
  IF ISNULL(@Codice, '') = ''
    UPDATE dbo.Inventario_Liste SET Codice = CAST(@IDListaInv AS nvarchar(20)) WHERE IDListaInv = @IDListaInv
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario_Liste WHERE IDListaInv = @IDListaInv
END
GO

CREATE PROCEDURE dbo.uspUpdListaInventario
  @IDListaInv bigint, @IDInventario bigint, @Codice nvarchar(20), @Descrizione nvarchar(255),
  @Nota nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.Inventario_Liste SET IDInventario = @IDInventario, Codice = @Codice,
    Descrizione = ISNULL(@Descrizione, ''), Nota = ISNULL(@Nota, '')
  WHERE IDListaInv = @IDListaInv AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Lista inventario: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario_Liste WHERE IDListaInv = @IDListaInv
END
GO

CREATE PROCEDURE dbo.uspDelListaInventario
  @IDListaInv bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.Inventario_Liste WHERE IDListaInv = @IDListaInv AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Lista inventario: modificata o cancellata da un altro utente.', 16, 1)
END
GO

-- One line per article of @IDArts (comma list), numbered after the list's last line, with the
-- purchase price of the store at the date and the sale price of the price cluster.
CREATE PROCEDURE dbo.uspInsArtsListaInventario
  @IDPV int, @IDClusterPrezzi int, @DataInventario date, @IDListaInv bigint, @IDArts nvarchar(4000)
AS
BEGIN
  SET NOCOUNT ON
  DECLARE @UltimaRiga int
  SELECT @UltimaRiga = ISNULL(MAX(NumRiga), 0) FROM dbo.Inventario_Lista_Articoli WHERE IDListaInv = @IDListaInv
  INSERT INTO dbo.Inventario_Lista_Articoli (IDListaInv, IDArt, NumRiga, CodCassa, CodLetturaTerm, Descrizione,
    IDUnitaMisuraConf, AliquotaIVA, Quantita, PrezzoAcq, PrezzoVendIvato)
  SELECT @IDListaInv, A.IDArt, @UltimaRiga + ROW_NUMBER() OVER (ORDER BY A.IDArt), A.CodVendita, A.CodLetturaTerm,
    A.Descrizione, A.IDUnitaMisura, ISNULL(IVA.Aliquota, 0), 0,
    dbo.ufnGetPrezzoAcqInventario(@IDPV, A.IDArt, @DataInventario), ISNULL(PC.PrezzoVendIvato, 0)
  FROM dbo.Articoli A
  LEFT JOIN dbo.AliquoteIVA IVA ON IVA.IDAliquotaIVA = A.IDAliquotaIVA
  LEFT JOIN dbo.ArtPrezziVendCluster PC ON PC.IDArt = A.IDArt AND PC.IDClusterPrezzi = @IDClusterPrezzi
  WHERE A.IDArt IN (SELECT CAST(value AS int) FROM STRING_SPLIT(@IDArts, ',') WHERE value <> '')
END
GO

CREATE PROCEDURE dbo.uspInsArtListaInventario
  @IDListaInv bigint, @IDArt int, @NumRiga int, @CodCassa nvarchar(50), @CodLetturaTerm nvarchar(50),
  @QtaConf decimal(18,3), @IDUnitaMisuraConf int, @Descrizione nvarchar(255), @AliquotaIVA decimal(5,2),
  @Quantita decimal(18,3), @PrezzoAcq decimal(18,3), @PrezzoVendIvato decimal(18,2), @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDArtListaInv bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.Inventario_Lista_Articoli (IDListaInv, IDArt, NumRiga, CodCassa, CodLetturaTerm, QtaConf,
    IDUnitaMisuraConf, Descrizione, AliquotaIVA, Quantita, PrezzoAcq, PrezzoVendIvato, Nota)
  VALUES (@IDListaInv, @IDArt, @NumRiga, ISNULL(@CodCassa, ''), ISNULL(@CodLetturaTerm, ''), @QtaConf,
    @IDUnitaMisuraConf, ISNULL(@Descrizione, ''), @AliquotaIVA, @Quantita, @PrezzoAcq, @PrezzoVendIvato, ISNULL(@Nota, ''))
  SET @IDArtListaInv = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario_Lista_Articoli WHERE IDArtListaInv = @IDArtListaInv
END
GO

CREATE PROCEDURE dbo.uspUpdArtListaInventario
  @IDArtListaInv bigint, @IDListaInv bigint, @IDArt int, @NumRiga int, @CodCassa nvarchar(50),
  @CodLetturaTerm nvarchar(50), @QtaConf decimal(18,3), @IDUnitaMisuraConf int, @Descrizione nvarchar(255),
  @AliquotaIVA decimal(5,2), @Quantita decimal(18,3), @PrezzoAcq decimal(18,3), @PrezzoVendIvato decimal(18,2),
  @Nota nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.Inventario_Lista_Articoli SET IDListaInv = @IDListaInv, IDArt = @IDArt, NumRiga = @NumRiga,
    CodCassa = ISNULL(@CodCassa, ''), CodLetturaTerm = ISNULL(@CodLetturaTerm, ''), QtaConf = @QtaConf,
    IDUnitaMisuraConf = @IDUnitaMisuraConf, Descrizione = ISNULL(@Descrizione, ''), AliquotaIVA = @AliquotaIVA,
    Quantita = @Quantita, PrezzoAcq = @PrezzoAcq, PrezzoVendIvato = @PrezzoVendIvato, Nota = ISNULL(@Nota, '')
  WHERE IDArtListaInv = @IDArtListaInv AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Articolo lista inventario: modificato o cancellato da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Inventario_Lista_Articoli WHERE IDArtListaInv = @IDArtListaInv
END
GO

CREATE PROCEDURE dbo.uspDelArtListaInventario
  @IDArtListaInv bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.Inventario_Lista_Articoli WHERE IDArtListaInv = @IDArtListaInv AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Articolo lista inventario: modificato o cancellato da un altro utente.', 16, 1)
END
GO

-- Tills and their operators, named by the receipts.
CREATE TABLE dbo.RegistratoriCassa (
  IDRegCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  Codice nvarchar(20) NOT NULL
)
GO

CREATE TABLE dbo.OperatoriRegCassa (
  IDOperatoreRegCassa int IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice nvarchar(20) NOT NULL
)
GO

CREATE TABLE dbo.Scontrino (
  IDScontrino bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  CodTipo smallint NOT NULL,
  CodStato smallint NOT NULL,
  IDPV int NOT NULL,
  IDRegCassa int NOT NULL,
  IDOperatoreRegCassa int NOT NULL DEFAULT -1,
  CodTessera nvarchar(50) NOT NULL DEFAULT '',
  CodClienteFatt nvarchar(50) NOT NULL DEFAULT '',
  Inizio datetime NOT NULL,
  Fine datetime NOT NULL,
  NumTransazione int NOT NULL,
  NumFiscale int NOT NULL DEFAULT 0,
  Totale decimal(18,2) NOT NULL DEFAULT 0,
  Resto decimal(18,2) NOT NULL DEFAULT 0,
  NumPezzi int NOT NULL DEFAULT 0,
  Elaborato bit NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  FLEsportatoC bit NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.ScontrinoDettaglio (
  IDScontrino bigint NOT NULL REFERENCES dbo.Scontrino (IDScontrino) ON DELETE CASCADE,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL,
  CodStato smallint NOT NULL,
  Codice nvarchar(50) NOT NULL DEFAULT '',
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  Importo decimal(18,2) NOT NULL DEFAULT 0,
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  Quantita int NOT NULL DEFAULT 0,
  Peso decimal(18,3) NOT NULL DEFAULT 0,
  IDRepartoCassa int NOT NULL DEFAULT -1,
  IDRepStatPV bigint NOT NULL DEFAULT -1,
  CodTipoInput smallint NOT NULL DEFAULT 0,
  CodTipoPrezzo smallint NOT NULL DEFAULT 0,
  CodTipoOfferta smallint NOT NULL DEFAULT -1,
  FLOffertaFid bit NOT NULL DEFAULT 0,
  Punti int NOT NULL DEFAULT 0,
  IDRaccoltaFid int NOT NULL DEFAULT -1,
  FLFidelityImported bit NOT NULL DEFAULT 0,
  InfoDC nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDScontrino, NumRiga)
)
GO

CREATE VIEW dbo.viewScontrino AS
SELECT S.IDScontrino, S.CodTipo, S.CodStato, S.IDPV, S.IDRegCassa, S.IDOperatoreRegCassa, S.CodTessera,
  S.CodClienteFatt, S.Inizio, S.Fine, S.NumTransazione, S.NumFiscale, S.Totale, S.Resto, S.NumPezzi,
  S.Elaborato, S.FLEsportato, S.FLEsportatoC, S.TimeStampCol,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(RC.Codice, '') AS CodRegCassa,
  ISNULL(O.Codice, '') AS CodOperatoreRegCassa
FROM dbo.Scontrino S
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = S.IDPV
LEFT JOIN dbo.RegistratoriCassa RC ON RC.IDRegCassa = S.IDRegCassa
LEFT JOIN dbo.OperatoriRegCassa O ON O.IDOperatoreRegCassa = S.IDOperatoreRegCassa
GO

CREATE VIEW dbo.viewScontrinoDettaglio AS
SELECT IDScontrino, NumRiga, CodTipo, CodStato, Codice, Descrizione, Importo, AliquotaIVA, Quantita, Peso,
  IDRepartoCassa, IDRepStatPV, CodTipoInput, CodTipoPrezzo, CodTipoOfferta, FLOffertaFid, Punti,
  IDRaccoltaFid, FLFidelityImported, InfoDC, TimeStampCol
FROM dbo.ScontrinoDettaglio
GO

CREATE PROCEDURE dbo.uspInsScontrino
  @CodTipo smallint, @CodStato smallint, @IDPV int, @IDRegCassa int, @IDOperatoreRegCassa int,
  @CodTessera nvarchar(50), @CodClienteFatt nvarchar(50), @Inizio datetime, @Fine datetime,
  @NumTransazione int, @NumFiscale int, @Totale decimal(18,2), @Resto decimal(18,2), @NumPezzi int,
  @Elaborato bit, @TimeStampCol binary(8) OUTPUT, @IDScontrino bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.Scontrino (CodTipo, CodStato, IDPV, IDRegCassa, IDOperatoreRegCassa, CodTessera,
    CodClienteFatt, Inizio, Fine, NumTransazione, NumFiscale, Totale, Resto, NumPezzi, Elaborato)
  VALUES (@CodTipo, @CodStato, @IDPV, @IDRegCassa, @IDOperatoreRegCassa, ISNULL(@CodTessera, ''),
    ISNULL(@CodClienteFatt, ''), @Inizio, @Fine, @NumTransazione, @NumFiscale, @Totale, @Resto, @NumPezzi, @Elaborato)
  SET @IDScontrino = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Scontrino WHERE IDScontrino = @IDScontrino
END
GO

CREATE PROCEDURE dbo.uspUpdScontrino
  @IDScontrino bigint, @CodTipo smallint, @CodStato smallint, @IDPV int, @IDRegCassa int,
  @IDOperatoreRegCassa int, @CodTessera nvarchar(50), @CodClienteFatt nvarchar(50), @Inizio datetime,
  @Fine datetime, @NumTransazione int, @NumFiscale int, @Totale decimal(18,2), @Resto decimal(18,2),
  @NumPezzi int, @Elaborato bit, @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.Scontrino SET CodTipo = @CodTipo, CodStato = @CodStato, IDPV = @IDPV, IDRegCassa = @IDRegCassa,
    IDOperatoreRegCassa = @IDOperatoreRegCassa, CodTessera = ISNULL(@CodTessera, ''),
    CodClienteFatt = ISNULL(@CodClienteFatt, ''), Inizio = @Inizio, Fine = @Fine,
    NumTransazione = @NumTransazione, NumFiscale = @NumFiscale, Totale = @Totale, Resto = @Resto,
    NumPezzi = @NumPezzi, Elaborato = @Elaborato
  WHERE IDScontrino = @IDScontrino AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Scontrino: modificato o cancellato da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.Scontrino WHERE IDScontrino = @IDScontrino
END
GO

CREATE PROCEDURE dbo.uspDelScontrino
  @IDScontrino bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.Scontrino WHERE IDScontrino = @IDScontrino AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Scontrino: modificato o cancellato da un altro utente.', 16, 1)
END
GO

CREATE PROCEDURE dbo.uspInsScontrinoDettaglio
  @IDScontrino bigint, @NumRiga int, @CodTipo smallint, @CodStato smallint, @Codice nvarchar(50),
  @Descrizione nvarchar(255), @Importo decimal(18,2), @AliquotaIVA decimal(5,2), @Quantita int,
  @Peso decimal(18,3), @IDRepartoCassa int, @IDRepStatPV bigint, @CodTipoInput smallint,
  @CodTipoPrezzo smallint, @CodTipoOfferta smallint, @FLOffertaFid bit, @Punti int, @IDRaccoltaFid int,
  @FLFidelityImported bit, @InfoDC nvarchar(1000), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.ScontrinoDettaglio (IDScontrino, NumRiga, CodTipo, CodStato, Codice, Descrizione, Importo,
    AliquotaIVA, Quantita, Peso, IDRepartoCassa, IDRepStatPV, CodTipoInput, CodTipoPrezzo, CodTipoOfferta,
    FLOffertaFid, Punti, IDRaccoltaFid, FLFidelityImported, InfoDC)
  VALUES (@IDScontrino, @NumRiga, @CodTipo, @CodStato, ISNULL(@Codice, ''), ISNULL(@Descrizione, ''), @Importo,
    @AliquotaIVA, @Quantita, @Peso, @IDRepartoCassa, @IDRepStatPV, @CodTipoInput, @CodTipoPrezzo, @CodTipoOfferta,
    @FLOffertaFid, @Punti, @IDRaccoltaFid, @FLFidelityImported, ISNULL(@InfoDC, ''))
  SELECT @TimeStampCol = TimeStampCol FROM dbo.ScontrinoDettaglio WHERE IDScontrino = @IDScontrino AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspUpdScontrinoDettaglio
  @IDScontrino bigint, @NumRiga int, @CodTipo smallint, @CodStato smallint, @Codice nvarchar(50),
  @Descrizione nvarchar(255), @Importo decimal(18,2), @AliquotaIVA decimal(5,2), @Quantita int,
  @Peso decimal(18,3), @IDRepartoCassa int, @IDRepStatPV bigint, @CodTipoInput smallint,
  @CodTipoPrezzo smallint, @CodTipoOfferta smallint, @FLOffertaFid bit, @Punti int, @IDRaccoltaFid int,
  @FLFidelityImported bit, @InfoDC nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.ScontrinoDettaglio SET CodTipo = @CodTipo, CodStato = @CodStato, Codice = ISNULL(@Codice, ''),
    Descrizione = ISNULL(@Descrizione, ''), Importo = @Importo, AliquotaIVA = @AliquotaIVA, Quantita = @Quantita,
    Peso = @Peso, IDRepartoCassa = @IDRepartoCassa, IDRepStatPV = @IDRepStatPV, CodTipoInput = @CodTipoInput,
    CodTipoPrezzo = @CodTipoPrezzo, CodTipoOfferta = @CodTipoOfferta, FLOffertaFid = @FLOffertaFid,
    Punti = @Punti, IDRaccoltaFid = @IDRaccoltaFid, FLFidelityImported = @FLFidelityImported,
    InfoDC = ISNULL(@InfoDC, '')
  WHERE IDScontrino = @IDScontrino AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Riga scontrino: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.ScontrinoDettaglio WHERE IDScontrino = @IDScontrino AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelScontrinoDettaglio
  @IDScontrino bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.ScontrinoDettaglio
  WHERE IDScontrino = @IDScontrino AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Riga scontrino: modificata o cancellata da un altro utente.', 16, 1)
END
GO

CREATE TABLE dbo.EDrawerTrans (
  IDEDrawerTrans bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  Codice int NOT NULL,
  CodTipo smallint NOT NULL,
  IDEDrawer int NOT NULL,
  Inizio datetime NOT NULL,
  Fine datetime NOT NULL,
  ValRichiesti decimal(18,2) NOT NULL DEFAULT 0,
  ValInseriti decimal(18,2) NOT NULL DEFAULT 0,
  ValErogati decimal(18,2) NOT NULL DEFAULT 0,
  ValNonErogati decimal(18,2) NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.EDrawerTransDet (
  IDEDrawerTrans bigint NOT NULL REFERENCES dbo.EDrawerTrans (IDEDrawerTrans) ON DELETE CASCADE,
  CodTipo smallint NOT NULL,
  Qta00001 int NOT NULL DEFAULT 0, Qta00002 int NOT NULL DEFAULT 0, Qta00005 int NOT NULL DEFAULT 0,
  Qta00010 int NOT NULL DEFAULT 0, Qta00020 int NOT NULL DEFAULT 0, Qta00050 int NOT NULL DEFAULT 0,
  Qta00100 int NOT NULL DEFAULT 0, Qta00200 int NOT NULL DEFAULT 0, Qta00500 int NOT NULL DEFAULT 0,
  Qta01000 int NOT NULL DEFAULT 0, Qta02000 int NOT NULL DEFAULT 0, Qta05000 int NOT NULL DEFAULT 0,
  Qta10000 int NOT NULL DEFAULT 0, Qta20000 int NOT NULL DEFAULT 0, Qta50000 int NOT NULL DEFAULT 0,
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDEDrawerTrans, CodTipo)
)
GO

CREATE VIEW dbo.viewEDrawerTrans AS
SELECT IDEDrawerTrans, Codice, CodTipo, IDEDrawer, Inizio, Fine, ValRichiesti, ValInseriti, ValErogati,
  ValNonErogati, TimeStampCol
FROM dbo.EDrawerTrans
GO

-- ValTotale: the counted coins and notes, in euro (the column names are in cents).
CREATE VIEW dbo.viewEDrawerTransDet AS
SELECT D.*, CAST((Qta00001 * 1 + Qta00002 * 2 + Qta00005 * 5 + Qta00010 * 10 + Qta00020 * 20 + Qta00050 * 50
  + Qta00100 * 100 + Qta00200 * 200 + Qta00500 * 500 + Qta01000 * 1000 + Qta02000 * 2000 + Qta05000 * 5000
  + Qta10000 * 10000 + Qta20000 * 20000 + Qta50000 * 50000) / 100.0 AS decimal(18,2)) AS ValTotale
FROM dbo.EDrawerTransDet D
GO

CREATE PROCEDURE dbo.uspInsEDrawerTrans
  @Codice int, @CodTipo smallint, @IDEDrawer int, @Inizio datetime, @Fine datetime,
  @ValRichiesti decimal(18,2), @ValInseriti decimal(18,2), @ValErogati decimal(18,2), @ValNonErogati decimal(18,2),
  @TimeStampCol binary(8) OUTPUT, @IDEDrawerTrans bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.EDrawerTrans (Codice, CodTipo, IDEDrawer, Inizio, Fine, ValRichiesti, ValInseriti, ValErogati, ValNonErogati)
  VALUES (@Codice, @CodTipo, @IDEDrawer, @Inizio, @Fine, @ValRichiesti, @ValInseriti, @ValErogati, @ValNonErogati)
  SET @IDEDrawerTrans = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.EDrawerTrans WHERE IDEDrawerTrans = @IDEDrawerTrans
END
GO

CREATE PROCEDURE dbo.uspUpdEDrawerTrans
  @IDEDrawerTrans bigint, @Codice int, @CodTipo smallint, @IDEDrawer int, @Inizio datetime, @Fine datetime,
  @ValRichiesti decimal(18,2), @ValInseriti decimal(18,2), @ValErogati decimal(18,2), @ValNonErogati decimal(18,2),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.EDrawerTrans SET Codice = @Codice, CodTipo = @CodTipo, IDEDrawer = @IDEDrawer, Inizio = @Inizio,
    Fine = @Fine, ValRichiesti = @ValRichiesti, ValInseriti = @ValInseriti, ValErogati = @ValErogati,
    ValNonErogati = @ValNonErogati
  WHERE IDEDrawerTrans = @IDEDrawerTrans AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('Transazione cassetto: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.EDrawerTrans WHERE IDEDrawerTrans = @IDEDrawerTrans
END
GO

CREATE PROCEDURE dbo.uspDelEDrawerTrans
  @IDEDrawerTrans bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.EDrawerTrans WHERE IDEDrawerTrans = @IDEDrawerTrans AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('Transazione cassetto: modificata o cancellata da un altro utente.', 16, 1)
END
GO

CREATE PROCEDURE dbo.uspInsEDrawerTransDet
  @IDEDrawerTrans bigint, @CodTipo smallint,
  @Qta00001 int, @Qta00002 int, @Qta00005 int, @Qta00010 int, @Qta00020 int, @Qta00050 int, @Qta00100 int,
  @Qta00200 int, @Qta00500 int, @Qta01000 int, @Qta02000 int, @Qta05000 int, @Qta10000 int, @Qta20000 int,
  @Qta50000 int, @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.EDrawerTransDet (IDEDrawerTrans, CodTipo, Qta00001, Qta00002, Qta00005, Qta00010, Qta00020,
    Qta00050, Qta00100, Qta00200, Qta00500, Qta01000, Qta02000, Qta05000, Qta10000, Qta20000, Qta50000)
  VALUES (@IDEDrawerTrans, @CodTipo, @Qta00001, @Qta00002, @Qta00005, @Qta00010, @Qta00020, @Qta00050,
    @Qta00100, @Qta00200, @Qta00500, @Qta01000, @Qta02000, @Qta05000, @Qta10000, @Qta20000, @Qta50000)
  SELECT @TimeStampCol = TimeStampCol FROM dbo.EDrawerTransDet WHERE IDEDrawerTrans = @IDEDrawerTrans AND CodTipo = @CodTipo
END
GO
