-- Purchase documents: headers, lines, their views and procedures.

CREATE TABLE dbo.DocAcqTestata (
  IDDocAcqTestata bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
  IDPV int NOT NULL,
  IDFornitore int NOT NULL DEFAULT -1,
  IDFornitoreCeDi int NULL DEFAULT -1,
  CodIDMercato nvarchar(20) NOT NULL DEFAULT '',
  CodStato smallint NOT NULL DEFAULT 0,
  CodTipo smallint NOT NULL,
  Numero nvarchar(20) NOT NULL,
  Data smalldatetime NOT NULL,
  DataMov smalldatetime NOT NULL,
  SubTotCostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  SubTotCostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  SubTotScontoPerc decimal(9,3) NOT NULL DEFAULT 0,
  SubTotScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  SpeseTrasportoVal decimal(18,3) NOT NULL DEFAULT 0,
  SpeseTrasportoPerc decimal(9,3) NOT NULL DEFAULT 0,
  SpeseTrasportoIVA decimal(5,2) NOT NULL DEFAULT 0,
  Imponibile decimal(18,2) NOT NULL DEFAULT 0,
  Imposta decimal(18,2) NOT NULL DEFAULT 0,
  FLMultiForn bit NOT NULL DEFAULT 0,
  DataTrasmissione smalldatetime NOT NULL DEFAULT '19000101',
  FLIsDocRif bit NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  FLEmessaFattVend bit NOT NULL DEFAULT 0,
  DecArrotondamento tinyint NOT NULL DEFAULT 3,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  IDDocAcqTestataImport bigint NOT NULL DEFAULT -1,
  IDDocRifatTestataImport bigint NOT NULL DEFAULT -1,
  TimeStampCol rowversion NOT NULL
)
GO

CREATE TABLE dbo.DocAcqRighe (
  IDDocAcqTestata bigint NOT NULL,
  NumRiga int NOT NULL,
  CodTipo smallint NOT NULL,
  IDArt int NOT NULL DEFAULT -1,
  IDLotto bigint NOT NULL DEFAULT -1,
  IDFornitore int NOT NULL DEFAULT -1,
  IDDeposito int NOT NULL DEFAULT -1,
  CodArtForn nvarchar(50) NOT NULL DEFAULT '',
  CodArtFornCeDi nvarchar(50) NOT NULL DEFAULT '',
  CodVendita nvarchar(50) NOT NULL DEFAULT '',
  CodLetturaTerm nvarchar(50) NOT NULL DEFAULT '',
  QtaConf decimal(18,3) NOT NULL DEFAULT 1,
  Descrizione nvarchar(255) NOT NULL DEFAULT '',
  DescrArtForn nvarchar(255) NOT NULL DEFAULT '',
  IDUnitaMisura int NOT NULL DEFAULT -1,
  PezziCartone int NOT NULL DEFAULT 1,
  AliquotaIVA decimal(5,2) NOT NULL DEFAULT 0,
  FLOrdinabile bit NOT NULL DEFAULT 1,
  CodTipoListino smallint NOT NULL DEFAULT 0,
  CostoNettoSconti decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggVal decimal(18,3) NOT NULL DEFAULT 0,
  CostoAggPerc decimal(9,3) NOT NULL DEFAULT 0,
  ScontoVal decimal(18,3) NOT NULL DEFAULT 0,
  ScontoPerc nvarchar(50) NOT NULL DEFAULT '',
  ScontoMerce nvarchar(50) NOT NULL DEFAULT '',
  Costo decimal(18,3) NOT NULL DEFAULT 0,
  IDUnitaMisuraAcq int NOT NULL DEFAULT -1,
  Quantita int NOT NULL DEFAULT 0,
  QtaMisura decimal(18,3) NOT NULL DEFAULT 0,
  FLEsportato bit NOT NULL DEFAULT 0,
  Nota nvarchar(1000) NOT NULL DEFAULT '',
  InfoExport nvarchar(1000) NOT NULL DEFAULT '',
  FLOrdDeposito bit NOT NULL DEFAULT 0,
  CodOmaggio smallint NOT NULL DEFAULT 0,
  IDDocAcqTestataRif bigint NOT NULL DEFAULT -1,
  NumRigaRif int NOT NULL DEFAULT -1,
  IDsPrzListinoOrdineMF nvarchar(1000) NOT NULL DEFAULT '',
  TimeStampCol rowversion NOT NULL,
  PRIMARY KEY (IDDocAcqTestata, NumRiga)
)
GO

