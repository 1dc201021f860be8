''' <summary>
''' The online privacy notice service ("PRI") for one condominium: builds the rows of the legend file sent to the
''' privacy site (CGestoreServizi_Privacy.CreaFilePrivacy).
''' </summary>
Public Class CGestoreServizi_Privacy_Condominio
    Inherits CGestoreServizi_Secondario_Condominiale

    Public Const TIPO_RIGA_INFORMATIVA As String = "01"
    Public Const TIPO_RIGA_RESPONSABILE As String = "02"

    ''' <summary>
    ''' The row of the condominium's notice: type, customer code, condominium id, name, fiscal code, address and the
    ''' privacy officer (name, fiscal code, e-mail).
    ''' </summary>
    Public Function CreaParser_Informativa() As List(Of String)
        Dim lRiga As New List(Of String)
        Dim lCondominio As Object = LinkCondominio
        Dim lResponsabile As Object = lCondominio.LinkResponsabilePrivacy
        lRiga.Add(TIPO_RIGA_INFORMATIVA)
        lRiga.Add(MainInstaller.AnagraficaStudio.CodiceCliente)
        lRiga.Add(CStr(lCondominio.Id))
        lRiga.Add(lCondominio.Nome)
        lRiga.Add(lCondominio.CodiceFiscale)
        lRiga.Add(lCondominio.SysDescrizioneLunga)
        lRiga.Add(lResponsabile.RagioneSociale)
        lRiga.Add(lResponsabile.CodiceFiscale)
        lRiga.Add(lResponsabile.GetEmail())
        Return lRiga
    End Function

    ''' <summary>The row of the pPosizione-th further officer pResponsabile of the condominium.</summary>
    Public Function CreaParser_AltriResponsabili(pResponsabile As CAltriResponsabiliPrivacyCondominio, pPosizione As Integer) As List(Of String)
        Dim lRiga As New List(Of String)
        Dim lResponsabile As Object = pResponsabile
        lRiga.Add(TIPO_RIGA_RESPONSABILE)
        lRiga.Add(MainInstaller.AnagraficaStudio.CodiceCliente)
        lRiga.Add(CStr(LinkCondominio.Id))
        lRiga.Add(CStr(pPosizione))
        lRiga.Add(lResponsabile.SysDescrizioneBreve)
        lRiga.Add(lResponsabile.SysDescrizioneLunga)
        Return lRiga
    End Function

End Class
