' Codes stored as smallint. Names that two files use for one meaning share one value.
Namespace Base.Enumerati

#Region "Comuni"
  ''' <summary>
  ''' The Short backing type matches smallint. Each value is what gets stored, so members must never
  ''' be renumbered.
  ''' </summary>
  Public Enum Lingua As Short
    Italiano = 1
  End Enum

  ''' <summary>
  ''' NonDefinita and NonImpostato are both 0. ToString of 0 returns just one of the two names, so
  ''' code must compare values, not names.
  ''' </summary>
  Public Enum AliquoteIVA_FatturaPA_Natura As Short
    NonDefinita = 0
    NonImpostato = 0
    ''' <summary>
    ''' Each value is the digit of the N-code in its comment: 2 for N2, 3 for N3, 6 for N6.
    ''' </summary>
    NonSoggette = 2          ' N2
    NonImponibili = 3        ' N3
    InversioneContabile = 6  ' N6
  End Enum

  Public Enum ClienteFatt_FatturaPA_Tipo As Short
    NonImpostato = 0
    CodicePA = 1
    CodiceAOO = 2
    ConSoloPECFatture = 3
    PrivatoNoCFDigitale = 4
  End Enum

  Public Enum ClienteFatt_FatturaPA_EsigibilitaIVA As Short
    Immediata = 0
  End Enum

  ''' <summary>
  ''' There are three alias pairs: Nessuno and DaInviare are 0, ErroreSDI and ErroreTrasm are 2,
  ''' TrasmessoOK and OK are 4. A stored 4 therefore compares equal to both OK and TrasmessoOK.
  ''' </summary>
  Public Enum FatturaPA_StatoTrasm As Short
    Nessuno = 0
    DaInviare = 0
    DaTrasmettere = 1
    ErroreSDI = 2
    ErroreTrasm = 2
    WarningSDI = 3
    TrasmessoOK = 4
    OK = 4
  End Enum
#End Region

#Region "Articoli"
  Public Enum Articolo_TipoVend As Short
    NonDefinito = 0
    Pezzo = 1
    AALotto = 2
  End Enum

  Public Enum Articolo_CodStato As Short
    Proposto = 0
    Attivo = 1
  End Enum

  ''' <summary>
  ''' Nessuno and _Non_Gestito_ are the same 0.
  ''' </summary>
  Public Enum ArtStoricoLotti_Tipo As Short
    Nessuno = 0
    _Non_Gestito_ = 0
    Punti2Decimali = 1
  End Enum

  Public Enum ArtFornPrezzoListino_Tipo As Short
    Normale = 1
    Promo = 2
  End Enum

  Public Enum ComponentiDiBa_Tipo As Short
    Articolo = 1
  End Enum
#End Region

#Region "Documenti di acquisto"
  ''' <summary>0 means "not set".</summary>
  Public Enum DocAcqTestata_Tipo As Short
    Ordine = 1
    OrdineManuale = 2
    DDT = 3
    Fattura = 4
    NotaCredito = 5
    ConsegnaMaterIB = 6
    ConsegnaMaterTB = 7
  End Enum

  Public Enum DocAcqTestata_Stato As Short
    Generato = 0
  End Enum

  ''' <summary>
  ''' Members after OK have no explicit value, so VB numbers them on from 0: TipoMancante is 1 and
  ''' DocumentoGiaRegistrato is 7. Inserting a member in the middle shifts every later code.
  ''' </summary>
  Public Enum DocAcqTestata_CheckItemResult As Short
    OK = 0
    TipoMancante
    NumeroMancante
    DataDocMancante
    DataMovNonValida
    FornitoreMancante
    PuntoVenditaMancante
    DocumentoGiaRegistrato
  End Enum

  ''' <summary>Row keys of the totals table of LogicaGestDoc.DocAcq_ComputeTotali.</summary>
  Public Enum TotDocAcq As Short
    ''' <summary>
    ''' 4 and 5 are the row keys themselves, so they must stay in step with that totals table.
    ''' </summary>
    Imponibile = 4
    Imposta = 5
  End Enum

  Public Enum DocAcqRiga_Tipo As Short
    Articolo = 1
    RigaAgg = 2
    RigaGen = 3
    SubTotale = 4
  End Enum

  Public Enum DocAcqRiga_TipoPrezzo As Short
    Nessuno = 0
    Listino = 1
    Promo = 2
  End Enum

  ''' <summary>
  ''' Nessuno and Normale both mean 0. Here 1 is Omaggio, while DocVendRiga_TipoOmaggio has no
  ''' member for 1.
  ''' </summary>
  Public Enum DocAcqRiga_TipoOmaggio As Short
    Nessuno = 0
    Normale = 0
    Omaggio = 1
    InDeduzione = 2
    AddebitoSpeseTrasp = 3
  End Enum
#End Region

#Region "Documenti di vendita"
  Public Enum DocVendTestata_Tipo As Short
    NonValido = 0
    DDT = 1
    ' 2 is DocRifatTestate.Tipo.FatturaDiff in viewDocVendTestata
    FatturaAccompagnatoria = 3
    ''' <summary>
    ''' Fattura is an alias of FatturaAccompagnatoria (3), and NotaCredito of NoteCredito (5).
    ''' Either name compares equal to the stored code.
    ''' </summary>
    Fattura = 3
    FatturaImmediata = 4
    NoteCredito = 5
    NotaCredito = 5
    NoteDiReso = 6
    PreConto = 7
    Preventivo = 8
  End Enum

  Public Enum DocVendTestata_Stato As Short
    PreOrdine = 0
    Ordine = 1
    OrdineEvaso = 2
  End Enum

  Public Enum DocVendTestata_AspettoBeni As Short
    Scatola = 0
  End Enum

  Public Enum DocVendTestata_Porto As Short
    Franco = 0
  End Enum

  Public Enum DocVendTestata_TipoTrasporto As Short
    Mittente = 0
  End Enum

  Public Enum DocVendTestata_TipoRitiroOrdine As Short
    Consegna = 0
  End Enum

  ''' <summary>
  ''' Numbering is implicit from Nessuno = 0: CodTipoNonValido is 1 and ImpostaTotaleSuperiore is
  ''' 12.
  ''' </summary>
  Public Enum DocVendTestata_CheckItemResult As Short
    Nessuno = 0
    CodTipoNonValido
    DataNonImpostato
    PVNonImpostato
    CliFattNonImpostato
    CliDestNonImpostato
    NumDocNonImpostato
    DocDuplicato
    IDSchemaPagClienteFattNonImpostato
    DataConsegnaNonValida
    PreContoClienteGeneric
    ImponibileTotaleSuperiore
    ImpostaTotaleSuperiore
  End Enum

  ''' <summary>
  ''' Numbering is implicit from Nessuno = 0. Righe0 is a name with value 1, and
  ''' IVA0SenzaNaturaValida is 11.
  ''' </summary>
  Public Enum DocVendTestata_CheckInfoFatturaPAResult As Short
    Nessuno = 0
    Righe0
    DataDocSuperioreUguale2Corrente
    IDNazioneNonValido
    CodDestinatarioNonImpostato
    CodTipoNonValido
    CodDestinatarioNonValido
    PIVANonValido
    PIVADefinito
    CFNonValido
    IndirizzoIncompleto
    IVA0SenzaNaturaValida
  End Enum

  Public Enum DocVendRiga_Tipo As Short
    Corpo = 0
    Articolo = 1
    RigaAgg = 2
    RigaGen = 3
    Commento = 4
    ArtComposto = 5
    Collegamento = 6
  End Enum

  ''' <summary>
  ''' NonOmaggio and Normale are both 0. 2 and 3 carry the same names as in DocAcqRiga_TipoOmaggio,
  ''' but 1 has no member here.
  ''' </summary>
  Public Enum DocVendRiga_TipoOmaggio As Short
    NonOmaggio = 0
    Normale = 0
    InDeduzione = 2
    AddebitoSpeseTrasp = 3
  End Enum

  ''' <summary>Kinds of difference found by LogicaGestDoc.ControlloIngressoMerci.</summary>
  Public Enum IngressoMerceDiffType As Short
    NonRicevuto = 1
    NonInDocumento = 2
    QtaDiff = 3
  End Enum