-- IDsDocRif: the purchase documents that the header's lines refer to, joined with '|'.
CREATE VIEW dbo.viewDocAcqTestata AS
SELECT T.IDDocAcqTestata, T.IDPV, T.IDFornitore, ISNULL(T.IDFornitoreCeDi, -1) AS IDFornitoreCeDi,
  T.CodIDMercato, T.CodStato, T.CodTipo, T.Numero, T.Data, T.DataMov,
  T.SubTotCostoAggPerc, T.SubTotCostoAggVal, T.SubTotScontoPerc, T.SubTotScontoVal,
  T.SpeseTrasportoVal, T.SpeseTrasportoPerc, T.SpeseTrasportoIVA, T.Imponibile, T.Imposta,
  T.FLMultiForn, T.DataTrasmissione, T.FLIsDocRif, T.FLEsportato, T.FLEmessaFattVend,
  T.DecArrotondamento, T.Nota, T.IDDocAcqTestataImport, T.IDDocRifatTestataImport, T.TimeStampCol,
  ISNULL(F.Codice, '') AS CodForn, ISNULL(F.RagioneSociale, '') AS DescrForn,
  ISNULL(FC.Codice, '') AS CodFornCeDi, ISNULL(FC.RagioneSociale, '') AS DescrFornCeDi,
  ISNULL(PV.Codice, '') AS CodPV, ISNULL(PV.Descrizione, '') AS DescrPV,
  ISNULL((SELECT STRING_AGG(CAST(R.IDDocAcqTestataRif AS nvarchar(20)), '|')
          FROM (SELECT DISTINCT IDDocAcqTestataRif FROM dbo.DocAcqRighe
                WHERE IDDocAcqTestata = T.IDDocAcqTestata AND IDDocAcqTestataRif <> -1) R), '') AS IDsDocRif,
  dbo.ufnGetLocDescrInfoComune(1, 60, T.CodTipo) AS DescrTipo
FROM dbo.DocAcqTestata T
LEFT JOIN dbo.Fornitori F ON F.IDFornitore = T.IDFornitore
LEFT JOIN dbo.Fornitori FC ON FC.IDFornitore = T.IDFornitoreCeDi
LEFT JOIN dbo.PuntiVendita PV ON PV.IDPV = T.IDPV
GO

-- The line amounts follow DocAcqRighe.Item2DataRow: ImportoRiga, TotaleRiga (with VAT),
-- ImpostaRiga; the other columns are the grid's.
CREATE VIEW dbo.viewDocAcqRighe AS
SELECT X.*,
  CASE WHEN X.ImportoRiga = 0 THEN 0 ELSE ROUND(X.ImportoRiga * (100 + X.AliquotaIVA) / 100, 2) END AS TotaleRiga,
  CASE WHEN X.CodOmaggio = 1 OR X.ImportoRiga = 0 THEN 0 ELSE ROUND(X.ImportoRiga * (100 + X.AliquotaIVA) / 100, 2) - X.ImportoRiga END AS ImpostaRiga
