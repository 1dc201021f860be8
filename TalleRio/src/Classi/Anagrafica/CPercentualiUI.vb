''' <summary>
''' Le percentuali per ruolo di una riga di millesimi (elementi CPercentualeRuoli).
''' </summary>
Public Class CPercentualiUI
    Inherits CPerDetails

    ''' <summary>
    ''' Valori del catalogo TipiTabelleMillesimale usati per scegliere le tabelle.
    ''' </summary>
    Public Enum eTipoPercentuale
        enuMillesimi = 1
        enuConsumo = 2
        ''' <summary>The tables a meter reading fills (CContatore_Lettura): the consumption ones.</summary>
        enuMillesimiScala = enuConsumo
    End Enum

    Public Sub New(vOwnsObjects As Boolean, vCallerNuovaIstanza As Object, vGestore As CGestoreDB)
        MyBase.New(vOwnsObjects, vCallerNuovaIstanza, vGestore)
        ClasseElementi = GetType(CPercentualeRuoli)
        ParentElement = vCallerNuovaIstanza
        NomeDescrittivo = "Percentuali per ruolo"
        AutoCaricamento = True
    End Sub

    ''' <summary>
    ''' La percentuale del ruolo con questo Valore di catalogo ("PR", "IN"...); se manca viene aggiunta
    ''' a zero.
    ''' </summary>
    Public Function TrovaPerTipo(ByVal pValoreRuolo As String) As CPercentualeRuoli
        Dim vRuolo As CCatalogo
        Dim vNuova As CPercentualeRuoli

        For Each vPerc As CPercentualeRuoli In Validi(True)
            If AssignedAndSet(vPerc.LinkTipoRuolo) AndAlso vPerc.LinkTipoRuolo.Valore.ToLower = pValoreRuolo.ToLower Then
                Return vPerc
            End If
        Next
        vRuolo = MainDB.TrovaCollezioneGlobale("TipiRuoli").TrovaIlPrimoDalValoreDelCampo("Valore", pValoreRuolo)
        vNuova = AggiungiNuovo(Nothing, -1, Nothing, True, Nothing, True)
        vNuova.LinkTipoRuolo = vRuolo
        vNuova.Percentuale = 0
        Return vNuova
    End Function

    ''' <summary>
    ''' La percentuale del ruolo indicato, 0 se non presente.
    ''' </summary>
    Public Function GetPercentuale(ByVal pRuolo As CCatalogo) As Double
        For Each vPerc As CPercentualeRuoli In Validi(True)
            If AssignedAndSet(vPerc.LinkTipoRuolo) AndAlso vPerc.LinkTipoRuolo.Id = pRuolo.Id Then Return vPerc.Percentuale
        Next
        Return 0
    End Function

End Class
