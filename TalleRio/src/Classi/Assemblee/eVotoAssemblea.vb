''' <summary>Il voto di un presente in una votazione d'assemblea (CDettaglioVotazioneVerbale.Voto).</summary>
Public Enum eVotoAssemblea As Integer
    Favorevole = 1
    Contrario = 2
    Astenuto = 3
End Enum