FROM (
SELECT R.IDDocAcqTestata, R.NumRiga, R.CodTipo, R.IDArt, R.IDLotto, ISNULL(A.CodArt, '') AS CodArt,
  R.IDFornitore, R.IDDeposito, R.CodArtForn, R.CodArtFornCeDi, R.CodVendita, R.CodLetturaTerm,
  R.QtaConf, R.Descrizione, R.DescrArtForn, R.IDUnitaMisura, ISNULL(UM.Sigla, '') AS SiglaUnitaMisura,
  R.PezziCartone, R.AliquotaIVA, ISNULL(A.CodStato, 1) AS CodStatoArt,
  ISNULL(A.CodTipoVendita, 1) AS CodTipoVendArt, ISNULL(A.FLMovMisuraCorpo, CAST(0 AS bit)) AS FLArtMovMisuraCorpo,
  R.FLOrdinabile, R.CodTipoListino, R.CostoNettoSconti,
  ROUND(R.CostoNettoSconti * (100 + R.AliquotaIVA) / 100, 3) AS CostoNettoScontiIvato,
  R.CostoAggVal, R.CostoAggPerc, R.ScontoVal, R.ScontoPerc, R.ScontoMerce, R.Costo,
  R.IDUnitaMisuraAcq, ISNULL(UA.Sigla, '') AS SiglaUnitaMisuraAcq,
  CASE WHEN UA.FLImballo = 1 AND R.PezziCartone <> 0 THEN ROUND(R.CostoNettoSconti / R.PezziCartone, 3) ELSE R.CostoNettoSconti END AS CostoUnitarioNettoSconti,
  ISNULL(UA.FLImballo, CAST(0 AS bit)) AS UnitaMisuraAcqFLImballo,
  ISNULL(A.FLEvidenziaDocAcq, CAST(0 AS bit)) AS FLEvidenziaDocAcq,
  R.Quantita, R.QtaMisura, R.FLEsportato, R.Nota, R.InfoExport, R.FLOrdDeposito, R.CodOmaggio,
  R.IDDocAcqTestataRif, R.NumRigaRif, ISNULL(L.Lotto, '') AS Lotto, ISNULL(L.CodTipo, 0) AS CodTipoLotto,
  ISNULL(L.FLConservazioneATM, CAST(0 AS bit)) AS FLConservazioneATMLotto,
  ISNULL(L.DataScadenza, CAST('19000101' AS smalldatetime)) AS DataScadenzaLotto,
  ISNULL(L.CodBilancia, '') AS CodBilanciaLotto,
  CASE
    WHEN T.CodTipo = 1 AND UA.FLImballo = 1 THEN ROUND(R.Quantita * R.PezziCartone * R.CostoNettoSconti, 2)
    WHEN T.CodTipo = 1 AND ISNULL(A.CodTipoVendita, 1) = 1 THEN ROUND(R.Quantita * R.CostoNettoSconti, 2)
    WHEN T.CodTipo = 1 THEN ROUND(R.QtaMisura * R.CostoNettoSconti, 2)
    WHEN R.CodOmaggio = 1 THEN 0
    WHEN R.QtaMisura = 0 THEN ROUND(R.CostoNettoSconti * R.Quantita, 2)
    ELSE ROUND(R.CostoNettoSconti * R.QtaMisura, 2) * ABS(R.Quantita)
  END AS ImportoRiga,
  ISNULL(CAST(RC.Codice AS nvarchar(20)), '') AS CodRepartoCassa, CASE WHEN RC.Codice IS NULL THEN '' ELSE CONCAT(RC.Codice, ' - ', RC.Descrizione) END AS DescrRepartoCassa,
  ISNULL(CA.Codice, '') AS CodCategoria, CASE WHEN CA.Codice IS NULL THEN '' ELSE CONCAT(CA.Codice, ' - ', CA.Descrizione) END AS DescrCategoria,
  ISNULL(CL.Codice, '') AS CodClasse, CASE WHEN CL.Codice IS NULL THEN '' ELSE CONCAT(CL.Codice, ' - ', CL.Descrizione) END AS DescrClasse,
  ISNULL(SC.Codice, '') AS CodSottoClasse, CASE WHEN SC.Codice IS NULL THEN '' ELSE CONCAT(SC.Codice, ' - ', SC.Descrizione) END AS DescrSottoClasse,
  CASE WHEN PR.Codice IS NULL THEN '' ELSE CONCAT(PR.Codice, ' - ', PR.Descrizione) END AS DescrProduttore,
  0 AS QtaGiacenza, CAST(0 AS decimal(18,3)) AS QtaMisuraGiacenza,
  CAST(0 AS bit) AS FLStampaEtichettaScaffale, CAST(0 AS bit) AS FLStampaEtichettaProdotto,
  CAST(0 AS bit) AS FLStampaEtichettaLotto,
  R.IDsPrzListinoOrdineMF, R.TimeStampCol
FROM dbo.DocAcqRighe R
INNER JOIN dbo.DocAcqTestata T ON T.IDDocAcqTestata = R.IDDocAcqTestata
LEFT JOIN dbo.Articoli A ON A.IDArt = R.IDArt
LEFT JOIN dbo.UnitaMisura UM ON UM.IDUnitaMisura = R.IDUnitaMisura
LEFT JOIN dbo.UnitaMisura UA ON UA.IDUnitaMisura = R.IDUnitaMisuraAcq
LEFT JOIN dbo.ArtStoricoLotti L ON L.IDLotto = R.IDLotto
LEFT JOIN dbo.RepartiCassa RC ON RC.IDRepartoCassa = A.IDRepartoCassa
LEFT JOIN dbo.Categorie CA ON CA.IDCategoria = A.IDCategoria
LEFT JOIN dbo.Classi CL ON CL.IDClasse = A.IDClasse
LEFT JOIN dbo.SottoClassi SC ON SC.IDSottoClasse = A.IDSottoClasse
LEFT JOIN dbo.Produttori PR ON PR.IDProduttore = A.IDProduttore
) X
GO

