' Hosts the add-on's shared state and its event hub inside the SAP Business One client. Main
' connects through the UI API with the connection string from the command line and fetches the DI
' company. It then creates any missing user fields and the activity formatted searches, reads the
' delink item group from the settings table, and loads the menus and the event filter. After that
' the client calls the menu, item, form-data and application handlers, which route each event by
' menu UID or form type to the form modules and wizards. The other helpers serve those forms: info
' texts, service-call checks, contract splitting, model quotation lookup and creation, contract
' history, activity checks and bank details. SBOapp, SBOcomp, SBOforms and SBOTools are set once
' in Main and read by every routine, while Fatal, DoQuit and DoUrgentQuit stop the process with
' End.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Soap
Imports MG2S_WordLibrary

Module modNorneFen
    Public Const AppName = "NorneFen"
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below attach the item, form-data and application
    ''' handlers as soon as Main assigns it. MenuEvents has no Handles clause and is attached by
    ''' hand in Main instead.
    ''' </summary>
    Public WithEvents SBOapp As SAPbouiCOM.Application
    ''' <summary>
    ''' DI API company taken from the UI connection in Main. Every recordset, business object and
    ''' user table in this module is obtained through it, so none of the helpers can run before Main
    ''' has set it.
    ''' </summary>
    Public SBOcomp As SAPbobsCOM.Company
    Public SBOforms As SAPbouiCOM.Forms

    ''' <summary>
    ''' Gap, in pixels, between the bottom of the primary screen's working area and the closing
    ''' message that DoQuit places near the bottom of the screen.
    ''' </summary>
    Private Const OFFSET_BOTTOMINSTANTMESSAGE As Integer = 30

    ''' <summary>
    ''' OLE DB connection whose Data Source is set in Main to the company database name
    ''' (SBOcomp.CompanyDB). No other part of its connection string is set here.
    ''' </summary>
    Public ADOcnSBO As New StandIn.OleDb.OleDbConnection
    Public ADOda As New StandIn.OleDb.OleDbDataAdapter
    Public Const NORNEFEN_VERSION As String = "4.0.0.0"

    Public colSBOForms As New Collection
    Public SBOTools As New MG2S_SBOClass.SBOTools
    Public SBOMenuStrings As New SBOTools.MenuStrings
    Public SBOFormStrings As New SBOTools.FormStrings
    Public CSmodifiables As Boolean
    Public AppPath As String
    ''' <summary>
    ''' Splash bubble shown while Main runs. Main sends it away at the end, and both quit routines
    ''' drop the reference before forcing a collection.
    ''' </summary>
    Public fSplash As frmMessageBulle

    ''' <summary>
    ''' Pairs an item code with a serial number, the two values that identify a piece of equipment
    ''' in the queries of this module.
    ''' </summary>
    Public Structure structBackupFE
        Dim ItemCode As String
        Dim Serial As String
    End Structure


    ''' <summary>
    ''' Start of the add-on, called by frmStart once loaded. Connects to the client with the
    ''' connection string given on the command line, sets the globals, creates the user fields and
    ''' formatted searches, adds the menus and the event filter, then returns so that frmStart's
    ''' message loop carries the client's events.
    ''' </summary>
    Public Sub Main()
        ' Every step below depends on the one before it: the UI connection, then the DI company,
        ' then SBOTools.Init, then the install checks that call SBOTools, and finally the menus
        ' and filter that begin delivering events.
        Try
            fSplash = New frmMessageBulle
            fSplash.Show()
            fSplash.SetInfos("NorneFen " & NORNEFEN_VERSION & vbCrLf & "Connexion au client...")

            ' AppPath is joined directly to file names, so it ends with a separator.
            AppPath = System.Windows.Forms.Application.StartupPath & System.IO.Path.DirectorySeparatorChar
            ' Args(0) is the executable path, so the connection string is the first real argument.
            ' When it is missing, the exception below lands in the Catch while SBOapp is still
            ' Nothing, and the urgent quit runs.
            Dim Args() As String = Environment.GetCommandLineArgs()
            If Args.Length < 2 Then Throw New Exception("Chaîne de connexion absente de la ligne de commande")
            Dim oGUI As New SboGuiApi
            oGUI.Connect(Args(1))
            SBOapp = oGUI.GetApplication()
            SBOcomp = SBOapp.Company.GetDICompany()
            SBOforms = SBOapp.Forms
            ' Must come before the install checks, because CheckInstall_* and BuildFMSActivites
            ' rely on SBOTools.UDFExists and SBOTools.CheckFormatedSearch.
            MG2S_SBOClass.SBOTools.Init(SBOapp, SBOcomp)
            ADOcnSBO.ConnectionString = "Data Source=" & SBOcomp.CompanyDB
            ' Attached by hand because MenuEvents carries no Handles clause. From here on, menu
            ' clicks reach this module.
            AddHandler SBOapp.MenuEvent, AddressOf MenuEvents

            fSplash.SetInfos("NorneFen " & NORNEFEN_VERSION & vbCrLf & "Vérification de l'installation...")
            ' Each check creates only the fields that are missing. A failed creation calls Fatal,
            ' which ends the process, so start-up never goes on with a partial schema. The Boolean
            ' each check returns is not used here.
            CheckInstall_OINS()
            CheckInstall_OITM()
            CheckInstall_OCLG()
            CheckInstall_QUT1()
            ' Builds one formatted search per operation type. CheckActivity later relies on those
            ' searches to fill the activity field of the wizards.
            BuildFMSActivites()
            ' The maker's unlink moves a contract's line to the delink group of the settings.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value

            ' The menus go in before the filter is applied. Both come after the schema checks, so
            ' a menu click cannot reach a wizard before its fields exist.
            InitMenu()
            ApplyFilterOnApplication()
            SBOTools.StatusBarSetText("NorneFen " & NORNEFEN_VERSION & " : add-on connecté à " & SBOapp.Company.Name, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            fSplash.GoAway()
        Catch ex As Exception
            ' When the connection itself failed there is no client status bar to write to, so a
            ' message bubble is shown instead. DoUrgentQuit ends the process, so Fatal below runs
            ' only when SBOapp was obtained.
            If SBOapp Is Nothing Then DoUrgentQuit("NorneFen : connexion impossible : " & ex.Message)
            Fatal(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the message to the client status bar, then End stops the whole process at once.
    ''' Callers never get control back, so a Fatal inside an install check or a filter load ends the
    ''' add-on.
    ''' </summary>
    Public Sub Fatal(ByVal pStr As String)
        SBOTools.StatusBarSetText("NorneFen - ERREUR FATALE : " & pStr, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End
    End Sub
    ''' <summary>
    ''' Builds the three-line caption for an equipment card: customer code and name, internal
    ''' serial, then the site field instLction. It returns a fixed "not found" text when no OINS row
    ''' has that insID.
    ''' </summary>
    Public Function GetInfosFE(ByVal pInsID As Integer) As String
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("SELECT * FROM OINS WHERE insID=" & pInsID.ToString)
        If oRecordSet.EoF Then Return "FICHE D'EQUIPEMENT NON TROUVEE !"
        Return "Client : " + oRecordSet.Fields.Item("customer").Value + " - " + oRecordSet.Fields.Item("custmrName").Value + vbCrLf + "N° de Série : " + oRecordSet.Fields.Item("internalSN").Value + vbCrLf + "Chantier : " + oRecordSet.Fields.Item("instLction").Value
    End Function
    ''' <summary>
    ''' Builds a caption for a service contract: the customer, the contract number with its
    ''' description in brackets, then the internal serials of its lines. It returns a fixed text
    ''' when the contract does not exist.
    ''' </summary>
    Public Function GetInfosContrat(ByVal pContractID As Integer) As String
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("select cstmrcode, cstmrName, descriptio, contractid from octr where contractid=" & pContractID.ToString())
        If oRecordSet.EoF Then Return "CONTRAT NON TROUVE !"

        ' Columns are read by position, following the SELECT order: 0 customer code, 1 customer
        ' name, 2 description, 3 contract ID. That is why the number (3) is printed before the
        ' description (2).
        Dim strHelper As String = "Client : " & oRecordSet.Fields.Item(0).Value.ToString & " - " & oRecordSet.Fields.Item(1).Value.ToString & vbCrLf & "Contrat n° " & oRecordSet.Fields.Item(3).Value.ToString & " (" & oRecordSet.Fields.Item(2).Value.ToString & ")" & vbCrLf & "Numéros de série : "
        oRecordSet.DoQuery("select internalSN from ctr1 where contractid=" & pContractID.ToString)
        ' Records whether at least one line was read, which decides between trimming the trailing
        ' separator and writing "Aucun".
        Dim blnFlag As Boolean = False
        While Not oRecordSet.EoF
            blnFlag = True
            strHelper &= oRecordSet.Fields.Item("InternalSN").Value.ToString & ", "
            oRecordSet.MoveNext()
        End While
        If blnFlag Then
            ' Removes the last ", ". For serials A and B the loop builds "A, B, ", and this cut
            ' leaves "A, B".
            strHelper = strHelper.Substring(0, strHelper.Length - 2)
        Else
            strHelper &= "Aucun"
        End If
        Return strHelper

    End Function

    ''' <summary>
    ''' Shutdown, company change and server termination all go through the same DoQuit, which
    ''' removes the menus and ends the process. Other application events are ignored.
    ''' </summary>
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes) Handles SBOapp.AppEvent
        Select Case EventType
            Case SAPbouiCOM.BoAppEventTypes.aet_ShutDown, SAPbouiCOM.BoAppEventTypes.aet_CompanyChanged, SAPbouiCOM.BoAppEventTypes.aet_ServerTerminition
                DoQuit()
        End Select
    End Sub

    ''' <summary>
    ''' Routes menu clicks. Before the action, only the listed standard menus are handled, for two
    ''' form types. After the action, NorneFen entries open their wizards, passing the contract type
    ''' that sets each wizard's mode.
    ''' </summary>
    Public Sub MenuEvents(ByRef pEvent As SAPbouiCOM.MenuEvent, ByRef BubbleEvent As Boolean)
        Try
            If pEvent.BeforeAction Then
                Select Case pEvent.MenuUID
                    ' In the before-action phase only these six standard menu UIDs are acted on,
                    ' and only when the active form is one of two types. The contract form
                    ' receives its form UID through MoveRec, and the site form receives the full
                    ' event, so it can also set BubbleEvent.
                    Case "1282", "1281", "1290", "1289", "1288", "1291"
                        Select Case SBOforms.ActiveForm.TypeEx
                            Case "60126"
                                frmContratDeService.ContratDeService_MoveRec(SBOforms.ActiveForm.UniqueID)
                            Case "MG2S_Chant"
                                frmChantiers.frmChantiers_MenuEvent(pEvent, BubbleEvent)
                        End Select

                End Select

            Else
                Select Case pEvent.MenuUID
                    Case "MG2S_NorneFen_FicheEquipement"
                        ' These two entries open standard client windows by activating client menu
                        ' UIDs rather than opening a form of this add-on.
                        SBOapp.ActivateMenuItem("3591")
                    Case "MG2S_NorneFen_ContratService"
                        SBOapp.ActivateMenuItem("3585")
                    Case "MG2S_NorneFen_GenereDocuments"
                        frmGenereDocs.GenereDocs_Load(False)
                    Case "MG2S_NorneFen_Chantiers"
                        frmChantiers.frmChantiers_Load(Nothing, Nothing)
                        'Mise en service
                    Case "MG2S_NorneFen_AssMES"
                        ' The wizards are shared between contract kinds. The enTypeContrat
                        ' argument (or the Boolean for the renewal wizard) picks the mode, so one
                        ' menu family reuses a wizard that another family also opens.
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.LocationLongueDuree)
                    Case "MG2S_NorneFen_AssRen"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_Load(enTypeContrat.LocationLongueDuree, False)
                    Case "MG2S_NorneFen_AssRenDEAL"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_Load(enTypeContrat.LocationLongueDuree, True)
                    Case "MG2S_NorneFen_AssMesP"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.LocationCourteDuree)
                    Case "MG2S_NorneFen_LDemLP"
                        ' Runs saved user queries from the category given as the first argument.
                        ' The query names must exist there for these two menus to show anything.
                        SBOTools.ExecuteUserQuery("MG2S_NorneFen", "Liste_DemandeLP_EnAttente")
                    Case "MG2S_NorneFen_LResLD"
                        SBOTools.ExecuteUserQuery("MG2S_NorneFen", "Liste_DemandeRestitutions")
                    Case "MG2S_NorneFen_AssDLP"
                        frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_Load()
                    Case "MG2S_NorneFen_AssTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.LocationLongueDuree)
                    Case "MG2S_NorneFen_cgTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.Garantie)
                    Case "MG2S_NorneFen_AssGel"
                        frmAssistantGelContrat.frmAssistantGelContrat_Load()
                    Case "MG2S_NorneFen_AssDGel"
                        frmAssistantDegelContrat.frmAssistantDegelContrat_Load()
                    Case "MG2S_NorneFen_AssRup"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_Load(enTypeContrat.LocationLongueDuree)
                    Case "MG2S_NorneFen_ceRup"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_Load(enTypeContrat.Entretien)
                    Case "MG2S_NorneFen_AssEch"
                        frmAssistantEchange.frmAssistantEchange_Load()
                    Case "MG2S_NorneFen_AssProl"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.LocationLongueDuree)
                    Case "MG2S_NorneFen_AssPrlC"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.LocationCourteDuree)
                    Case "MG2S_NorneFen_AssFinC"
                        frmAssistantFinContrat.frmAssistantFinContrat_Load()
                    Case "MG2S_NorneFen_AssREST"
                        frmAssistantDemandeRestitution.frmAssistantDemandeRestitution_Load(enTypeContrat.LocationLongueDuree)
                    Case "MG2S_NorneFen_AssReint"
                        frmAssistantReintegration.frmAssistantReintegration_Load()
                    Case "MG2S_NorneFen_AssDest"
                        frmAssistantDestruction.frmAssistantDestruction_Load(frmAssistantDestruction.enTypeMateriel.ParcSociete)
                    Case "MG2S_NorneFen_cePrl"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_Load(enTypeContrat.Entretien)
                    Case "MG2S_NorneFen_ceMes"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_Load(enTypeContrat.Entretien)
                    Case "MG2S_NorneFen_ceTrf"
                        frmAssistantTransfert.frmAssistantTransfert_Load(enTypeContrat.Entretien)
                    Case "MG2S_NorneFen_pcDes"
                        frmAssistantDestruction.frmAssistantDestruction_Load(frmAssistantDestruction.enTypeMateriel.ParcClient)
                    Case "MG2S_NorneFen_deTrf"
                        frmAssistantTransfertDepot.frmAssistantTransfertDepot_Load()
                    Case "MG2S_NorneFen_Params"
                        frmParametres.frmParametres_Load()
                    Case "MG2S_NorneFen_Annuler"
                        frmAssistantAnnulations.frmAssistantAnnulation_Load()
                    Case "MG2S_NorneFen_Test"
                        SBOapp.SendKeys("(>{TAB})")
                    Case "MG2S_NorneFen_RenumSouches"
                        frmRemplaceSouche.frmRemplaceSouche_Load()
                    Case "MG2S_NorneFen_AssRach"
                        frmAssistantRachat.frmAssistantRachat_Load()
                    Case "MG2S_NorneFen_ActuTarifs"
                        frmAssistantActuTarifs.frmAssistantActuTarifs_Load()
                    Case "MG2S_NorneFen_Quitter"
                        DoQuit()

                    ' Activates menu "6913" only when it is not already checked. The Return leaves
                    ' the handler at once, which inside the Try simply ends the call.
                    Case "2053"
                        If SBOapp.Menus.Item("6913").Checked Then Return
                        SBOapp.Menus.Item("6913").Activate()
                    ' Menu "1282" also appears in the before-action list above, so on the contract
                    ' form the same click first runs MoveRec and then, after the action, the
                    ' new-contract handler.
                    Case "1282"
                        Select Case SBOforms.ActiveForm.TypeEx
                            Case "60126"
                                frmContratDeService.ContratDeService_MenuNouveau_Click(SBOforms.ActiveForm.UniqueID)
                        End Select
                End Select
            End If
        Catch ex As Exception
            ' A failing handler only writes to the status bar with the stack trace. BubbleEvent
            ' keeps whatever value it had, so the client action still goes ahead.
            SBOTools.SetStatusBarMessage("NorneFen : MenuEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Short, True)
        End Try
    End Sub
    ''' <summary>
    ''' Central item-event router. The selection helper and, for its own form type, the license form
    ''' see every event first; after that the event is dispatched by FormTypeEx, with separate
    ''' tables for the before-action and after-action phases.
    ''' </summary>
    Private Sub SBOapp_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean) Handles SBOapp.ItemEvent
        Try
            ' transmission des évènements au add-on frmSelect
            frmSelect.ItemEvents(pFormUID, pEvent, pBubbleEvent)
            'GESTION DES EVENEMENTS POUR LA LICENCE
            If pEvent.FormTypeEx = "MG2S_Licence" Then LicenseLib.FrmLicense_ItemEvent(pFormUID, pEvent, pBubbleEvent)


            ' Before-action handlers can cancel the client's action by setting pBubbleEvent to
            ' False, which is why the contract, buy-back and site forms, and the check below, run
            ' in this phase.
            If pEvent.BeforeAction Then
                Select Case pEvent.FormTypeEx
                    Case "60126"
                        frmContratDeService.ContratDeService_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssRAC"
                        ' Events on the grid gSelection are left out of the buy-back wizard's
                        ' document-page loader. Every other before-action event of that form goes
                        ' to it.
                        If pEvent.ItemUID = "gSelection" Then Exit Select
                        frmAssistantRachat.frmAssistantRachat_LoadDocumentPage(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_Chant"
                        frmChantiers.frmChantiers_BeforeItemEvent(pFormUID, pEvent, pBubbleEvent)
                    ' A close of a form of type "-133" is cancelled only when all four tests pass:
                    ' the event is a form close, more than one form is open, the active form is
                    ' not of type "133", and a form of type "133" exists. If any test fails, the
                    ' close goes ahead.
                    Case "-133"
                        If pEvent.EventType <> BoEventTypes.et_FORM_CLOSE Then Exit Select
                        If SBOforms.Count <= 1 Then Exit Select
                        If SBOforms.ActiveForm.TypeEx = "133" Then Exit Select
                        If Not SBOTools.FormTypeExists("133") Then Exit Select
                        pBubbleEvent = False
                    Case "149"
                        '   DEVIS
                        For Each cForm As frmDevis In frmDevis.colFormsDevis
                            cForm.frmDevis_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                        Next
                End Select

                ' Applies to every form type that starts with the wizard prefix. Pressing bSuivant
                ' is blocked until CheckActivity accepts the activity number, and the Return skips
                ' any other before-action handling of that event.
                If pEvent.FormTypeEx.StartsWith("MG2S_FAss") AndAlso pEvent.ItemUID = "bSuivant" AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
                    If Not CheckActivity(pEvent.FormUID) Then
                        SBOTools.SetStatusBarMessage("NorneFen : Veuillez vérifier le numéro d'activité associé", BoMessageTime.bmt_Short, True)
                        pBubbleEvent = False
                        Return
                    End If
                End If
            Else
                ' While frmDevis reports that a quotation is closing, any form of type "0" that
                ' loads has its item "1" clicked at once, so the user is not asked to answer it.
                If pEvent.EventType = BoEventTypes.et_FORM_LOAD AndAlso pEvent.FormTypeEx = "0" AndAlso frmDevis.DevisClosing Then
                    SBOforms.Item(pFormUID).Items.Item("1").Click()
                End If

                ' After-action dispatch. Several form types map to one wizard, for example the
                ' three mise-en-service variants, so that wizard's handler has to tell its modes
                ' apart by form type.
                Select Case pEvent.FormTypeEx
                    Case "60150" ' Fiche d'équipement
                        frmEquipementClient.FicheEquipement_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "60126"
                        frmContratDeService.ContratDeService_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "134"
                        frmFicheClient.FicheClient_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_GenDoc"
                        frmGenereDocs.GenereDocs_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_Chant"
                        frmChantiers.frmChantiers_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_NorneFen_Params"
                        frmParametres.frmParametres_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_RemplSouche"
                        frmRemplaceSouche.frmRemplaceSouche_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_SelModCont"
                        frmSelectionModeleContrat.frmSelectionModeleContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssMES", "MG2S_FAssMESP", "MG2S_FAssMESE"
                        frmAssistantMiseEnService.frmAssistantMiseEnService_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssREN", "MG2S_FAssREND"
                        frmAssistantRenouvellement.frmAssistantRenouvellement_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssTRF", "MG2S_FAssTRFW", "MG2S_FAssTRFE"
                        frmAssistantTransfert.frmAssistantTransfert_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssTRFDep"
                        frmAssistantTransfertDepot.frmAssistantTransfertDepot_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssGEL"
                        frmAssistantGelContrat.frmAssistantGelContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAsDLoc"
                        frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssDGEL"
                        frmAssistantDegelContrat.frmAssistantDegelContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssRUPT", "MG2S_FAssRUPTE"
                        frmAssistantRuptureContrat.frmAssistantRuptureContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssECH"
                        frmAssistantEchange.frmAssistantEchange_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssPRL", "MG2S_FAssPRLE", "MG2S_FAssPRLC"
                        frmAssistantProlongeContrat.frmAssistantProlongeContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssRIN"
                        frmAssistantReintegration.frmAssistantReintegration_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssRES"
                        frmAssistantDemandeRestitution.frmAssistantDemandeRestitution_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssFIN"
                        frmAssistantFinContrat.frmAssistantFinContrat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssDES", "MG2S_FAssDESc"
                        frmAssistantDestruction.frmAssistantDestruction_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssRAC"
                        frmAssistantRachat.frmAssistantRachat_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssATR"
                        frmAssistantActuTarifs.frmAssistantActuTarifs_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                    Case "MG2S_FAssANN"
                        frmAssistantAnnulations.frmAssistantAnnulation_ItemEvent(pFormUID, pEvent, pBubbleEvent)
                End Select
            End If
        Catch ex As Exception
            ' The message gives form type, form UID, item UID, event type and phase, which is
            ' enough to find which branch above threw.
            SBOTools.SetStatusBarMessage("NorneFen : ItemEvent(FormType=" & pEvent.FormType.ToString & ", Form=" & pEvent.FormUID & ", Item=" & pEvent.ItemUID & ", EventType=" & pEvent.EventType.ToString & ", BeforeAction=" & pEvent.BeforeAction.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Only after-action data events are handled, so none of these handlers can cancel a save or a
    ''' load. BubbleEvent is passed on only to the quotation forms.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent
        Try

            If Not BusinessObjectInfo.BeforeAction Then
                ' après l'enregistrement des données
                Select Case BusinessObjectInfo.FormTypeEx
                    Case "60150" ' Fiche d'équipement
                        Select Case (BusinessObjectInfo.EventType)
                            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                                ' On loading an equipment card, its add-on data is refreshed from
                                ' the form UID.
                                frmEquipementClient.EquipementClient_RefreshData(BusinessObjectInfo.FormUID)
                        End Select
                    Case "134"
                        Select Case (BusinessObjectInfo.EventType)
                            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                                frmFicheClient.FicheClient_RefreshData(BusinessObjectInfo.FormUID)
                        End Select
                    Case "60126" ' Contrat de services
                        Select Case BusinessObjectInfo.EventType
                            ' Adding and updating a contract both save the NorneFen data, keyed by
                            ' ObjectKey.
                            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_ADD, SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE
                                frmContratDeService.ContratDeService_SaveData(BusinessObjectInfo.FormUID, BusinessObjectInfo.ObjectKey)
                            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                                ' Form activation is routed here too, in the data-event handler,
                                ' and the contract module receives it as a focus gain.
                                frmContratDeService.ContratDeService_GotFocus(BusinessObjectInfo.FormUID)
                            Case SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD
                                frmContratDeService.ContratDeService_RefreshData(BusinessObjectInfo.FormUID)
                        End Select
                    Case "149"
                        '   DEVIS
                        For Each cForm As frmDevis In frmDevis.colFormsDevis
                            cForm.frmDevis_FormDataEvent(BusinessObjectInfo, BubbleEvent)
                        Next

                End Select
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : FormDataEvent(Form=" & BusinessObjectInfo.FormUID & ",Evt=" & BusinessObjectInfo.EventType.ToString & ") : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Reads FORMEVENTS.txt from the startup folder. A missing or unreadable file ends the add-on
    ''' through Fatal, since without a filter the handlers above would not receive the events they
    ''' expect.
    ''' </summary>
    Private Sub ApplyFilterOnApplication()
        Try
            LoadFilters(System.Windows.Forms.Application.StartupPath & "\FORMEVENTS.txt", SBOapp)
        Catch ex As Exception
            Fatal(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the client event filter from a text file. A line starting with "Events" opens a new
    ''' filter whose event type comes from the text after its second space. Every later line adds
    ''' the text after its first "&gt;" as a form type of the current filter, and lines before the
    ''' first "Events" line are ignored.
    ''' </summary>
    Public Sub LoadFilters(ByVal pFileName As String, ByRef SboApp As SAPbouiCOM.Application)
        Dim objFilter As EventFilter = Nothing
        Dim objFilters As EventFilters = New EventFiltersClass
        Dim SR As StreamReader = New StreamReader(pFileName)
        Dim strRead As String
        Do Until SR.EndOfStream
            strRead = SR.ReadLine()
            If strRead.StartsWith("Events") Then
                ' For a line "Events A B", str becomes "A B", and the substring taken from its
                ' space, " B", is the part converted to BoEventTypes.
                Dim str As String = strRead.Substring(strRead.IndexOf(" ") + 1)
                objFilter = objFilters.Add(CType(str.Substring(str.IndexOf(" ")), BoEventTypes))
            Else
                If Not objFilter Is Nothing Then
                    ' A line with no ">" gives IndexOf -1, so the whole line is added as the form
                    ' type.
                    objFilter.AddEx(strRead.Substring(strRead.IndexOf(">") + 1))
                End If
            End If
        Loop
        ' The filter is applied only after the whole file has been read, so a file that fails
        ' part-way never gets applied at all.
        SboApp.SetFilter(objFilters)
        SR.Close()
    End Sub
    ''' <summary>
    ''' Creates the add-on's equipment-card fields (agency, internal agency, site history, return
    ''' request and date, deal, replacement, extension reason, freeze data, billed and frozen month
    ''' counts) when they are missing. It returns True when at least one field was created.
    ''' </summary>
    Public Function CheckInstall_OINS() As Boolean
        Dim blnHasChanged As Boolean = False

        If Not SBOTools.UDFExists("OINS", "IXVINOR_Agence") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_Agence"
            oUserFieldsMD.Description = "Agence"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            ' Add returns a nonzero code on failure. The DI error text is passed to Fatal, which
            ' ends the process, so the release and the flag below are never reached in that case.
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Agence' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            ' Releases the metadata object right away. The next block creates a fresh one for the
            ' following field rather than reusing this one.
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If
        If Not SBOTools.UDFExists("OINS", "MG2S_AgenceInt") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_AgenceInt"
            oUserFieldsMD.Description = "Agence Interne"
            ' A field linked to the internal agencies table, so its values have to be codes of
            ' that table. loadAgence fills its combos from the same table.
            oUserFieldsMD.LinkedTable = "MG2S_AgencesInt"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_AgenceInt' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "IXVINOR_HistoChantier") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_HistoChantier"
            oUserFieldsMD.Description = "Historique Chantiers"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_HistoChantier' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "IXVINOR_DmdRestitu") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_DmdRestitu"
            oUserFieldsMD.Description = "Restitution demandée"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 1
            ' Two valid values are defined, Y and N, with N as the default. The same pattern
            ' appears for the freeze-event field below.
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            oUserFieldsMD.DefaultValue = "N"
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_DmdRestitu' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "MG2S_RestDate") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_RestDate"
            oUserFieldsMD.Description = "Date restitution prévue"
            oUserFieldsMD.Type = BoFieldTypes.db_Date
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_RestDate' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "MG2S_RestInfos") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_RestInfos"
            oUserFieldsMD.Description = "Infos restitution"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 254
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_RestInfos' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "IXVINOR_Deal") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_Deal"
            oUserFieldsMD.Description = "Engagements"
            oUserFieldsMD.Type = BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 30
            oUserFieldsMD.LinkedTable = "MG2S_DealFE"
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_Deal' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "IXVINOR_RemplPar") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_RemplPar"
            oUserFieldsMD.Description = "Remplacé par"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_RemplPar' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "IXVINOR_MotifPrl") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "IXVINOR_MotifPrl"
            oUserFieldsMD.Description = "Motif dernière prolongation"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 30
            oUserFieldsMD.LinkedTable = "MG2S_NorneFen_MotPrl"
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'IXVINOR_MotifPrl' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "MG2S_EvtGel") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_EvtGel"
            oUserFieldsMD.Description = "Evènement de gel"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 1
            oUserFieldsMD.ValidValues.Value = "Y"
            oUserFieldsMD.ValidValues.Description = "Oui"
            oUserFieldsMD.ValidValues.Add()
            oUserFieldsMD.ValidValues.Value = "N"
            oUserFieldsMD.ValidValues.Description = "Non"
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_EvtGel' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "MG2S_NbMoisFact") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_NbMoisFact"
            oUserFieldsMD.Description = "Nb mois facturés"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_NbMoisFact' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OINS", "MG2S_NbMoisGel") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OINS"
            oUserFieldsMD.Name = "MG2S_NbMoisGel"
            oUserFieldsMD.Description = "Nb mois gelés"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_NbMoisGel' pour la table 'OINS' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If
        Return blnHasChanged
    End Function
    ''' <summary>
    ''' Adds the maintenance-article field to the items table when it is missing, and returns
    ''' whether it was created.
    ''' </summary>
    Public Function CheckInstall_OITM() As Boolean
        Dim blnHasChanged As Boolean = False
        If Not SBOTools.UDFExists("OITM", "MG2S_ArtMaint") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OITM"
            oUserFieldsMD.Name = "MG2S_ArtMaint"
            oUserFieldsMD.Description = "Article maintenance"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_ArtMaint' pour la table 'OITM' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If
        Return blnHasChanged
    End Function
    ''' <summary>
    ''' Adds the operation number and operation type fields to the activities table. UpdateActivity
    ''' writes them and BuildFMSActivites joins on the number, so both must exist before any wizard
    ''' saves.
    ''' </summary>
    Public Function CheckInstall_OCLG() As Boolean
        Dim blnHasChanged As Boolean = False
        If Not SBOTools.UDFExists("OCLG", "MG2S_NORNEFEN_OPNUM") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OCLG"
            oUserFieldsMD.Name = "MG2S_NORNEFEN_OPNUM"
            oUserFieldsMD.Description = "Numéro d'opération"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_NORNEFEN_OPNUM' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        If Not SBOTools.UDFExists("OCLG", "MG2S_NORNEFEN_OPTYP") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "OCLG"
            oUserFieldsMD.Name = "MG2S_NORNEFEN_OPTYP"
            oUserFieldsMD.Description = "Type d'opération"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 8
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_NORNEFEN_OPTYP' pour la table 'OCLG' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If

        Return blnHasChanged
    End Function
    ''' <summary>
    ''' Adds the extension-reason field, linked to the same reason table as the card's
    ''' IXVINOR_MotifPrl, to the quotation line table.
    ''' </summary>
    Public Function CheckInstall_QUT1() As Boolean
        Dim blnHasChanged As Boolean = False
        If Not SBOTools.UDFExists("QUT1", "MG2S_NORNEFEN_MOTPR") Then
            Dim oUserFieldsMD As UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oUserFieldsMD.TableName = "QUT1"
            oUserFieldsMD.Name = "MG2S_NORNEFEN_MOTPR"
            oUserFieldsMD.Description = "Motif Prolongation"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.EditSize = 30
            oUserFieldsMD.LinkedTable = "MG2S_NorneFen_MotPrl"
            If oUserFieldsMD.Add() <> 0 Then Fatal("Impossible de créer le champ 'MG2S_NORNEFEN_MOTPR' pour la table 'QUT1' : " & SBOcomp.GetLastErrorDescription)
            If System.Runtime.InteropServices.Marshal.IsComObject(oUserFieldsMD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oUserFieldsMD)
            blnHasChanged = True
        End If
        Return blnHasChanged
    End Function
    ''' <summary>
    ''' Refills a combo box with the rows of the internal agencies table. The first two columns of
    ''' each row become value and description, and errors only reach the status bar.
    ''' </summary>
    Public Sub loadAgence(ByVal pFormUID As String, ByVal pItemUID As String)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The query runs before the combo is emptied, so a failing query leaves the existing
            ' values in place.
            oRecordSet.DoQuery("select * from [@MG2S_AgencesInt]")
            ' Walks the indexes backwards so that each removal leaves the lower indexes unchanged.
            ' With 3 values, iCpt runs -3, -2, -1 and removes indexes 2, 1 and 0.
            For iCpt As Integer = -CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Count To -1
                CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Remove(-iCpt - 1, SAPbouiCOM.BoSearchKey.psk_Index)
            Next
            While Not oRecordSet.EoF
                CType(SBOforms.Item(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ValidValues.Add(CType(oRecordSet.Fields.Item(0).Value, String), CType(oRecordSet.Fields.Item(1).Value, String))
                oRecordSet.MoveNext()
            End While
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the add-on's two menu trees with one XML batch: a small "NorneFen" folder holding
    ''' Chantiers, and the main menu with its sub-folders. Each UniqueID here has to match a case in
    ''' MenuEvents for its click to do anything.
    ''' </summary>
    Public Sub InitMenu()
        ' Both roots are removed first, so running InitMenu again does not fail on UIDs that
        ' already exist.
        If SBOapp.Menus.Exists("MG2S_NorneFen_MainMenu") Then SBOapp.Menus.RemoveEx("MG2S_NorneFen_MainMenu")
        If SBOapp.Menus.Exists("MG2S_NorneFen_Definition") Then SBOapp.Menus.RemoveEx("MG2S_NorneFen_Definition")
        Dim msXML As String = "<Application>"
        msXML &= "<Menus><action type=""add"">"
        msXML &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43525"" String=""NorneFen"" Type=""2"" UniqueID=""MG2S_NorneFen_Definition""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Definition"" String=""Chantiers"" Type=""1"" UniqueID=""MG2S_NorneFen_Chantiers""></Menu>"
        ' The icon path is built from AppPath, which Main ends with a separator. Position 11 sets
        ' where the main menu sits under its parent.
        msXML &= "  <Menu Checked=""0"" Enabled=""1"" FatherUID=""43520"" Image=""" & AppPath & "NorneFen.bmp"" String=""NorneFen"" Type=""2"" UniqueID=""MG2S_NorneFen_MainMenu"" Position=""11""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Fiche équipement client"" Type=""1"" UniqueID=""MG2S_NorneFen_FicheEquipement""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Contrat de service""  Type=""1"" UniqueID=""MG2S_NorneFen_ContratService""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Génération des documents périodiques"" Type=""1"" UniqueID=""MG2S_NorneFen_GenereDocuments""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Locations longues durées"" Type=""2"" UniqueID=""MG2S_NorneFen_Assistants""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Mise en service"" Type=""1"" UniqueID=""MG2S_NorneFen_AssMES""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Transfert de matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_AssTrf""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Geler un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssGel""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Dégeler un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssDGel""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Rompre un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssRup""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Echange de matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_AssEch""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssProl""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Renouveler un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssRen""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Renouvelement matériel engagé"" Type=""1"" UniqueID=""MG2S_NorneFen_AssRenDEAL""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Demande de restitution de matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_AssREST""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Liste des matériels demandés en restitution"" Type=""1"" UniqueID=""MG2S_NorneFen_LResLD""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Réintégration en stock"" Type=""1"" UniqueID=""MG2S_NorneFen_AssReint""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Destruction d'un matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_AssDest""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Assistants"" String=""Rachat d'un matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_AssRach""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Locations ponctuelles"" Type=""2"" UniqueID=""MG2S_NorneFen_LocPonct""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_LocPonct"" String=""Demande de location"" Type=""1"" UniqueID=""MG2S_NorneFen_AssDLP""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_LocPonct"" String=""Mise en service"" Type=""1"" UniqueID=""MG2S_NorneFen_AssMesP""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_LocPonct"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssPrlC""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_LocPonct"" String=""Fin de contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_AssFinC""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_LocPonct"" String=""Demandes de locations ponctuelles en attente"" Type=""1"" UniqueID=""MG2S_NorneFen_LDemLP""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Contrats d'entretien"" Type=""2"" UniqueID=""MG2S_NorneFen_CntEnt""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_CntEnt"" String=""Création"" Type=""1"" UniqueID=""MG2S_NorneFen_ceMes""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_CntEnt"" String=""Transfert de contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_ceTrf""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_CntEnt"" String=""Rompre un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_ceRup""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_CntEnt"" String=""Prolonger un contrat"" Type=""1"" UniqueID=""MG2S_NorneFen_cePrl""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Contrats de garantie"" Type=""2"" UniqueID=""MG2S_NorneFen_CntGar""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_CntGar"" String=""Transfert de matériel"" Type=""1"" UniqueID=""MG2S_NorneFen_cgTrf""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Gestion de parc client"" Type=""2"" UniqueID=""MG2S_NorneFen_ParcC""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_ParcC"" String=""Destruction de matériel client"" Type=""1"" UniqueID=""MG2S_NorneFen_pcDes""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Gestion de dépôt"" Type=""2"" UniqueID=""MG2S_NorneFen_Depot""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Depot"" String=""Transfert de dépôt"" Type=""1"" UniqueID=""MG2S_NorneFen_deTrf""></Menu>"
        msXML &= "    <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_MainMenu"" String=""Outils"" Type=""2"" UniqueID=""MG2S_NorneFen_Outils""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Outils"" String=""Annuler une opération"" Type=""1"" UniqueID=""MG2S_NorneFen_Annuler""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Outils"" String=""Modifier les souches des contrats"" Type=""1"" UniqueID=""MG2S_NorneFen_RenumSouches""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Outils"" String=""Actualisation des tarifs dans les devis modèles"" Type=""1"" UniqueID=""MG2S_NorneFen_ActuTarifs""></Menu>"
        msXML &= "        <Menu Checked=""0"" Enabled=""1"" FatherUID=""MG2S_NorneFen_Outils"" String=""Paramètres"" Type=""1"" UniqueID=""MG2S_NorneFen_Params""></Menu>"
        msXML &= "</action></Menus>"
        msXML &= "</Application>"
        ' Creates all the menus in one client call. A malformed string here throws back to Main,
        ' which calls Fatal.
        SBOapp.LoadBatchActions(msXML)
    End Sub

    ''' <summary>
    ''' Removing the two roots also removes every sub-menu under them. DoQuit calls this before
    ''' ending the process.
    ''' </summary>
    Public Sub CloseMenu()
        SBOapp.Menus.RemoveEx("MG2S_NorneFen_MainMenu")
        SBOapp.Menus.RemoveEx("MG2S_NorneFen_Definition")
    End Sub


    ''' <summary>
    ''' Contract kind passed to the shared wizards to choose their mode. The explicit values run
    ''' from 1 to 4.
    ''' </summary>
    Public Enum enTypeContrat
        LocationCourteDuree = 1
        LocationLongueDuree = 2
        Entretien = 3
        Garantie = 4
    End Enum

    ''' <summary>
    ''' Orderly shutdown. It stops the watchdog, drops the splash, shows a closing bubble, pumps
    ''' messages for about a second, removes the menus and ends the process. It is called by the
    ''' quit menu and by the client's shutdown and company-change events.
    ''' </summary>
    Public Sub DoQuit()

        Dim oStartFrm As New Form1
        ' The watchdog is stopped before the wait loop below, which pumps messages, so its ticks
        ' are not handled during the shutdown.
        frmStart.TimerWatchDog.Enabled = False
        SBOTools.StatusBarSetText("NorneFen : Fermeture en cours... merci de bien vouloir patienter...", SAPbouiCOM.BoMessageTime.bmt_Short)
        If Not fSplash Is Nothing Then fSplash = Nothing
        GC.Collect()
        oStartFrm.ShowInTaskbar = False
        oStartFrm.Show()

        Dim msg As New frmMessageBulle
        msg.frmMessageBulle_Load(Nothing, Nothing)
        msg.OpaciteNominale = 128
        msg.SetOpacite(128)
        msg.SetInfos("Fermeture de NorneFen en cours..." & vbCrLf & "Merci de bien vouloir patienter (1/2)")
        ' Puts the bubble OFFSET_BOTTOMINSTANTMESSAGE (30) pixels above the bottom of the working
        ' area and centres it horizontally.
        msg.Top = Screen.PrimaryScreen.WorkingArea.Height - msg.Height - OFFSET_BOTTOMINSTANTMESSAGE
        msg.Left = (Screen.PrimaryScreen.WorkingArea.Width - msg.Width) / 2
        msg.Show()
        msg.Visible = True
        msg.Refresh()
        System.Windows.Forms.Application.DoEvents()
        ' The loop runs from 0 to 9 * (1000 / 100) = 90, which is 91 passes of DoEvents with a 10
        ' ms sleep each, about 0.9 s, and keeps the bubble painted while the client handles the
        ' shutdown.
        For iCpt As Integer = 0 To 9 * (1000 / 100)
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(1000 / 100)
        Next
        ' The menus are removed only after the wait. Then the second status text is set, and End
        ' stops the process.
        CloseMenu()
        msg.SetInfos("Fermeture de NorneFen en cours..." & vbCrLf & "Merci de bien vouloir patienter (2/2)")
        End
    End Sub
    ''' <summary>
    ''' Shutdown used when Main could not reach the client. It skips the status bar and CloseMenu,
    ''' since SBOapp may be Nothing. It shows pStr in a centred bubble at opacity 204, then ends the
    ''' process without waiting.
    ''' </summary>
    Public Sub DoUrgentQuit(ByVal pStr As String)
        Dim oStartFrm As New Form1
        frmStart.TimerWatchDog.Enabled = False
        If Not fSplash Is Nothing Then fSplash = Nothing
        GC.Collect()
        oStartFrm.ShowInTaskbar = False
        oStartFrm.Show()

        Dim msg As New frmMessageBulle
        msg.frmMessageBulle_Load(Nothing, Nothing)
        msg.OpaciteNominale = 128
        msg.SetOpacite(204)
        msg.SetInfos(pStr)
        msg.Top = (Screen.PrimaryScreen.WorkingArea.Height - msg.Height) / 2
        msg.Left = (Screen.PrimaryScreen.WorkingArea.Width - msg.Width) / 2
        msg.Show()
        msg.Visible = True
        msg.Refresh()
        System.Windows.Forms.Application.DoEvents()

        End
    End Sub

    ''' <summary>
    ''' Loads service call 4, overwrites its customer, item, serial, contract and status with fixed
    ''' values and saves it, then reports the result on the status bar.
    ''' </summary>
    Public Sub Test()
        Try
            Dim oServiceCall As ServiceCalls = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceCalls)
            If oServiceCall.GetByKey(4) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : Test : Impossible d'accéder à l'appel de service '4'", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If
            oServiceCall.CustomerCode = "C0000"
            oServiceCall.ContactCode = -1
            oServiceCall.ItemCode = "ZTRFLOCA1"
            oServiceCall.InternalSerialNum = "NE PAS UTILISER"
            oServiceCall.ManufacturerSerialNum = ""
            oServiceCall.ContractID = -1
            oServiceCall.Status = -3
            If oServiceCall.Update() <> 0 Then
                SBOTools.SetStatusBarMessage("NorneFen : Test : Erreur à la mise à jour : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Else
                SBOTools.SetStatusBarMessage("NorneFen : Test : Ca marche :)", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : Test : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try

    End Sub

    ''' <summary>
    ''' Tells whether a contract has service calls, either on the contract itself or on any
    ''' equipment card among its lines. Any error, including a ContractID that CInt cannot convert,
    ''' gives True, so callers treat a failed check as "calls exist".
    ''' </summary>
    Public Function checkServicesCallsOnCS(ByVal ContractID As String) As Boolean
        Try
            Dim osCS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            osCS.DoQuery("Select * from OSCL where ContractID=" & CInt(ContractID).ToString)
            If osCS.RecordCount > 0 Then Return True
            osCS.DoQuery("select insID from ctr1 where ContractID=" & CInt(ContractID).ToString)
            While Not osCS.EoF
                ' Stops at the first card that has a call. The contract-level query above has
                ' already returned when the contract itself has one.
                If checkServicesCallsOnFE(osCS.Fields.Item("INSID").Value.ToString) Then Return True
                osCS.MoveNext()
            End While
            Return False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("CheckServicesCallsOnCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' An error returns True, which keeps callers on the side of "calls exist".
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Tells whether any service call references the given equipment card. As above, a conversion
    ''' or query error returns True.
    ''' </summary>
    Public Function checkServicesCallsOnFE(ByVal InsId As String) As Boolean
        Try
            Dim osCS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            osCS.DoQuery("Select * from OSCL where InsId=" & CInt(InsId).ToString)
            If osCS.RecordCount > 0 Then Return True
            Return False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("CheckServicesCallsOnCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Return True
        End Try
    End Function
    ''' <summary>
    ''' Reads a numeric field of row "1" of the settings user table, by default U_Souche.
    ''' GenereDevisModeleAssistant applies the result as the quotation series only when it is above
    ''' 0.
    ''' </summary>
    Public Function GetSoucheDevisModele(Optional ByVal Champs As String = "U_Souche") As Integer
        Dim oCfgParams As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params")
        oCfgParams.GetByKey("1")
        Return CInt(oCfgParams.UserFields.Fields.Item(Champs).Value)
    End Function
    ''' <summary>
    ''' Gives the ID of the first contract of service type 'R' that has a line for this card, or -1
    ''' when there is none. When several contracts match, the first row returned wins.
    ''' </summary>
    Public Function GetCSLocFromFE(ByVal pInsID As Integer) As Integer
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.InsID=" & pInsID.ToString & " AND OCTR.SrvcType='R'")
        If oRS.EoF Then
            Return -1
        Else
            Return CInt(oRS.Fields.Item(0).Value)
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetCSLocFromFE, but for service type 'W'.
    ''' </summary>
    Public Function GetCSWarantyFromFE(ByVal pInsID As Integer) As Integer
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.InsID=" & pInsID.ToString & " AND OCTR.SrvcType='W'")
        If oRS.EoF Then
            Return -1
        Else
            Return CInt(oRS.Fields.Item(0).Value)
        End If
    End Function

    ''' <summary>
    ''' Splits a contract in two. The cards in ColFeScindees move to a new contract that copies the
    ''' original's header, user fields and extension row, and the cards in ColFeConservees stay on
    ''' the original. It returns the new contract ID, or "" on any failure.
    ''' </summary>
    Public Function ScindeContrat(ByVal ContractID As String, ByVal ColFeConservees As Collection, ByVal ColFeScindees As Collection) As String
        Dim i As Integer
        Dim NewContractID As String
        NewContractID = ""
        Try
            SBOTools.AddLog("ScindeContrat : Début", 3)
            Dim osv As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim osvD As SAPbobsCOM.ServiceContracts

            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Passage du contrat en type groupe article ", 4)
            ' First pass: the original becomes an item-group contract and each of its lines gets
            ' the delink group that Main read from the settings. After a successful update, SQL
            ' clears the card columns of its CTR1 rows and deletes the rows with Line > 1.
            If osv.GetByKey(ContractID) Then
                osv.ContractType = BoContractTypes.ct_ItemGroup
                For i = 0 To osv.Lines.Count - 1
                    osv.Lines.SetCurrentLine(i)
                    osv.Lines.ItemGroup = SBOTools.oItemGroupsDeLink
                Next
                osv.Update()
                ' Success is judged by the company's last error code rather than by the return
                ' value of Update. On error the status bar shows the DI text and "" is returned
                ' before anything is created.
                If SBOcomp.GetLastErrorCode = 0 Then
                    oRs.DoQuery("Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & ContractID.ToString)
                    oRs.DoQuery("DELETE FROM CTR1 WHERE ContractID=" & ContractID.ToString & " and Line>1")
                    SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Passage du contrat en type groupe article : OK", 5)
                Else
                    SBOTools.SetStatusBarMessage("ScindeContrat : contrat : " & ContractID & " : Erreur au passage du contrat en type groupe d'article : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                    Return ""
                End If
            End If

            SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat", 4)
            osvD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' The original is reloaded, so this pass sees the lines as they stand after the update
            ' and the SQL above. If the contract cannot be loaded at this point the function falls
            ' through and returns "".
            If osv.GetByKey(ContractID) Then
                osv.ContractType = BoContractTypes.ct_SerialNumber
                osvD.CustomerCode = osv.CustomerCode
                osvD.StartDate = osv.StartDate
                ' The new contract is created with its end date equal to its start date. The real
                ' end date is set only after the Add, when the contract is reloaded further down.
                osvD.EndDate = osv.StartDate
                osvD.ContractTemplate = osv.ContractTemplate
                osvD.ServiceType = osv.ServiceType
                osvD.Status = osv.Status
                ' The termination date is copied only for terminated contracts, and the same test
                ' decides below whether each new line gets it.
                If osvD.Status = BoSvcContractStatus.scs_Terminated Then osvD.TerminationDate = osv.TerminationDate

                ' These user fields (terms, rental type, initial and current end, renewal
                ' tracking, the bank details and the mandate number) are copied one by one. A
                ' field that is not listed here is not copied.
                osvD.UserFields.Fields.Item("U_MG2S_TermEchu").Value = osv.UserFields.Fields.Item("U_MG2S_TermEchu").Value
                osvD.UserFields.Fields.Item("U_TypeLoc").Value = osv.UserFields.Fields.Item("U_TypeLoc").Value
                osvD.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = osv.UserFields.Fields.Item("U_IXVINOR_FININIT").Value
                osvD.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = osv.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value

                osvD.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = osv.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value
                osvD.UserFields.Fields.Item("U_IXVINOR_CTRREN").Value = osv.UserFields.Fields.Item("U_IXVINOR_CTRREN").Value

                osvD.UserFields.Fields.Item("U_MG2S_RIB_ID").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_ID").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_NAME").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_NAME").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_BANK").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_BANK").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_BRCH").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_BRCH").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_ACCT").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_ACCT").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_KEY").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_KEY").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_BIC").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_BIC").Value
                osvD.UserFields.Fields.Item("U_MG2S_RIB_IBAN").Value = osv.UserFields.Fields.Item("U_MG2S_RIB_IBAN").Value
                osvD.UserFields.Fields.Item("U_MG2S_RUM_NO").Value = osv.UserFields.Fields.Item("U_MG2S_RUM_NO").Value

                osvD.Owner = osv.Owner

                For i = 1 To ColFeScindees.Count
                    SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat : Transfert de la FE " & ColFeScindees(i).ToString & " vers le nouveau Contrat", 4)

                    oRs.DoQuery("Select ItemCode, InternalSN from OINS where InsId='" & StrClean(ColFeScindees(i).ToString) & "'")
                    ' A card with no OINS row is skipped without adding a line, so the next card
                    ' is written onto the line that is still current.
                    If Not oRs.EoF Then
                        osvD.Lines.ItemCode = oRs.Fields.Item(0).Value.ToString
                        osvD.Lines.InternalSerialNum = oRs.Fields.Item(1).Value.ToString
                        If osvD.Status = BoSvcContractStatus.scs_Terminated Then osvD.Lines.TerminationDate = osv.TerminationDate
                        If ColFeScindees.Count > osvD.Lines.Count Then
                            osvD.Lines.Add()
                        End If
                    End If
                Next

                ' The cards to keep are written back onto the reloaded original with the same
                ' add-only-when-short rule. The original itself is saved only at the end, after
                ' the new contract and its extension row exist.
                For i = 1 To ColFeConservees.Count
                    SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Scindage du contrat : FE conservée : " & ColFeConservees(i).ToString, 4)
                    oRs.DoQuery("Select ItemCode, InternalSN from OINS where InsId='" & StrClean(ColFeConservees(i).ToString) & "'")
                    osv.Lines.ItemCode = oRs.Fields.Item(0).Value.ToString
                    osv.Lines.InternalSerialNum = oRs.Fields.Item(1).Value.ToString
                    If ColFeConservees.Count > osv.Lines.Count Then
                        osv.Lines.Add()
                    End If
                Next

                If osvD.Add() <> 0 Then Return ""
                ' GetNewObjectKey gives the key of the contract just added. It is read straight
                ' after Add, before any other object is added.
                NewContractID = SBOcomp.GetNewObjectKey.ToString
                ' The new contract is reloaded so its header and every one of its lines can take
                ' the original's end date in place of the start date used at creation.
                If osvD.GetByKey(NewContractID) Then
                    osvD.EndDate = osv.EndDate
                    For i = 0 To osvD.Lines.Count - 1
                        osvD.Lines.SetCurrentLine(i)
                        osvD.Lines.EndDate = osvD.EndDate
                    Next
                    If osvD.Update() <> 0 Then Return ""
                    SBOTools.AddLog("ScindeContrat : contrat : " & ContractID & " : Création du nouveau contrat effectuée (Contrat : " & NewContractID & ")", 5)

                    SBOTools.AddLog("ScindeContrat : Ajout d'une extention du nouveau contrat (" & NewContractID & ") dans IXVINOR_ContratService", 4)
                    ' The extension row in @IXVINOR_ContratService is copied only when the original
                    ' contract has one. Its Code and Name both become the new contract ID.
                    oRs.DoQuery(" select * from [@IXVINOR_ContratService] where code=" & osv.ContractID.ToString)
                    ' When the original has no extension row, nothing is copied here and the split
                    ' still goes on to update the original.
                    If Not oRs.EoF Then
                        Dim oUt As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                        oUt.Code = NewContractID
                        oUt.Name = NewContractID

                        oUt.UserFields.Fields.Item("U_AlerteTxt").Value = oRs.Fields.Item("U_AlerteTxt").Value
                        oUt.UserFields.Fields.Item("U_AlerteDate").Value = oRs.Fields.Item("U_AlerteDate").Value
                        oUt.UserFields.Fields.Item("U_FrequQte").Value = oRs.Fields.Item("U_FrequQte").Value
                        oUt.UserFields.Fields.Item("U_FrequUnite").Value = oRs.Fields.Item("U_FrequUnite").Value
                        oUt.UserFields.Fields.Item("U_JourGen").Value = oRs.Fields.Item("U_JourGen").Value
                        oUt.UserFields.Fields.Item("U_TypeDoc").Value = oRs.Fields.Item("U_TypeDoc").Value
                        oUt.UserFields.Fields.Item("U_NumDevis").Value = oRs.Fields.Item("U_NumDevis").Value
                        oUt.UserFields.Fields.Item("U_Souche").Value = oRs.Fields.Item("U_Souche").Value

                        If oUt.Add() <> 0 Then Return ""
                        SBOTools.AddLog("ScindeContrat :  Ajout d'une extention du nouveau contrat (" & NewContractID & ")  dans IXVINOR_ContratService effectuée", 5)
                    End If


                    ' The original is updated last, with the ContractType and lines set above. A
                    ' failure here returns "" even though the new contract has already been added.
                    If osv.Update() <> 0 Then Return ""
                    Return NewContractID
                End If
                Return ""
            End If
            Return ""
        Catch ex As Exception
            ' Only the exception path rolls back, through SBOTools.EndTransaction. The other
            ' failure paths return "" without calling it.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, "ScindeContrat : contrat : " & ex.Message, "Opération annulée")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' True when the internal agencies table holds at least one row. Errors are logged at level 2
    ''' and give False, so a missing table is treated as "no internal agencies".
    ''' </summary>
    Public Function GestionAgencesInternes() As Boolean
        Try
            Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery("SELECT COUNT(*) FROM [@MG2S_AGENCESINT]")
            If oRS.EoF Then Return False
            Return (oRS.Fields.Item(0).Value > 0)
        Catch ex As Exception
            SBOTools.AddLog("GestionAgencesInternes : une erreur s'est produite lors du test des agences internes, les agences internes ne sont pas obligatoires. " & ex.Message, 2)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Prepares the shared template-selection form for a direct-debit authorisation: it clears
    ''' insID when its Length is above 1, sets the template type, the document prefix and the title,
    ''' and then opens the form.
    ''' </summary>
    Public Sub EditAuthPrelevSuiteAvenant()
        If Not frmSelectionModeleContrat.insID Is Nothing AndAlso frmSelectionModeleContrat.insID.Length > 1 Then frmSelectionModeleContrat.insID = Nothing
        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
        frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
    End Sub

    ''' <summary>
    ''' Rewrites the first site line of a quotation. A line with item code "-" whose description
    ''' starts with "chantier" or "site", in any case, becomes "SITE : " plus the header's
    ''' U_IXVINOR_Chantier. Returns False when the quotation is missing or the update fails. Returns
    ''' True when the line is updated or when no such line exists.
    ''' </summary>
    Public Function UpdateQuotationLineChantierByDocEntry(ByVal docentry As Integer) As Boolean
        Dim oDoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        If oDoc.GetByKey(docentry) = False Then Return False
        For i As Integer = 0 To oDoc.Lines.Count - 1
            oDoc.Lines.SetCurrentLine(i)
            ' Or rather than OrElse means both prefixes are always tested. The lower-casing makes
            ' a description such as "Chantier Nord" match, because "chantier nord" starts with
            ' "chantier".
            If oDoc.Lines.ItemCode = "-" AndAlso (oDoc.Lines.ItemDescription.ToLower.StartsWith("chantier") Or oDoc.Lines.ItemDescription.ToLower.StartsWith("site")) Then
                oDoc.Lines.ItemDescription = "SITE : " & oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value.ToString
                ' Only the first matching line is rewritten, since the function returns here
                ' whatever the result of the update.
                If oDoc.Update() = 0 Then
                    Return True
                Else
                    Return False
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Stamps the model quotation of a contract with that contract ID. It takes the quotation
    ''' number from the contract's extension row and the customer from the contract, then updates
    ''' the newest quotation (highest DocEntry) with that number and customer.
    ''' </summary>
    Public Sub UpdateDevisModeleContractID(ByVal pContractid As Integer)
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' COALESCE(U_NumDevis,0) <> 0 leaves out extension rows with no quotation number or with
        ' 0.
        oRS.DoQuery("SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code ='" & pContractid.ToString & "' and COALESCE(U_NumDevis,0) <>0")
        Dim DocNum As Integer = CType(oRS.Fields.Item(0).Value, Integer)
        oRS.DoQuery("SELECT CstmrCode FROM OCTR WHERE ContractID=" & pContractid.ToString)

        Dim DocEntry As Integer
        Dim pCardCode As String
        pCardCode = oRS.Fields.Item(0).Value.ToString
        ' Quotation numbers can repeat across series, so the customer narrows the match and ORDER
        ' BY DocEntry DESC with TOP 1 keeps the latest one.
        oRS.DoQuery("SELECT TOP 1 DocEntry FROM OQUT WHERE DocNum=" & DocNum.ToString & " AND CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "' ORDER BY DocEntry DESC")
        DocEntry = oRS.Fields.Item(0).Value

        If oRS.EoF = False Then
            oRS.DoQuery("Update OQUT SET U_IXVINOR_ContractID = " & pContractid.ToString & " where DocEntry=" & DocEntry.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Finds the DocEntry of a model quotation from its DocNum, narrowing step by step when several
    ''' quotations share the number: first by contract stamp or customer, then by the contract's
    ''' customer. It returns -1 when none, or more than one, is left.
    ''' </summary>
    Public Function GetDocEntryDevisModele(ByVal pDocNum As String, Optional ByVal pContractID As Integer = Nothing, Optional ByVal pCardCode As String = "") As Integer
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim request As String = "SELECT DocEntry FROM OQUT WHERE DocNum=" & StrClean(pDocNum, False)
        oRS.DoQuery(request)
        ' A single match is returned without looking at the contract or the customer at all.
        If oRS.RecordCount = 0 Then Return -1
        If oRS.RecordCount = 1 Then Return oRS.Fields.Item("DocEntry").Value
        If oRS.RecordCount > 1 Then
            ' For an Integer, comparing with Nothing is comparing with 0, so a contract ID of 0
            ' counts as "no contract" and the customer filter is used instead.
            If Not pContractID = Nothing Then
                request &= " AND U_IXVINOR_ContractID=" & pContractID.ToString
            Else
                If Not pCardCode = "" Then request &= " AND CardCode='" & StrClean(pCardCode, False) & "' "
            End If
            oRS.DoQuery(request)
            If oRS.RecordCount = 0 Then Return -1
            If oRS.RecordCount = 1 Then Return oRS.Fields.Item("DocEntry").Value
            If oRS.RecordCount > 1 Then
                Dim str As String = pCardCode
                ' When no customer was given, it is read from the contract so that a last filter
                ' can still be applied. The filter is added to a request that may already filter
                ' by contract.
                If str = "" Then str = SBOTools.GetSelect("SELECT CstmrCode FROM OCTR WHERE ContractID=" & pContractID.ToString)
                request &= " AND CardCode='" & StrClean(str, False) & "' "
                oRS.DoQuery(request)
                If oRS.RecordCount = 1 Then Return oRS.Fields.Item("DocEntry").Value
                Return -1
            End If
        End If
    End Function
    ''' <summary>
    ''' Returns the DocNum of a quotation, as given by SBOTools.GetSelect. With no As clause, the
    ''' declared return type is Object.
    ''' </summary>
    Public Function GetDocNumDevisModele(ByVal pDocEntry As Integer)
        Return SBOTools.GetSelect("SELECT DocNum FROM OQUT WHERE DocEntry=" & pDocEntry.ToString)
    End Function

    ''' <summary>
    ''' Fills a wizard's card grid and selects every row: a card the user then unselects is one
    ''' the operation leaves aside.
    ''' </summary>
    Public Sub ChargeFESelectionnees(ByVal pGrid As SAPbouiCOM.Grid, ByVal pQuery As String)
        ' The query's result replaces the grid's data table, so pQuery decides both the columns
        ' and the cards shown.
        pGrid.DataTable.ExecuteQuery(pQuery)
        ' Clears any earlier selection first, so that after the loop the selection is exactly the
        ' rows of this query.
        pGrid.Rows.SelectedRows.Clear()
        For i As Integer = 0 To pGrid.Rows.Count - 1
            pGrid.Rows.SelectedRows.Add(i)
        Next
    End Sub

    ''' <summary>
    ''' The quotation pane of a wizard (on pPane) must hold at least one article, with the payment
    ''' terms; otherwise the wizard goes back to it.
    ''' </summary>
    Public Function VerifDevisAssistant(ByVal pFormUID As String, ByVal pPane As Integer) As Boolean
        Dim mDevis As SAPbouiCOM.Matrix = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
        ' Rows are 1-based. The first row that has an article in any of the three columns decides
        ' the result, so the later rows are not checked.
        For i As Integer = 1 To mDevis.RowCount
            For Each Col As String In {"ArticleLoc", "ArticleEnt", "ArticleRac"}
                If CType(mDevis.Columns.Item(Col).Cells.Item(i).Specific, SAPbouiCOM.EditText).Value <> "" Then
                    ' Payment terms are checked only once an article has been found. An empty
                    ' quotation gets the "at least one article" message instead.
                    If SBOTools.GetValComboBox(pFormUID, "cCdtPay") = "" Then
                        SBOapp.MessageBox("Veuillez renseigner une information dans le champ Conditions de paiement")
                        ' Sends the wizard back to the quotation pane, so the user lands where the
                        ' missing data has to be entered.
                        SBOforms.Item(pFormUID).PaneLevel = pPane
                        Return False
                    End If
                    Return True
                End If
            Next
        Next
        SBOapp.MessageBox("Veuillez renseigner au moins un article dans le devis modèle")
        SBOforms.Item(pFormUID).PaneLevel = pPane
        Return False
    End Function

    ''' <summary>
    ''' Creates a contract's model quotation from a wizard's quotation pane, inside the open
    ''' transaction: a site line, then for each machine the articles of its shown columns (rental,
    ''' maintenance and, when chosen, buy-back) at their net price, with the machine's serial. The
    ''' intragroup terms go along when pIntraGroupe. Gives the quotation's DocEntry in pDocEntry.
    ''' </summary>
    Public Function GenereDevisModeleAssistant(ByVal pFormUID As String, ByVal pCardCode As String, ByVal pIntraGroupe As Boolean, ByVal pNumAtCard As String, ByRef pDocEntry As Integer) As Boolean
        Try
            Dim oDevis As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            Dim mDevis As SAPbouiCOM.Matrix = SBOforms.Item(pFormUID).Items.Item("mDevis").Specific
            oDevis.CardCode = pCardCode
            ' Series 0 or lower in the settings leaves the client's default series on the
            ' quotation.
            Dim Souche As Integer = GetSoucheDevisModele("U_Souche")
            If Souche > 0 Then oDevis.Series = Souche
            oDevis.DocDate = Now
            oDevis.DocDueDate = Now
            If pNumAtCard IsNot Nothing Then oDevis.NumAtCard = pNumAtCard
            ' The salesperson and payment-terms codes are converted only when their combos hold a
            ' value, because CInt of an empty string would throw.
            If SBOTools.GetValComboBox(pFormUID, "cCommercia") <> "" Then oDevis.SalesPersonCode = CInt(SBOTools.GetValComboBox(pFormUID, "cCommercia"))
            oDevis.ShipToCode = SBOTools.GetValComboBox(pFormUID, "cAdrLiv")
            If SBOTools.GetValComboBox(pFormUID, "cCdtPay") <> "" Then oDevis.PaymentGroupCode = CInt(SBOTools.GetValComboBox(pFormUID, "cCdtPay"))
            oDevis.PaymentMethod = SBOTools.GetValComboBox(pFormUID, "cModPay")
            oDevis.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = SBOTools.GetValEditText(pFormUID, "tNom")
            oDevis.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            ' The destination terms and payment method go into their own user fields only for
            ' intragroup contracts.
            If pIntraGroupe Then
                oDevis.UserFields.Fields.Item("U_IXVINOR_CCLI_DST").Value = SBOTools.GetValComboBox(pFormUID, "cCdtPay2")
                oDevis.UserFields.Fields.Item("U_IXVINOR_PCLI_DST").Value = SBOTools.GetValComboBox(pFormUID, "cModPay2")
            End If
            ' The site line is written on the document's initial line before any Add. Each article
            ' then goes on a new line added first, so the site line always stays at the top.
            oDevis.Lines.ItemCode = "-"
            oDevis.Lines.ItemDescription = "SITE : " & SBOTools.GetValEditText(pFormUID, "tNom")
            For i As Integer = 1 To mDevis.RowCount
                For Each Sorte As String In {"Loc", "Ent", "Rac"}
                    Dim Article As String = CType(mDevis.Columns.Item("Article" & Sorte).Cells.Item(i).Specific, SAPbouiCOM.EditText).Value
                    ' A cell is skipped when it is empty, when its column is hidden, or, for
                    ' buy-back, when the row's OptionRac box is not ticked.
                    If Article = "" OrElse Not mDevis.Columns.Item("Article" & Sorte).Visible OrElse (Sorte = "Rac" AndAlso Not CType(mDevis.Columns.Item("OptionRac").Cells.Item(i).Specific, SAPbouiCOM.CheckBox).Checked) Then Continue For
                    Dim Prix As Double = SBOTools.SBOVal(CType(mDevis.Columns.Item("Prix" & Sorte).Cells.Item(i).Specific, SAPbouiCOM.EditText).Value)
                    oDevis.Lines.Add()
                    oDevis.Lines.ItemCode = Article
                    oDevis.Lines.Quantity = 1
                    ' The price is net of the line's discount percentage. For a price of 100 and a
                    ' discount of 15, the unit price is 100 - 100 * 15 / 100 = 85.
                    oDevis.Lines.UnitPrice = Prix - Prix * SBOTools.SBOVal(CType(mDevis.Columns.Item("Remise" & Sorte).Cells.Item(i).Specific, SAPbouiCOM.EditText).Value) / 100
                    ' Each article line carries the serial of its machine row, so a row with both
                    ' rental and maintenance articles gives two lines with the same serial.
                    oDevis.Lines.UserFields.Fields.Item("U_IXVINOR_SERIAL").Value = CType(mDevis.Columns.Item("NumSerie").Cells.Item(i).Specific, SAPbouiCOM.EditText).Value
                Next
            Next
            If oDevis.Add() <> 0 Then
                SBOapp.MessageBox("Impossible de créer le devis modèle : " & SBOcomp.GetLastErrorDescription())
                Return False
            End If
            ' The new quotation's key is handed back to the caller through pDocEntry, and True
            ' means the quotation was added.
            pDocEntry = CInt(SBOcomp.GetNewObjectKey())
            Return True
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : GenereDevisModeleAssistant : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the site line of a model quotation. A positive pDocEntry is used as is; otherwise
    ''' the quotation is found from its number, contract and customer, and a lookup that returns -1
    ''' gives False.
    ''' </summary>
    Public Function UpdateQuotationLineChantierByDocNum(ByVal DocNum As String, ByVal pContractID As Integer, Optional ByVal pCardCode As String = "", Optional ByVal pDocEntry As Integer = 0) As Boolean
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        If pDocEntry > 0 Then
            Return UpdateQuotationLineChantierByDocEntry(pDocEntry)
        Else
            Dim DocEntry As Integer = GetDocEntryDevisModele(DocNum, pContractID, pCardCode)
            If DocEntry > 0 Then
                Return UpdateQuotationLineChantierByDocEntry(DocEntry)
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Adds the contract's current site and machines at the top of the contract's U_MG2S_HISTO
    ''' text, unless the history already begins with exactly the same text.
    ''' </summary>
    Public Sub AddHistoCtr(ByVal pContractID As Integer)
        Dim strNewHisto As String = ""

        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Contract lines are matched to cards on item code and internal serial together. A line
        ' whose pair has no card is left out of the history.
        Dim request As String = "select T1.ItemCode, T1.InternalSN, T2.instLction from ctr1 T1 inner join oins T2 on T2.itemcode=T1.itemcode and T2.internalsn=T1.internalsn where T1.ContractID=" & pContractID.ToString
        oRS.DoQuery(request)
        If Not oRS.EoF Then
            ' The site comes from the first row only, so for a contract spanning several cards the
            ' history names the site of whichever card the query returns first.
            strNewHisto = "Chantier : " + oRS.Fields.Item("instLction").Value + vbCrLf + "Machine(s) : "
        End If
        While Not oRS.EoF
            strNewHisto += (oRS.Fields.Item("ItemCode").Value + " (" + oRS.Fields.Item("InternalSN").Value + "), ")
            oRS.MoveNext()
        End While
        ' Removes the last ", " and ends the block with a line break, giving for example "Chantier
        ' : X", a break, "Machine(s) : I1 (S1), I2 (S2)" and a break.
        If strNewHisto.Length > 2 Then strNewHisto = strNewHisto.Substring(0, strNewHisto.Length - 2) & vbCrLf

        ' The new text is prepended. The LEFT test compares the start of the existing history with
        ' the new block and skips the update when they are equal. When no line matched, the block
        ' is empty, LEFT(...,0) is '' and no row is updated.
        request = "UPDATE OCTR SET U_MG2S_HISTO=CAST('" & StrClean(strNewHisto, False) & "' AS NVARCHAR(MAX))+COALESCE(CAST(U_MG2S_HISTO AS NVARCHAR(MAX)),'') WHERE ContractID=" & pContractID.ToString & " AND LEFT(COALESCE(CAST(U_MG2S_HISTO AS VARCHAR(255)),'')," & strNewHisto.Length.ToString & ")<>'" & StrClean(strNewHisto, False) & "'"
        oRS.DoQuery(request)
    End Sub
    ''' <summary>
    ''' Decides whether a wizard may go past its bSuivant step. The form type without the "MG2S_F"
    ''' prefix is the operation code; an unknown code, or one whose U_ReqAct is not "O", passes.
    ''' Otherwise the activity in the ClgCode data source must exist and, when U_ChkSujetAct is "O",
    ''' carry the subject U_SujetAct.
    ''' </summary>
    Public Function CheckActivity(ByVal pFormUID As String) As Boolean
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim objUserDataSources As SAPbouiCOM.UserDataSources

        oForm = SBOapp.Forms.Item(pFormUID)
        oItems = oForm.Items
        objUserDataSources = oForm.DataSources.UserDataSources

        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' For example, a form of type MG2S_FAssMES gives the code AssMES, the same code
        ' BuildFMSActivites used to name that form's formatted search.
        Dim strFormType As String = oForm.TypeEx.Replace("MG2S_F", "")
        oRS.DoQuery("SELECT * FROM [@MG2S_NORNEFEN_TYPOP] WHERE Code='" & StrClean(strFormType, False) & "'")
        If oRS.EoF Then Return True
        If oRS.Fields.Item("U_ReqAct").Value <> "O" Then Return True
        Dim blnReqSujet As Boolean = (oRS.Fields.Item("U_ChkSujetAct").Value = "O")
        Dim strSujet As String = oRS.Fields.Item("U_SujetAct").Value
        ' An unreadable activity number makes xVal or the conversion throw. The exception reaches
        ' the item handler's Catch, which logs it and leaves the event going ahead.
        Dim intActivite As Integer = CType(xVal(CType(objUserDataSources.Item("ClgCode").ValueEx, String)), Integer)
        oRS.DoQuery("select ocls.Name from oclg left join OCLS on ocls.Code=oclg.CntctSbjct where OCLG.ClgCode=" & intActivite.ToString)
        ' An activity that does not exist fails the check even when no subject is required.
        If oRS.EoF = True Then Return False
        If blnReqSujet AndAlso oRS.Fields.Item(0).Value <> strSujet Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Stamps the wizard's activity with the operation number and the operation code taken from the
    ''' form type, so the activity can later be tied to the operation. A failed save throws with the
    ''' DI error text.
    ''' </summary>
    Public Sub UpdateActivity(ByVal pFormUID As String, ByVal pNumOp As Integer)
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim objUserDataSources As SAPbouiCOM.UserDataSources

        oForm = SBOapp.Forms.Item(pFormUID)
        oItems = oForm.Items
        objUserDataSources = oForm.DataSources.UserDataSources

        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strFormType As String = oForm.TypeEx.Replace("MG2S_F", "")
        Dim intActivite As Integer = -1
        Try
            ' An activity number that cannot be read ends the routine quietly, before any business
            ' object is loaded.
            intActivite = CType(xVal(CType(objUserDataSources.Item("ClgCode").ValueEx, String)), Integer)
        Catch ex As Exception
            Exit Sub
        End Try

        Dim oContact As SAPbobsCOM.Contacts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        ' An activity that cannot be loaded is left as it is, with no error.
        If oContact.GetByKey(intActivite) Then
            oContact.UserFields.Fields.Item("U_MG2S_NORNEFEN_OPNUM").Value = pNumOp
            oContact.UserFields.Fields.Item("U_MG2S_NORNEFEN_OPTYP").Value = strFormType
            If oContact.Update() <> 0 Then
                Throw New Exception("UpdateActivity : Echec de la mise à jour de l'activité N°" & intActivite.ToString & " : " & SBOcomp.GetLastErrorDescription)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Registers one formatted search per operation type, named "Liste_Activites_" plus the type
    ''' code and attached to the tClgCode field of the form type that carries the same code.
    ''' pForceRebuild is passed through to SBOTools.CheckFormatedSearch.
    ''' </summary>
    Public Sub BuildFMSActivites(Optional pForceRebuild As Boolean = False)
        Dim Err As Integer
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim strQuery As String
        Dim strSource As String

        ' Lists open activities (Closed not 'Y') whose activity type is named 'Contrat'. The left
        ' join on the cancellation table keeps an activity when no operation matches its number or
        ' when the matched one has U_Annule 'Y'.
        strSource = "select T0.ClgCode AS '#', T0.CardCode as 'Code partenaire', T1.CardName as 'Nom partenaire', T2.Name as 'Sujet', T0.Recontact as 'Date',T4.U_NAME as 'Affecté à' " & _
         " from OCLG T0 " & _
         " left join OCRD T1 ON T1.CardCode=T0.CardCode " & _
         " left join OCLS T2 on T2.Code=T0.CntctSbjct  " & _
         " left join OCLT T3 ON T3.Code=T0.CntctType " & _
         " left join OUSR T4 ON T4.USERID=T0.AttendUser " & _
         " left join [@MG2S_DATAANNULATION] T5 ON T5.U_IDOperation=T0.U_MG2S_NORNEFEN_OPNUM " & _
         " where T0.Closed<>'Y' AND T3.Name='Contrat' AND ISNULL(T5.U_Annule,'Y')='Y' "
        oRs.DoQuery("SELECT * FROM [@MG2S_NORNEFEN_TYPOP]")
        While Not oRs.EoF
            Dim strCodeActivite As String = oRs.Fields.Item("Code").Value
            Dim strFMSName As String = "MG2S_F" & strCodeActivite
            Dim strSubject As String = GetStr(oRs.Fields.Item("U_SujetAct").Value, False)
            strQuery = strSource
            ' When the operation type names a subject, only activities with that subject are
            ' offered, which matches the subject CheckActivity requires later.
            If strSubject <> "" Then strQuery &= " AND T2.Name='" & StrClean(strSubject, False) & "'"
            Err = SBOTools.CheckFormatedSearch("MG2S_NorneFen", "Liste_Activites_" & strCodeActivite, strQuery, strFMSName, "tClgCode", "-1", Nothing, pForceRebuild)
            ' A search that cannot be created or updated ends the add-on, since the wizard for
            ' that type could then not pick its activity.
            If Err <> 0 Then Fatal("Impossible de créer ou modifier la requête 'Liste_Activites_" & strCodeActivite & "'")
            oRs.MoveNext()
        End While
    End Sub
    ''' <summary>
    ''' Fills a bank-details combo for a customer and preselects a value by writing the data source
    ''' bound to the combo. Intragroup customers, found by the group name prefix, get either
    ''' "(Aucun)" or a single "GIE" entry; every other customer gets "(Aucun)" plus each bank
    ''' account, keyed by AbsEntry.
    ''' </summary>
    Public Sub LoadCustomerRIB(ByVal pformUID As String, ByVal pItemUID As String, ByVal pCardCode As String)
        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        Dim str As String = SBOTools.GetSelect("Select GroupName from OCRG where GroupCode in (Select GroupCode from OCRD where CardCode = '" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "')")

        ' The test is on the customer group's name, not on its code, so renaming the group changes
        ' which branch is taken.
        If str.ToUpper.StartsWith("8 - CLIENT INTRAG") Then
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, "Select '', '(Aucun)' FROM OCRD where CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "' and ISNULL(U_GIE_IBAN,'') = '' union all " & " Select 'GIE', ISNULL(U_GIE_IBAN,'')+' '+ISNULL(U_GIE_BIC ,'') from OCRD where CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "' and ISNULL(U_GIE_IBAN,'') <>'' ", False)
            ' The same query is run again to pick the preselected value. Its first row is '' when
            ' the customer has no GIE IBAN and "GIE" when it has one.
            oRs.DoQuery("Select '', '(Aucun)' FROM OCRD where CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "' and ISNULL(U_GIE_IBAN,'') = '' union all " & " Select 'GIE', ISNULL(U_GIE_IBAN,'')+' '+ISNULL(U_GIE_BIC ,'') from OCRD where CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "' and ISNULL(U_GIE_IBAN,'') <>''")
        Else
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, "Select '', '(Aucun)' union all select cast(AbsEntry as varchar(10)), ISNULL(AcctName,'')+' '+ISNULL(BankCode ,'')+' '+ISNULL(Account,'')+' '+ISNULL(SwiftNum,'') from OCRB where CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "'", False)
            ' The preselected account is the one matching the customer's default bank key and
            ' account number. With no default, the combo is reset to "".
            oRs.DoQuery("Select T1.AbsEntry From OCRB T1 inner join OCRD T2 on T2.CardCode=T1.CardCode and T2.DflBankKey=T1.BankKey and T2.DflAccount=T1.Account where T1.CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "'")
        End If
        If Not oRs.EoF Then
            CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).DataBind.Alias), SAPbouiCOM.UserDataSource).ValueEx = oRs.Fields.Item(0).Value.ToString
        Else
            CType(SBOforms.Item(pformUID).DataSources.UserDataSources.Item(CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).DataBind.Alias), SAPbouiCOM.UserDataSource).ValueEx = ""
        End If
        ' Only the descriptions are shown in the combo, so the AbsEntry or "GIE" key stays hidden
        ' from the user.
        CType(SBOforms.Item(pformUID).Items.Item(pItemUID).Specific, SAPbouiCOM.ComboBox).ExpandType = SAPbouiCOM.BoExpandType.et_DescriptionOnly
    End Sub
    ''' <summary>
    ''' Saves the chosen bank details onto the contract's user fields and records the mandate
    ''' number. A bank-account key sets the mandate on that account of the customer, while "GIE"
    ''' writes it to the customer's U_GIE_RUM. The contract object is only filled here; saving it is
    ''' left to the caller.
    ''' </summary>
    Public Sub SaveRIBData(ByRef pContratDeService As SAPbobsCOM.ServiceContracts, ByVal pAbsentry As String, ByVal pMandatNum As String)
        Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' An empty key skips the mandate update. A non-empty key with an empty mandate number
        ' throws before anything is written.
        If pAbsentry <> "" Then
            If pMandatNum = "" Then Throw New Exception("Erreur à la mise à jour du n° de mandat partenaire : Le numéro de mandat ne peut être vide")
            If pAbsentry <> "GIE" Then
                Dim oBP As SAPbobsCOM.BusinessPartners = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                If oBP.GetByKey(pContratDeService.CustomerCode) Then
                    ' Looks through the customer's bank accounts for the one whose InternalKey
                    ' equals the key and saves the mandate on it. The loop stops after the first
                    ' successful update, and a failed one throws.
                    For iCpt As Integer = 0 To oBP.BPBankAccounts.Count - 1
                        oBP.BPBankAccounts.SetCurrentLine(iCpt)
                        If oBP.BPBankAccounts.InternalKey = pAbsentry Then
                            oBP.BPBankAccounts.MandateID = pMandatNum
                            If oBP.Update() <> 0 Then
                                Throw New Exception("Erreur à la mise à jour du n° de mandat partenaire : " & SBOcomp.GetLastErrorDescription)
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                oRS.DoQuery("Update OCRD SET U_GIE_RUM='" & MG2S_ClassLib.Objets.StrClean(pMandatNum, False) & "' where CardCode ='" & MG2S_ClassLib.Objets.StrClean(pContratDeService.CustomerCode, False) & "'")
            End If
        End If
        ' Every non-GIE case, the empty key included, copies the matching OCRB row into the
        ' contract fields. When no row matches, every bank field and the mandate number are
        ' cleared.
        If pAbsentry <> "GIE" Then
            oRS.DoQuery("Select * From OCRB where AbsEntry='" & MG2S_ClassLib.Objets.StrClean(pAbsentry, False) & "'")
            With pContratDeService.UserFields.Fields
                If Not oRS.EoF Then
                    .Item("U_MG2S_RIB_ID").Value = oRS.Fields.Item("AbsEntry").Value.ToString
                    .Item("U_MG2S_RIB_NAME").Value = oRS.Fields.Item("AcctName").Value.ToString
                    .Item("U_MG2S_RIB_BANK").Value = oRS.Fields.Item("BankCode").Value.ToString
                    .Item("U_MG2S_RIB_BRCH").Value = oRS.Fields.Item("Branch").Value.ToString
                    .Item("U_MG2S_RIB_ACCT").Value = oRS.Fields.Item("Account").Value.ToString
                    .Item("U_MG2S_RIB_KEY").Value = oRS.Fields.Item("ControlKey").Value.ToString
                    .Item("U_MG2S_RIB_BIC").Value = oRS.Fields.Item("SwiftNum").Value.ToString
                    .Item("U_MG2S_RIB_IBAN").Value = oRS.Fields.Item("IBAN").Value.ToString
                    .Item("U_MG2S_RUM_NO").Value = pMandatNum
                Else
                    .Item("U_MG2S_RIB_ID").Value = ""
                    .Item("U_MG2S_RIB_NAME").Value = ""
                    .Item("U_MG2S_RIB_BANK").Value = ""
                    .Item("U_MG2S_RIB_BRCH").Value = ""
                    .Item("U_MG2S_RIB_ACCT").Value = ""
                    .Item("U_MG2S_RIB_KEY").Value = ""
                    .Item("U_MG2S_RIB_BIC").Value = ""
                    .Item("U_MG2S_RIB_IBAN").Value = ""
                    .Item("U_MG2S_RUM_NO").Value = ""
                End If
            End With
            ' Leaves before the GIE branch below, which is reached only when the key is "GIE".
            Exit Sub
        End If
        'RIB GIE
        oRS.DoQuery("Select U_GIE_RUM, U_GIE_IBAN, U_GIE_BIC FROM OCRD where CardCode ='" & MG2S_ClassLib.Objets.StrClean(pContratDeService.CustomerCode, False) & "'")
        ' For GIE only the BIC, the IBAN and the mandate number come from the customer. The
        ' account-level fields are emptied, so no details from an earlier bank account remain.
        With pContratDeService.UserFields.Fields
            .Item("U_MG2S_RIB_ID").Value = ""
            .Item("U_MG2S_RIB_NAME").Value = ""
            .Item("U_MG2S_RIB_BANK").Value = ""
            .Item("U_MG2S_RIB_BRCH").Value = ""
            .Item("U_MG2S_RIB_ACCT").Value = ""
            .Item("U_MG2S_RIB_KEY").Value = ""
            .Item("U_MG2S_RIB_BIC").Value = oRS.Fields.Item("U_GIE_BIC").Value.ToString
            .Item("U_MG2S_RIB_IBAN").Value = oRS.Fields.Item("U_GIE_IBAN").Value.ToString
            .Item("U_MG2S_RUM_NO").Value = oRS.Fields.Item("U_GIE_RUM").Value.ToString
        End With

    End Sub
    ''' <summary>
    ''' Shows the customer's special contract conditions in a message box when the field holds
    ''' something other than spaces. A blank or missing value shows nothing.
    ''' </summary>
    Public Sub ShowContratsConditionsSpecifics(ByVal pCardCode As String)
        Dim str As String = SBOTools.GetSelect("SELECT ISNULL(U_CT_COND_SPEC,'') FROM OCRD WHERE CardCode='" & MG2S_ClassLib.Objets.StrClean(pCardCode, False) & "'")
        If str.Trim = "" Then Exit Sub
        SBOapp.MessageBox("ATTENTION : Conditions spécifiques du client" & vbCrLf & str, 1, "Ok", "", "")
    End Sub
End Module
