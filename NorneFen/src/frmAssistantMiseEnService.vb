' Runs a multi-pane SAP Business One wizard that builds a service contract from delivery notes,
' warranty contracts or equipment cards. Load builds the form from an srf XML file and picks its
' form type, title and pane count from the contract type. It then fills the combos and stores item
' handles in module fields. ItemEvent sends combo selections, button presses, lost focus and
' choose-from-list events to their handlers, and LoadSelect fills the selection grid. VerifTab3
' and VerifTab4 check the billing and quotation panes before the model quotation is created and
' the form's data sources are copied onto the contract. Every field is module-level, so all open
' wizard forms share one set of values.
Imports SAPbobsCOM
Imports Microsoft.VisualBasic.Collection
Imports NorneFen.modNorneFen
Imports MG2S_ClassLib
Imports MG2S_SBOClass
Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Counter added to each new form UID. Load reads it before raising it by one, so the first
    ''' form is "MG2S_FAsMES0", the second "MG2S_FAsMES1", and so on.
    ''' </summary>
    Public MG2S_FAssMES_Count As Integer
    Public frmAssistantMiseEnService_Key As String
    Public frmAssistantMiseEnService_CardCode As String
    Public frmAssistantMiseEnService_TypeDocSource As String
    ''' <summary>
    ''' Handles cached by Load. Being module fields, they point to the items of the form loaded
    ''' last, even when another wizard form raised the event.
    ''' </summary>
    Public lNomFiltre As SAPbouiCOM.StaticText
    Public lNomFiltreItem As SAPbouiCOM.Item
    Public tFiltre As SAPbouiCOM.EditText
    Public tFiltreItem As SAPbouiCOM.Item
    Public bActualise As SAPbouiCOM.Item
    Public tInfosItem As SAPbouiCOM.Item
    Public tInfos As SAPbouiCOM.EditText
    Public ZeGrid As SAPbouiCOM.Grid
    Public frmAssistantMiseEnService_ReqSql_Part1 As String
    Public frmAssistantMiseEnService_ReqSql_Part2 As String

    ''' <summary>
    ''' LoadSelect rebuilds this query from the selection type and the filter, then runs it with the
    ''' ORDER BY clause below appended.
    ''' </summary>
    Public frmAssistantMiseEnService_ReqSql As String
    ''' <summary>
    ''' Pane count. Load sets 3 for a spot rental and 4 for every other contract type, and VerifTab4
    ''' skips the quotation check when it is below 4.
    ''' </summary>
    Public frmAssistantMiseEnService_NbEcran As Integer = 3
    ''' <summary>
    ''' Cleared on each cTypeSelec change, so a sort chosen for one list is not applied to a
    ''' different query.
    ''' </summary>
    Public frmAssistantMiseEnService_ReqSql_OrderBy As String = ""
    Private frmAssistantMiseEnService_TypeContrat As enTypeContrat                                              'Type de contrats sur lequel soit on travail (Ponctuelle ou Longue Durée)
    Public frmAssistantMiseEnService_DevisModele_DocEntry As Integer                                'DocEntry du modèle de devis choisit par l'utilisateur 
    Public frmAssistantMiseEnService_DevisModele_DocNum As Integer
    Private frmAssistantMiseEnService_EnCoursSelectModele As Boolean = False                        '12/09/2019 - Evite que le combo des modeles ne soit déclencheur en chaine (De ce fait, chute de performance).
    Private frmAssistantMiseEnService_DevisPreRempli As Boolean = False                             'Indicateur d'entrée dans le devis pour remplissage auto (tjs remplir auto une fois).
    Private frmAssistantMiseEnService_Tab3PreRempli As Boolean = False                              'Indicateur d'entrée dans l'onglet 3 pour remplissage auto (tjs remplir auto une fois).
    Public frmAssistantMiseEnService_DevisModele_PeyMethod As String                                'Mode de règlement du modèle de devis choisit par l'utilisateur 
    ''' <summary>
    ''' Gross price and discount of the quotation row last edited. The mDevis lost-focus handler
    ''' overwrites both before computing the net price.
    ''' </summary>
    Public frmAssistantMiseEnService_DevisModel_wRemise As Double
    Public frmAssistantMiseEnService_DevisModel_wPrixBrut As Double
    ''' <summary>
    ''' Each entry is "item UID:label". tFrequQte and cFrequUnit both carry the label "Périodicité",
    ''' so a message shows the same name for either field.
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires() As String = {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat",
                                                                         "tFrequQte:Périodicité", "cFrequUnit:Périodicité", "tJourGen:Jour de génération",
                                                                         "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire",
                                                                         "tNom:Nom de chantier"}                                            'Champs à renseigner obligatoirement pour le contrat LDD

    ''' <summary>
    ''' Unlike the long-rental list, this one adds cTermEchu and tCardCode and leaves out
    ''' periodicity, generation day and document type.
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires_Ponctuelles() As String = {"cTermEchu:Term Echu", "tCardCode:Client", "tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat",
                                                                         "cSouche:Souche", "cOwner:Gestionnaire",
                                                                         "tNom:Nom de chantier"}            'Champs à renseigner obligatoirement pour le contrat LCD
    ''' <summary>
    ''' Holds the same ten entries, in the same order, as the long-rental list.
    ''' </summary>
    Private frmAssistantMiseEnService_Champs_Obligatoires_Entretien() As String = {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat",
                                                                         "tFrequQte:Périodicité", "cFrequUnit:Périodicité", "tJourGen:Jour de génération",
                                                                         "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire",
                                                                         "tNom:Nom de chantier"}            'Champs à renseigner obligatoirement pour le contrat entretien
    ''' <summary>
    ''' Equipment card IDs to commission. LoadTab3 passes each item through CInt, so every item must
    ''' be numeric text.
    ''' </summary>
    Public frmAssistantMiseEnService_colListeFE As New Collection
    Public frmAssistantMiseEnService_mDevis As SAPbouiCOM.Matrix
    Public frmAssistantMiseEnService_DevisModel_ColPrixLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetLoc As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetEnt As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixRac As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColRemiseRac As SAPbouiCOM.Column
    Public frmAssistantMiseEnService_DevisModel_ColPrixNetRac As SAPbouiCOM.Column


    Public frmAssistantMiseEnService_NumOp As Integer                                               'N° de l'onglet courant sur lequel l'utilisateur trafique


    ''' <summary>
    ''' Adds up every cell of the column, from 1 to Cells.Count, through xVal and writes the sum
    ''' with two decimals. For example, cells 10 and 20.5 give "30.50", and an empty column gives
    ''' "0.00".
    ''' </summary>
    Public Sub frmAssistantMiseEnService_DoSum(ByVal pColonne As SAPbouiCOM.Column, ByVal pResultat As SAPbouiCOM.EditText)
        Dim xSum As Double = 0
        For i As Integer = 1 To pColonne.Cells.Count
            xSum = xSum + xVal(pColonne.Cells.Item(i).Specific.Value)
        Next
        pResultat.Value = Format(xSum, "0.00")
    End Sub

    ''' <summary>
    ''' Document total is the sum of the three pane totals. For example, 100 + 50.5 + 0 gives
    ''' "150.50". It is recomputed after every lost focus in mDevis.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_CalcTotalDoc(ByVal pSBOFormItems As SAPbouiCOM.Items)
        Dim xPrixTot As Double = xVal(pSBOFormItems.Item("tTotalLoc").Specific.value) + xVal(pSBOFormItems.Item("tTotalEnt").Specific.value) + xVal(pSBOFormItems.Item("tTotalRA").Specific.value)
        pSBOFormItems.Item("tTotalDoc").Specific.Value = Format(xPrixTot, "0.00")
    End Sub

    '30/03/2021 - Ajouter un param pour différencier les deux contrats de locations
    Public Sub frmAssistantMiseEnService_Load(Optional pTypeContrat As enTypeContrat = enTypeContrat.LocationLongueDuree)

        Dim xMlFA As New Xml.XmlDocument
        Dim oForm As SAPbouiCOM.Form
        Dim oFormItm As SAPbouiCOM.Item
        Dim oComboBox As SAPbouiCOM.ComboBox
        Dim oFormItms As SAPbouiCOM.Items
        Dim xFormUID As String

        Try

            ' Parameters live in the row with key "1". A zero group stops the wizard before any
            ' form is created.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            If SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.")
                Exit Sub
            Else
                ' The delink item group is kept on SBOTools for later steps of the wizard.
                SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value
            End If

            ' The UID is built before the counter is raised, so it uses the current count.
            xFormUID = "MG2S_FAsMES" & MG2S_FAssMES_Count.ToString
            MG2S_FAssMES_Count = MG2S_FAssMES_Count + 1


            xMlFA.Load(AppPath & "frmAssMES.srf")
            ' Swaps a fixed image folder written in the srf for AppPath, so the form's image paths
            ' point to the application folder.
            xMlFA.InnerXml = xMlFA.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' A distinct uid lets several wizard forms be open at the same time.
            xMlFA.SelectSingleNode("/Application/forms/action/form/@uid").Value = xFormUID

            ' Spot rental and maintenance get their own form type and title. LoadSelect tests
            ' TypeEx "MG2S_FAssMESE" to decide whose equipment cards to list. Every other type
            ' keeps the srf's form type.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    xMlFA.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssMESP"
                    xMlFA.SelectSingleNode("/Application/forms/action/form/@title").Value = "Assistant de Mise en Service de Location Ponctuelle"
                    frmAssistantMiseEnService_NbEcran = 3

                Case enTypeContrat.Entretien
                    xMlFA.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssMESE"
                    xMlFA.SelectSingleNode("/Application/forms/action/form/@title").Value = "Assistant de Création de Contrat d'Entretien"
                    frmAssistantMiseEnService_NbEcran = 4

                Case Else
                    frmAssistantMiseEnService_NbEcran = 4

            End Select


            ' Settings are loaded under "NorneFen". The matching FormSaveSettings call is made
            ' when ItemEvent sees the form close.
            oForm = SBOTools.LoadFormWithSettings("NorneFen", xMlFA)
            oFormItms = oForm.Items

            '30/03/2021 - Cacher le champ activités dans le cas de location
            If pTypeContrat = enTypeContrat.Garantie OrElse pTypeContrat = enTypeContrat.LocationCourteDuree Then
                oFormItms.Item("lActivite").Visible = False
                oFormItms.Item("tClgCode").Visible = False
            End If

            '##############################################################################
            'Remplir les combos box de type document (Equipement, Garantie, Livraison)
            '##############################################################################

            oFormItm = oForm.Items.Item("cTypeSelec")
            oComboBox = oFormItm.Specific

            ' Choices depend on the contract type. Long rental gets L and E, maintenance gets G
            ' and E, and the other types get only E. Spot rental is later locked on E.
            If pTypeContrat = enTypeContrat.LocationLongueDuree Then
                oComboBox.ValidValues.Add("L", "Bon de Livraison")
            End If

            If pTypeContrat = enTypeContrat.Entretien Then
                oComboBox.ValidValues.Add("G", "Contrat de Garantie")
            End If
            oComboBox.ValidValues.Add("E", "Fiche Equipement")


            '##############################################################################

            '##############################################################################
            'Remplir les combos box de la périodicité
            '##############################################################################

            oFormItm = oForm.Items.Item("cFrequUnit")
            oComboBox = oFormItm.Specific

            ' Unit codes J, S, M and A stand for days, weeks, months and years.
            oComboBox.ValidValues.Add("J", "Jour(s)")
            oComboBox.ValidValues.Add("S", "Semaine(s)")
            oComboBox.ValidValues.Add("M", "Mois(s)")
            oComboBox.ValidValues.Add("A", "An(s)")

            '##############################################################################

            '##############################################################################
            'Remplir les combos box du type de documents à générer
            '##############################################################################

            oFormItm = oForm.Items.Item("cTypeDoc")
            oComboBox = oFormItm.Specific

            oComboBox.ValidValues.Add("C", "Commande")
            oComboBox.ValidValues.Add("L", "Livraison")
            oComboBox.ValidValues.Add("F", "Facture")
            '##############################################################################

            '##############################################################################
            'Remplir les combos box du Term Echu
            '##############################################################################

            oFormItm = oForm.Items.Item("cTermEchu")
            oComboBox = oFormItm.Specific

            oComboBox.ValidValues.Add("Y", "Oui")
            oComboBox.ValidValues.Add("N", "Non")
            ' "N" is preselected so the field is never empty on a new form.
            oComboBox.SelectExclusive("N", SAPbouiCOM.BoSearchKey.psk_ByValue)
            '##############################################################################

            ModifConditionOnCFL(oForm)
            ' The union adds an empty code labelled "Aucun", so the user can leave the market
            ' unset.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)

            ' Commissioning date defaults to today, written as ddMMyyyy for the user data source.
            oForm.DataSources.UserDataSources.Item("DateMES").Value = Format(Now, "ddMMyyyy")
            ' Templates and users are loaded by form UID, so these calls must come after
            ' LoadFormWithSettings has created the form.
            frmAssistantMiseEnService_LoadModeles(xFormUID)

            'Chargement de la listes des commerciaux pour le peuplement du combo box gestionnaires
            frmAssistantMiseEnService_LoadUsers(xFormUID)

            ''''''''''''''''''''''''''''
            '' désactiver les boutons
            ''''''''''''''''''''''''''''
            oForm.Items.Item("bSuivant").Enabled = False
            oForm.Items.Item("bPrecedent").Enabled = False
            '20/05/2020 -- Interdire la modif des champs adresse
            oForm.Items.Item("tAdr1").Enabled = False
            oForm.Items.Item("tAdr2").Enabled = False
            oForm.Items.Item("tAdr3").Enabled = False
            oForm.Items.Item("tCP").Enabled = False
            oForm.Items.Item("tVille").Enabled = False

            ' These assignments overwrite the handles of any wizard opened before.
            lNomFiltreItem = oForm.Items.Item("lNomFiltre")
            lNomFiltre = lNomFiltreItem.Specific
            tFiltreItem = oForm.Items.Item("tFiltre")
            tFiltre = tFiltreItem.Specific
            ZeGrid = oForm.Items.Item("gSelection").Specific
            ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            tInfosItem = oForm.Items.Item("tInfos")
            tInfos = tInfosItem.Specific
            bActualise = oForm.Items.Item("bActualise")

            ' For a spot rental, the numbered items and the billing fields start from pane 3, and
            ' tDemande/cDemande are shown only on pane 1. The selection is then locked on
            ' equipment cards: E is selected, the combo is disabled, and focus goes to the filter.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    oForm.Items.Item("tDateFIN").Enabled = True
                    oForm.Items.Item("30").FromPane = 3
                    oForm.Items.Item("37").FromPane = 3
                    oForm.Items.Item("39").FromPane = 3
                    oForm.Items.Item("51").FromPane = 3
                    oForm.Items.Item("55").FromPane = 3
                    oForm.Items.Item("33").FromPane = 3
                    oForm.Items.Item("53").FromPane = 3
                    oForm.Items.Item("60").FromPane = 3
                    oForm.Items.Item("tFrequQte").FromPane = 3
                    oForm.Items.Item("cFrequUnit").FromPane = 3
                    oForm.Items.Item("cTypeDoc").FromPane = 3
                    oForm.Items.Item("tJourGen").FromPane = 3
                    oForm.Items.Item("cSouche").FromPane = 3
                    oForm.Items.Item("cTermEchu").FromPane = 3
                    oForm.Items.Item("tAlerteTex").FromPane = 3
                    oForm.Items.Item("tAlerteDat").FromPane = 3
                    oForm.Items.Item("bPrevisu").FromPane = 3


                    oForm.Items.Item("tDemande").FromPane = 1
                    oForm.Items.Item("cDemande").FromPane = 1
                    oForm.Items.Item("tDemande").ToPane = 1
                    oForm.Items.Item("cDemande").ToPane = 1

                    Dim cb As SAPbouiCOM.ComboBox
                    cb = oForm.Items.Item("cTypeSelec").Specific
                    cb.Select("E", SAPbouiCOM.BoSearchKey.psk_ByValue)

                    oForm.Items.Item("tFiltre").Click()

                    oForm.Items.Item("cTypeSelec").Enabled = False

            End Select



        Catch ex As Exception
            ' Any failure is reported on the status bar and leaves whatever part of the form was
            ' already built.
            SBOTools.SetStatusBarMessage(String.Concat("NorneFen : frmAssistantMiseEnService_Load : ", ex.Message & " (Stacktrace=" & ex.StackTrace & ")"), SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub


    ''' <summary>
    ''' pBubbleEvent is never changed here, so SAP goes on handling every event routed through this
    ''' dispatcher.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        ' A new selection type clears the sort, and the pAll argument of True also
                        ' clears the filter.
                        frmAssistantMiseEnService_ReqSql_OrderBy = ""
                        frmAssistantMiseEnService_LoadSelect(pFormUID, True)
                    Case "cModeleCon"
                        frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID)
                    Case "cTermEchu"
                        frmAssistantMiseEnService_cTermEchu_ComboSelect(pFormUID)
                    Case "cSouche"
                        frmAssistantMiseEnService_cSouche_ComboSelect(pFormUID, pEvent)
                    Case "cTypeDoc"
                        frmAssistantMiseEnService_cTypeDoc_Select(pFormUID)
                    Case "cAdrLiv"
                        frmAssistantMiseEnService_cAdrLiv_ComboSelect(pFormUID)
                    Case "cRIB"
                        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bCreerCh"
                        frmAssistantMiseEnService_bCreer_Click(pFormUID)
                    Case "gSelection"
                        frmAssistantMiseEnService_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantMiseEnService_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantMiseEnService_bPrecedent_Click(pFormUID)
                    Case "bActualise"
                        ' Refresh keeps the typed filter and the current sort.
                        frmAssistantMiseEnService_LoadSelect(pFormUID, False)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' Double-click acts as Next only while Next is enabled, which LoadSelect cancels
                ' on every reload.
                If pEvent.ItemUID = "gSelection" AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    frmAssistantMiseEnService_bSuivant_Click(pFormUID)
                End If
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site name field refreshes the address fields, passing
                        ' Nothing for the two other arguments.
                        frmAssistantMiseEnService_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "tDateDeb"
                        ' A new start date moves the end date along the chosen template's length.
                        If CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID, True)
                    Case "mDevis"
                        ' A price or discount typed in the quotation pane gives its line's net price and
                        ' the totals.
                        Dim Sorte As String = pEvent.ColUID.Replace("Prix", "").Replace("Remise", "")
                        ' The column must have contained "Prix" or "Remise", and what remains must
                        ' be one of the three pane suffixes.
                        If pEvent.ColUID <> Sorte AndAlso (Sorte = "Loc" OrElse Sorte = "Ent" OrElse Sorte = "Rac") Then
                            frmAssistantMiseEnService_mDevis = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix)
                            Dim ColPrixNet As SAPbouiCOM.Column = frmAssistantMiseEnService_mDevis.Columns.Item("PrixNet" & Sorte)
                            frmAssistantMiseEnService_DevisModel_wPrixBrut = SBOTools.SBOVal(CType(frmAssistantMiseEnService_mDevis.Columns.Item("Prix" & Sorte).Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                            frmAssistantMiseEnService_DevisModel_wRemise = SBOTools.SBOVal(CType(frmAssistantMiseEnService_mDevis.Columns.Item("Remise" & Sorte).Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                            ' Net price is gross minus the discount percentage. For example, gross
                            ' 200 with discount 15 gives 200 - 30 = 170.
                            CType(ColPrixNet.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = SBOTools.SBOStr(frmAssistantMiseEnService_DevisModel_wPrixBrut - (frmAssistantMiseEnService_DevisModel_wPrixBrut * frmAssistantMiseEnService_DevisModel_wRemise / 100))
                            ' "Rac" maps to tTotalRA, and the other suffixes to tTotalLoc or
                            ' tTotalEnt, which are the names CalcTotalDoc reads.
                            frmAssistantMiseEnService_DoSum(ColPrixNet, SBOforms.Item(pFormUID).Items.Item(IIf(Sorte = "Rac", "tTotalRA", "tTotal" & Sorte)).Specific)
                        End If
                        ' Runs on every lost focus in the matrix, even outside the price columns.
                        frmAssistantMiseEnService_CalcTotalDoc(SBOforms.Item(pFormUID).Items)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                frmAssistantMiseEnService_ChooseFromList(pFormUID, pEvent)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
        End Select
    End Sub

    ''' <summary>
    ''' Lists what can be commissioned, by cTypeSelec: delivery notes not yet commissioned (L),
    ''' warranty contracts (G) or equipment cards (E: the company's own, or the customers' for a
    ''' maintenance contract), restricted by tFiltre unless pAll and sorted as the last title press
    ''' asked.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadSelect(ByVal pFormUID As String, ByVal pAll As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cTypeSelec").Specific
            ' With no selection type chosen, the grid keeps its content.
            If oCombo.Selected Is Nothing Then Exit Sub
            ' pAll empties the filter data source before it is read.
            If pAll Then SBOTools.SetValDataSource(pFormUID, "Filtre", "", True)
            ' The filter is trimmed and passed through Objets.StrClean before being put into the
            ' LIKE patterns below.
            Dim Filtre As String = Objets.StrClean(SBOTools.GetValDataSource(pFormUID, "Filtre", True).Trim, False)
            ' Kept as a subquery, so the internal customer code is resolved by the database inside
            ' each query that uses it.
            Dim ClientInt As String = "(SELECT U_ClientInt FROM [@IXVINOR_NorneFen_Params] WHERE Code='1')"
            Select Case oCombo.Selected.Value
                Case "L"
                    CType(oForm.Items.Item("lNomFiltre").Specific, SAPbouiCOM.StaticText).Caption = "N° BL ou client"
                    ' Only delivery notes that are not cancelled and whose commissioning flag is
                    ' not 'O'. ISNULL treats an unset flag as not commissioned.
                    frmAssistantMiseEnService_ReqSql = "SELECT DocEntry AS 'Clé', DocNum AS 'N° BL', DocDate AS 'Date', CardCode AS 'Code Client', CardName AS 'Nom Client' FROM ODLN WHERE CANCELED='N' AND ISNULL(U_IXVINOR_MES,'')<>'O'"
                    ' DocNum is cast to text so one filter matches number, code or name. For
                    ' example, "12" matches delivery note 1234.
                    If Filtre <> "" Then frmAssistantMiseEnService_ReqSql &= " AND (CAST(DocNum AS VARCHAR(20)) LIKE '%" & Filtre & "%' OR CardCode LIKE '%" & Filtre & "%' OR CardName LIKE '%" & Filtre & "%')"
                Case "G"
                    CType(oForm.Items.Item("lNomFiltre").Specific, SAPbouiCOM.StaticText).Caption = "Client"
                    frmAssistantMiseEnService_ReqSql = "SELECT ContractID AS 'Clé', ContractID AS 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', StartDate AS 'Du', EndDate AS 'Au' FROM OCTR WHERE SrvcType='W' AND Status='A'"
                    If Filtre <> "" Then frmAssistantMiseEnService_ReqSql &= " AND (CstmrCode LIKE '%" & Filtre & "%' OR CstmrName LIKE '%" & Filtre & "%')"
                Case Else
                    CType(oForm.Items.Item("lNomFiltre").Specific, SAPbouiCOM.StaticText).Caption = "N° de série"
                    ' Active cards, minus those already on an active contract of type 'S' that is
                    ' not a warranty. The IS NOT NULL guard matters because NOT IN against a list
                    ' holding NULL returns no rows.
                    frmAssistantMiseEnService_ReqSql = "SELECT insID AS 'FE', internalSN AS 'N° de série', itemCode AS 'Article', itemName AS 'Description', manufSN AS 'N° série fabricant', customer AS 'Code Client', custmrName AS 'Nom Client' FROM OINS WHERE status='A'" &
                        " AND insID NOT IN (SELECT CTR1.InsID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OCTR.Status='A' AND OCTR.SrvcType<>'W' AND OCTR.CntrcType='S' AND CTR1.InsID IS NOT NULL)"
                    ' The maintenance wizard lists the customers' cards, and the other wizards
                    ' list the internal customer's own cards.
                    If oForm.TypeEx = "MG2S_FAssMESE" Then
                        frmAssistantMiseEnService_ReqSql &= " AND customer<>" & ClientInt
                    Else
                        frmAssistantMiseEnService_ReqSql &= " AND customer=" & ClientInt
                    End If
                    If Filtre <> "" Then frmAssistantMiseEnService_ReqSql &= " AND internalSN LIKE '%" & Filtre & "%'"
            End Select
            ' An empty ORDER BY leaves the row order to the database.
            CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantMiseEnService_ReqSql & frmAssistantMiseEnService_ReqSql_OrderBy)
            ' The reload clears the grid selection, so Next is disabled until a row is chosen
            ' again.
            oForm.Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_LoadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 3, filled once a selection: the option fields of the cards to commission, which the
    ''' card update copies back.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadTab3(ByVal pFormUID As String)
        Try
            ' Once the flag is set, later calls return at once and keep any edits made in the
            ' grid.
            If frmAssistantMiseEnService_Tab3PreRempli Then Exit Sub
            frmAssistantMiseEnService_Tab3PreRempli = True
            ' The "-1" seed keeps the IN list from being empty and lets each ID be added with a
            ' leading comma. For example, cards 5 and 9 give "-1,5,9". CInt throws on non-numeric
            ' text, which ends on the status bar.
            Dim InsIDs As String = "-1"
            For Each InsID As String In frmAssistantMiseEnService_colListeFE
                InsIDs &= "," & CInt(InsID).ToString
            Next
            CType(SBOforms.Item(pFormUID).Items.Item("gDataFE").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery("SELECT itemCode AS 'Article', internalSN AS 'No Série', U_CABINE, U_ECOFLEX, U_AUTRES_OPTIONS, U_AUTRES_OPT_TXT, U_TARIF_SPECIAL, U_TARIF_SPEC_TXT, U_SANS_COND_SPEC FROM OINS WHERE insID IN (" & InsIDs & ")")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_LoadTab3 : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' The billing fields of pane 3 (periodicity, generation day, document type, series, term)
    ''' must be filled as CheckSaisie requires; otherwise the wizard stays on pane 3.
    ''' </summary>
    Public Function frmAssistantMiseEnService_VerifTab3(ByVal pFormUID As String) As Boolean
        ' CheckSaisie returns a field label, with "(Err)" added when the value is present but
        ' wrong.
        Dim Champ As String = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        ' The marker is removed before matching. For example, "Souche(Err)" matches "Souche" and
        ' produces the "information correcte" message. Labels outside this list fall through to
        ' True, so they do not hold the wizard on pane 3.
        Select Case Champ.Replace("(Err)", "")
            Case "Périodicité", "Jour de génération", "Type de document", "Souche", "Term Echu"
                If Champ.Contains("(Err)") Then
                    SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & Champ.Replace("(Err)", ""))
                Else
                    SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & Champ)
                End If
                ' Sends the user back to the billing pane.
                SBOforms.Item(pFormUID).PaneLevel = 3
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The quotation pane must hold at least one article, with the payment terms; a spot rental has
    ''' no such pane.
    ''' </summary>
    Public Function frmAssistantMiseEnService_VerifTab4(ByVal pFormUID As String) As Boolean
        ' With fewer than four panes there is no quotation to check.
        If frmAssistantMiseEnService_NbEcran < 4 Then Return True
        Return VerifDevisAssistant(pFormUID, 4)
    End Function

    ''' <summary>
    ''' Creates the model quotation of the contract from the quotation pane, with the intragroup
    ''' terms when they are shown.
    ''' </summary>
    Public Function frmAssistantMiseEnService_GenereDevisModele(ByVal pFormUID As String) As Boolean
        ' Visibility of cCdtPay2 decides whether intragroup terms are used. On failure, DocNum and
        ' the payment method keep their previous values.
        If Not GenereDevisModeleAssistant(pFormUID, frmAssistantMiseEnService_CardCode, SBOforms.Item(pFormUID).Items.Item("cCdtPay2").Visible, Nothing, frmAssistantMiseEnService_DevisModele_DocEntry) Then Return False
        ' DocNum is looked up from the DocEntry field after the creation call.
        frmAssistantMiseEnService_DevisModele_DocNum = CInt(GetDocNumDevisModele(frmAssistantMiseEnService_DevisModele_DocEntry))
        ' Payment method comes from cModPay at the time the quotation is created.
        frmAssistantMiseEnService_DevisModele_PeyMethod = SBOTools.GetValComboBox(pFormUID, "cModPay")
        Return True
    End Function

    ''' <summary>
    ''' Copies onto the contract the user data sources of the form named as one of its user
    ''' fields.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_SetCSUserFields(ByVal pFormUID As String, ByVal pCS As SAPbobsCOM.ServiceContracts)
        ' Each contract user field is compared with every data source UID, and a match copies
        ' ValueEx. For example, a source "U_X" fills field U_X. Fields with no matching source
        ' keep their value.
        Dim oSources As SAPbouiCOM.UserDataSources = SBOforms.Item(pFormUID).DataSources.UserDataSources
        For i As Integer = 0 To pCS.UserFields.Fields.Count - 1
            For j As Integer = 0 To oSources.Count - 1
                If oSources.Item(j).UID = pCS.UserFields.Fields.Item(i).Name Then pCS.UserFields.Fields.Item(i).Value = oSources.Item(j).ValueEx
            Next
        Next
    End Sub
End Module
