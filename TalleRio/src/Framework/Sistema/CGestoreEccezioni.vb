''' <summary>
''' Finds and checks the exceptions (CEccezione) that apply to an operation
''' (MainGestoreEccezioni).
''' </summary>
Public Class CGestoreEccezioni

    Public Sub New()
    End Sub

    ''' <summary>The "TipiEccezioni" catalogue row of a kind of exception (its Valore is the kind's number).</summary>
    Public Function GetCatalogoTipo(pTipo As eEccezioniTipo) As CCatalogo
        Dim vTipi As CPerCollection = MainDB.TrovaCollezioneGlobale("TipiEccezioni")
        If vTipi Is Nothing Then Return Nothing
        Return vTipi.TrovaIlPrimoDalValoreDelCampo("Valore", CInt(pTipo).ToString)
    End Function

    ''' <summary>
    ''' The exceptions of a kind, optionally only those in force on pData, of a condominium, of
    ''' a person or supplier (an anagrafica, or an element linked to one through
    ''' LinkAnagrafica), and for a reference.
    ''' </summary>
    Public Function GetEccezioni(pTipo As eEccezioniTipo, Optional pData As Date = Nothing, Optional pCondominio As Object = Nothing,
                                 Optional pAnagrafica As Object = Nothing, Optional pRiferimento As String = "") As CPerCollection
        Dim vColl As New CPerCollection(GetType(CEccezione), Nothing, MainDB)
        Dim vTipo As CCatalogo = GetCatalogoTipo(pTipo)
        If vTipo Is Nothing Then Return vColl
        vColl.ListaCondizioni.AggiungiFiltro("", "Id_Tipo", " = ", vTipo.Id)
        Dim vIdCondominio As Integer = IdDi(pCondominio)
        If vIdCondominio <> 0 Then vColl.ListaCondizioni.AggiungiFiltro("", "Id_Condominio", " = ", vIdCondominio)
        Dim vAnagrafica As Object = pAnagrafica
        If vAnagrafica IsNot Nothing AndAlso Not TypeOf vAnagrafica Is CAnagraficaBase AndAlso TypeOf vAnagrafica Is CPerElement AndAlso
           CType(vAnagrafica, CPerElement).ElencoCampi.Contiene("Id_Anagrafica") Then
            vAnagrafica = CType(vAnagrafica, CPerElement).getCampo("Id_Anagrafica").LinkedElement
        End If
        Dim vIdAnagrafica As Integer = IdDi(vAnagrafica)
        If vIdAnagrafica <> 0 Then vColl.ListaCondizioni.AggiungiFiltro("", "Id_Anagrafica", " = ", vIdAnagrafica)
        If pRiferimento IsNot Nothing AndAlso pRiferimento <> "" Then vColl.ListaCondizioni.AggiungiFiltro("", "Riferimento", " = ", MainDB.SqlString(pRiferimento))
        vColl.CaricaElementi(GetType(CEccezione), "Eccezioni", True, TipoCaricamentoFigli.Delegato, MainDB)
        If pData <> Nothing Then
            For i As Integer = vColl.Count - 1 To 0 Step -1
                If Not CType(vColl.Item(i), CEccezione).IsValida(pData) Then vColl.RemoveAt(i)
            Next
        End If
        Return vColl
    End Function

    Private Shared Function IdDi(pOggetto As Object) As Integer
        If TypeOf pOggetto Is CPerElement Then Return CType(pOggetto, CPerElement).Id
        Return 0
    End Function

    ''' <summary>
    ''' Checks the exceptions of a kind before an operation. The blocking ones stop it; the
    ''' warnings are shown and the user decides whether to go on; those with no action are
    ''' ignored. Each one found is added to pLog. False when the operation must not go on.
    ''' </summary>
    Public Function VerificaEccezioni(pCatalogoTipo As CCatalogo, pEccezioni As CPerCollection, ByRef pLog As List(Of CMessaggio)) As Boolean
        If pEccezioni Is Nothing Then Return True
        If pLog Is Nothing Then pLog = New List(Of CMessaggio)
        Dim vBlocchi As New List(Of String)
        Dim vAvvisi As New List(Of String)
        For Each vEcc As CEccezione In pEccezioni
            If pCatalogoTipo IsNot Nothing AndAlso vEcc.getCampo("Id_Tipo").AsInteger <> pCatalogoTipo.Id Then Continue For
            If Not vEcc.IsValida(Today) Then Continue For
            Dim vAzione As CCatalogo = vEcc.LinkAzione
            Dim vValoreAzione As Integer = CInt(eEccezioniAzione.Nessuna)
            If vAzione IsNot Nothing AndAlso IsNumeric(vAzione.Valore) Then vValoreAzione = CInt(vAzione.Valore)
            If vValoreAzione = CInt(eEccezioniAzione.Nessuna) Then Continue For
            Dim vTesto As String = vEcc.CreaDescrizioneLunga(False)
            Dim vMsg As New CMessaggio(Nothing, vTesto, If(pCatalogoTipo IsNot Nothing, pCatalogoTipo.Descrizione, "Eccezioni"))
            vMsg.Oggetto = vEcc
            pLog.Add(vMsg)
            If vValoreAzione = CInt(eEccezioniAzione.BloccaOperazione) Then
                vBlocchi.Add(vTesto)
            Else
                vAvvisi.Add(vTesto)
            End If
        Next
        If vBlocchi.Count > 0 Then
            MSMsgBox("Operazione bloccata dalle eccezioni:" & vbCrLf & String.Join(vbCrLf, vBlocchi), Nothing, MsgBoxStyle.Exclamation)
            Return False
        End If
        If vAvvisi.Count > 0 Then
            Return MSMsgBox("Sono presenti le eccezioni:" & vbCrLf & String.Join(vbCrLf, vAvvisi) & vbCrLf & vbCrLf & "Continuare?",
                            Nothing, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes
        End If
        Return True
    End Function

End Class
