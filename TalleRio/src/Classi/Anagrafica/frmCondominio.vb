''' <summary>
''' The card of a condominium (CCondominio), opened by CreaForm: the generic editor plus the code the
''' condominium has at BancoPosta (SysUtils AziendaBP), by which the BancoPosta download finds it.
''' </summary>
Public Class frmCondominio
    Inherits frmEditorGenerico

    Private ReadOnly txtCodiceAziendaBP As New TextBox

    Protected Overrides Sub AggiungiControlliAggiuntivi()
        Dim vSysUtils As String = Elemento.SysUtils
        txtCodiceAziendaBP.Text = TestoValore_GetValore(vSysUtils, "AziendaBP")
        AggiungiRiga("Codice azienda BancoPosta", txtCodiceAziendaBP)
    End Sub

    Protected Overrides Function ScriviControlliAggiuntivi(pMostraErrore As Boolean) As Boolean
        CType(Elemento, CCondominio).SetCodiceAziendaBP(txtCodiceAziendaBP.Text.Trim)
        Return True
    End Function

End Class
