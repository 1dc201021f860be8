''' <summary>The import of the files exported by PIGC (CImportaDati_PIGC).</summary>
Public Class frmImportaDatiPIGC
    Inherits frmImportaDatiBase

    ''' <summary>
    ''' File fields that can be imported with no condominium chosen; the Contains test on this array
    ''' matches case exactly, while the "File_" prefix test ignores case.
    ''' </summary>
    Private Shared ReadOnly FileCondominio As String() = {"File_Condomini", "File_Condomini_IBAN", "File_Fornitori_CF", "File_Fornitori_IBAN", "File_Fornitori_Codici_Tributo"}

    Public Sub New()
        MyBase.New()
        ' The field names here have to match both the manager's fields and FileCondominio for the
        ' exemption to apply.
        Inizializza(New CImportaDati_PIGC, "Importazione dati da PIGC", New String(,) {
            {"File_Condomini", "Condomini"},
            {"File_Condomini_IBAN", "IBAN dei condomini"},
            {"File_Fornitori_CF", "Fornitori (codici fiscali)"},
            {"File_Fornitori_IBAN", "IBAN dei fornitori"},
            {"File_Fornitori_Codici_Tributo", "Codici tributo dei fornitori"},
            {"File_Anagrafiche_UI", "Anagrafiche e unità immobiliari"},
            {"File_Registro_Anagrafe", "Registro anagrafe"},
            {"File_Millesimi", "Millesimi"},
            {"File_Preventivo", "Preventivo"},
            {"File_Rate", "Rate"},
            {"File_Residui", "Residui"},
            {"File_Fondi", "Fondi"},
            {"File_Spese_Per_Conto", "Spese per conto"},
            {"File_Libro_Cassa_Movimenti", "Libro cassa - movimenti"}})
    End Sub

    ''' <summary>Condominiums and suppliers are imported without choosing a condominium.</summary>
    Protected Overrides Function RichiedeSoloDatiAnagrafici() As Boolean
        ' Reads the manager, not the boxes; cmdImporta_Click has already copied them, so current
        ' values are seen. With only File_Condomini and File_Fornitori_IBAN filled the result is
        ' True; with File_Rate also filled it is False.
        For Each lCampo As CField In mGestore.ElencoCampi
            If lCampo.FieldName.StartsWith("File_", StringComparison.OrdinalIgnoreCase) AndAlso Not FileCondominio.Contains(lCampo.FieldName) AndAlso lCampo.AsString <> "" Then Return False
        Next
        ' Also True when no file is filled, but cmdImporta_Click has refused that case before
        ' asking.
        Return True
    End Function

End Class
