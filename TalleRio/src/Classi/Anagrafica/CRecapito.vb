''' <summary>
''' Un recapito (telefono, cellulare, fax, email, PEC, sito...) di una scheda anagrafica, tabella
''' Recapiti. Il tipo viene dal catalogo TipiRecapiti (Valore "tel", "cell", "fax", "email", ...).
''' </summary>
Public Class CRecapito
    Inherits CPerElement

    Public Sub New()
        MyBase.New()
        NomeTabella = "Recapiti"
        DescrizioneTabella = "Recapiti"
        NomeSingolo = "Recapito"
        NomeSequence = "Seq" & NomeTabella

        ' La scheda del recapito: "Id-NomeClasse" (es. "12-CAnagrafica"), come lo leggono i filtri PEC.
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Oggetto", PerFieldType.ftString, Nothing, "Elemento", 100, True, False, "", "", "")
        ElencoCampi.CreaEAggiungiCampoLinker("Id_Tipo_Recapito", PerFieldType.ftInteger, GetType(CCatalogo), "Tipo recapito", 0, True, False, 0, "TipiRecapiti", "")
        ElencoCampi.CreaEAggiungiCampo("Valore", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "").CampoDescrittivo = True
        ElencoCampi.CreaEAggiungiCampo("Contatto", PerFieldType.ftString, 250, False, True, "", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Default_Per_Tipo", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Privato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Certificato", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
        ElencoCampi.CreaEAggiungiCampo("Non_Valido", PerFieldType.ftStrBool, 1, False, True, "N", Nothing, "", Nothing, "")
    End Sub

    Public Property ValoreVoce As String
        Get
            Return getCampo("Valore").AsString
        End Get
        Set(value As String)
            getCampo("Valore").AsString = value
        End Set
    End Property

    Public Property Contatto As String
        Get
            Return getCampo("Contatto").AsString
        End Get
        Set(value As String)
            getCampo("Contatto").AsString = value
        End Set
    End Property

    Public Property DefaultPerTipo As Boolean
        Get
            Return getCampo("Default_Per_Tipo").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Default_Per_Tipo").AsBoolean = value
        End Set
    End Property

    Public Property Privato As Boolean
        Get
            Return getCampo("Privato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Privato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Un recapito certificato: la PEC per le email.
    ''' </summary>
    Public Property Certificato As Boolean
        Get
            Return getCampo("Certificato").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Certificato").AsBoolean = value
        End Set
    End Property

    ''' <summary>
    ''' Un recapito segnato come non più valido (ad esempio una email respinta).
    ''' </summary>
    Public Property NonValido As Boolean
        Get
            Return getCampo("Non_Valido").AsBoolean
        End Get
        Set(value As Boolean)
            getCampo("Non_Valido").AsBoolean = value
        End Set
    End Property

    Public Property LinkTipoRecapito As CCatalogo
        Get
            Return DirectCast(getCampo("Id_Tipo_Recapito"), CPerLinkField).LinkedElement
        End Get
        Set(value As CCatalogo)
            DirectCast(getCampo("Id_Tipo_Recapito"), CPerLinkField).LinkedElement = value
        End Set
    End Property

    ''' <summary>
    ''' L'Id della scheda a cui appartiene il recapito (anche quando il valore è scritto "Id-Classe").
    ''' </summary>
    Public Function GetIdOggetto() As Integer
        Return CInt(Val(getCampo("Id_Oggetto").AsString))
    End Function

    ''' <summary>
    ''' Il tipo in minuscolo ("tel", "email"...), "" se non impostato.
    ''' </summary>
    Public Function GetTipo() As String
        If AssignedAndSet(LinkTipoRecapito) Then Return LinkTipoRecapito.Valore.ToLower
        Return ""
    End Function

    Public Function IsEmail() As Boolean
        Dim vTipo As String = GetTipo()
        Return vTipo = "email" OrElse vTipo = "pec"
    End Function

    Public Function IsTelefono() As Boolean
        Dim vTipo As String = GetTipo()
        Return vTipo = "tel" OrElse vTipo = "cell" OrElse vTipo = "fax"
    End Function

    ''' <summary>
    ''' Il valore senza parti inutili: per i numeri le sole cifre (col "+" iniziale), per le email
    ''' senza spazi e in minuscolo. Con pConPrefisso il "+39" si mantiene, altrimenti si toglie.
    ''' </summary>
    Public Function ValoreVoceRipulito(Optional ByVal pConPrefisso As Boolean = False) As String
        Dim vValore As String = ValoreVoce.Trim
        If IsTelefono() Then
            vValore = RECAPITO_RipulisciNumeroTelefono(vValore)
            If Not pConPrefisso Then
                If vValore.StartsWith("+39") Then
                    vValore = vValore.Substring(3)
                ElseIf vValore.StartsWith("0039") Then
                    vValore = vValore.Substring(4)
                End If
            End If
        ElseIf IsEmail() Then
            vValore = vValore.Replace(" ", "").ToLower
        End If
        Return vValore
    End Function

    ''' <summary>
    ''' Vero se il recapito è un'email ben formata e, con pVerificaPEC, certificata.
    ''' </summary>
    Public Function IsEmailValida(Optional ByVal pVerificaPEC As Boolean = False) As Boolean
        If Not IsEmail() Then Return False
        If pVerificaPEC AndAlso Not Certificato Then Return False
        Return RECAPITO_IsEmailValida(ValoreVoceRipulito(True))
    End Function

    ''' <summary>
    ''' Vero se il recapito è un cellulare italiano plausibile: dopo il prefisso internazionale inizia per
    ''' 3 e ha da 9 a 10 cifre. Con pAncheEsteri vale qualunque numero internazionale da 8 a 15 cifre.
    ''' </summary>
    Public Function IsNumeroCellulareCorretto(Optional ByVal pAncheEsteri As Boolean = False) As Boolean
        Dim vNumero As String
        If GetTipo() <> "cell" Then Return False
        vNumero = RECAPITO_RipulisciNumeroTelefono(ValoreVoce)
        If vNumero.StartsWith("+") AndAlso Not vNumero.StartsWith("+39") Then
            Return pAncheEsteri AndAlso vNumero.Length - 1 >= 8 AndAlso vNumero.Length - 1 <= 15
        End If
        vNumero = ValoreVoceRipulito(False)
        Return vNumero.StartsWith("3") AndAlso vNumero.Length >= 9 AndAlso vNumero.Length <= 10
    End Function

    ''' <summary>
    ''' Vero se il recapito rispetta le condizioni: predefinito per il tipo (pSoloPredefinito), non
    ''' privato (pEscludiPrivati), certificato (pSoloCertificati), non segnato come non valido e con un
    ''' valore (pSoloValidi).
    ''' </summary>
    Public Function VerificaProprietà(ByVal pSoloPredefinito As Boolean, ByVal pEscludiPrivati As Boolean,
                                      ByVal pSoloCertificati As Boolean, ByVal pSoloValidi As Boolean) As Boolean
        If pSoloPredefinito AndAlso Not DefaultPerTipo Then Return False
        If pEscludiPrivati AndAlso Privato Then Return False
        If pSoloCertificati AndAlso Not Certificato Then Return False
        If pSoloValidi AndAlso (NonValido OrElse ValoreVoce.Trim = "") Then Return False
        Return True
    End Function

    Public Overrides Function CreaDescrizioneBreve(Optional vFromEditor As Boolean = False) As String
        If AssignedAndSet(LinkTipoRecapito) Then
            Return Txt_ConcatenaStringa(LinkTipoRecapito.Descrizione, ValoreVoce, ": ")
        End If
        Return ValoreVoce
    End Function

    Public Overrides Function CreaDescrizioneLunga(Optional vFromEditor As Boolean = False) As String
        Return Txt_ConcatenaStringa(CreaDescrizioneBreve(vFromEditor), Contatto, " - ")
    End Function

End Class
