''' <summary>
''' Stages of the installation / start-up of the archive, run in this order by CBaseInstaller.EseguiInstallazioneAFasi.
''' The stage reached is kept in the Progresso_Installazione attribute of the SoldeRia node of the XML ini, so an
''' interrupted run resumes from there (CMSInstaller.DoCompletaInstallazione).
''' </summary>
Public Enum InstallStep
    Inizio = 0
    ParametriConnessione = 1
    InizializzaMainDB = 2
    CreaDatabase = 3
    ConnessioneDB = 4
    InizializzaMSDB = 5
    VerificaStrutturaDB = 6
    InizializzaCollezioniGlobali = 7
    InizializzaUtenti = 8
    EseguiPatch = 9
    AggiornaVersione = 10
    Completata = 11
End Enum
