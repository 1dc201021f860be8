''' <summary>
''' Group whose orders are CFlussoTelematicoFreccia_Disposizione, linked to a
''' CFlussoTelematicoFreccia flow.
''' </summary>
Public Class CFlussoTelematicoFreccia_Gruppo
    Inherits CFlussoTelematico_Gruppo

    ''' <summary>
    ''' The base constructor must run first because it creates Id_Flusso; only then can its class be
    ''' changed.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Sovrascrive il link alla classe flusso
        MyBase.ElencoCampi.getCampo("Id_Flusso").ClasseElemento = GetType(CFlussoTelematicoFreccia)

    End Sub


    ''' <summary>
    ''' Changes the type of the detail the base registered and turns auto-loading on. This depends
    ''' on MyBase having added "Disposizioni" first.
    ''' </summary>
    Public Overrides Sub DoLoadDetails(vSender As Object)
        MyBase.DoLoadDetails(vSender)

        Dim Dove As CPerCollDetails = vSender
        Dim Det As CPerDetails = Dove.TrovaDalNome("Disposizioni")

        Det.ClasseElementi = GetType(CFlussoTelematicoFreccia_Disposizione)
        Det.AutoCaricamento = True
    End Sub

    Public Overrides Sub InizializzaValoriGruppo()
        'Imposta le variabili del gruppo in modo che siano pronte
        'per salvataggio / export

        MyBase.InizializzaValoriGruppo()
        Me.SysDescrizioneLunga = Me.CreaDescrizioneLunga

        Dim CollDispOnTheFly As CPerCollection = Me.GeneraDisposizioniFlussoDaCollBarcode
        Dim CurrDispOnTheFly As CFlussoTelematicoFreccia_Disposizione
        Dim CurrDispFlusso As CFlussoTelematicoFreccia_Disposizione

        For Each CurrDispOnTheFly In CollDispOnTheFly

            'Del flusso dal quale e' stata generata la disposizione, 
            'non creo una copia (un clone) ma ne uso proprio l'istanza
            ' che manca del gruppo di appartenenza. Assegno quindi il gruppo di appartenenza.
            CurrDispFlusso = CurrDispOnTheFly

            Me.Disposizioni.AggiungiNuovo(CurrDispFlusso)
        Next

    End Sub

    ''' <summary>
    ''' Builds one order for each barcode in LinkFlusso.CollBarcodeDaSalvare, copying its resident,
    ''' building, account and code. LinkFlusso must be set. The orders returned belong to no group
    ''' yet.
    ''' </summary>
    Public Function GeneraDisposizioniFlussoDaCollBarcode() As CPerCollection
        'genera una collection di Disposizioni dalla collection dei Barcode collegati
        'al flusso automatico in cui il link al gruppo NON è valorizzato

        Dim DispTmp As CFlussoTelematicoFreccia_Disposizione
        Dim Coll As New CPerCollection(True, Me, MainDB)

        Coll.CaricaElementi(GetType(CFlussoTelematicoFreccia_Disposizione), , False, TipoCaricamentoFigli.Delegato)

        For Each curr As CBarCodeRata In Me.LinkFlusso.CollBarcodeDaSalvare
            DispTmp = New CFlussoTelematicoFreccia_Disposizione

            DispTmp.LinkBarcode = curr

            DispTmp.LinkAnagrafica = curr.LinkAnagrafica
            DispTmp.LinkCondominio = curr.LinkCondominio
            DispTmp.LinkContoCorrente = curr.LinkContoCorrente
            DispTmp.CodiceBollettino = curr.BarCode

            Coll.AggiungiNuovo(DispTmp)
        Next

        Return Coll
    End Function

    ''' <summary>
    ''' Typed access to the same Id_Flusso field the base property uses.
    ''' </summary>
    Public Shadows Property LinkFlusso As CFlussoTelematicoFreccia
        Get
            'LINK
            Return MyBase.getCampo("Id_Flusso").LinkedElement
        End Get

        Set(Value As CFlussoTelematicoFreccia)
            'LINK
            MyBase.getCampo("Id_Flusso").LinkedElement = Value
        End Set

    End Property


End Class
