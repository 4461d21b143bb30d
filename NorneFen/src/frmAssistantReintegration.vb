' Drives a one-pane SAP Business One wizard that puts rented equipment back into stock. It lists
' rental service contracts (CS) or their equipment cards (FE) still held by a customer other than
' the internal one. On confirmation it unlinks the cards, reassigns them to the internal customer,
' terminates or trims the contracts, writes event rows, and saves a cancellation record. ItemEvent
' routes clicks to the handlers. A change of cTypeObjet runs LoadSelect, which stores the base
' query in frmAssistantReintegration_ReqSql for bFiltre_Click. A grid press enables bSuivant,
' whose confirmation calls ValidationCS or ValidationFE. Each validation does its writes inside
' one transaction that is committed only after the cancellation record is saved.
Imports MG2S_ClassLib

Partial Module frmAssistantReintegration
    ''' <summary>
    ''' Counter used as the suffix of each wizard's form UID. It is module-level, so it is shared by
    ''' every wizard opened in the session, and only Load increments it.
    ''' </summary>
    Public IXVINOR_FAssRIN_Count As Integer
    ''' <summary>
    ''' Number of wizard panes. With 1, bSuivant_Click goes straight to the confirmation branch
    ''' whenever PaneLevel is already 1 or more, so the button acts as "Terminer" from the start.
    ''' </summary>
    Private Const frmAssistantReintegration_NbEcran As Integer = 1
    Public frmAssistantReintegration_NumDoc As String
    Public frmAssistantReintegration_CardCode As String
    Public frmAssistantReintegration_TypeDocSource As String

    ''' <summary>
    ''' Base SELECT for the grid, written by LoadSelect and extended by bFiltre_Click. Being
    ''' module-level, one value serves every open wizard form, and the last combo change in any of
    ''' them sets it.
    ''' </summary>
    Public frmAssistantReintegration_ReqSql As String

    ''' <summary>
    ''' Holds the info EditText of the form whose grid was last pressed; gSelection_ItemPressed
    ''' reassigns it on every press.
    ''' </summary>
    Public tInfos As SAPbouiCOM.EditText
    ''' <summary>
    ''' Operation number returned by the cancellation record's Save. It is passed to UpdateActivity
    ''' inside the same transaction as the writes.
    ''' </summary>
    Public frmAssistantReintegration_NumOp As Integer
    ''' <summary>
    ''' Routes UI events of one wizard form to its handlers by event type and item UID. pBubbleEvent
    ''' is never changed, so every event continues to the platform's default handling.
    ''' </summary>
    Public Sub frmAssistantReintegration_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saved under "NorneFen"; Load reads these settings back through
                ' FormXMLLoadSettings.
                IXVINOR_SBOClass.SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        Call frmAssistantReintegration_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        Call frmAssistantReintegration_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        Call frmAssistantReintegration_bPrecedent_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeObjet"
                        Call frmAssistantReintegration_LoadSelect(pFormUID)
                End Select
            ' Key and focus events are matched but deliberately do nothing.
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    ' The filter button reacts on CLICK rather than ITEM_PRESSED and passes no
                    ' sort column, so the query runs unordered.
                    Case "bfiltrer"
                        Call frmAssistantReintegration_bFiltre_Click(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on the grid is a shortcut for the Next button. It only proceeds
                ' when bSuivant is enabled, which happens only when the grid has a selected row.
                If pEvent.ItemUID = "gSelection" AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    Call frmAssistantReintegration_bSuivant_Click(pFormUID)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds a new wizard form from frmAssRIN.srf. It refuses to open when the delink item group
    ''' parameter is missing.
    ''' </summary>
    Public Sub frmAssistantReintegration_Load()
        Dim oXmlDoc As Xml.XmlDocument

        Try
            Dim NewFormID As String

            oXmlDoc = New Xml.XmlDocument

            ' Positions the parameters user table on its single row, key "1". The field reads
            ' below take their values from that row.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            ' A group of 0 means the parameter is unset. The wizard stops here, before the counter
            ' is incremented and before any form is created.
            If SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                Call SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", , "Ok")
                Exit Sub
            End If
            ' Copies the delink group onto SBOTools.oItemGroupsDeLink before any form is built, so
            ' later SBOTools calls in this session see it.
            IXVINOR_SBOClass.SBOTools.oItemGroupsDeLink = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value

            ' The UID is built before the increment, so a count of 0 gives "IXVINOR_FAsRIN0" and
            ' leaves 1 for the next form. Each open wizard therefore has its own UID.
            NewFormID = "IXVINOR_FAsRIN" + IXVINOR_FAssRIN_Count.ToString
            IXVINOR_FAssRIN_Count += 1
            ' The form definition is read from the add-on folder (AppPath). A missing file raises
            ' an exception that ends in the Catch below.
            oXmlDoc.Load(AppPath & "frmAssRIN.srf")
            ' Rewrites the hard-coded image folder in the definition to AppPath, so the form's
            ' pictures resolve wherever the add-on is installed.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Overwrites the form uid attribute so that each loaded copy gets the unique UID built
            ' above instead of the fixed one in the file.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = CStr(NewFormID)
            ' Settings are applied to the XML before the form exists, under the same "NorneFen" key
            ' the close handler saves with.
            IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            ' Creating the form from the XML must happen before SBOforms.Item(NewFormID) can
            ' resolve it in the With block.
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(NewFormID)
                ' With a single pane, Next is labelled "Terminer" and stays disabled until a row
                ' is selected. Previous stays disabled because there is no pane to go back to.
                .Items().Item("bSuivant").Enabled = False
                CType(.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                .Items().Item("bPrecedent").Enabled = False

                ' The operation date defaults to today in ddMMyyyy form (two-digit day, two-digit
                ' month, four-digit year, no separators). The validations refuse to run if it is
                ' emptied.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")

                ' The two codes drive every branch in this module: "FE" selects equipment-card
                ' mode, and any other value, including "CS", selects contract mode.
                CType(.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("CS", "Contrat de location")
                CType(.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("FE", "Fiche équipement")
                CType(.Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Select("CS", SAPbouiCOM.BoSearchKey.psk_ByValue)

                .Items().Item("bSuivant").Enabled = False
                .Items().Item("bPrecedent").Enabled = False

                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")

                ' The info box is made read-only. gSelection_ItemPressed only writes to it and
                ' toggles its visibility.
                .Items().Item("tInfos").Enabled = False
            End With
        Catch ex As Exception
            Call IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a press in the selection grid. A press on a column title re-sorts the grid, and a
    ''' press on a row updates the selection, the customer conditions, the Next button and the info
    ''' box.
    ''' </summary>
    Public Sub frmAssistantReintegration_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            ' Presses on the row-header column change neither sort nor selection, but the button
            ' state and info box are still refreshed below.
            If Not pEvent.ColUID = "RowsHeader" Then
                ' Row -1 is the column title. The pressed column's UID is passed as the ORDER BY
                ' key, so the grid is requeried sorted on that column.
                If pEvent.Row = -1 Then
                    frmAssistantReintegration_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' In contract mode the selection is cleared first, so at most one contract is
                    ' ever selected. In card mode presses accumulate, allowing several cards.
                    If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                        CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Clear()
                    End If
                    CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Add(pEvent.Row)

                    ' Column 2 holds the customer code in both queries built by LoadSelect
                    ' ("Client" for contracts, "Code Client" for cards). GetDataTableRowIndex maps
                    ' the grid row to its data-table row, which can differ once the grid is
                    ' sorted.
                    Call ShowContratsConditionsSpecifics(CStr(oGrid.DataTable.GetValue(2, oGrid.GetDataTableRowIndex(pEvent.Row))))
                End If
            End If
            ' Next is enabled exactly when at least one row is selected. This is the gate that
            ' both the button and the double-click shortcut depend on.
            If CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
            Dim oGridArticles As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridArticles.Rows.SelectedRows
            tInfos = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
            If Not oSelectedRows.Count = 0 Then

                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                    ' Contract mode shows the details of the single selected contract, read from
                    ' column 0 (the contract ID) of the first row in row order.
                    tInfos.Value = GetInfosContrat(oGridArticles.DataTable.GetValue(0, oGridArticles.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                Else
                    Dim sValues As String = ""
                    Dim i As Integer

                    ' Card mode builds one line per selected card from column 0 (insID), each
                    ' ending in CRLF. For example, two selected cards give two lines followed by a
                    ' trailing line break.
                    For i = 0 To CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Count - 1
                        sValues += GetInfosFE(oGridArticles.DataTable.GetValue(0, oGridArticles.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))) & vbCrLf
                    Next

                    tInfos.Value = sValues
                End If
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                ' With nothing selected, the text is cleared and focus moves to numserie before
                ' tInfos is hidden, keeping the hidden item out of focus.
                tInfos.Value = String.Empty
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As Exception
            Call IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the wizard or, on the last pane, asks for confirmation and runs the validation that
    ''' matches the chosen object type.
    ''' </summary>
    Public Sub frmAssistantReintegration_bSuivant_Click(ByVal pFormUID As String)
        ' Previous is enabled on every press, even when the click ends in the validation branch.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Pane navigation only happens while PaneLevel is below NbEcran. With NbEcran at 1, this
        ' branch is reached only from pane 0.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantReintegration_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantReintegration_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Dim oGridSelection As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridSelection.Rows.SelectedRows
            Dim SQLMsg As String = ""
            Dim Ind As Integer
            Dim Reply As Integer

            ' The contract prompt names the contract taken from column 0 of the first selected row
            ' in row order.
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                SQLMsg = "Confirmez-vous la réintégration en stock des articles du contrat "
                SQLMsg += "n°" & oGridSelection.DataTable.GetValue(0, oGridSelection.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & " ?"
            Else
                SQLMsg = "Confirmez-vous la réintégration en stock des n° de série "
                ' The card prompt lists column 1 (serial number) of every selected row, each
                ' followed by ", ". The last separator is then cut off, so serials "A" and "B"
                ' give "... A, B ?".
                For Ind = 0 To oGridSelection.Rows.SelectedRows.Count - 1
                    SQLMsg += oGridSelection.DataTable.GetValue(1, oGridSelection.GetDataTableRowIndex(oSelectedRows.Item(Ind, SAPbouiCOM.BoOrderType.ot_RowOrder))) + ", "
                Next
                SQLMsg = SQLMsg.Substring(0, SQLMsg.Length - 2) & " ?"
            End If

            ' MessageBox returns 1 for the first button, "Oui". Any other answer leaves the wizard
            ' open with nothing written.
            Reply = SBOapp.MessageBox(SQLMsg, , "Oui", "Non")
            If Reply = 1 Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                    Call frmAssistantReintegration_ValidationCS(pFormUID)
                Else
                    Call frmAssistantReintegration_ValidationFE(pFormUID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Steps back one pane and restores the "Suivant" caption. Previous is disabled once pane 1 is
    ''' reached or when already there.
    ''' </summary>
    Public Sub frmAssistantReintegration_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns a whole rental contract to stock. It gathers the contract's cards and every contract
    ''' sharing them, unlinks the cards and gives them to the internal customer. It then terminates
    ''' those contracts, logs events, saves the cancellation record and offers the amendment
    ''' document.
    ''' </summary>
    Public Sub frmAssistantReintegration_ValidationCS(ByVal pFormUID As String)
        Try
            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS", 3)
            ' Both checks run before any database object is created or any transaction started, so
            ' leaving here needs no rollback.
            If IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Date d'opération vide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", , "Ok")
                Exit Sub
            End If
            ' The agency is mandatory only when internal agencies are managed. Otherwise it stays
            ' optional and is written to the cards only if one is chosen.
            If GestionAgencesInternes() = True Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", , "Ok")
                    Exit Sub
                End If
            End If

            Dim rsetCtrts As SAPbobsCOM.Recordset
            Dim RSetCommentaires As SAPbobsCOM.Recordset
            Dim ReqSql As String = ""
            Dim oEquip As SAPbobsCOM.CustomerEquipmentCards
            Dim oContrat As SAPbobsCOM.ServiceContracts
            Dim oGrid As SAPbouiCOM.Grid
            Dim ClientInt, ContractID As String
            Dim sErrMsg As String = ""

            Dim Err As Integer

            ' One recordset is used for reads and another for event inserts. The card and contract
            ' business objects are reused for every record touched.
            rsetCtrts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RSetCommentaires = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oEquip = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            With SBOforms.Item(pFormUID)

                oGrid = CType(.Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

                ' Reloads parameter row 1 to read the internal customer code. The code is trimmed
                ' before it is assigned to the cards.
                SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey(1)
                ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString())
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : ClientInt=" & ClientInt, 4)


                ' The contract ID comes from column 0 of the first row in selection order. In
                ' contract mode only one row can be selected, so this is the chosen contract.
                ContractID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

                '==>> Vérification de l'absence d'appel de service sur le contrat
                If modNorneFen.checkServicesCallsOnCS(ContractID.ToString()) Then
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Validation impossible, un appel de service existe sur ce contrat", 3)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", , "Ok")
                    Exit Sub
                End If

                Dim oVerifColFE As New Collection()
                Dim InsIDX As Integer
                Dim ContractIDX As Integer
                Dim oColFE As New Collection()
                Dim oInsID As New Collection()
                Dim oAnnulReint As New clsAnnulReintegrationLD_CS()
                Dim objStatus As New Hashtable()
                Dim objTermDate As New Hashtable()

                Dim oColCtrts As New Collection()

                ' Lists the cards on the chosen contract. The contract is registered on
                ' oAnnulReint first, then each card is registered as an equipment card and
                ' collected in oColFE for unlinking and reassignment.
                Call rsetCtrts.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContractID)
                oAnnulReint.AddElements(ContractID, clsAnnulation.enTypeElement.ContratDeService)
                Do Until rsetCtrts.EoF
                    oAnnulReint.AddElements(rsetCtrts.Fields.Item("insID").Value.ToString(), clsAnnulation.enTypeElement.FicheEquipement)
                    oColFE.Add(rsetCtrts.Fields.Item("insID").Value)
                    rsetCtrts.MoveNext()
                Loop
                Call Objets.CopyCol(oColFE, oVerifColFE)

                ' Finds every contract that carries any of those cards, including the chosen one.
                ' For example, if contract 10 holds cards 5 and 6 and card 6 also sits on contract
                ' 12, oColCtrts becomes {10, 12}; GROUP BY keeps each contract once.
                Call rsetCtrts.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID & ") group by contractID")
                Do Until rsetCtrts.EoF
                    oAnnulReint.AddElements(rsetCtrts.Fields.Item("ContractID").Value.ToString(), clsAnnulation.enTypeElement.ContratDeService)
                    oColCtrts.Add(rsetCtrts.Fields.Item("ContractID").Value)
                    rsetCtrts.MoveNext()
                Loop

                ' For each affected contract, records all its current card IDs as strings, keyed
                ' by contract ID. This runs before the transaction, so the map reflects the lines
                ' as they were before unlinking.
                Dim objContractReinto As New Hashtable()
                For Each keyX As String In oColCtrts

                    Dim InsIDList As New Collection()

                    Call rsetCtrts.DoQuery("select * from CTR1 where ContractID=" & keyX)

                    Do Until rsetCtrts.EoF

                        InsIDList.Add(rsetCtrts.Fields.Item("InsID").Value.ToString)

                        rsetCtrts.MoveNext()

                    Loop

                    objContractReinto.Add(keyX, InsIDList)

                Next
                oAnnulReint.CorrespondanceCSRIN_FE = objContractReinto


                ' The transaction opens only after all reads and checks. Every later failure path
                ' must roll it back before leaving.
                IXVINOR_SBOClass.SBOTools.StartTransaction("")

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Délinkage des FE", 4)
                ' Unlinks each card in turn. The first failure rolls back everything done so far
                ' and stops, and oInsID only gathers cards that were unlinked.
                For Each InsIDX In oColFE
                    If Not IXVINOR_SBOClass.SBOTools.UnLinkCustomerEquipmentCard(InsIDX) Then
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRéintégrationStock_ValidationCS : Erreur lors du UnLink de la FE " & InsIDX.ToString & " : " & IXVINOR_SBOClass.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                        Exit Sub
                    Else
                        oInsID.Add(InsIDX)
                    End If
                Next

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement des FE (affectation au client interne)", 4)
                For Each InsIDX In oColFE
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & InsIDX.ToString, 5)
                    ' Each card goes to the internal customer from U_ClientInt and takes the
                    ' agency only when one is chosen. U_IXVINOR_DmdRestitu is always reset to "N".
                    oEquip.GetByKey(InsIDX)
                    oEquip.CustomerCode = ClientInt
                    If CType(.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                        oEquip.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                    End If
                    oEquip.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"
                    ' Update returns 0 on success. On any other value the error code and text are
                    ' read from the company before the rollback.
                    If oEquip.Update() <> 0 Then
                        SBOcomp.GetLastError(Err, sErrMsg)
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client interne ! Err#" & Err.ToString() & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                        Exit Sub
                    Else
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & InsIDX.ToString & " : Reaffectation au client interne réussie", 5)
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & InsIDX.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)
                        ' Writes one event row per card. The code and name are both max(code as
                        ' integer)+1, or "0" when the table is empty; for example, existing codes
                        ' 0, 1 and 7 give "8". The row takes nature 7, today's date (yyyyMMdd) and
                        ' time (HHmm), the form's operation date, the comment, the user, the
                        ' machine and the selected contract ID.
                        ReqSql = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " +
                        "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & InsIDX.ToString & ", "
                        ReqSql += "'" & Objets.StrClean(oEquip.CustomerCode, False) & "', "
                        ReqSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        ReqSql += "'" & Format(Date.Now, "HHmm") & "',"
                        ReqSql += "7,"
                        ' The Date user data source is converted to Date and re-formatted as
                        ' yyyyMMdd. A value that cannot be converted raises and ends in the Catch
                        ' rollback.
                        ReqSql += "'" & Format(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                        ReqSql += "'" & Objets.StrClean(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString, String), False) & "',"
                        ReqSql += "'',"
                        ReqSql += "'',"
                        ReqSql += "'',"
                        ReqSql += "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                        ReqSql += "'" & Objets.StrClean(My.Computer.Name, False) & "',"
                        ReqSql += ContractID.ToString
                        ReqSql += " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : " & ReqSql, 6)
                        Call RSetCommentaires.DoQuery(ReqSql)
                        ' Called right after each insert, so the cancellation record follows the
                        ' event rows one for one.
                        oAnnulReint.AddLastEvtFE()
                    End If
                Next

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement des contrats (maj du statut à Terminé)", 4)
                ' Contracts already terminated are skipped entirely: no status change, no event
                ' row, and no entry in the status maps.
                For Each ContractIDX In oColCtrts
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & ContractIDX.ToString, 5)
                    If oContrat.GetByKey(ContractIDX) Then
                        If Not oContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated Then
                            objStatus.Add(ContractIDX.ToString, oContrat.Status)
                            ' The previous status and termination date are stored, keyed by
                            ' contract ID string, before being overwritten. The cancellation
                            ' record gets them at Save, and the termination date is set to the
                            ' contract's end date.
                            objTermDate.Add(ContractIDX.ToString(), oContrat.TerminationDate)
                            oContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
                            oContrat.TerminationDate = oContrat.EndDate
                            oContrat.Update()
                            ' Update's return value is not tested here. Failure is detected
                            ' through the company's last error code, where any nonzero code counts
                            ' as true.
                            If SBOcomp.GetLastErrorCode() Then
                                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRéintégrationStock_Validation : Impossible de modifier le contrat " & ContractIDX.ToString & " : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
                                Exit Sub
                            End If
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & ContractIDX.ToString & " : Cloture réussie", 5)
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & ContractIDX.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)
                            ' The contract event mirrors the card event, with the same code
                            ' scheme, nature 7, dates, comment, user and machine, but it goes into
                            ' the contract event table under the contract's customer.
                            ReqSql = ("INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " +
                             "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractIDX.ToString.ToString & ", ")
                            ReqSql += "'" & Objets.StrClean(oContrat.CustomerCode, False) & "', "
                            ReqSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            ReqSql += "'" & Format(Date.Now, "HHmm") & "',"
                            ReqSql += "7,"
                            ReqSql += "'" & Format(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                            ReqSql += "'" & Objets.StrClean(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString, String), False) & "',"
                            ReqSql += "'',"
                            ReqSql += "'',"
                            ReqSql += "'',"
                            ReqSql += "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                            ReqSql += "'" & Objets.StrClean(My.Computer.Name, False) & "'"
                            ReqSql += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : " & ReqSql, 6)
                            Call RSetCommentaires.DoQuery(ReqSql)
                            oAnnulReint.AddLastEvtCS()

                        End If
                    End If
                Next

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Proposition d'edition du document ", 5)
                ' Clears the document-selection parameters before this method fills them for a
                ' possible amendment.
                Call frmSelectionModeleContrat.ResetParam()

                ' Save returns the operation number, which is kept in the module field and passed
                ' to UpdateActivity. Both calls happen inside the transaction, so their failure
                ' still rolls back the card and contract changes.
                oAnnulReint.CorrespondanceCSRIN_Status = objStatus
                oAnnulReint.CorrespondanceCSRIN_TermDate = objTermDate
                frmAssistantReintegration_NumOp = oAnnulReint.Save()


                modNorneFen.UpdateActivity(pFormUID, frmAssistantReintegration_NumOp)
                ' From this commit on, the reintegration is final. The prompts and the next-key
                ' correction below cannot undo it.
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")



                Dim oGridArticles As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridArticles.Rows.SelectedRows
                If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Réintégration en Stock""?", , "Oui", "Non") = 1 Then
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Edition du document ", 4)
                    ' Column 1 of the contract query is "Code Client", so the document is
                    ' addressed to the contract's customer.
                    frmSelectionModeleContrat.CardCode = oGridArticles.DataTable.GetValue(1, oGridArticles.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_Reint"
                    frmSelectionModeleContrat.Operation = oAnnulReint.NumOperation
                    frmSelectionModeleContrat.insID = Nothing
                    ' ReDim takes an upper bound, so Count+1 slots are created. Indices 0 to
                    ' Count-1 receive the card IDs and the last slot keeps 0.
                    ReDim frmSelectionModeleContrat.insID(oColFE.Count)
                    Dim IndFE As Integer = 0
                    frmSelectionModeleContrat.CorrespondanceInsIDContractID = New Hashtable
                    For Each InsIDX In oColFE
                        frmSelectionModeleContrat.insID(IndFE) = CType(InsIDX, Integer)
                        ' Every card is mapped to the contract selected in the grid, even cards
                        ' that also sat on other contracts.
                        frmSelectionModeleContrat.CorrespondanceInsIDContractID.Add(InsIDX, oGridArticles.DataTable.GetValue(0, oGridArticles.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString)
                        IndFE += 1
                    Next

                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                Else
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Pas d'édition du document", 5)
                End If

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Corrige le prochain numéro de contrat de service", 5)

                ' Runs after the commit. A failure is only reported to the user, and the
                ' reintegration stays in place.
                If Not IXVINOR_SBOClass.SBOTools.CorrectServiceContractNextKey() Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " & IXVINOR_SBOClass.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOapp.MessageBox("La réintégration a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", , "Ok")
                Else
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Réintégration effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOapp.MessageBox("Réintégration effectuée.", , "Ok")
                End If

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Fermeture de la fenêtre de l'assistant", 5)
                .Close()

            End With


        Catch ex As Exception
            ' Any exception is shown on the status bar and rolls back only if a transaction is
            ' still open, so errors after the commit leave the data committed.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If IXVINOR_SBOClass.SBOTools.InTransaction Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégrationStock_ValidationCS : RollBack effectué", 3)
        End Try
    End Sub

    ''' <summary>
    ''' Returns individually selected cards to stock. Contracts left without any card are
    ''' terminated. Contracts that still hold other cards are rewritten with only the remaining
    ''' cards, and the wizard then offers the amendment document.
    ''' </summary>
    Public Sub frmAssistantReintegration_ValidationFE(ByVal pFormUID As String)
        Try

            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE", 3)
            If IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Date d'opération vide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", , "Ok")
                Exit Sub
            End If

            If modNorneFen.GestionAgencesInternes() = True Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", , "Ok")
                    Exit Sub
                End If
            End If

            Dim rsetCtrts As SAPbobsCOM.Recordset
            Dim RSetCommentaires As SAPbobsCOM.Recordset
            Dim ReqSql As String = ""
            Dim ReqSqlVerif As String = ""
            Dim Err As Integer
            Dim ErrMsg As String = ""

            Dim oEquip As SAPbobsCOM.CustomerEquipmentCards
            Dim oContrat As SAPbobsCOM.ServiceContracts
            Dim oGrid As SAPbouiCOM.Grid
            Dim ClientInt, ContractID As String

            Dim oColFE As New Collection()
            Dim oInsID As New Collection()
            Dim oColCtrts As New Collection()
            Dim objColContratsInsIDs As New Hashtable()


            Dim InsIDX As Integer
            Dim ContractIDX As Integer
            Dim oAnnulReint As New clsAnnulReintegrationLD_FE()

            Dim objContractReinto As New Hashtable()
            Dim objContractToDelink As New Hashtable()
            Dim objStatus As New Hashtable()
            Dim objTermDate As New Hashtable()
            Dim Index As Integer = 0

            rsetCtrts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RSetCommentaires = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oEquip = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            With SBOforms.Item(pFormUID)

                oGrid = CType(.Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

                SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey(1)
                ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString())
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : ClientInt=" & ClientInt, 4)

                ' Two queries are built side by side from the selected cards. With cards 5 and 6
                ' they end as "...insID IN (5, 6) " and "...insID Not IN (5, 6) and ContractID
                ' in(SELECT ContractID ... IN (5, 6) ) ". The first lists the contracts touched,
                ' and the second lists the cards that stay on those contracts.
                ReqSql = "SELECT ContractID FROM CTR1 WHERE insID IN ("
                ReqSqlVerif = "SELECT ContractID, insid FROM CTR1 WHERE insID Not IN ("
                '==> Obtention de la liste des contrats à traiter
                For Index = 0 To CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Count - 1

                    oAnnulReint.AddElements(oGrid.DataTable.GetValue(0, CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Item(Index, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString(), clsAnnulation.enTypeElement.FicheEquipement)
                    ' Card IDs are stored as strings, and the later For Each loops convert them
                    ' back to Integer through InsIDX.
                    oColFE.Add(oGrid.DataTable.GetValue(0, CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Item(Index, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString(), Nothing, Nothing, Nothing)
                    ReqSql += oGrid.DataTable.GetValue(0, CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Item(Index, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() + ", "
                    ReqSqlVerif += oGrid.DataTable.GetValue(0, CType(oGrid.Rows, SAPbouiCOM.IGridRows).SelectedRows.Item(Index, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString() + ", "
                Next
                ReqSql = ReqSql.Substring(0, (ReqSql.Length - 2)) & ") "
                ReqSqlVerif = ReqSqlVerif.Substring(0, (ReqSqlVerif.Length - 2)) & ") and ContractID in(" + ReqSql + ") "

                ' Each touched contract, listed once thanks to GROUP BY, is registered for
                ' cancellation and checked for service calls. The first contract with a service
                ' call stops the method before the transaction starts.
                Call rsetCtrts.DoQuery(ReqSql & " group by ContractID")
                Do Until rsetCtrts.EoF

                    '===Ajout des elements del'annulation
                    oAnnulReint.AddElements(rsetCtrts.Fields.Item("ContractID").Value.ToString(), clsAnnulation.enTypeElement.ContratDeService)
                    ContractID = CStr(rsetCtrts.Fields.Item("ContractID").Value)
                    oColCtrts.Add(ContractID, Nothing, Nothing, Nothing)
                    '========== Verification des appels de service avant de continuer
                    If (checkServicesCallsOnCS(ContractID.ToString())) Then
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Validation impossible, un appel de service existe sur ce contrat", 3)
                        SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", , "Ok")
                        Exit Sub
                    End If
                    rsetCtrts.MoveNext()

                Loop

                '==>Chargement de la correspondance CS & FE pour la création de l'avenant
                Call frmSelectionModeleContrat.ResetParam()
                ' Reuses the contract query to read insID and ContractID pairs. The pairs are
                ' limited to rental contracts of type 'S' with U_TypeLoc 'L' that are terminated
                ' or whose end date has already passed, and they fill the card-to-contract map
                ' used by the amendment document.
                Call rsetCtrts.DoQuery(ReqSql.Replace("SELECT ContractID", "SELECT InsID,ContractID ") + " And ContractID in (select ContractID from OCTR where SrvcType='R' AND cntrcType ='S' and (Status='T' or EndDate<'" & Format(Now, "yyyyMMdd hh:mm:ss") & "') and OCTR.U_TypeLoc='L') group by insID, ContractID")
                frmSelectionModeleContrat.CorrespondanceInsIDContractID = New Hashtable()
                Do Until rsetCtrts.EoF
                    frmSelectionModeleContrat.CorrespondanceInsIDContractID.Add(rsetCtrts.Fields.Item("InsID").Value, rsetCtrts.Fields.Item("ContractID").Value)
                    rsetCtrts.MoveNext()
                Loop


                ' Groups the cards that stay by contract and registers each of them on
                ' oAnnulReint. A contract appearing here still holds at least one card that was
                ' not selected.
                Call rsetCtrts.DoQuery(ReqSqlVerif & " group by ContractID, insid")
                Do Until rsetCtrts.EoF
                    oAnnulReint.AddElements(rsetCtrts.Fields.Item("InsID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                    ContractID = CType(rsetCtrts.Fields.Item("ContractID").Value, String)
                    InsIDX = CType(rsetCtrts.Fields.Item("InsID").Value, Integer)
                    Dim tmpColFE As Collection
                    ' The existing collection is taken out and re-added under the same key, so
                    ' each row appends its card. For example, contract 12 holding cards 5, 7 and 8
                    ' with 5 selected ends with 12 mapped to {7, 8}.
                    If objColContratsInsIDs.ContainsKey(ContractID) Then
                        tmpColFE = CType(objColContratsInsIDs(ContractID), Collection)
                        objColContratsInsIDs.Remove(ContractID)
                    Else
                        tmpColFE = New Collection
                    End If
                    tmpColFE.Add(InsIDX, Nothing, Nothing, Nothing)

                    objColContratsInsIDs.Add(ContractID, tmpColFE)

                    rsetCtrts.MoveNext()
                Loop

                For Each keyX As String In objColContratsInsIDs.Keys

                    ' The list starts with -1 so the NOT IN clause is never empty. With remaining
                    ' cards 7 and 8 it becomes "not in(-1, 7, 8)" and returns the selected cards
                    ' on that contract, which are the ones leaving it.
                    Dim sqlLignesContrat As String = "Select * from CTR1 where ContractID ='" + keyX.ToString() + "' and insId not in(-1"
                    Dim InsIDList As New Collection()


                    For Each InsIDX In CType(objColContratsInsIDs(keyX), Collection)

                        sqlLignesContrat += ", " + InsIDX.ToString

                    Next
                    Call rsetCtrts.DoQuery(sqlLignesContrat + ")")
                    Do Until rsetCtrts.EoF

                        InsIDList.Add(rsetCtrts.Fields.Item("InsID").Value.ToString)

                        rsetCtrts.MoveNext()

                    Loop
                    ' Stores, per partially emptied contract, the cards removed from it, for the
                    ' cancellation record.
                    objContractToDelink.Add(keyX, InsIDList)

                Next
                oAnnulReint.CorrespondanceCSPartiels_FE = objContractToDelink

                '==>> Recupere la liste des FE à reintegrer pour les contrats complets
                For Each keyX As String In oColCtrts
                    ' Contracts absent from the remaining-cards map lose all their cards. All of
                    ' their current lines are recorded as fully reintegrated.
                    If objColContratsInsIDs.ContainsKey(keyX) = False Then
                        Dim InsIDList As New Collection()

                        Call rsetCtrts.DoQuery("select * from CTR1 where ContractID=" & keyX)

                        Do Until rsetCtrts.EoF

                            InsIDList.Add(rsetCtrts.Fields.Item("InsID").Value.ToString)

                            rsetCtrts.MoveNext()

                        Loop
                        objContractReinto.Add(keyX, InsIDList)
                    End If
                Next
                oAnnulReint.CorrespondanceCSRIN_FE = objContractReinto


                ' As in the contract path, all reads and checks are done before the transaction
                ' opens.
                IXVINOR_SBOClass.SBOTools.StartTransaction("")

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Délinkage des FE", 4)
                For Each InsIDX In oColFE
                    If Not IXVINOR_SBOClass.SBOTools.UnLinkCustomerEquipmentCard(InsIDX) Then
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRéintégration_ValidationFE : Erreur lors du UnLink de la FE " & InsIDX.ToString & " : " & IXVINOR_SBOClass.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                        Exit Sub
                    Else
                        oInsID.Add(InsIDX)
                    End If
                Next

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement des FE (affectation au client interne)", 4)
                For Each InsIDX In oColFE
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement de la FE " & InsIDX.ToString, 5)
                    oEquip.GetByKey(InsIDX)
                    ' Drops this card's entry from colBackupLinkCustomerEquipmentCard, keyed by
                    ' the ID string. Collection.Remove throws when the key is absent, which would
                    ' land in the Catch and roll back.
                    IXVINOR_SBOClass.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(InsIDX.ToString)
                    oEquip.CustomerCode = ClientInt
                    If CType(.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                        oEquip.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                    End If
                    ' Every reintegrated card is reassigned to the internal customer and its
                    ' U_IXVINOR_DmdRestitu flag is set to "N". The agency is written only when one
                    ' is chosen.
                    oEquip.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"
                    If oEquip.Update() <> 0 Then
                        SBOcomp.GetLastError(Err, ErrMsg)
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client interne ! Err#" & Err.ToString() & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                        Exit Sub
                    Else
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement de la FE " & InsIDX.ToString & " : Reaffectation au client interne réussie", 5)
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement de la FE " & InsIDX.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)
                        ReqSql = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " +
                        "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & InsIDX.ToString & ", "
                        ReqSql += "'" & Objets.StrClean(oEquip.CustomerCode, False) & "', "
                        ReqSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        ReqSql += "'" & Format(Date.Now, "HHmm") & "',"
                        ReqSql += "7,"
                        ReqSql += "'" & Format(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                        ReqSql += "'" & Objets.StrClean(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString, String), False) & "',"
                        ReqSql += "'',"
                        ReqSql += "'',"
                        ReqSql += "'',"
                        ReqSql += "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                        ReqSql += "'" & Objets.StrClean(My.Computer.Name, False) & "',"
                        ' Unlike the contract path, the card event stores an empty contract ID,
                        ' because the cards can come from several contracts.
                        ReqSql += "''"
                        ReqSql += " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : " & ReqSql, 6)
                        Call RSetCommentaires.DoQuery(ReqSql)
                        oAnnulReint.AddLastEvtFE()
                    End If
                Next

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement des contrats (maj du statut à Terminé)", 4)
                For Each ContractIDX In oColCtrts

                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement du contrat " & ContractIDX.ToString, 5)
                    ' Each touched contract either becomes terminated, when no card remains on it,
                    ' or is rewritten with only the cards it keeps.
                    If oContrat.GetByKey(ContractIDX) Then
                        '==> Changement de status
                        If objColContratsInsIDs.ContainsKey(oContrat.ContractID.ToString) = False Then
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Le contrat " & ContractIDX.ToString & " n'a plus de FE =>Passage au status terminé", 4)
                            ' The previous status and termination date are recorded before the
                            ' change, the same way as in the contract path, but here without a
                            ' test on the current status.
                            objStatus.Add(oContrat.ContractID.ToString, oContrat.Status)
                            objTermDate.Add(oContrat.ContractID.ToString(), oContrat.TerminationDate)
                            oContrat.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated

                            oContrat.TerminationDate = oContrat.EndDate
                            oContrat.Update()
                            If SBOcomp.GetLastErrorCode() Then
                                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRéintégration_ValidationFE : Impossible de modifier le contrat " & ContractIDX.ToString & " : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                                Exit Sub
                            End If
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Traitement du contrat " & ContractIDX.ToString & " : Cloture réussie", 5)
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationCS : Traitement du contrat " & ContractIDX.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)
                            ReqSql = ("INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " +
                         "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractIDX.ToString & ", ")
                            ReqSql += "'" & Objets.StrClean(oContrat.CustomerCode, False) & "', "
                            ReqSql += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            ReqSql += "'" & Format(Date.Now, "HHmm") & "',"
                            ReqSql += "7,"
                            ReqSql += "'" & Format(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                            ReqSql += "'" & Objets.StrClean(CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("Commentair").Value.ToString, String), False) & "',"
                            ReqSql += "'',"
                            ReqSql += "'',"
                            ReqSql += "'',"
                            ReqSql += "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                            ReqSql += "'" & Objets.StrClean(My.Computer.Name, False) & "'"
                            ReqSql += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : " & ReqSql, 6)
                            Call RSetCommentaires.DoQuery(ReqSql)
                            oAnnulReint.AddLastEvtCS()
                        Else
                            ' The contract is switched to serial-number type, and its lines are
                            ' rebuilt from OINS with the remaining cards only.
                            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Le contrat " & ContractIDX.ToString() & " possedè encore des FE =>ajout des FE non réintégrées", 4)
                            Dim OldColFe As Collection
                            Dim Ind As Integer
                            OldColFe = CType(objColContratsInsIDs(oContrat.ContractID.ToString), Collection)
                            oContrat.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                            ReqSql = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("
                            For Ind = 1 To OldColFe.Count
                                ReqSql += OldColFe.Item(Ind).ToString() + ","
                            Next

                            ' The trailing comma of the insID list is removed before the closing
                            ' parenthesis. For example, cards 7 and 8 give "InsID in(7,8)".
                            Call rsetCtrts.DoQuery(ReqSql.Substring(0, ReqSql.Length - 1) + ")")
                            Do Until rsetCtrts.EoF
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : contrat :=" & ContractIDX.ToString & " ; Ajout de la FE insID :=" & rsetCtrts.Fields.Item("InsId").Value.ToString(), 4)
                                ' A remaining card's backup link entry is removed only when
                                ' present, so cards without one do not raise.
                                If IXVINOR_SBOClass.SBOTools.colBackupLinkCustomerEquipmentCard.Contains(rsetCtrts.Fields.Item("InsId").Value.ToString()) Then
                                    IXVINOR_SBOClass.SBOTools.colBackupLinkCustomerEquipmentCard.Remove(rsetCtrts.Fields.Item("InsId").Value.ToString())
                                End If

                                ' Each remaining card's values are written into the current line.
                                ' Lines.Add is called only when another row follows, so N cards
                                ' fill N lines with no blank line after the last one.
                                oContrat.Lines.InternalSerialNum = CType(rsetCtrts.Fields.Item("InternalSN").Value, String)
                                oContrat.Lines.ItemCode = CType(rsetCtrts.Fields.Item("ItemCode").Value, String)
                                oContrat.Lines.ItemName = CType(rsetCtrts.Fields.Item("ItemName").Value, String)
                                oContrat.Lines.ItemGroup = CType(rsetCtrts.Fields.Item("ItemGroup").Value, Integer)
                                oContrat.Lines.ManufacturerSerialNum = CType(rsetCtrts.Fields.Item("manufSN").Value, String)

                                rsetCtrts.MoveNext()

                                If Not rsetCtrts.EoF Then
                                    oContrat.Lines.Add()
                                End If
                            Loop

                            ' Here Update's return value is tested, and a nonzero result rolls the
                            ' whole operation back.
                            If oContrat.Update() <> 0 Then
                                SBOcomp.GetLastError(Err, ErrMsg)
                                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible de modifier le contrat de service de location ! Err#" & Err.ToString() & ":" & ErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
                                Exit Sub
                            Else
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : mise à jour du contrat " & ContractIDX.ToString & " effectuée avec succés", 5)
                                ' Once the contract is saved with its remaining cards, its entry
                                ' in colBackupLinkServiceContract is removed, keyed by the
                                ' contract ID string.
                                IXVINOR_SBOClass.SBOTools.colBackupLinkServiceContract.Remove(ContractIDX.ToString)
                            End If
                        End If
                    End If
                Next

                oAnnulReint.CorrespondanceCSRIN_Status = objStatus
                oAnnulReint.CorrespondanceCSRIN_TermDate = objTermDate
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Proposition d'edition du document ", 5)
                Dim oGridArticles As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Dim oSelectedRows As SAPbouiCOM.SelectedRows = oGridArticles.Rows.SelectedRows
                ' Save and UpdateActivity run inside the transaction, so failing either one leaves
                ' nothing committed.
                frmAssistantReintegration_NumOp = oAnnulReint.Save()
                modNorneFen.UpdateActivity(pFormUID, frmAssistantReintegration_NumOp)
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                ' The prompt comes after the commit, and the card-to-contract map it relies on was
                ' already filled before the transaction.
                If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Réintégration en Stock""?", , "Oui", "Non") = 1 Then
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Edition du document ", 4)
                    ' Column 2 of the card query is "Code Client", so the document goes to the
                    ' customer of the first selected card.
                    frmSelectionModeleContrat.CardCode = oGridArticles.DataTable.GetValue(2, oGridArticles.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_Reint"
                    frmSelectionModeleContrat.Operation = oAnnulReint.NumOperation
                    frmSelectionModeleContrat.insID = Nothing
                    ' As in the contract path, the array gets Count+1 slots, and only the first
                    ' Count are filled with card IDs.
                    ReDim frmSelectionModeleContrat.insID(oColFE.Count)
                    Dim IndFE As Integer = 0
                    For Each InsIDX In oColFE
                        frmSelectionModeleContrat.insID(IndFE) = CType(InsIDX, Integer)
                        IndFE += 1
                    Next

                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                Else
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Pas d'édition du document", 5)
                End If

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Corrige le prochain numéro de contrat de service", 5)

                ' The next-key correction runs after the commit. Its failure only produces a
                ' message, and the reintegration stays in place.
                If Not IXVINOR_SBOClass.SBOTools.CorrectServiceContractNextKey() Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " & IXVINOR_SBOClass.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOapp.MessageBox("La réintégration a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", , "Ok")
                Else
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Réintégration effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOapp.MessageBox("Réintégration effectuée.", , "Ok")
                End If

                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantReintegration_ValidationFE : Fermeture de la fenêtre de l'assistant", 5)
                .Close()

            End With
        Catch ex As Exception
            ' Only an exception raised while the transaction is still open causes a rollback.
            ' Later exceptions are just reported.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If IXVINOR_SBOClass.SBOTools.InTransaction Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantRéintégration_ValidationFE : RollBack effectué", 3)
        End Try
    End Sub



    ''' <summary>
    ''' Lists what can be returned: the rental contracts whose cards are still at a customer (CS),
    ''' or those cards themselves (FE), and loads the internal agencies.
    ''' </summary>
    Public Sub frmAssistantReintegration_LoadSelect(ByVal pFormUID As String)
        Try
            ' Column order matters to the rest of the module. Contracts give 0 = contract ID, 1 =
            ' "Code Client", 2 = "Client" (the same customer code). Cards give 0 = insID, 1 =
            ' serial number, 2 = customer code.
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                frmAssistantReintegration_ReqSql = "SELECT ContractID AS 'Contrat', CstmrCode AS 'Code Client', CstmrCode AS 'Client', CstmrName AS 'Nom Client', Descriptio AS 'Description', StartDate AS 'Du', EndDate AS 'Au' " &
                    "FROM OCTR WHERE SrvcType='R' AND CntrcType='S' AND U_TypeLoc='L' " &
                    "AND ContractID IN (SELECT CTR1.ContractID FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE OINS.customer NOT IN (SELECT U_ClientInt FROM [@IXVINOR_NORNEFEN_PARAMS]))"
            Else
                ' Card mode lists only cards with status 'A' that are not held by the internal
                ' customer and that appear on at least one rental contract of type 'S' with
                ' U_TypeLoc 'L'.
                frmAssistantReintegration_ReqSql = "SELECT insID AS 'FE', internalSN AS 'Numero de série', customer AS 'Code Client', custmrName AS 'Intitulé Client', itemCode AS 'Code Article', itemName AS 'Description article', manufSN AS 'Num. série fabric.', instLction AS 'Lieu d''installation' " &
                    "FROM OINS WHERE status='A' AND customer NOT IN (SELECT U_ClientInt FROM [@IXVINOR_NORNEFEN_PARAMS]) " &
                    "AND insID IN (SELECT CTR1.InsID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OCTR.SrvcType='R' AND OCTR.CntrcType='S' AND OCTR.U_TypeLoc='L')"
            End If
            ' The grid is reloaded and the agency combo refilled on every change of the object
            ' type.
            frmAssistantReintegration_bFiltre_Click(pFormUID)
            loadAgence(pFormUID, "cAgenceInt")
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_LoadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the list of the chosen kind, restricted to the serial number typed in numserie and
    ''' sorted on the pressed column.
    ''' </summary>
    Public Sub frmAssistantReintegration_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantReintegration_ReqSql
            ' The typed serial number is trimmed and cleaned with StrClean before being embedded.
            ' "123" becomes LIKE '%123%', which matches contracts holding a line with that serial,
            ' or cards whose own serial contains it.
            Dim Filtre As String = IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "numserie").Trim
            If Filtre <> "" Then
                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeObjet").Specific, SAPbouiCOM.ComboBox).Selected.Value <> "FE" Then
                    Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & Objets.StrClean(Filtre, False) & "%')"
                Else
                    Qry &= " AND internalSN LIKE '%" & Objets.StrClean(Filtre, False) & "%'"
                End If
            End If
            ' The sort column is bracketed with any "]" doubled, so "a]b" becomes [a]]b]. An empty
            ' or missing column leaves the query unsorted.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            ' The grid is reloaded from the query, so Next is disabled until a row is pressed
            ' again.
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantReintegration_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
