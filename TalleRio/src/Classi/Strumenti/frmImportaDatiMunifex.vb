''' <summary>
''' The import of the CSV files exported by Munifex: the layout of CImportaDati_CSV_Avanzati with Munifex as
''' origin (condominiums, people, units, fiscal years, thousandths).
''' </summary>
Public Class frmImportaDatiMunifex
    Inherits frmImportaDatiBase

    Public Sub New()
        MyBase.New()
        Dim lGestore As New CImportaDati_CSV_Avanzati
        lGestore.Origine = eImportazioneDati_Origine.Munifex
        Inizializza(lGestore, "Importazione dati da Munifex", New String(,) {
            {"File_Condomini", "Condomini"},
            {"File_Nominativi", "Nominativi"},
            {"File_UI", "Unità immobiliari"},
            {"File_Esercizi", "Esercizi"},
            {"File_Millesimi", "Tabelle millesimali"}})
    End Sub

    ''' <summary>The pack names its condominiums: none has to be chosen.</summary>
    Protected Overrides Function RichiedeSoloDatiAnagrafici() As Boolean
        Return True
    End Function

End Class
