Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The three Buffetti import items of frmMain reach the methods written for them (frmMain.BancoPosta.vb).
''' </summary>
Public Class MenuPrincipaleTests

    ''' <summary>
    ''' Finds the handler wired to an item's Click through reflection. The event key is a private
    ''' static field of ToolStripItem, tried as "ClickEvent" and then "EventClick". The handler is
    ''' read from Component's non-public Events list. Returns "" when nothing is wired. With several
    ''' handlers, Method names the last one.
    ''' </summary>
    Private Shared Function MetodoDelClick(pVoce As ToolStripItem) As String
        Dim vChiave As FieldInfo = If(GetType(ToolStripItem).GetField("ClickEvent", BindingFlags.Static Or BindingFlags.NonPublic),
                                      GetType(ToolStripItem).GetField("EventClick", BindingFlags.Static Or BindingFlags.NonPublic))
        Dim vEventi = DirectCast(GetType(Component).GetProperty("Events", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pVoce), EventHandlerList)
        Dim vGestore As [Delegate] = vEventi(vChiave.GetValue(Nothing))
        Return If(vGestore Is Nothing, "", vGestore.Method.Name)
    End Function

    <Fact>
    Public Sub LeVociBuffettiRaggiungonoIlLoroMetodo()
        Using vMain As New frmMain()
            ' The Buffetti items are wired to handlers named after Gartevia and PIGC, and these
            ' names are what the test pins.
            Assert.Equal("mnuImportaCSV_PIGC_Gartevia_Click", MetodoDelClick(vMain.mnuImportaBuffetti_ElaboraSQL))
            Assert.Equal("mnuImportaGartevia_DaCSV_Click", MetodoDelClick(vMain.mnuImportaBuffetti_DaCSV))
            Assert.Equal("mnuImportaGartevia_EsportaSQL_Click", MetodoDelClick(vMain.mnuImportaBuffetti_EsportaSQL))

            ' PerformClick runs the real handler, which must open frmCreaSQLLitePIGC. It is closed
            ' here so it does not stay open.
            vMain.mnuImportaBuffetti_EsportaSQL.PerformClick()
            Dim vAperta = Application.OpenForms.OfType(Of frmCreaSQLLitePIGC)().FirstOrDefault()
            Assert.NotNull(vAperta)
            vAperta.Close()
        End Using
    End Sub

End Class
