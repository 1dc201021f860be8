' Seeds the Multidialogo entries of the Catalogo table. It first makes sure a root record exists:
' Dominio 'Catalogo', Sotto_Dominio 'Tipi_Dominio', Descrizione 'Multidialogo'. For each of six
' sub-domains (flow type, posta mode, page mode, print colour, delivery type and status), it looks
' up a header record under that root and creates one only if the lookup finds none. It then
' registers that sub-domain's values through CatalogoGlobale_Crea. Every step runs in a fixed
' order and stops at the first failure, which writes an error log entry under "Patch" and returns
' False. Nothing here undoes records already written by earlier steps.
Imports VelriBex.MSOffice.Access.DAO.DAO36
Imports CrystalDecisions.CrystalReports.Engine
Imports VelriBex.IO.Html
Imports TalleRio.FunzioniGlobali
Imports stdole
Imports System.Security.Cryptography
Imports MSXML2
Imports VelriBex.Utilities.Xml
Imports Ionic.Zip

Partial Module mMSPatch

#Region "PERSONALIZZAZIONI PER CLIENTE"

#Region "MULTIDIALOGO"
  ''' <summary>
  ''' Returns True only when the root record, every sub-domain header and every value call have
  ''' succeeded. Any Persisti result other than 0, or any CatalogoGlobale_Crea result that is not
  ''' Assigned, makes it return False straight away.
  ''' </summary>
  Public Function PatchCreaCatalogoMultidialogo(ByRef vSender As Object, ByVal vCheckList As CheckedListBox) As Boolean

    ' Holds the sub-domain header currently being created; a new instance is made for each missing
    ' header.
    Dim MDCatalogo As CCatalogo
    ' The root record, either loaded or newly created. Its Descrizione becomes the Dominio of
    ' every sub-domain header written below.
    Dim vCatalogoMD As CCatalogo
    Dim vStr As String
    Dim oCats As CPerCollection

    ' One collection serves every lookup in this function. Its Count is read immediately after
    ' each CaricaDaQuery to decide whether a record must be created, so each query must be
    ' followed by its own check before the next query runs.
    oCats = New CPerCollection(True, Nothing, MainDB)
    ' The lookup matches on three columns (Dominio, Descrizione, Sotto_Dominio). The fields set on
    ' a new record below mirror these three values, so a later run finds what this run created.
    vStr = "Select * From Catalogo"
    vStr = vStr & " Where Catalogo.Dominio = 'Catalogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    ' No match means the root does not exist yet, so it is built and persisted here; otherwise the
    ' existing row is reused at the Else branch.
    If oCats.Count = 0 Then
      vCatalogoMD = New CCatalogo
      vCatalogoMD.Dominio = "Catalogo"
      vCatalogoMD.SottoDominio = "Tipi_Dominio"
      ' The root is written with Proteggi set; every sub-domain header below is written the same
      ' way.
      vCatalogoMD.Proteggi = True
      vCatalogoMD.Descrizione = "Multidialogo"
      vCatalogoMD.DescrizioneBreve = "MD"
      vCatalogoMD.DescrizionePlurale = "Multidialogo"

      ' Persisti reports success with 0. Any other value is treated as failure, and the function
      ' returns before any sub-domain is touched, because the headers need
      ' vCatalogoMD.Descrizione.
      If vCatalogoMD.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: dominio 'Catalogo'", "Patch", "", Nothing)
        Return False
      End If

    Else
      ' If more than one row matches, only the first one loaded is used as the root.
      vCatalogoMD = oCats.Item(0)
    End If

    'MD Sotto Dominio: MD_Tipo_Flusso
    vStr = "Select * From Catalogo"
    ' The header lookup filters on Dominio 'Multidialogo'. Creation sets Dominio from
    ' vCatalogoMD.Descrizione, which is also 'Multidialogo' in both branches, since the root query
    ' filters on Descrizione = 'Multidialogo'. Lookup and written value therefore agree.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Tipo_Flusso'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    ' When the header already exists, nothing is written here and execution continues to the value
    ' calls, which run on every execution regardless of this check.
    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      ' Example: with the root loaded, Dominio = "Multidialogo", SottoDominio =
      ' "Tipi_Sotto_Dominio", Descrizione = "MD_Tipo_Flusso", which is exactly the row the query
      ' above searches for.
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Tipo_Flusso"
      MDCatalogo.DescrizioneBreve = "MD_Tipo_Flusso"
      MDCatalogo.DescrizionePlurale = "MD_Tipo_Flusso"
      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Tipo_Flusso' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Tipo_Flusso -  POSTA
    If Not Assigned(CatalogoGlobale_Crea("MD_Tipo_Flusso", "POSTA", "Posta tradizionale", True, Nothing, True, False, "sendposta", "", 0, False)) Then
      ' The first argument, "MD_Tipo_Flusso", is the Descrizione of the header ensured just above,
      ' so the header step must run before these value calls. The result is judged only by
      ' Assigned: an unassigned return is logged and ends the whole function with False.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Tipo_Flusso 'POSTA' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Tipo_Flusso -  EMAIL
    If Not Assigned(CatalogoGlobale_Crea("MD_Tipo_Flusso", "EMAIL", "Email semplice", True, Nothing, True, False, "sendemail", "", 0, False)) Then
      ' Same pattern as POSTA. Only the short code, the label and the eighth string ("sendemail")
      ' change between the flow-type entries.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Tipo_Flusso 'EMAIL' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Tipo_Flusso - SMS
    If Not Assigned(CatalogoGlobale_Crea("MD_Tipo_Flusso", "SMS", "SMS", True, Nothing, True, False, "sendsms", "", 0, False)) Then
      ' Last flow-type value. If this succeeds, all three flow types (POSTA, EMAIL, SMS) have been
      ' registered.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Tipo_Flusso 'SMS' ", "Patch", "", Nothing)
      Return False
    End If


    'MD Sotto Dominio: MD_Posta_Mode
    vStr = "Select * From Catalogo"
    ' Second sub-domain header, MD_Posta_Mode, checked with the same three-column filter and
    ' created only when missing.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Posta_Mode'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Posta_Mode"
      MDCatalogo.DescrizioneBreve = "MD_Posta_Mode"
      MDCatalogo.DescrizionePlurale = "MD_Posta_Mode"

      ' Same failure rule as every header: a non-zero Persisti result ends the run before any
      ' MD_Posta_Mode value is registered.
      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Posta_Mode' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Posta_Mode -  NORM
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_Mode", "NORM", "NORMALE", True, Nothing, True, False, "NORMALE", "", 0, False)) Then
      ' The posta-mode values pair short codes with uppercase strings passed as the eighth
      ' argument: NORM with "NORMALE", ARC with "ARCHIVE", UNI with "UNIQUE".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_Mode 'NORM' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_Mode -  ARC
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_Mode", "ARC", "ARCHIVE", True, Nothing, True, False, "ARCHIVE", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_Mode 'ARC' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_Mode -  UNI
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_Mode", "UNI", "UNIQUE", True, Nothing, True, False, "UNIQUE", "", 0, False)) Then
      ' Third and last posta-mode value; a failure here leaves NORM and ARC already registered.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_Mode 'UNI' ", "Patch", "", Nothing)
      Return False
    End If


    'MD Sotto Dominio: MD_Posta_PageMode
    vStr = "Select * From Catalogo"
    ' Header for page mode, looked up and created exactly like the previous sub-domains.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Posta_PageMode'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Posta_PageMode"
      MDCatalogo.DescrizioneBreve = "MD_Posta_PageMode"
      MDCatalogo.DescrizionePlurale = "MD_Posta_PageMode"
      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Posta_PageMode' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Posta_PageMode -  NORM
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_PageMode", "NORM", "Normale", True, Nothing, True, False, "FRONT", "", 0, False)) Then
      ' "NORM" is also a short code under MD_Posta_Mode. The two entries are told apart by the
      ' first argument, so short codes only need to be distinct within a single sub-domain. Here
      ' the eighth string is "FRONT", not "NORMALE".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_PageMode 'NORM' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_PageMode -  F/R
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_PageMode", "F/R", "Fronte/Retro", True, Nothing, True, False, "BOTH", "", 0, False)) Then
      ' The short code contains a slash ("F/R"); it is passed as a literal, with the eighth string
      ' "BOTH".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_PageMode 'F/R' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_PrintColor
    vStr = "Select * From Catalogo"
    ' Header for print colour, following the same check-then-create sequence.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Posta_PrintColor'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Posta_PrintColor"
      MDCatalogo.DescrizioneBreve = "MD_Posta_PrintColor"
      MDCatalogo.DescrizionePlurale = "MD_Posta_PrintColor"

      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Posta_PrintColor' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Posta_PrintColor -  B/N
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_PrintColor", "B/N", "Bianco e nero", True, Nothing, True, False, "BW", "", 0, False)) Then
      ' Like "F/R", "B/N" contains a slash and is paired with the eighth string "BW".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_PrintColor 'B/N' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_PrintColor -  COL
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_PrintColor", "COL", "Colore", True, Nothing, True, False, "COLOR", "", 0, False)) Then
      ' Second print-colour value, paired with "COLOR"; the sub-domain has two values in total.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_PrintColor 'COL' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe
    vStr = "Select * From Catalogo"
    ' Header for delivery type, using the sub-domain name exactly as spelled here
    ' ("MD_Posta_DeliveryTipe"). Any lookup elsewhere must use the same spelling to find these
    ' rows.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Posta_DeliveryTipe'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Posta_DeliveryTipe"
      MDCatalogo.DescrizioneBreve = "MD_Posta_DeliveryTipe"
      MDCatalogo.DescrizionePlurale = "MD_Posta_DeliveryTipe"

      ' A header failure here returns False with every earlier sub-domain and its values already
      ' written.
      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Posta_DeliveryTipe' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  PRIO
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "PRIO", "Prioritaria", True, Nothing, True, False, "PRIORITARIA", "", 0, False)) Then
      ' Delivery-type values follow the same order pattern: each short code is paired with an
      ' uppercase eighth string, e.g. PRIO with "PRIORITARIA".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'PRIO' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  RACC
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "RACC", "Raccomandata", True, Nothing, True, False, "RACCOMANDATA", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'RACC' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  RACCAR
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "RACCAR", "Raccomandata A/R", True, Nothing, True, False, "RACCOMANDATAAR", "", 0, False)) Then
      ' "RACCAR" is paired with "RACCOMANDATAAR"; the A/R variants carry it in both the code and
      ' the eighth string.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'RACCAR' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  RACC1
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "RACC1", "Raccomandata 1", True, Nothing, True, False, "RACCOMANDATA1", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'RACC1' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  RACC1_AR
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "RACC1_AR", "Raccomandata 1 A/R", True, Nothing, True, False, "RACCOMANDATA1AR", "", 0, False)) Then
      ' The short code uses an underscore ("RACC1_AR"), while the eighth string
      ' ("RACCOMANDATA1AR") does not.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'RACC1_AR' ", "Patch", "", Nothing)
      Return False
    End If


    'MD Sotto Dominio: MD_Posta_DeliveryTipe -  TAR
    If Not Assigned(CatalogoGlobale_Crea("MD_Posta_DeliveryTipe", "TAR", "Target", True, Nothing, True, False, "TARGET", "", 0, False)) Then
      ' Sixth and last delivery-type value (PRIO, RACC, RACCAR, RACC1, RACC1_AR, TAR).
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Posta_DeliveryTipe 'TAR' ", "Patch", "", Nothing)
      Return False
    End If


    'MD Sotto Dominio: MD_Stato
    vStr = "Select * From Catalogo"
    ' Header for status, the last sub-domain, checked and created in the same way.
    vStr = vStr & " Where Catalogo.Dominio = 'Multidialogo'"
    vStr = vStr & " And Catalogo.Descrizione = 'MD_Stato'"
    vStr = vStr & " And Catalogo.Sotto_Dominio = 'Tipi_Sotto_Dominio'"
    oCats.CaricaDaQuery(vStr, True, MainDB, GetType(CCatalogo), "", True)

    If oCats.Count = 0 Then

      MDCatalogo = New CCatalogo
      MDCatalogo.Dominio = vCatalogoMD.Descrizione
      MDCatalogo.SottoDominio = "Tipi_Sotto_Dominio"
      MDCatalogo.Proteggi = True
      MDCatalogo.Descrizione = "MD_Stato"
      MDCatalogo.DescrizioneBreve = "MD_Stato"
      MDCatalogo.DescrizionePlurale = "MD_Stato"

      If MDCatalogo.Persisti(True, True, False, Nothing, False, True, True) <> 0 Then
        MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: sottodominio 'MD_Stato' ", "Patch", "", Nothing)
        Return False
      End If
    End If

    'MD Sotto Dominio: MD_Stato' -  A
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "A", "Attesa", True, Nothing, True, False, "", "", 0, False)) Then
      ' Unlike the other sub-domains, every status value passes an empty eighth string, so the
      ' status entries carry only a short code and a label.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'A' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  AP
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "AP", "Attesa Preventivo", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'AP' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  ACP
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "ACP", "Attesa Conferma Preventivo", True, Nothing, True, False, "", "", 0, False)) Then
      ' Status codes of different length share leading letters (A, AP, ACP, ACB, ACC). Each one is
      ' registered as its own entry, so they are distinct values, not prefixes of one another.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'ACP' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  ACB
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "ACB", "Attesa Conferma Bozza", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'ACB' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  ACC
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "ACC", "Accettazione", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'ACC' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  R
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "R", "Rifiutato", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'R' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  B
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "B", "Bloccato", True, Nothing, True, False, "", "", 0, False)) Then
      ' Single-letter codes (R, B, E, S, P, C) follow the multi-letter waiting states; each is a
      ' separate call with its own log message on failure.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'B' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  E
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "E", "In Esecuzione", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'E' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  S
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "S", "Stampato", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'S' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  P
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "P", "Pronta Consegna", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'P' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  C
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "C", "Consegnato", True, Nothing, True, False, "", "", 0, False)) Then
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'C' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  CP
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "CP", "Consegnato Parzialmente", True, Nothing, True, False, "", "", 0, False)) Then
      ' "CP" shares its first letter with "C" just above, but is registered separately under the
      ' same sub-domain.
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'CP' ", "Patch", "", Nothing)
      Return False
    End If

    'MD Sotto Dominio: MD_Stato' -  NC
    If Not Assigned(CatalogoGlobale_Crea("MD_Stato", "NC", "Errore", True, Nothing, True, False, "", "", 0, False)) Then
      ' The thirteenth and final status value; the label is "Errore" for the short code "NC".
      MainController.ScriviLog(TipoLog.Errore, "Errore nella creazione del catalogo Multidialogo: MD_Stato 'NC' ", "Patch", "", Nothing)
      Return False
    End If

    ' Reached only when every header check or creation and every CatalogoGlobale_Crea call in the
    ' sequence has succeeded.
    Return True
  End Function
#End Region

#End Region


End Module