-- @Numero '-1': the next number of the store and document type.
CREATE PROCEDURE dbo.uspInsDocAcqTestata
  @IDPV int, @IDFornitore int, @IDFornitoreCeDi int, @CodStato smallint, @CodTipo smallint,
  @Numero nvarchar(20), @Data smalldatetime, @DataMov smalldatetime,
  @SubTotCostoAggPerc decimal(9,3), @SubTotCostoAggVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @SubTotScontoVal decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @Imponibile decimal(18,2), @Imposta decimal(18,2),
  @FLMultiForn bit, @DataTrasmissione smalldatetime, @DecArrotondamento tinyint, @Nota nvarchar(1000),
  @TimeStampCol binary(8) OUTPUT, @IDDocAcqTestata bigint OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  IF @Numero = '-1'
    SELECT @Numero = CAST(ISNULL(MAX(TRY_CAST(Numero AS int)), 0) + 1 AS nvarchar(20))
    FROM dbo.DocAcqTestata WHERE IDPV = @IDPV AND CodTipo = @CodTipo
  INSERT INTO dbo.DocAcqTestata (IDPV, IDFornitore, IDFornitoreCeDi, CodStato, CodTipo, Numero, Data, DataMov,
    SubTotCostoAggPerc, SubTotCostoAggVal, SubTotScontoPerc, SubTotScontoVal, SpeseTrasportoVal,
    SpeseTrasportoPerc, SpeseTrasportoIVA, Imponibile, Imposta, FLMultiForn, DataTrasmissione,
    DecArrotondamento, Nota)
  VALUES (@IDPV, @IDFornitore, @IDFornitoreCeDi, @CodStato, @CodTipo, @Numero, @Data, @DataMov,
    @SubTotCostoAggPerc, @SubTotCostoAggVal, @SubTotScontoPerc, @SubTotScontoVal, @SpeseTrasportoVal,
    @SpeseTrasportoPerc, @SpeseTrasportoIVA, @Imponibile, @Imposta, @FLMultiForn, @DataTrasmissione,
    @DecArrotondamento, @Nota)
  SET @IDDocAcqTestata = SCOPE_IDENTITY()
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocAcqTestata WHERE IDDocAcqTestata = @IDDocAcqTestata
END
GO

CREATE PROCEDURE dbo.uspUpdDocAcqTestata
  @IDDocAcqTestata bigint,
  @IDPV int, @IDFornitore int, @IDFornitoreCeDi int, @CodStato smallint, @CodTipo smallint,
  @Numero nvarchar(20), @Data smalldatetime, @DataMov smalldatetime,
  @SubTotCostoAggPerc decimal(9,3), @SubTotCostoAggVal decimal(18,3), @SubTotScontoPerc decimal(9,3),
  @SubTotScontoVal decimal(18,3), @SpeseTrasportoVal decimal(18,3), @SpeseTrasportoPerc decimal(9,3),
  @SpeseTrasportoIVA decimal(5,2), @Imponibile decimal(18,2), @Imposta decimal(18,2),
  @FLMultiForn bit, @DataTrasmissione smalldatetime, @DecArrotondamento tinyint, @Nota nvarchar(1000),
  @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocAcqTestata SET IDPV = @IDPV, IDFornitore = @IDFornitore, IDFornitoreCeDi = @IDFornitoreCeDi,
    CodStato = @CodStato, CodTipo = @CodTipo, Numero = @Numero, Data = @Data, DataMov = @DataMov,
    SubTotCostoAggPerc = @SubTotCostoAggPerc, SubTotCostoAggVal = @SubTotCostoAggVal,
    SubTotScontoPerc = @SubTotScontoPerc, SubTotScontoVal = @SubTotScontoVal,
    SpeseTrasportoVal = @SpeseTrasportoVal, SpeseTrasportoPerc = @SpeseTrasportoPerc,
    SpeseTrasportoIVA = @SpeseTrasportoIVA, Imponibile = @Imponibile, Imposta = @Imposta,
    FLMultiForn = @FLMultiForn, DataTrasmissione = @DataTrasmissione,
    DecArrotondamento = @DecArrotondamento, Nota = @Nota
  WHERE IDDocAcqTestata = @IDDocAcqTestata AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocAcqTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocAcqTestata WHERE IDDocAcqTestata = @IDDocAcqTestata
