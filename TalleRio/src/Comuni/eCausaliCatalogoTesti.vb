''' <summary>Kinds of ready-made texts kept in the texts catalogue (reasons, e-mail texts, report texts).</summary>
Public Enum eCausaliCatalogoTesti
    Nessuna = 0
    Annullamento
    TestoEmail
    CatTes_RendicontoGenerale
    eCT_MultidialogoOggetto
    eCT_MultidialogoMessaggioEmail
End Enum
