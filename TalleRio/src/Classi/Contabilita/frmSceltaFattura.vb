''' <summary>
''' The choice of a supplier invoice: the framework's generic list (frmElencoGenerico) used by
''' CreaForm as the picker of CFattura collections. mCondominio is the condominium the invoices
''' belong to (from the collection's caller, or from the entries of the listed invoices), which
''' frmSceltaAnagrafica uses to filter the suppliers.
''' </summary>
Public Class frmSceltaFattura
    Inherits frmElencoGenerico

    Public mCondominio As CCondominio

    Public Sub New()
        MyBase.New()
        Me.Name = "frmSceltaFattura"
        Me.Text = "Scelta fattura"
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        If AssignedAndSet(mCondominio) OrElse Me.Collezione Is Nothing Then Exit Sub
        If TypeOf Me.Collezione.Caller Is CCondominio Then
            mCondominio = CType(Me.Collezione.Caller, CCondominio)
        ElseIf TypeOf Me.Collezione.Caller Is CEsercizio Then
            mCondominio = CType(Me.Collezione.Caller, CEsercizio).LinkCondominio
        Else
            For Each lFattura As CFattura In Me.Collezione
                If AssignedAndSet(lFattura.LinkRegistrazioneContabile) AndAlso AssignedAndSet(lFattura.LinkRegistrazioneContabile.LinkEsercizio) Then
                    mCondominio = lFattura.LinkRegistrazioneContabile.LinkEsercizio.LinkCondominio
                    Exit For
                End If
            Next
        End If
    End Sub
End Class