END
GO

-- The lines go with their header.
CREATE PROCEDURE dbo.uspDelDocAcqTestata
  @IDDocAcqTestata bigint, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocAcqTestata WHERE IDDocAcqTestata = @IDDocAcqTestata AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocAcqTestata: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  DELETE FROM dbo.DocAcqRighe WHERE IDDocAcqTestata = @IDDocAcqTestata
END
GO

-- Re-aligns FLIsDocRif of the listed documents (comma list): set while a line still refers to them.
CREATE PROCEDURE dbo.uspCheckDocAcqRifConsistence
  @IDsDocAcqTestate nvarchar(4000)
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocAcqTestata SET FLIsDocRif = 0
  WHERE IDDocAcqTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocAcqTestate, ',') WHERE value <> '')
    AND IDDocAcqTestata NOT IN (SELECT IDDocAcqTestataRif FROM dbo.DocAcqRighe)
  UPDATE dbo.DocAcqTestata SET FLIsDocRif = 1
  WHERE IDDocAcqTestata IN (SELECT CAST(value AS bigint) FROM STRING_SPLIT(@IDsDocAcqTestate, ',') WHERE value <> '')
    AND IDDocAcqTestata IN (SELECT IDDocAcqTestataRif FROM dbo.DocAcqRighe)
END
GO

CREATE PROCEDURE dbo.uspInsDocAcqRiga
  @IDDocAcqTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint,
  @IDFornitore int, @IDDeposito int, @CodArtForn nvarchar(50), @CodArtFornCeDi nvarchar(50),
  @CodVendita nvarchar(50), @CodLetturaTerm nvarchar(50), @QtaConf decimal(18,3),
  @Descrizione nvarchar(255), @DescrArtForn nvarchar(255), @IDUnitaMisura int, @PezziCartone int,
  @AliquotaIVA decimal(5,2), @FLOrdinabile bit, @CodTipoListino smallint,
  @CostoNettoSconti decimal(18,3), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3), @ScontoVal decimal(18,3),
  @ScontoPerc nvarchar(50), @ScontoMerce nvarchar(50), @Costo decimal(18,3), @IDUnitaMisuraAcq int, @Quantita int,
  @QtaMisura decimal(18,3), @FLEsportato bit, @Nota nvarchar(1000), @InfoExport nvarchar(1000), @FLOrdDeposito bit,
  @CodOmaggio smallint, @IDDocAcqTestataRif bigint, @NumRigaRif int,
  @IDsPrzListinoOrdineMF nvarchar(1000), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  INSERT INTO dbo.DocAcqRighe (IDDocAcqTestata, NumRiga, CodTipo, IDArt, IDLotto, IDFornitore, IDDeposito,
    CodArtForn, CodArtFornCeDi, CodVendita, CodLetturaTerm, QtaConf, Descrizione, DescrArtForn,
    IDUnitaMisura, PezziCartone, AliquotaIVA, FLOrdinabile, CodTipoListino, CostoNettoSconti,
    CostoAggVal, CostoAggPerc, ScontoVal, ScontoPerc, ScontoMerce, Costo, IDUnitaMisuraAcq, Quantita,
    QtaMisura, FLEsportato, Nota, InfoExport, FLOrdDeposito, CodOmaggio, IDDocAcqTestataRif, NumRigaRif,
    IDsPrzListinoOrdineMF)
  VALUES (@IDDocAcqTestata, @NumRiga, @CodTipo, @IDArt, @IDLotto, @IDFornitore, @IDDeposito,
    @CodArtForn, @CodArtFornCeDi, @CodVendita, @CodLetturaTerm, @QtaConf, @Descrizione, @DescrArtForn,
    @IDUnitaMisura, @PezziCartone, @AliquotaIVA, @FLOrdinabile, @CodTipoListino, @CostoNettoSconti,
    @CostoAggVal, @CostoAggPerc, @ScontoVal, ISNULL(@ScontoPerc, ''), ISNULL(@ScontoMerce, ''), @Costo, @IDUnitaMisuraAcq, @Quantita,
    @QtaMisura, @FLEsportato, ISNULL(@Nota, ''), ISNULL(@InfoExport, ''), @FLOrdDeposito, @CodOmaggio, @IDDocAcqTestataRif, @NumRigaRif,
    ISNULL(@IDsPrzListinoOrdineMF, ''))
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocAcqRighe WHERE IDDocAcqTestata = @IDDocAcqTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspUpdDocAcqRiga
  @IDDocAcqTestata bigint, @NumRiga int, @CodTipo smallint, @IDArt int, @IDLotto bigint,
  @IDFornitore int, @IDDeposito int, @CodArtForn nvarchar(50), @CodArtFornCeDi nvarchar(50),
  @CodVendita nvarchar(50), @CodLetturaTerm nvarchar(50), @QtaConf decimal(18,3),
  @Descrizione nvarchar(255), @DescrArtForn nvarchar(255), @IDUnitaMisura int, @PezziCartone int,
  @AliquotaIVA decimal(5,2), @FLOrdinabile bit, @CodTipoListino smallint,
  @CostoNettoSconti decimal(18,3), @CostoAggVal decimal(18,3), @CostoAggPerc decimal(9,3), @ScontoVal decimal(18,3),
  @ScontoPerc nvarchar(50), @ScontoMerce nvarchar(50), @Costo decimal(18,3), @IDUnitaMisuraAcq int, @Quantita int,
  @QtaMisura decimal(18,3), @FLEsportato bit, @Nota nvarchar(1000), @InfoExport nvarchar(1000), @FLOrdDeposito bit,
  @CodOmaggio smallint, @IDDocAcqTestataRif bigint, @NumRigaRif int,
  @IDsPrzListinoOrdineMF nvarchar(1000), @OriginalTimeStampCol binary(8), @TimeStampCol binary(8) OUTPUT
