Namespace Anag

  ' Column names, each constant equal to its column.

  ''' <summary>Supplier articles per store (viewArticoliFornPV).</summary>
  Public NotInheritable Class ArtFornPV_Fields
    ''' <summary>
    ''' IDArtForn has the same value here as in ArtFornPrezziListino_Fields and ArticoliForn_Fields,
    ''' so any of the three constants gives the same column name. Because these are Const, each
    ''' value is compiled into the code that uses it, so changing a value means rebuilding every
    ''' caller.
    ''' </summary>
    Public Const IDArtForn As String = "IDArtForn"
    Public Const IDPV As String = "IDPV"
    ''' <summary>
    ''' IDArt and IDFornitore are repeated with identical strings in ArtFornPrezziListino_Fields and
    ''' DocAcqRighe_Fields, and IDFornitore also appears in FornitorePV_Fields. A rename has to
    ''' change every copy, or the copies stop matching.
    ''' </summary>
    Public Const IDArt As String = "IDArt"
    Public Const IDFornitore As String = "IDFornitore"
    Public Const FLAttivo As String = "FLAttivo"
    Public Const FLOrdinabile As String = "FLOrdinabile"
    Public Const DataNPO As String = "DataNPO"
    Public Const ArtFornDataInserimento As String = "ArtFornDataInserimento"
  End Class

  ''' <summary>Supplier price lists (viewArtFornPrezziListino).</summary>
  Public NotInheritable Class ArtFornPrezziListino_Fields
    Public Const IDArtFornPrezzoListino As String = "IDArtFornPrezzoListino"
    Public Const IDArtForn As String = "IDArtForn"
    Public Const IDArt As String = "IDArt"
    Public Const IDFornitore As String = "IDFornitore"
    Public Const IDClusterPrezzi As String = "IDClusterPrezzi"
    Public Const CodTipo As String = "CodTipo"
    Public Const DataInizioValidita As String = "DataInizioValidita"
    Public Const DataFineValidita As String = "DataFineValidita"
  End Class

  ''' <summary>Supplier articles.</summary>
  Public NotInheritable Class ArticoliForn_Fields
    Public Const IDArtForn As String = "IDArtForn"
  End Class

  ''' <summary>Suppliers of each store (FornPuntiVendita).</summary>
  Public NotInheritable Class FornitorePV_Fields
    ''' <summary>
    ''' IDFornitore and IDPV are the same two names that FornPuntiVendita passes as its key array.
    ''' That class writes them as literals rather than using these constants, so the two places have
    ''' to be kept in step by hand.
    ''' </summary>
    Public Const IDFornitore As String = "IDFornitore"
    Public Const IDPV As String = "IDPV"
    Public Const CodPrioritaForn As String = "CodPrioritaForn"
    Public Const OrdiniMF_PercCorrettiva As String = "OrdiniMF_PercCorrettiva"
  End Class

  ''' <summary>Suppliers.</summary>
  Public NotInheritable Class Fornitore_Fields
    Public Const CodPriorita As String = "CodPriorita"
  End Class

  ''' <summary>Units of measure.</summary>
  Public NotInheritable Class UnitaMisura_Fields
    ''' <summary>
    ''' These three values equal UnitaMisura.FieldName_IDUnitaMisura, FieldName_Sigla and
    ''' FieldName_FLImballo. That class also declares CoefConvUMRif, which has no counterpart here.
    ''' </summary>
    Public Const IDUnitaMisura As String = "IDUnitaMisura"
    Public Const Sigla As String = "Sigla"
    Public Const FLImballo As String = "FLImballo"
  End Class

  ''' <summary>Till departments.</summary>
  Public NotInheritable Class RepartiCassa_Fields
    Public Const Codice As String = "Codice"
  End Class

  ''' <summary>Categories.</summary>
  Public NotInheritable Class Categoria_Fields
    ''' <summary>
    ''' IDCategoria here and in Classi_Fields are the same string, as is IDClasse in Classi_Fields
    ''' and SottoClassi_Fields. The same column name therefore reaches both classes.
    ''' </summary>
    Public Const IDCategoria As String = "IDCategoria"
    ''' <summary>
    ''' Codice and Descrizione repeat with the same values in Classi, SottoClassi and Produttore,
    ''' and Descrizione also in DocAcqRighe. RepartiCassa_Fields has Codice only.
    ''' </summary>
    Public Const Codice As String = "Codice"
    Public Const Descrizione As String = "Descrizione"
  End Class

  ''' <summary>Classes.</summary>
  Public NotInheritable Class Classi_Fields
    Public Const IDClasse As String = "IDClasse"
    Public Const IDCategoria As String = "IDCategoria"
    Public Const Codice As String = "Codice"
    Public Const Descrizione As String = "Descrizione"
  End Class

  ''' <summary>Subclasses.</summary>
  Public NotInheritable Class SottoClassi_Fields
    Public Const IDSottoClasse As String = "IDSottoClasse"
    Public Const IDClasse As String = "IDClasse"
    Public Const Codice As String = "Codice"
    Public Const Descrizione As String = "Descrizione"
  End Class

  ''' <summary>Producers.</summary>
  Public NotInheritable Class Produttore_Fields
    Public Const IDProduttore As String = "IDProduttore"
    Public Const Codice As String = "Codice"
    Public Const Descrizione As String = "Descrizione"
  End Class

  ''' <summary>Purchase document lines (viewDocAcqRighe).</summary>
  Public NotInheritable Class DocAcqRighe_Fields
    Public Const IDDocAcqTestata As String = "IDDocAcqTestata"
    Public Const NumRiga As String = "NumRiga"
    Public Const IDArt As String = "IDArt"
    Public Const CodArt As String = "CodArt"
    Public Const CodVendita As String = "CodVendita"
    Public Const CodLetturaTerm As String = "CodLetturaTerm"
    Public Const Descrizione As String = "Descrizione"
    Public Const IDFornitore As String = "IDFornitore"
    Public Const CodArtForn As String = "CodArtForn"
    Public Const IDDeposito As String = "IDDeposito"
    Public Const PezziCartone As String = "PezziCartone"
    Public Const Quantita As String = "Quantita"
    Public Const CodTipoListino As String = "CodTipoListino"
    Public Const Costo As String = "Costo"
    Public Const CostoAggVal As String = "CostoAggVal"
    Public Const CostoAggPerc As String = "CostoAggPerc"
    Public Const ScontoVal As String = "ScontoVal"
    Public Const ScontoPerc As String = "ScontoPerc"
    Public Const CostoNettoSconti As String = "CostoNettoSconti"
    Public Const ImportoRiga As String = "ImportoRiga"
    Public Const ImpostaRiga As String = "ImpostaRiga"
    ''' <summary>
    ''' IDsPrzListinoOrdineMF is used exactly as spelled. Like every constant here, it must match
    ''' the column character for character.
    ''' </summary>
    Public Const IDsPrzListinoOrdineMF As String = "IDsPrzListinoOrdineMF"
  End Class

End Namespace
