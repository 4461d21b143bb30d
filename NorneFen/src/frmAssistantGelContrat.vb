' Runs a two-pane wizard that freezes a rental service contract. The grid on pane 1 lists
' contracts, which can be filtered by serial number or sorted by column. Picking a row shows the
' contract's details and enables the next button, and pane 2 leads to a confirmation and then to
' Validation. Inside one transaction, Validation freezes the contract and moves its equipment
' cards, and the other contracts sharing them, to the internal customer. It then writes event
' rows, saves the operation and commits. Last, it offers to generate an amendment document. The
' module fields carry the chosen customer, the contract and the form from Validation into
' UpdateFE.
Imports SAPbouiCOM
Imports SAPbobsCOM

Partial Module frmAssistantGelContrat

    ' gestion multi-documents
    Public IXVINOR_FAssGEL_Count As Integer

#Region "Declaration des variables"

    Private Const frmAssistantGelContrat_NbEcran As Integer = 2
    Public frmAssistantGelContrat_NumDoc As String
    ''' <summary>
    ''' Set from grid column 1 whenever a row is selected on pane 1, and read by bSuivant when
    ''' leaving pane 1.
    ''' </summary>
    Public frmAssistantGelContrat_CardCode As String
    Public frmAssistantGelContrat_TypeDocSource As String

    ''' <summary>
    ''' Internal customer code, read from the parameters table by Validation before any card is
    ''' updated; UpdateFE assigns it to every card it rewrites.
    ''' </summary>
    Private ClientInt As String

    'Visibilité à ce niveau
    Private SBOForm As SAPbouiCOM.Form
    ''' <summary>
    ''' SBOForm and these items are set by Validation to the wizard form. UpdateFE reads the agency
    ''' combo and the Date and Commentair data sources through SBOForm, so it depends on Validation
    ''' having assigned it first.
    ''' </summary>
    Private SBOFormItems As SAPbouiCOM.Items

    Public frmAssistantGelContrat_NumOp As Integer

    ''' <summary>
    ''' Contract being frozen, taken from the selected grid row in Validation and written unquoted
    ''' into the EVTFE insert by UpdateFE, so it must hold a numeric ID.
    ''' </summary>
    Private ContractID_AssGel As String

#End Region

    ''' <summary>
    ''' Lists active rental service contracts of type S with U_TypeLoc L. A contract is left out if
    ''' any of its equipment cards has U_IXVINOR_DmdRestitu set to Y; ISNULL makes an unset flag
    ''' count as not requested. Column 0 is the contract and column 1 the customer code, and the
    ''' handlers below read them by that position.
    ''' </summary>
    Private frmAssistantGelContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', " & _
                                                     "CstmrName as 'Nom Client', CntctCode as 'Contact', " & _
                                                     "Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' " & _
                                                     "FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.U_TypeLoc='L'" & _
                                                     " and OCTR.CntrcType='S'" & _
                                                     " and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ''' <summary>
    ''' Routes the wizard's UI events to the handlers below; unlisted event types and items fall
    ''' through with no action.
    ''' </summary>
    Public Sub frmAssistantGelContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select

            Case BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    ' A press on the grid may be a header click (re-sort) or a row click (select);
                    ' the handler tells them apart by row index.
                    Case "gSelection"
                        Call frmAssistantGelContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        Call frmAssistantGelContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        Call frmAssistantGelContrat_bPrecedent_Click(pFormUID)
                End Select

            Case BoEventTypes.et_CLICK
                If pEvent.ItemUID = "bfiltrer" Then
                    ' No sort column is passed here, so the filtered list comes back in database
                    ' order.
                    Call frmAssistantGelContrat_bFiltre_Click(pFormUID, Nothing)
                End If

            Case BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A double-click acts as Next only when a row is already selected, since
                        ' that is the only path that enables bSuivant.
                        If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                            Call frmAssistantGelContrat_bSuivant_Click(pFormUID)
                        End If
                        Exit Sub
                    Case Else
                        Exit Sub
                End Select

            Case BoEventTypes.et_FORM_CLOSE
                ' Saves this form's layout under the add-on name so that Load can reapply it
                ' through FormXMLLoadSettings.
                IXVINOR_SBOClass.SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

            Case BoEventTypes.et_KEY_DOWN, BoEventTypes.et_GOT_FOCUS, BoEventTypes.et_LOST_FOCUS

            Case Else

        End Select

    End Sub

    Public Sub frmAssistantGelContrat_LoadSelect(ByVal pFormUID As String)

        Dim SBOGrid As SAPbouiCOM.Grid

        Try
            SBOGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            ' Fills the grid with the full unfiltered list; its columns give the positions 0 and 1
            ' that the other handlers read.
            SBOGrid.DataTable.ExecuteQuery(frmAssistantGelContrat_ReqSql)

            ' Fills the internal agency combo, which Validation requires when internal agencies
            ' are managed.
            loadAgence(pFormUID, "cAgenceInt")

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    Public Sub frmAssistantGelContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Try

            Dim SBOGrid As SAPbouiCOM.Grid

            Dim SBOGrid_strContrat As SAPbouiCOM.Grid
            Dim SelectedRowsContrat As SAPbouiCOM.SelectedRows


            SBOGrid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            ' Clicks on the row header column are ignored for both sorting and selection, and only
            ' the button state and info panel are refreshed.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is the column title, so the pressed column's UID becomes the ORDER BY of
                ' a fresh query; the requery also clears the selection.
                If pEvent.Row = -1 Then
                    Call frmAssistantGelContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing first keeps the selection to a single row, which is what every
                    ' later read of SelectedRows.Item(0) assumes.
                    SBOGrid.Rows.SelectedRows.Clear()
                    SBOGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If

            If SBOGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            SBOGrid_strContrat = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            SelectedRowsContrat = SBOGrid_strContrat.Rows.SelectedRows

            If SelectedRowsContrat.Count <> 0 Then
                ' GetDataTableRowIndex maps the visible grid row to its DataTable row, and column
                ' 0 (the contract ID) is converted to Integer for GetInfosContrat.
                CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = _
                    GetInfosContrat(CInt(SBOGrid_strContrat.DataTable.GetValue(0, SBOGrid_strContrat.GetDataTableRowIndex(SelectedRowsContrat.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))))

                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
                ' Column 1 is the customer code, kept for ShowContratsConditionsSpecifics on the
                ' next step.
                frmAssistantGelContrat_CardCode = CStr(SBOGrid_strContrat.DataTable.GetValue(1, SBOGrid_strContrat.GetDataTableRowIndex(SelectedRowsContrat.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            Else
                CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = String.Empty
                ' Focus moves to numserie before tInfos is hidden.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_gSelection_ItemPressed : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub


    Public Sub frmAssistantGelContrat_bSuivant_Click(ByVal pFormUID As String)

        ' Any forward move leaves a pane to go back to.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        If SBOforms.Item(pFormUID).PaneLevel = 1 Then
            ' Runs only when leaving pane 1, using the customer captured when the row was
            ' selected.
            ShowContratsConditionsSpecifics(frmAssistantGelContrat_CardCode)
        End If

        ' Pane 2 is the last one: from pane 1 the pane level goes to 2 and the button is renamed
        ' Terminer; a press on pane 2 asks for confirmation instead.
        If SBOforms.Item(pFormUID).PaneLevel < 2 Then
            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Dim strMessage As String
            strMessage = "Confirmez-vous le gel du contrat "

            ' on identifie l'url de la BOM pour recuperation du grid et des lignes selectionnees
            Dim SBOGrid_end As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim SelectedRows_end As SAPbouiCOM.SelectedRows = SBOGrid_end.Rows.SelectedRows
            ' Builds the prompt from the first selected row's contract ID in column 0, e.g.
            ' "Confirmez-vous le gel du contrat n°125 ?".
            strMessage += "n°" + SBOGrid_end.DataTable.GetValue(0, SBOGrid_end.GetDataTableRowIndex(SelectedRows_end.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString + " ?"

            ' MessageBox returns the 1-based index of the pressed button, so 1 means Oui; Non
            ' leaves the wizard open on pane 2.
            If SBOapp.MessageBox(strMessage, 1, "Oui", "Non", "") = 1 Then
                Call frmAssistantGelContrat_Validation(pFormUID)
            End If

        End If

    End Sub


    Public Sub frmAssistantGelContrat_bPrecedent_Click(ByVal pFormUID As String)

        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            ' Going back from pane 2 to 1 restores the Suivant caption and disables bPrecedent,
            ' since pane 1 is the first.
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Reassigns one equipment card to the internal customer and logs the change in the EVTFE event
    ''' table. It must run inside the transaction started by Validation, after ClientInt, SBOForm
    ''' and ContractID_AssGel are set.
    ''' </summary>
    Public Sub frmAssistantGelContrat_UpdateFE(pInsID As String)
        Dim SboCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
        SboCustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim erreur As Integer
        Dim erreurDesc As String = ""
        Dim Req As String = ""
        Dim rs As SAPbobsCOM.Recordset

        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SboCustomerEquipmentCards.GetByKey(CInt(pInsID))
        SboCustomerEquipmentCards.CustomerCode = ClientInt

        ' The agency field is written only when a value is selected; Validation already requires
        ' one when internal agencies are managed.
        If Not (CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing) Then
            SboCustomerEquipmentCards.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
        End If

        ' A non-zero Update result is an error code. On failure this method rolls the transaction
        ' back itself and returns, and Validation detects that through InTransaction.
        If SboCustomerEquipmentCards.Update <> 0 Then
            SBOcomp.GetLastError(erreur, erreurDesc)
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " + "Impossible de réaffecter un equipement au client interne ! Err#" & erreur.ToString + ":" + erreurDesc, BoMessageTime.bmt_Short, True)
            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
            Exit Sub
        Else
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement de la FE " + pInsID.ToString + " : Reaffectation au client interne réussie", 5)

            'LOG
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement de la FE " + pInsID.ToString + " : Ajout de l'enregistrement dans la table évènement", 5)

            ' The new code is computed in the same statement: max(code)+1, or '0' when the table
            ' is empty because max then returns NULL. With codes 0 to 4 present the row gets 5,
            ' and name receives the same value. The aggregate makes the SELECT return exactly one
            ' row even on an empty table.
            Req = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractId) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & pInsID.ToString & ", "
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(SboCustomerEquipmentCards.CustomerCode, False) & "', "
            ' Event date and time are the current moment as yyyyMMdd and HHmm, while U_Date1 below
            ' holds the operation date typed in the wizard.
            Req += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            Req += "'" & Format(Date.Now, "HHmm") & "',"
            ' Nature code 3 is also used for the contract event written by Validation.
            Req += "3,"
            Req += "'" & Format(CDate(CType(SBOForm.DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(CType(SBOForm.DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            Req += "'',"
            Req += "'',"
            Req += "'',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(SBOcomp.UserName, False) & "',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(My.Computer.Name, False) & "',"
            ' No quotes here, so the contract ID is inserted as a number.
            Req += ContractID_AssGel.ToString
            Req += " FROM [@IXVINOR_NORNEFEN_EVTFE]"

            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : " + Req, 6)

            rs.DoQuery(Req)

        End If
    End Sub

    ''' <summary>
    ''' Performs the freeze after confirmation. Checks on the date, the agency, the internal
    ''' customer and open service calls exit before the transaction starts, and every failure after
    ''' StartTransaction rolls back before leaving. The order inside is: unlink the cards, freeze
    ''' the contract, reassign the cards and the other contracts, relink, log, save, then commit.
    ''' </summary>
    Public Sub frmAssistantGelContrat_Validation(ByVal pFormUID As String)

        'Variable de BDD
        Dim SBOGrid As SAPbouiCOM.Grid
        Dim SelectedRows As SAPbouiCOM.SelectedRows
        Dim rs As SAPbobsCOM.Recordset
        Dim rsBis As SAPbobsCOM.Recordset
        Dim Req As String = ""
        Dim erreur As Integer
        Dim erreurDesc As String = ""
        Dim SboServiceContract As SAPbobsCOM.ServiceContracts
        ' InsIDs is keyed by the card ID as a string, so the Contains test in the linked-card loop
        ' can look a card up.
        Dim InsIDs As Collection = New Collection
        Dim CSs As Collection = New Collection
        Dim LinkedCSs As Collection = New Collection
        Dim LinkedInsIDs As Collection = New Collection
        Dim InsID As Integer
        ' Collects every contract and card touched, plus the event rows added, so that Save can
        ' record them as one operation.
        Dim objGel As New GelLD
        Dim iCs As Integer

        Try
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Début", 3)

            'Contrôle de la date du document
            If IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Date d'opération vide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub
            End If

            If GestionAgencesInternes() Then

                If CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", 1, "Ok", "", "")
                    Exit Sub
                End If

            End If

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsBis = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            SboServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            SBOForm = SBOforms.Item(pFormUID)
            SBOFormItems = SBOForm.Items
            SBOGrid = SBOFormItems.Item("gSelection").Specific

            'Récupération des paramètres
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey(CStr(1))


            ' Parameters are read from the user-table record with key 1. Without an internal
            ' customer nothing is changed.
            ClientInt = Trim(CType(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields, SAPbobsCOM.Fields).Item("U_ClientInt").Value.ToString)
            If ClientInt.Trim = "" Then
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : Gel du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : ClientInt=" + ClientInt, 4)


            'Récupération du numéro du contrat dont on demande le gel
            ContractID_AssGel = CStr(SBOGrid.DataTable.GetValue(0, SBOGrid.GetDataTableRowIndex(SBOGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
            ' The contract is registered before its cards and related contracts are added from
            ' CTR1.
            objGel.ContractID = ContractID_AssGel
            objGel.AddElements(ContractID_AssGel, clsAnnulation.enTypeElement.ContratDeService)

            'Récupère les FE du contrat
            'Récupère l'ensemble des contrats auxquels les FE appartiennent
            rs.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" + ContractID_AssGel.ToString + ")")
            While Not rs.EoF
                objGel.AddElements(rs.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                objGel.AddElements(rs.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                rs.MoveNext()
            End While

            ' Runs before the transaction starts, so this exit leaves nothing to roll back.
            If checkServicesCallsOnCS(ContractID_AssGel.ToString) Then
                IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Validation impossible, un appel de service existe sur ce contrat", 3)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok", "", "")
                Exit Sub
            End If

            'début de la transaction
            IXVINOR_SBOClass.SBOTools.StartTransaction("")

            rs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" + ContractID_AssGel)
            While Not rs.EoF
                InsIDs.Add(rs.Fields.Item("insID").Value, CStr(rs.Fields.Item("insID").Value))
                rs.MoveNext()
            End While

            ' No DISTINCT: a contract sharing two cards with this one is listed twice and updated
            ' twice in the other-contracts loop below.
            rs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" + ContractID_AssGel + ") AND ContractID<>" + ContractID_AssGel)
            While Not rs.EoF
                CSs.Add(rs.Fields.Item("ContractID").Value)
                rs.MoveNext()
            End While

            ' Cards of those other contracts. Example: contract 10 holds cards 1 and 2, contract
            ' 11 holds 2 and 3. Then InsIDs = {1, 2}, CSs = {11}, LinkedInsIDs = {2, 3}, and the
            ' linked loop updates only card 3.
            rs.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID IN (SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" + ContractID_AssGel + ") AND ContractID<>" + ContractID_AssGel + ")")
            While Not rs.EoF
                LinkedInsIDs.Add(rs.Fields.Item("InsID").Value)
                rs.MoveNext()
            End While

            'Délinkage des FE du contrat
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Délinkage des FE", 4)
            ' The cards are unlinked before the contract and cards are changed, and are relinked
            ' only after all updates succeed.
            For Each InsID In InsIDs
                If Not IXVINOR_SBOClass.SBOTools.UnLinkCustomerEquipmentCard(InsID) Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : Erreur lors du UnLink de la FE " + InsID.ToString + " : " + IXVINOR_SBOClass.SBOTools.LastErrorString, BoMessageTime.bmt_Medium, True)
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
                LinkedCSs.Add(InsID)
            Next

            'Mise à jour du CS géré (statut différé et client interne)
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement des CS (Maj du status différé et affectation au client interne)", 4)
            If Not SboServiceContract.GetByKey(CInt(ContractID_AssGel)) Then
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : Impossible d'accéder au contrat de service numéro " + ContractID_AssGel.ToString, BoMessageTime.bmt_Medium, True)
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            End If
            ' The original customer is kept in objGel before CustomerCode is overwritten on the
            ' next lines, so this line must stay before them.
            objGel.Client = SboServiceContract.CustomerCode
            ' Freezes the contract, moves it to the internal customer and sets its
            ' U_IXVINOR_SUIVIREN field to "-", all in one Update.
            SboServiceContract.Status = BoSvcContractStatus.scs_Frozen
            SboServiceContract.CustomerCode = ClientInt
            SboServiceContract.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"

            If SboServiceContract.Update <> 0 Then
                SBOcomp.GetLastError(erreur, erreurDesc)
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " + "Impossible de geler le contrat de service de location ! Err#" & erreur.ToString + ":" + erreurDesc, BoMessageTime.bmt_Short, True)
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            Else
                IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement des CS (Maj du status différé et affectation au client interne) : Réussi", 5)
            End If

            'Réaffectation des FE au client interne
            'Boucle de réaffectation des Fiches d'équipement au client interne
            '-> Boucle des FE du contrat
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement des FE (affectation au client interne)", 4)
            For Each InsID In InsIDs
                frmAssistantGelContrat_UpdateFE(CStr(InsID))
                ' UpdateFE has already rolled back and reported when InTransaction turns false, so
                ' this only stops the loop.
                If Not IXVINOR_SBOClass.SBOTools.InTransaction Then Exit Sub
                objGel.AddLastEvtFE()
            Next

            '-> Boucle des FE du CS des FE associées au CS
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement des FE des CS des FE associées au CS (affectation au client interne)", 4)
            For Each InsID In LinkedInsIDs
                ' Skips cards already handled in the loop above.
                If Not InsIDs.Contains(CStr(InsID)) Then
                    frmAssistantGelContrat_UpdateFE(CStr(InsID))
                    If Not IXVINOR_SBOClass.SBOTools.InTransaction Then Exit Sub
                    objGel.AddLastEvtFE()
                End If
            Next

            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement des Autres CS (affectation au client interne)", 4)
            For Each iCs In CSs
                ' A contract that cannot be loaded is skipped without error. The Update result is
                ' not read; the last error code is checked instead.
                If SboServiceContract.GetByKey(iCs) Then
                    SboServiceContract.CustomerCode = ClientInt
                    SboServiceContract.Update()
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : Impossible de modifier le contrat " + iCs.ToString + " : " + SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
                        Exit Sub
                    End If
                End If
            Next

            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Relinkage des FE", 4)
            ' Only the frozen contract's own cards are relinked.
            For Each InsID In InsIDs
                If Not IXVINOR_SBOClass.SBOTools.ReLinkCustomerEquipmentCard(InsID) Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : Echec lors du relinkage de la FE " + InsID.ToString + " : " + IXVINOR_SBOClass.SBOTools.LastErrorString, BoMessageTime.bmt_Medium, True)
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
            Next

            'LOG
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Traitement du contrat " + ContractID_AssGel.ToString + " : Ajout de l'enregistrement dans la table évènement", 5)
            ' The contract event uses the same max(code)+1 scheme as UpdateFE. Its card code comes
            ' from SboServiceContract as last loaded or set above, not from objGel.Client, which
            ' holds the original customer.
            Req = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractID_AssGel & ", "
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(SboServiceContract.CustomerCode, False) & "', "
            Req += "'" & Format(Date.Now, "yyyyMMdd") & "',"
            Req += "'" & Format(Date.Now, "HHmm") & "',"
            Req += "3,"
            Req += "'" & Format(CDate(CType(SBOForm.DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(CType(SBOForm.DataSources, SAPbouiCOM.DataSources).UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            Req += "'',"
            Req += "'',"
            Req += "'',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(SBOcomp.UserName, False) & "',"
            Req += "'" & IXVINOR_ClassLib.Objets.StrClean(My.Computer.Name, False) & "'"
            Req += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : " + Req, 6)
            rsBis.DoQuery(Req)

            ' Called after the EVTCS insert has run, as AddLastEvtFE is called after each card's
            ' event insert.
            objGel.AddLastEvtCS()

            ' On Re-initialise le formulaire de selection de modele
            ' pour le cas d'édition du document
            Call frmSelectionModeleContrat.ResetParam()

            ' on identifie l'url de la BOM pour recuperation du grid et des lignes selectionnees
            SBOGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            SelectedRows = SBOGrid.Rows.SelectedRows

            '*******************************************************************************************
            'Sauvegarde de la transaction pour récupération du numéro d'opération et création de l'avenant
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Proposition d'édition du document", 5)
            ' The operation is saved inside the transaction, and its number is stored on
            ' frmAssistantFinContrat and logged as an activity before the commit.
            frmAssistantFinContrat.frmAssistantFinContrat_NumOp = objGel.Save()
            'ajout de l'opération dans la table des activités
            UpdateActivity(pFormUID, frmAssistantFinContrat.frmAssistantFinContrat_NumOp)

            ' After this commit the freeze stands, whatever happens with the document or the
            ' next-key correction below.
            IXVINOR_SBOClass.SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Gel de Contrat""?", 1, "Oui", "Non", "") = 1 Then
                'Lancement de la création du document
                '*******************************************************************************************
                IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Edition du document", 4)
                ' Column 1 of the still-selected row is the customer shown in the grid, i.e. the
                ' customer from before the freeze.
                frmSelectionModeleContrat.CardCode = CStr(SBOGrid.DataTable.GetValue(1, SBOGrid.GetDataTableRowIndex(SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Gel"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = Nothing
                ' ReDim takes an upper bound, so the array has InsIDs.Count + 1 slots. The counter
                ' i advances for every card, so slot positions follow InsIDs order and
                ' non-matching cards leave their slot at its default.
                ReDim frmSelectionModeleContrat.insID(InsIDs.Count)
                Dim i As Integer = 0
                For Each InsID In InsIDs
                    ' A card is passed to the document only when its item group name starts with
                    ' A, IMO or OCC.
                    rs.DoQuery("SELECT 1 FROM OINS inner join OITM on OITM.ItemCode=OINS.ItemCode inner join OITB on OITM.ItmsGrpCod=OITB.ItmsGrpCod " &
                        "WHERE InsiD=" & InsID.ToString & " and (ItmsGrpNam like 'A%' or ItmsGrpNam like 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')")

                    If Not rs.EoF Then
                        frmSelectionModeleContrat.insID(i) = InsID
                    End If
                    i += 1
                Next
                'ajout de l'opération
                frmSelectionModeleContrat.Operation = objGel.NumOperation
                frmSelectionModeleContrat.ContractID = CInt(SBOGrid.DataTable.GetValue(0, SBOGrid.GetDataTableRowIndex(SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                ' Amendment properties are all set first, since the selection form is loaded from
                ' them.
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            Else
                IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Pas d'édition du document", 5)
            End If


            '*******************************************************************************************
            'Reset des appels de service pour synchroniser le SERIE
            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Corrige le prochain numéro de contrat de service", 5)
            ' Runs after the commit, so a failure here only reports an error and does not undo the
            ' freeze.
            If Not IXVINOR_SBOClass.SBOTools.CorrectServiceContractNextKey() Then
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " + IXVINOR_SBOClass.SBOTools.LastErrorString, BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("Le gel du contrat a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Gel du contrat effectué.", BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Gel du contrat effectué.", 1, "Ok", "", "")
            End If

            IXVINOR_SBOClass.SBOTools.AddLog("Gel_Validation : Fermeture de la fenêtre de l'assistant", 5)
            SBOForm.Close()

        Catch ex As Exception
            ' Rolls back only if the transaction is still open; an exception after the commit
            ' leaves the frozen data in place.
            If IXVINOR_SBOClass.SBOTools.InTransaction Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantGelContrat_Validation : RollBack effectué", 3)
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Validation : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub



    ''' <summary>
    ''' Opens a new wizard instance under a unique form UID, restores saved settings, then fills the
    ''' grid and starts on pane 1 with both buttons disabled.
    ''' </summary>
    Public Sub frmAssistantGelContrat_Load()
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' The counter is shared with the sites form, which borrows it for its own UIDs.
            Dim strNewUniqueId As String = "MG2S_FAsGEL" & IXVINOR_FAssGEL_Count.ToString
            ' Incrementing after use gives each open wizard a distinct UID, so several can
            ' coexist.
            IXVINOR_FAssGEL_Count += 1

            oXmlDoc.Load(AppPath & "frmAssGEL.srf")
            ' A fixed image folder path in the form XML is replaced by AppPath, so images load
            ' from the install folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form UID in the XML is replaced before loading, since LoadBatchActions creates
            ' the form under that UID.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                ' Defaults the operation date to today; Validation and UpdateFE later read this
                ' Date data source for U_Date1.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")
                frmAssistantGelContrat_LoadSelect(strNewUniqueId)
                ' Both buttons start disabled: Next waits for a row selection, and Previous has no
                ' earlier pane.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .PaneLevel = 1
            End With
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_Load : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the contracts again, those holding the serial typed in numserie, sorted on the pressed
    ''' column.
    ''' </summary>
    Public Sub frmAssistantGelContrat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantGelContrat_ReqSql
            Dim Filtre As String = IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "numserie").Trim
            ' The base query ends in WHERE conditions, so the filter is appended with AND. An
            ' empty filter returns the full list, and a value such as 123 matches any serial
            ' containing it.
            If Filtre <> "" Then Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & IXVINOR_ClassLib.Objets.StrClean(Filtre, False) & "%')"
            ' The column UID is bracket-quoted with any ] doubled, so a name with a space such as
            ' Code Client works as a sort column.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' Requerying drops the row selection, so Next is disabled until a row is picked again.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantGelContrat_bFiltre_Click : " + ex.Message + " (Stacktrace=" + ex.StackTrace + ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