AS
BEGIN
  SET NOCOUNT ON
  UPDATE dbo.DocAcqRighe SET CodTipo = @CodTipo, IDArt = @IDArt, IDLotto = @IDLotto,
    IDFornitore = @IDFornitore, IDDeposito = @IDDeposito, CodArtForn = @CodArtForn,
    CodArtFornCeDi = @CodArtFornCeDi, CodVendita = @CodVendita, CodLetturaTerm = @CodLetturaTerm,
    QtaConf = @QtaConf, Descrizione = @Descrizione, DescrArtForn = @DescrArtForn,
    IDUnitaMisura = @IDUnitaMisura, PezziCartone = @PezziCartone, AliquotaIVA = @AliquotaIVA,
    FLOrdinabile = @FLOrdinabile, CodTipoListino = @CodTipoListino, CostoNettoSconti = @CostoNettoSconti,
    CostoAggVal = @CostoAggVal, CostoAggPerc = @CostoAggPerc, ScontoVal = @ScontoVal,
    ScontoPerc = ISNULL(@ScontoPerc, ''), ScontoMerce = ISNULL(@ScontoMerce, ''), Costo = @Costo,
    IDUnitaMisuraAcq = @IDUnitaMisuraAcq, Quantita = @Quantita, QtaMisura = @QtaMisura,
    FLEsportato = @FLEsportato, Nota = ISNULL(@Nota, ''), InfoExport = ISNULL(@InfoExport, ''),
    FLOrdDeposito = @FLOrdDeposito, CodOmaggio = @CodOmaggio, IDDocAcqTestataRif = @IDDocAcqTestataRif,
    NumRigaRif = @NumRigaRif, IDsPrzListinoOrdineMF = ISNULL(@IDsPrzListinoOrdineMF, '')
  WHERE IDDocAcqTestata = @IDDocAcqTestata AND NumRiga = @NumRiga AND TimeStampCol = @OriginalTimeStampCol
  IF @@ROWCOUNT = 0
  BEGIN
    RAISERROR('DocAcqRighe: modificata o cancellata da un altro utente.', 16, 1)
    RETURN
  END
  SELECT @TimeStampCol = TimeStampCol FROM dbo.DocAcqRighe WHERE IDDocAcqTestata = @IDDocAcqTestata AND NumRiga = @NumRiga
END
GO

CREATE PROCEDURE dbo.uspDelDocAcqRiga
  @IDDocAcqTestata bigint, @NumRiga int, @TimeStampCol binary(8)
AS
BEGIN
  SET NOCOUNT ON
  DELETE FROM dbo.DocAcqRighe
  WHERE IDDocAcqTestata = @IDDocAcqTestata AND NumRiga = @NumRiga AND TimeStampCol = @TimeStampCol
  IF @@ROWCOUNT = 0
    RAISERROR('DocAcqRighe: modificata o cancellata da un altro utente.', 16, 1)
END
GO
