' Models one band of a meter reading: a named range from Minimo to Massimo with an amount
' (Importo) and a fixed charge, linked through Id_Lettura to its parent CContatore_Lettura. A
' Massimo of cMASSIMO_DEFAULT marks the band as having no upper bound. Before saving, a zero
' Massimo is turned into that marker. CheckDati runs VerificaElemento, which allows only one such
' band among the parent's Fasce. After a save or a successful delete, the parent's
' AggiornaFasce_MassimiMinimi is called to recompute the band bounds. Three non-persistent Calc_
' fields are created and then given calculators that turn the stored values into display text.
Imports TalleRio.CFieldEventManager

Public Class CContatore_Lettura_Fascia


  Inherits CPerElement


  ''' <summary>
  ''' Marker for "no maximum": salva writes it in place of a zero Massimo, and CalcolaMassimo shows
  ''' it as an empty string.
  ''' </summary>
  Public Const cMASSIMO_DEFAULT As Double = 9999999

  Public Const cMINIMO_DEFAULT As Double = 0

  Public Sub New()
    Me.VersioneUltimaModificaStruttura = New System.Version(2, 25)
    Me.DescrizioneTabella = "Fasce letture contatori"
    Me.NomeTabella = "ContatoriFasce"
    Me.NomeSingolo = "Fascia lettura contatore"
    Me.NomeSequence = "Seq" & Me.NomeTabella

    Me.ElencoCampi.CreaEAggiungiCampo("Nome", PerFieldType.ftString, 255)
    Me.ElencoCampi.CreaEAggiungiCampo("Massimo", PerFieldType.ftDouble, 0, False, True, 0)
    Me.ElencoCampi.CreaEAggiungiCampo("Minimo", PerFieldType.ftDouble, 0, False, True, 0)

    Dim lCampo As CPerField

    lCampo = Me.ElencoCampi.CreaEAggiungiCampo("Importo", PerFieldType.ftDouble, 0, False, True, 0)
    lCampo.ValoreCampoVuoto = ""

    Me.ElencoCampi.CreaEAggiungiCampo("Spesa_Fissa", PerFieldType.ftCurrency, 0, False, True, 0)


    Me.ElencoCampi.CreaEAggiungiCampoLinker("Id_Lettura", PerFieldType.ftInteger, GetType(CContatore_Lettura), "", 0, False, False, 0)

  End Sub

  Public Overrides Function Cancella(vSender As Object, vCallerControl As Object, Optional vAskConfirm As Boolean = True) As Boolean
    Dim lMrUnico As CContatore_Lettura
    lMrUnico = Me.LinkContatore_Lettura
    ' With vAskConfirm False, deletion goes ahead with no prompt; otherwise only a Yes answer
    ' continues.
    If Not vAskConfirm OrElse MSMsgBox("Si desidera eliminare la fascia """ & Me.Nome & """?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
      ' Elimina returning 0 counts as success, and only then are the parent's band bounds
      ' refreshed; the parent was read before deletion and is used here afterward.
      If Me.Elimina(True, False, vSender) = 0 Then
        lMrUnico.AggiornaFasce_MassimiMinimi()
        'eliminato
        Return True
      End If
    End If
    ' Reached when the user declines or when Elimina returns a nonzero result.
    Return False
  End Function


  ''' <summary>
  ''' Base fields are created first; the three display fields added here must exist before
  ''' DoAssegnaEventiACampi looks them up by name.
  ''' </summary>
  Public Overrides Sub DoCreaCampiNonPersistenti(vSender As Object)
    MyBase.DoCreaCampiNonPersistenti(vSender)

    Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Importo")
    Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Minimo")
    Me.ElencoCampiNonPersistenti.CreaEAggiungiCampoNonPersistente("Calc_Massimo")


  End Sub


  ''' <summary>
  ''' Wires each display field to its calculator, so reading Calc_Minimo, for example, runs
  ''' CalcolaMinimo.
  ''' </summary>
  Public Overrides Sub DoAssegnaEventiACampi(vSender As Object)
    Me.ElencoCampiNonPersistenti.getCampo("Calc_Importo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf Me.CalcolaImporto)
    Me.ElencoCampiNonPersistenti.getCampo("Calc_Minimo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf Me.CalcolaMinimo)
    Me.ElencoCampiNonPersistenti.getCampo("Calc_Massimo").EventManager.OnCalcolaCampo = New CFieldEventManager.CalcolaCampoEvent(AddressOf Me.CalcolaMassimo)


  End Sub


  Public Overrides Function salva(vControlloChiamante As Object, vCaller As Object, vMascheraInChiusura As System.Windows.Forms.Form, vParent As Object, vFormChiamante As System.Windows.Forms.Form, e As System.Windows.Forms.FormClosingEventArgs) As Boolean

    ' Normalisation runs before the parent recomputes bounds, so a band entered with Massimo 0 is
    ' handled as the unbounded top band (9999999).
    If Me.Massimo = 0 Then
      Me.Massimo = cMASSIMO_DEFAULT
    Else
      Me.Massimo = Me.Massimo
    End If

    Me.LinkContatore_Lettura.AggiornaFasce_MassimiMinimi()

    Return MyBase.salva(vControlloChiamante, vCaller, vMascheraInChiusura, vParent, vFormChiamante, e)
  End Function

  Public Overrides Function Persisti(vAncheFigli As Boolean, vLog As Boolean, Optional vNoTrans As Boolean = False, Optional vSender As Object = Nothing, Optional vOptimisticLock As Boolean = False, Optional vRefreshControls As Boolean = True, Optional pCaricaCache As Boolean = True) As SqlRisultato
    Return MyBase.Persisti(vAncheFigli, vLog, vNoTrans, vSender, vOptimisticLock, vRefreshControls, pCaricaCache)

  End Function


  Public Sub CalcolaImporto(ByRef Sender As Object)
    Sender = Me.Importo
  End Sub

  ''' <summary>
  ''' A zero Minimo shows as empty text. Any other value is formatted with the decimal count taken
  ''' from the linked reading's LinkTabellaMillesimale.
  ''' </summary>
  Public Sub CalcolaMinimo(ByRef Sender As Object)
    If Me.Minimo = 0 Then
      Sender = ""
    Else
      Sender = FormattaNumero(CDec(Me.Minimo), Me.LinkContatore_Lettura.LinkTabellaMillesimale.CifreDecimali, True, True, ",")
    End If
  End Sub

  ''' <summary>
  ''' Example: Massimo 9999999 yields "", while Massimo 150 is formatted with the millesimal table's
  ''' decimals.
  ''' </summary>
  Public Sub CalcolaMassimo(ByRef Sender As Object)
    If Me.Massimo = cMASSIMO_DEFAULT Then
      Sender = ""
    Else
      Sender = FormattaNumero(CDec(Me.Massimo), Me.LinkContatore_Lettura.LinkTabellaMillesimale.CifreDecimali, True, True, ",")
    End If
  End Sub

  ''' <summary>
  ''' Band-specific checks run first; the base CheckDati runs only if they pass.
  ''' </summary>
  Friend Overrides Function CheckDati(vFermaSuErrore As Boolean, vSender As Object) As Boolean
    If Me.VerificaElemento(vSender) Then
      Return MyBase.CheckDati(vFermaSuErrore, vSender)
    Else
      Return False
    End If
  End Function


  Public Overrides Function VerificaElemento(vSender As Object) As Boolean

    Dim lFas As CContatore_Lettura_Fascia

    ' Other bands are compared by reference, so this band never conflicts with itself. A second
    ' unbounded band in the same reading is rejected with a message naming the one that already
    ' exists.
    If Me.Massimo = cMASSIMO_DEFAULT Then
      For Each lFas In Me.LinkContatore_Lettura.Fasce
        If lFas IsNot Me Then
          If lFas.Massimo = cMASSIMO_DEFAULT Then
            MSMsgBox("Esiste già una fascia (" & lFas.Nome & ") indicata come ""senza massimo""", Me, MsgBoxStyle.Exclamation)
            Return False
          End If
        End If
      Next
    End If

    If Me.Nome = "" Then
      MSMsgBox("Indicare una descrizione per questa fascia", Me, MsgBoxStyle.Exclamation)
      Return False
    End If

    ' A zero amount is not an error: the user may confirm it with Yes, and any other answer stops
    ' validation.
    If Me.Importo = 0 Then
      If MSMsgBox("Importo nullo, si desidera proseguire ugualmente?", , MsgBoxStyle.Question Or MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return False
    End If

    Return MyBase.VerificaElemento(vSender)
  End Function

  Public Property Nome As String
    Get
      Return Me.getCampo("Nome").GetControlValueValido(True, True)
    End Get
    Set(value As String)
      Me.getCampo("Nome").AsString = value
    End Set
  End Property

  Public Property Importo As Double
    Get
      Return CType(Me.getCampo("Importo").GetControlValueValido(True, True), Double)
    End Get
    Set(value As Double)
      Me.getCampo("Importo").AsDouble = value
    End Set
  End Property

  Public Property SpesaFissa As Double
    Get
      Return Me.getCampo("Spesa_Fissa").GetControlValueValido(True, True)
    End Get
    Set(value As Double)
      Me.getCampo("Spesa_Fissa").AsCurrency = CDec(value)
    End Set
  End Property

  Public Property Massimo As Double
    Get
      Return Me.getCampo("Massimo").GetControlValueValido(True, True)
    End Get
    Set(value As Double)
      Me.getCampo("Massimo").AsDouble = value
    End Set
  End Property

  Public Property Minimo As Double
    Get
      Return Me.getCampo("Minimo").GetControlValueValido(True, True)
    End Get
    Set(value As Double)
      Me.getCampo("Minimo").AsDouble = value
    End Set
  End Property

  ''' <summary>
  ''' Resolved through the CPerLinkField behind Id_Lettura; the calculators, validation, salva and
  ''' Cancella all go through this property to reach the parent.
  ''' </summary>
  Public Property LinkContatore_Lettura As CContatore_Lettura
    Get
      Return CType(CType(Me.getCampo("Id_Lettura"), CPerLinkField).LinkedElement, CContatore_Lettura)
    End Get
    Set(value As CContatore_Lettura)
      CType(Me.getCampo("Id_Lettura"), CPerLinkField).LinkedElement = value
    End Set
  End Property

  ''' <summary>
  ''' Minimo and Massimo are concatenated without formatting, so an unbounded band prints 9999999,
  ''' while Importo is formatted with 5 decimals.
  ''' </summary>
  Public Function GetRiferimento() As String
    Return Me.Nome & " (da " & Me.Minimo & " a " & Me.Massimo & "): coefficiente " & FormattaNumero(CDec(Me.Importo), 5, True, True, ",")
  End Function

  Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
    Return "(Short non definito)"
  End Function

  Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
    Return "(Long non definito)"
  End Function

End Class
