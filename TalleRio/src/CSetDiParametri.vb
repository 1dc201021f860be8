''' <summary>
''' CSetDiParametri saves each of its fields, from index 8 of ElencoCampi onward, as its own
''' CParametroSistema row in the parametri table, keyed by field name. Every row is tagged with
''' group "Set", subgroup "Parametri", the runtime class name and the value of GetValoreChiave, so
''' each instance owns one set. ListaParametri loads the rows lazily, either from the Cache
''' collection or by running the query from CreaSQLListaParametri. Carica then copies the row values
''' into the fields. Persisti and SalvaCampoComeParametro write the field values back one row at a
''' time. Elimina deletes the whole list of rows.
''' </summary>
Public Class CSetDiParametri
    Inherits CPerElement

    Private fListaParametri As CPerCollection
    ''' <summary>
    ''' When not empty, CaricaIParametri copies these rows instead of querying the database, so they
    ''' must already belong to this instance's key; GetCacheParametriSistemaFiltrataPerValoreChiave
    ''' builds such a subset.
    ''' </summary>
    Public Cache As CPerCollection

    Public Sub New()
    End Sub

    Public ReadOnly Property ListaParametri As CPerCollection
        Get
            ' The list is created and filled on first access only; later reads return the same
            ' collection without reloading.
            If Not Assigned(fListaParametri) Then
                fListaParametri = New CPerCollection(GetType(CParametroSistema))
                CaricaIParametri()
            End If

            Return fListaParametri
        End Get
    End Property


    ''' <summary>
    ''' Returns Nothing when the given cache is missing or empty. Otherwise it returns a new
    ''' collection with only the rows whose NomePadreOggetto matches GetValoreChiave, ignoring case.
    ''' </summary>
    Public Function GetCacheParametriSistemaFiltrataPerValoreChiave(Optional pCacheParametriSistema As CPerCollection = Nothing) As CPerCollection

        Dim vRisultato As CPerCollection = Nothing

        Dim vNomePadreOggettoLower As String = GetValoreChiave.ToLower

        If COLL_IsNotEmpty(pCacheParametriSistema) Then
            vRisultato = New CPerCollection(GetType(CParametroSistema))
            For Each vParametroSistema As CParametroSistema In pCacheParametriSistema.Select(Function(x) CType(x, CParametroSistema)).Where(Function(x) x.NomePadreOggetto.ToLower = vNomePadreOggettoLower)
                vRisultato.AggiungiNuovo(vParametroSistema)
            Next
        End If

        Return vRisultato

    End Function


    Public Overrides Function Persisti(vAncheFigli As Boolean,
                                       vLog As Boolean,
                                       Optional vNoTrans As Boolean = False,
                                       Optional vSender As Object = Nothing,
                                       Optional vOptimisticLock As Boolean = False,
                                       Optional vRefreshControls As Boolean = True,
                                       Optional pCaricaCache As Boolean = True) As SqlRisultato

        Dim i As Integer
        Dim vField As CField

        Dim vIDTrans As Integer = GestoreDb.IniziaTransazione(Me)
        ' Fields before index 8 are skipped. The loop stops at the first field whose row fails to
        ' save and returns srErroreGenerico at once.
        For i = 8 To ElencoCampi.Count - 1
            vField = ElencoCampi.Item(i)
            If Not SalvaCampoComeParametro(vField) Then
                Return SqlRisultato.srErroreGenerico
            End If
        Next
        Dim vRisultato As SqlRisultato = GestoreDb.ConfermaTransazione(vIDTrans)

        ' State becomes unchanged only when committing the transaction did not report a generic
        ' error.
        If vRisultato <> SqlRisultato.srErroreGenerico Then
            MyBase.State = PerState.psNoModificato
        End If

        Return vRisultato

    End Function


    Public Overrides Function Elimina(Optional vChildren As Boolean = True,
                                      Optional vEliminazioneDiretta As Boolean = False,
                                      Optional ByVal vCaller As Object = Nothing) As SqlRisultato

        ' An existing list is reloaded first (subject to the state check in CaricaIParametri), so
        ' the rows removed match what is currently stored.
        If Assigned(fListaParametri) Then CaricaIParametri()
        MyBase.State = PerState.psCancellazione
        Elimina = ListaParametri.CancellaTutti(vEliminazioneDiretta,
                                               vChildren,
                                               False,
                                               vCaller)
        If Elimina <> SqlRisultato.srErroreGenerico Then
            MyBase.State = PerState.psCancellato
        End If

    End Function


    Public Function GetUltimaDataOraModifica() As DateTime

        Dim vParametroSistema As CParametroSistema
        Dim vDataOraModifica As DateTime = Nothing
        For Each vParametroSistema In ListaParametri
            ' Joins the date part of DataAggiornamento with the time part of OraAggiornamento,
            ' because the two are kept in separate values.
            Dim vDataOra As DateTime = vParametroSistema.DataAggiornamento.Date + vParametroSistema.OraAggiornamento.TimeOfDay
            If vDataOra > vDataOraModifica Then
                vDataOraModifica = vDataOra
            End If
        Next

        ' With no rows this is DateTime.MinValue, the value Nothing gives a DateTime.
        Return vDataOraModifica

    End Function


    ''' <summary>
    ''' All the arguments are ignored. The fields are filled only from ListaParametri, and the
    ''' result is always srOk, even when some field has no matching row.
    ''' </summary>
    Friend Overrides Function Carica(ByVal vAncheFigli As TipoCaricamentoFigli,
                                     Optional ByVal vDataReader As Object = Nothing,
                                     Optional ByVal vGestoreDb As CGestoreDB = Nothing,
                                     Optional ByVal vForzaCaricamento As Boolean = False) As SqlRisultato

        Dim i As Integer
        Dim vField As CField

        'Carica dalla collezione al SetDiParametri
        For i = 8 To ElencoCampi.Count - 1
            vField = ElencoCampi.Item(i)
            CaricaCampoDaParametro(vField)
        Next
        ForzaStato(PerState.psNoModificato)

        Return SqlRisultato.srOk

    End Function


    Public Function SalvaCampoComeParametro(ByVal vField As CField) As Boolean

        Dim vParametro As CParametroSistema

        ' Rows are matched to fields by Nome_Oggetto equal to the field name. A missing row is
        ' created with the same tags CreaSQLListaParametri filters on, so it is found on the next
        ' load.
        vParametro = ListaParametri.TrovaIlPrimoDalValoreDelCampo("Nome_Oggetto", vField.FieldName)
        If Not Assigned(vParametro) Then
            vParametro = ListaParametri.AggiungiNuovo
            vParametro.NomeOggetto = vField.FieldName
            vParametro.NomeProprietà = vField.FieldName
            vParametro.Gruppo = "Set"
            vParametro.SottoGruppo = "Parametri"
            vParametro.NomeClasse = Me.GetType.Name
            vParametro.NomePadreOggetto = GetValoreChiave()
        End If

        If vParametro.Descrizione = "" Then vParametro.Descrizione = "Parametri"

        If vField.IsStringField Then
            vParametro.ValoreStringa = vField.AsString
        ElseIf vField.FieldType = PerFieldType.ftDate Or vField.FieldType = PerFieldType.ftDateTime Then
            vParametro.ValoreData = vField.AsDateTime
        ElseIf vField.FieldType = PerFieldType.ftTime Then
            vParametro.ValoreData = vField.AsTime
        ElseIf vField.FieldType = PerFieldType.ftBoolean Then
            vParametro.ValoreBooleano = vField.AsBoolean
        ElseIf vField.IsNumericField Then
            ' For a linked numeric field whose value is not numeric, the number is taken from the
            ' text before the first "-". For example, "12-Rossi" stores 12. Text with no "-", or
            ' with "-" in the first position, stores 0.
            If vField.Linker Then
                If IsNumeric(vField.FieldValue) Then
                    vParametro.ValoreNumerico = CDbl(vField.FieldValue)
                Else
                    Dim vValore As String = vField.AsString

                    Dim vIndice As Integer = vValore.IndexOf("-")
                    If vIndice > 0 Then
                        vValore = vValore.Substring(0, vIndice)
                    Else
                        If MainController.IsDebugging Then
                            Stop
                        End If
                        vValore = 0
                    End If

                    If IsNumeric(vValore) Then
                        vParametro.ValoreNumerico = CDbl(vValore)
                    Else
                        vParametro.ValoreNumerico = 0
                    End If
                End If
            Else
                vParametro.ValoreNumerico = vField.AsDouble
            End If
        End If


        ' Each row is persisted on its own, with vAncheFigli True and vLog False. Any result other
        ' than srErroreGenerico counts as success.
        Return vParametro.Persisti(True, False) <> SqlRisultato.srErroreGenerico

    End Function


    Public Function CaricaCampoDaParametro(ByVal vField As CField) As Boolean

        Dim vParametro As CParametroSistema

        vParametro = ListaParametri.TrovaIlPrimoDalValoreDelCampo("Nome_Oggetto", vField.FieldName)
        If Assigned(vParametro) Then
            ' Linked fields read back only the string value or the numeric value, assigned through
            ' AsInteger. The date and boolean branches below apply only to fields that are not
            ' linked.
            If vField.Linker Then
                If vField.IsStringField Then
                    vField.AsString = vParametro.ValoreStringa
                Else
                    vField.AsInteger = vParametro.ValoreNumerico
                End If

            Else
                If vField.IsStringField Then
                    vField.AsString = vParametro.ValoreStringa
                ElseIf vField.FieldType = PerFieldType.ftDate Or vField.FieldType = PerFieldType.ftDateTime Then
                    vField.AsDateTime = vParametro.ValoreData
                ElseIf vField.FieldType = PerFieldType.ftTime Then
                    vField.AsTime = vParametro.ValoreData
                ElseIf vField.FieldType = PerFieldType.ftBoolean Then
                    vField.AsBoolean = vParametro.ValoreBooleano
                ElseIf vField.IsNumericField Then
                    vField.AsDouble = vParametro.ValoreNumerico
                End If
            End If
            Return True
        Else
            ' When no row matches, the field keeps its current value.
            Return False
        End If

    End Function


    Public Function CaricaIParametri() As Boolean

        Dim vParametro As CParametroSistema
        Dim vValoreChiave As String
        Dim vValoreChiaveLower As String

        ' A collection whose state is above psPersistente in the PerState order is left untouched.
        If fListaParametri.State <= PerState.psPersistente Then
            vValoreChiave = GetValoreChiave()
            If COLL_IsNotEmpty(Cache) Then
                vValoreChiaveLower = vValoreChiave.ToLower
                fListaParametri.Clear()
                ' In debug, execution stops on any cached row whose parent key differs from this
                ' instance's key.
                If MainController.IsDebugging Then
                    For Each vParametro In Cache
                        If vParametro.NomePadreOggetto.ToLower <> vValoreChiaveLower Then
                            Stop
                        End If
                    Next
                End If
                For Each vParametro In Cache
                    fListaParametri.AggiungiNuovo(vParametro)
                Next
                ' The collection is filled by hand here, so its state is set afterwards. The query
                ' path below does not make this call.
                fListaParametri.ForzaStatoDopoCaricamentoManuale()
            Else
                Dim vSQL As String
                vSQL = CreaSQLListaParametri()
                fListaParametri.CaricaDaQuery(vSQL, False, GestoreDb, GetType(CParametroSistema))
            End If
        End If

        Return True

    End Function


    Public Function CreaSQLListaParametri(Optional pIncludiFiltroChiave As Boolean = True) As String

        Dim vValoreChiave As String = GetValoreChiave()

        Dim vSQL As String = "Select * from parametri"

        vSQL &= " Where (gruppo = 'Set')"

        vSQL &= " and (Sotto_Gruppo = 'Parametri')"

        vSQL &= " and (Nome_Classe = " & QuotaStringa(Me.GetType.Name, "'") & ")"

        ' With pIncludiFiltroChiave False, or when the key is empty, the query returns the rows of
        ' every set of this class. The key comparison lowers both sides: MainDB.SqlLower on the
        ' column and ToLower on the value.
        If pIncludiFiltroChiave AndAlso vValoreChiave <> "" Then
            vSQL &= " and (" & MainDB.SqlLower & "(Nome_Padre_Oggetto) = " & QuotaStringa(vValoreChiave.ToLower, "'") & ")"
        End If

        vSQL &= " Order By parametri.Posizione, Parametri.Sys_Long_Desc"

        Return vSQL

    End Function

    ''' <summary>
    ''' Derived classes return the key that ties the rows to one instance. It is used for
    ''' NomePadreOggetto, the SQL filter and the cache filter.
    ''' </summary>
    Public Overridable Function GetValoreChiave() As String


    End Function

End Class
