''' <summary>
''' The cancellation of an F24 already sent (a record 10 accepted): the record cancelled, when and
''' the taxpayer, kept with the cancellation flow.
''' </summary>
Public Class CRevocaF24
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        ' Rows go to table RevocheF24, and their ids come from sequence SeqRevocheF24.
        NomeTabella = "RevocheF24"
        DescrizioneTabella = "Revoche F24"
        NomeSingolo = "Revoca F24"
        NomeSequence = "Seq" & NomeTabella
        With ElencoCampi
            ' RecuperaDati never sets Id_Flusso; it stays for whatever keeps the cancellation with
            ' its flow.
            .CreaEAggiungiCampoLinker("Id_Flusso", PerFieldType.ftInteger, GetType(CFlussoF24), "", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_Disposizione10", PerFieldType.ftInteger, GetType(CDisposizione10_F24), "Delega", 0, True, False, 0, "", Nothing)
            .CreaEAggiungiCampoLinker("Id_F24", PerFieldType.ftInteger, GetType(CF24), "F24", 0, True, False, 0, "", Nothing)
            ' The "null" default leaves the date empty until RecuperaDati sets it to today.
            .CreaEAggiungiCampo("Data_Revoca", PerFieldType.ftDateTime, 0, False, True, "null", Nothing, "Data", Nothing, "")
            .CreaEAggiungiCampo("Codice_Fiscale", PerFieldType.ftString, 16, False, True, "", Nothing, "Codice fiscale", Nothing, "")
        End With
    End Sub

    ''' <summary>Takes the record 10 to cancel, its F24 and its taxpayer; dated today.</summary>
    Public Function RecuperaDati(ByVal pDisposizione10 As CDisposizione10_F24) As Boolean
        ' With Nothing no field changes and False is returned. Otherwise the result is True even
        ' when the F24 or its condominium is missing.
        If pDisposizione10 Is Nothing Then Return False
        DirectCast(getCampo("Id_Disposizione10"), CPerLinkField).LinkedElement = pDisposizione10
        If AssignedAndSet(pDisposizione10.LinkF24) Then
            DirectCast(getCampo("Id_F24"), CPerLinkField).LinkedElement = pDisposizione10.LinkF24
            ' The condominium's fiscal code is stored as text at this moment, not read through the
            ' link later.
            If AssignedAndSet(pDisposizione10.LinkF24.LinkCondominio) Then getCampo("Codice_Fiscale").AsString = pDisposizione10.LinkF24.LinkCondominio.CodiceFiscale
        End If
        getCampo("Data_Revoca").AsDateTime = Today
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        ' Gives "Revoca F24 <fiscal code> del <date>", with the date in Italian format.
        Return "Revoca F24 " & getCampo("Codice_Fiscale").AsString & " del " & FormattaData(getCampo("Data_Revoca").AsDateTime, eTipoFormatoData.eTFD_Italiano)
    End Function
End Class
