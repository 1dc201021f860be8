''' <summary>
''' Funzioni del framework usate insieme ai suoi oggetti: creazione di un'istanza da un tipo e valori predefiniti
''' scritti in un campo.
''' </summary>
Public Module FunzioniNetFrameWork

    ''' <summary>Una nuova istanza del tipo dato, creata con il suo costruttore senza argomenti.</summary>
    Public Function IstanziaNuovoOggetto(ByVal pTipo As Type) As Object
        Return Activator.CreateInstance(pTipo)
    End Function

    ''' <summary>
    ''' Scrive pValore come valore predefinito del campo: diventa il suo ValoreDefault e il suo valore (per un campo
    ''' di collegamento un elemento diventa l'elemento collegato). Con pSoloSeVuoto il valore è scritto solo se il
    ''' campo non ne ha già uno; con pAggiornaControllo il controllo che mostra il campo è aggiornato.
    ''' </summary>
    Public Sub DefaultToField(ByVal pValore As Object, ByVal pCampo As CField, Optional ByVal pSoloSeVuoto As Boolean = False, Optional ByVal pAggiornaControllo As Boolean = True)
        If pCampo Is Nothing Then Exit Sub
        If pSoloSeVuoto AndAlso pCampo.FieldValue IsNot Nothing AndAlso pCampo.AsString <> "" Then Exit Sub
        If TypeOf pValore Is CPerElement Then
            pCampo.ValoreDefault = DirectCast(pValore, CPerElement).Id
            pCampo.LinkedElement = pValore
        Else
            pCampo.ValoreDefault = pValore
            pCampo.FieldValue = pValore
        End If
        If pAggiornaControllo Then pCampo.RefreshDato(True)
    End Sub

End Module