#End Region

#Region "Fatture elettroniche ricevute"
  ''' <summary>999 means "unknown" and is deliberately not a member.</summary>
  Public Enum FatturePA_Stato As Short
    Nessuno = 0
  End Enum

  Public Enum FatturePA_Tipo As Short
    FatturaPA = 1
  End Enum

  Public Enum FatturaPA_Pagamento As Short
    NonPagata = 0
  End Enum

  Public Enum FatturaPA_InfoPagamento_Condizioni As Short
    RD01_Pagamento_Completo = 1
  End Enum

  Public Enum FatturaPA_InfoPagamento_Modalita As Short
    MP01_Contanti = 1
  End Enum
#End Region

#Region "Trasferimenti"
  ''' <summary>999 means "not existing" and is deliberately not a member.</summary>
  Public Enum DocTrasfMerciTestate_Stato As Short
    Nessuno = 0
  End Enum

  Public Enum DocTrasfMerciTestate_CheckItemResult As Short
    ''' <summary>
    ''' Numbering is implicit from OK = 0: InvalidData is 1 and NoMagEsterni is 5.
    ''' </summary>
    OK = 0
    InvalidData
    InvalidIDPVSorg
    InvalidIDPVDest
    InvalidIDPVs
    NoMagEsterni
  End Enum

  Public Enum DocTrasfMerciRighe_Tipo As Short
    Normale = 0
  End Enum
#End Region

#Region "Inventari"
  ''' <summary>0 means "not set".</summary>
  Public Enum Inventario_Tipo As Short
    Totalinv = 1
  End Enum

  Public Enum Inventario_Stato As Short
    Elaborazione = 0
    Attivo = 1
  End Enum
#End Region

#Region "Scontrini e cassetto"
  Public Enum Scontrini_Tipo As Short
    Definitivo = 1
    AnnullatoTelematico = 6
    Chiusura = 9998
  End Enum

  Public Enum Scontrini_Stato As Short
    Valido = 1
    Annullato = 2
  End Enum

  Public Enum ScontrinoDettaglio_Tipo As Short
    Prodotto = 1
  End Enum

  Public Enum ScontrinoDettaglio_Stato As Short
    Normale = 1
    Annullato = 2
  End Enum

  Public Enum ScontrinoDettaglio_TipoInput As Short
    Tastiera = 0
  End Enum

  Public Enum ScontrinoDettaglio_TipoPrezzo As Short
    APeso = 0
  End Enum

  Public Enum OffertaDettaglio_Tipo As Short
    ''' <summary>
    ''' Nessuna is -1, not 0, so an unassigned OffertaDettaglio_Tipo variable holds 0, which is not
    ''' Nessuna and matches no member.
    ''' </summary>
    Nessuna = -1
  End Enum

  Public Enum EDrawerTransaction_Tipo As Short
    Nessuno = 0
  End Enum

  Public Enum EDrawerTransactionDetails_Tipo As Short
    Nessuno = 0
  End Enum
#End Region

End Namespace
