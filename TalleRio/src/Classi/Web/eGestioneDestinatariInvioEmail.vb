''' <summary>
''' Chi riceve l'email di avviso delle pubblicazioni sul sito condominiale (parametro programma
''' ModuloOnline/DestinatariInvioEmail). Il valore predefinito MostraFinestra (0) chiede ogni volta;
''' i valori salvati "1" (solo condomini) e "2" (solo utenti abilitati) li legge
''' PatchGecoonline_InizializzaPubblicazionePubblicabili.
''' </summary>
Public Enum eGestioneDestinatariInvioEmail
    MostraFinestra = 0
End Enum
