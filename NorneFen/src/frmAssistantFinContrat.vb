' Implements an SAP Business One wizard form that ends a rental service contract. The user picks a
' contract in the gSelection grid, optionally filtered by serial number or sorted by column, and
' confirms with bSuivant. frmAssistantFinContrat_Validation then runs in one transaction: it
' unlinks every equipment card of the contract, reassigns the cards to the internal client from
' the parameters table, terminates every service contract sharing those cards, writes event rows,
' and records everything in a clsAnnulFinContratCD so the operation can later be reversed. After
' the commit it can prefill a delivery document, then closes the form.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets

Module frmAssistantFinContrat
    ''' <summary>
    ''' Incremented on each load to build a distinct form UID (MG2S_FAsFIN0, MG2S_FAsFIN1, …), so
    ''' several wizards can be open at once.
    ''' </summary>
    Public IXVINOR_FAssFIN_Count As Integer
    Private Const frmAssistantFinContrat_NbEcran As Integer = 1  ' 2eme pane
    ''' <summary>
    ''' Shared across all open wizard forms; rebound to the current form's tInfos item on every grid
    ''' press.
    ''' </summary>
    Public tInfos As EditText

    Public frmAssistantFinContrat_NumDoc As String
    Public frmAssistantFinContrat_CardCode As String
    Public frmAssistantFinContrat_TypeDocSource As String
    ''' <summary>
    ''' Receives the number returned by cAF.Save after a successful validation.
    ''' </summary>
    Public frmAssistantFinContrat_NumOp As Integer

    ''' <summary>
    ''' Column order matters: other methods read the contract ID with GetValue(0, …) and the
    ''' customer code with GetValue(1, …), so reordering the SELECT breaks them. The aliases also
    ''' become the grid column UIDs used for sorting in frmAssistantFinContrat_bFiltre_Click.
    ''' </summary>
    Private frmAssistantFinContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' and OCTR.CntrcType='S' and (Status='A' or EndDate<'" & Format(Now, "yyyyMMdd hh:mm:ss") & "') and (U_TypeLoc='C' OR U_TypeLoc='P')"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean)
        ' Dispatches form item events to the handlers below; any other event type is ignored.
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantFinContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantFinContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantFinContrat_bPrecedent_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bfiltrer"
                        ' Nothing is passed as the sort column, so the re-query keeps the database
                        ' order.
                        frmAssistantFinContrat_bFiltre_Click(pFormUID, Nothing)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    ' The double-click acts like bSuivant only when that button is enabled, which
                    ' happens only once a row is selected.
                    If (SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled) = True Then
                        frmAssistantFinContrat_bSuivant_Click(pFormUID)
                    End If
                End If

        End Select
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_LoadSelect(ByVal pFormUID As String)
        Try
            ' Fills the grid with the unfiltered base query and loads the internal-agency combo
            ' used by the validation.
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid).DataTable.ExecuteQuery(frmAssistantFinContrat_ReqSql)
            loadAgence(pFormUID, "cAgenceInt")
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGridSelect As Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            ' Presses on the row header are left to the grid's own selection; only the button and
            ' tInfos refresh below runs for them.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is the column header: the list is queried again, ordered on that column,
                ' which also clears the selection.
                If pEvent.Row = -1 Then
                    'Tri des colonnes
                    frmAssistantFinContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Forces a single-row selection, then passes the customer code (column 1) of
                    ' the pressed row to ShowContratsConditionsSpecifics.
                    oGridSelect.Rows.SelectedRows.Clear()
                    oGridSelect.Rows.SelectedRows.Add(pEvent.Row)
                    Call ShowContratsConditionsSpecifics(CStr(oGridSelect.DataTable.GetValue(1, oGridSelect.GetDataTableRowIndex(pEvent.Row))))
                End If
            End If
            'Activation bouton
            If oGridSelect.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            Dim oGridFind As SAPbouiCOM.Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            Dim oselected As SAPbouiCOM.SelectedRows = oGridFind.Rows.SelectedRows

            tInfos = DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, EditText)
            If oselected.Count <> 0 Then
                ' Shows details for the first selected row's contract ID (column 0), mapped from
                ' grid row to DataTable row.
                tInfos.Value = GetInfosContrat(oGridFind.DataTable.GetValue(0, oGridFind.GetDataTableRowIndex(oselected.Item(0, BoOrderType.ot_RowOrder))))
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                tInfos.Value = String.Empty
                ' Focus is moved to numserie first so that tInfos is not the focused item when it
                ' is hidden.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantFinContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_bSuivant_Click(ByVal pFormUID As String)
        ' Any forward step makes going back possible.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' With the form loaded at PaneLevel 1, this branch is skipped and each press goes straight
        ' to the confirmation.
        If SBOforms.Item(pFormUID).PaneLevel < 1 Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            ' Asks for confirmation with the selected contract ID; only answer 1 ("Oui") starts
            ' the validation.
            Dim msg As String = "Confirmez-vous la fin du contrat "
            Dim oGridFind As SAPbouiCOM.Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            Dim oselected As SAPbouiCOM.SelectedRows = oGridFind.Rows.SelectedRows
            msg = msg & "n°" & oGridFind.DataTable.GetValue(0, oGridFind.GetDataTableRowIndex(oselected.Item(0, BoOrderType.ot_RowOrder))).ToString & " ?"
            If SBOapp.MessageBox(msg, 1, "Oui", "Non") = 1 Then
                frmAssistantFinContrat_Validation(pFormUID)
            End If
        End If
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_bPrecedent_Click(ByVal pFormUID As String)
        ' At PaneLevel 1 there is no previous pane, so the button is only disabled.
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            'bouton disable pr eviter double validation
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Sub frmAssistantFinContrat_Validation(ByVal pFormUID As String)
        ' Input checks come first and leave nothing changed; from StartTransaction on, every
        ' failure rolls back all database changes made through the company object and exits.
        Dim oRs As Recordset
        Dim oRsServiceContract As Recordset
        Dim req As String = ""
        Dim errCode As Integer
        Dim errMsg As String = ""
        Dim oService As ServiceContracts
        Dim oGridSelect As Grid
        Dim oselected As SAPbouiCOM.SelectedRows

        Dim colFE As New Collection
        Dim colUnLinkFE As New Collection
        Dim colContratService As New Collection
        Dim FEid As Integer
        Dim FE As CustomerEquipmentCards
        Dim TitreAlerte As String = ""
        Dim tmpSerial As String = ""

        Dim cAF As New clsAnnulFinContratCD
        Dim colElem As New Collection

        AddLog("FinContrat_Validation : Début ", LogType.lt_VALUE)

        Try
            Dim oForm = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim oGridFind As Grid = DirectCast(oItems.Item("gSelection").Specific, Grid)

            ''''''''''''''''''''''
            'Controle de saisie
            If GetValEditText(pFormUID, "Date") = "" Then
                AddLog("FinContrat_Validation : Date non valide ", LogType.lt_INFO)
                SBOapp.MessageBox("Veuillez renseigner la date de fin de contrat", 1, "Ok", "")
                Exit Sub
            End If
            ' The agency combo is required only when internal agencies are enabled; otherwise it
            ' is still applied later if something is selected.
            If GestionAgencesInternes() Then
                Dim cbAgenceInt As SAPbouiCOM.ComboBox = CType(oItems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox)
                If cbAgenceInt.Selected Is Nothing Then
                    AddLog("FinContrat_Validation : Agence interne non valide", LogType.lt_INFO)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", 1, "Ok", "")
                    Exit Sub
                End If
            End If

            oRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRsServiceContract = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            FE = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
            oService = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            ' Parameters are read from the row with key "1" of the user table; U_ClientInt is the
            ' customer that receives the freed equipment cards.
            Dim oParams As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params")
            oParams.GetByKey("1")
            Dim clientInterne As String = Trim(oParams.UserFields.Fields.Item("U_ClientInt").Value.ToString)
            AddLog("FinContrat_Validation : ClientInt=" & clientInterne, LogType.lt_DEBUG)

            ' Takes the contract ID of the first row in selection order; the grid allows one
            ' selected row, so this is the picked contract.
            Dim ContratService As String = CStr(oGridFind.DataTable.GetValue(0, oGridFind.GetDataTableRowIndex(oGridFind.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))
            cAF.ContractID = ContratService.ToString

            ' A contract with service calls cannot be ended; this check runs before the
            ' transaction, so nothing needs rolling back.
            If checkServicesCallsOnCS(ContratService.ToString) Then

                AddLog("FinContrat_Validation  : Validation impossible, un appel de service existe sur ce contrat", LogType.lt_INFO)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                Exit Sub
            End If
            StartTransaction("")

            ''''''''''''''''''''''''''''''''''''
            'Recherche du contrat FE
            ''''''''''''''''''''''''''''''''''''
            'Je recherche les FEs associées
            oRs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContratService)
            ' colFE collects the equipment card IDs linked to the chosen contract.
            Do While Not oRs.EoF
                'J'ajoute les fiches équipements de tous les FE à la collection
                colFE.Add(oRs.Fields.Item("insID").Value)
                oRs.MoveNext()
            Loop

            'Ajout de tous les contrats de service des FEs à la collection
            oRs.DoQuery("SELECT DISTINCT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContratService & ")")
            ' colContratService holds every contract that shares one of those cards, including the
            ' chosen contract itself, so all of them are terminated below.
            Do While Not oRs.EoF
                colContratService.Add(oRs.Fields.Item("ContractID").Value)
                oRs.MoveNext()
            Loop

            'Ajout du CS dans le CD d'annulation
            cAF.AddElements(ContratService, clsAnnulation.enTypeElement.ContratDeService)
            'Ajout des FE & CS dans le CD d'annulation
            oRs.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContratService & ")")
            ' Each contract/card pair is recorded in the cancellation object so the links can be
            ' restored later.
            Do While Not oRs.EoF
                cAF.AddElements(oRs.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                cAF.AddElements(oRs.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                oRs.MoveNext()
            Loop

            ' cAF receives a copy of the card collection rather than colFE itself.
            CopyCol(colFE, colElem)
            cAF.ColFEs = colElem
            AddLog("FinContrat_Validation : Délinkage des FE", LogType.lt_DEBUG)

            ' Every card is unlinked before any is modified; the first failure rolls back and
            ' stops, so no card is reassigned unless all unlinks succeed.
            For Each FEid In colFE
                If Not UnLinkCustomerEquipmentCard(FEid) Then
                    SetStatusBarMessage("NorneFen : frmAssistantFinContrat_Validation : Erreur lors du UnLink de la FE " & FEid.ToString & " : " & LastErrorString, BoMessageTime.bmt_Medium, True)
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantFinContrat_Validation : RollBack effectué", LogType.lt_INFO)
                    Exit Sub
                Else
                    'FE bien délinkée, je sauvegarde son identifiant
                    colUnLinkFE.Add(FEid)
                End If
            Next

            AddLog("FinContrat_Validation : Traitement des FE (réaffectation au client interne)", LogType.lt_DEBUG)
            For Each FEid In colFE
                AddLog("FinContrat_Validation : Traitement de la FE " & FEid.ToString, LogType.lt_VALUE)
                ' The card's state is saved in cAF before it is changed, so the cancellation keeps
                ' the original owner.
                FE.GetByKey(FEid)
                'Pour chaque FE, on sauvegarde ses informations
                cAF.SaveInfoFE(FEid, FE)
                'Et on le réaffecte au client interne
                FE.CustomerCode = clientInterne
                ' gestion des agences internes
                If CType(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    ' The selected internal agency is written on the card only when the combo has
                    ' a value.
                    FE.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(oForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If

                ' Each card appends "description n°serial" plus a µ separator, and tmpSerial gets
                ' the serial alone; both strings end with µ, which the delivery-document loop
                ' relies on.
                TitreAlerte = TitreAlerte & FE.ItemDescription & " n°" & FE.InternalSerialNum & "µ"
                tmpSerial = tmpSerial & FE.InternalSerialNum & "µ"

                ' Update returns non-zero on failure; the DI error is read before rolling back.
                If FE.Update <> 0 Then
                    SBOcomp.GetLastError(errCode, errMsg)
                    SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client interne ! Err#" & errCode.ToString & ":" & errMsg, BoMessageTime.bmt_Short, True)
                    'On annule tout ce qui a été fait
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    AddLog("frmAssistantFinContrat_Validation : RollBack effectué", LogType.lt_INFO)
                    Exit Sub
                Else
                    ' suppression du colBackup pour eviter l'erreur au relink
                    colBackupLinkCustomerEquipmentCard.Remove(FEid.ToString)
                End If

                'Ajout de la ligne dans la table des évènements
                AddLog("FinContrat_Validation : Ajout d'une ligne dans les évenements", LogType.lt_VALUE)

                ' The new code is max(code)+1 as text; with codes 0, 1 and 5 the row gets "6", and
                ' on an empty table max is NULL so coalesce gives "0". The same value fills name.
                req = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractId) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FEid.ToString & ", "
                req += "'" & StrClean(FE.CustomerCode, False) & "', "
                req += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                req += "'" & Format(Date.Now, "HHmm") & "',"
                ' Nature 7 is written for both equipment-card and contract events.
                req += "7,"   ' Code fin de contrat 
                ' U_Date1 is the end date typed on the form, while U_Date and U_Heure are the
                ' current date and time.
                req += "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                req += "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                req += "'',"
                req += "'',"
                req += "'',"
                req += "'" & StrClean(SBOcomp.UserName, False) & "',"
                req += "'" & StrClean(My.Computer.Name, False) & "',"
                req += ContratService.ToString
                req += " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                AddLog("FinContrat_Validation : " & req, LogType.lt_VALUE_PLUS)
                oRsServiceContract.DoQuery(req)
                cAF.AddLastEvtFE()
            Next

            AddLog("FinContrat_Validation : Traitement des CS (Status Terminé)", LogType.lt_DEBUG)
            ' Contract IDs not found by GetByKey are skipped without error.
            For Each numContrat As Integer In colContratService
                AddLog("FinContrat_Validation : Traitement du CS " & numContrat.ToString, LogType.lt_VALUE)
                If oService.GetByKey(numContrat) Then
                    cAF.SaveInfoCS(oService)
                    ' Client and DateDeFin are overwritten on each contract, so cAF keeps the
                    ' values of the last contract processed; DateDeFin is the end date before it
                    ' is changed.
                    cAF.Client = oService.CustomerCode
                    cAF.DateDeFin = oService.EndDate
                    oService.EndDate = DStr2Date(GetValEditText(pFormUID, "Date"))
                    oService.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DStr2Date(GetValEditText(pFormUID, "Date"))
                    oService.TerminationDate = DStr2Date(GetValEditText(pFormUID, "Date"))
                    oService.Status = BoSvcContractStatus.scs_Terminated

                    ' Each line takes the header's new end and termination dates, so lines and
                    ' header stay aligned.
                    For I As Integer = 0 To oService.Lines.Count - 1
                        oService.Lines.SetCurrentLine(I)
                        oService.Lines.EndDate = oService.EndDate
                        oService.Lines.TerminationDate = oService.TerminationDate
                    Next
                    oService.Update()

                    ' Failure is detected through GetLastErrorCode after Update rather than
                    ' through its return value.
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SetStatusBarMessage("NorneFen : frmAssistantRéintégrationStock_Validation : Impossible de modifier le contrat " & numContrat.ToString & " : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
                        'On annule tout ce qui a été fait
                        EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        AddLog("frmAssistantFinContrat_Validation : RollBack effectué", LogType.lt_INFO)
                        Exit Sub
                    End If
                    AddLog("FinContrat_Validation : Traitement du CS " & numContrat.ToString & " : Cloture réussie", LogType.lt_VALUE)
                    'Ajout de la ligne dans la table des évènements
                    req = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & numContrat.ToString.ToString & ", "
                    req += "'" & StrClean(oService.CustomerCode, False) & "', "
                    req += "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    req += "'" & Format(Date.Now, "HHmm") & "',"
                    req += "7,"   ' Code fin de contrat 
                    req += "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                    req += "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                    req += "'',"
                    req += "'',"
                    req += "'',"
                    req += "'" & StrClean(SBOcomp.UserName, False) & "',"
                    req += "'" & StrClean(My.Computer.Name, False) & "'"
                    req += " FROM [@IXVINOR_NORNEFEN_EVTCS]"

                    AddLog("FinContrat_Validation : " & req, LogType.lt_VALUE_PLUS)
                    oRsServiceContract.DoQuery(req)
                    cAF.AddLastEvtCS()
                End If
            Next

            ' Saving the cancellation document happens inside the transaction, so it is committed
            ' or rolled back together with the card and contract changes.
            frmAssistantFinContrat_NumOp = cAF.Save
            UpdateActivity(pFormUID, frmAssistantFinContrat_NumOp)
            ' From here on, changes are committed; later failures in the delivery-document steps
            ' no longer roll them back.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            '''''''''''''''''''''''''''''''''''''
            '  Creation du bon de livraison
            AddLog("FinContrat_Validation : Proposition d'edition du document ", LogType.lt_VALUE)
            oGridSelect = DirectCast(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            oselected = oGridSelect.Rows.SelectedRows

            If SBOapp.MessageBox("Voulez vous créer le bon de livraison ?", , "Oui", "Non") = 1 Then
                AddLog("FinContrat_Validation : Edition du document ", LogType.lt_DEBUG)
                ' Opens the document form through menu 2051 and puts the contract's customer code
                ' (grid column 1) in its item "4".
                SBOapp.Menus.Item("2051").Activate()
                CType(SBOforms.ActiveForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = oGridSelect.DataTable.GetValue(1, oGridSelect.GetDataTableRowIndex(oselected.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString

                oRs.DoQuery("select * from [OCTR] where contractId=" & oGridSelect.DataTable.GetValue(0, oGridSelect.GetDataTableRowIndex(oselected.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString)
                Try
                    ' If no form of type -140 with the active form's count exists, menu 6913 is
                    ' activated and focus is returned to the document form so the fields below can
                    ' be filled.
                    SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount)
                Catch ex As Exception
                    Dim TitreFormOT As String = SBOforms.ActiveForm.UniqueID
                    SBOapp.ActivateMenuItem("6913")
                    SBOforms.Item(TitreFormOT).Select()
                End Try

                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, EditText).Value = (oRs.Fields.Item("ContractID").Value.ToString())
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_MG2S_DebPer").Specific, EditText).Value = Format(oRs.Fields.Item("StartDate").Value, "yyyyMMdd")
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_MG2S_FinPer").Specific, EditText).Value = Format(oRs.Fields.Item("TermDate").Value, "yyyyMMdd")
                ' The document series comes from the U_SoucheP parameter; its name is selected in
                ' combo 88 by description.
                oRs.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(oParams.UserFields.Fields.Item("U_SoucheP").Value.ToString))
                If Not oRs.EoF Then
                    Try
                        ' A series that cannot be selected is ignored and the default series
                        ' stays.
                        CType(SBOforms.ActiveForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(oRs.Fields.Item("SeriesName").Value.ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                    Catch
                    End Try
                End If
                Dim oMatrix As SAPbouiCOM.Matrix
                Dim oEdit As SAPbouiCOM.EditText
                oMatrix = SBOforms.ActiveForm.Items.Item("38").Specific
                Dim compteur As Integer = 1
                For I As Integer = 0 To TitreAlerte.Split(CChar("µ")).Length - 2
                    'affectation du produit parent
                    CType(oMatrix.Columns.Item("1").Cells.Item(compteur).Specific, SAPbouiCOM.EditText).Value = Trim(oParams.UserFields.Fields.Item("U_ArtLocP").Value.ToString)
                    CType(oMatrix.Columns.Item("U_IXVINOR_SERIAL").Cells.Item(compteur).Specific, SAPbouiCOM.EditText).Value = tmpSerial.Split(CChar("µ"))(I)
                    oMatrix.AddRow(1)
                    compteur += 1
                    ' Each card takes two matrix rows: the U_ArtLocP item with its serial, then a
                    ' "-" row whose column 3 gets the description typed by key strokes.
                    CType(oMatrix.Columns.Item("1").Cells.Item(compteur).Specific, SAPbouiCOM.EditText).Value = "-"
                    oEdit = oMatrix.Columns.Item("3").Cells.Item(compteur).Specific
                    oMatrix.Columns.Item("3").Cells.Item(compteur).Click()
                    For J As Integer = 0 To ((TitreAlerte.Split(CChar("µ"))(I).Length) - 1)
                        If TitreAlerte.Split(CChar("µ"))(I)(J) = "µ" Then

                        Else
                            Dim Touche As String = TitreAlerte.Split(CChar("µ"))(I)(J)
                            ' These characters have special meaning in SendKeys and are wrapped in
                            ' braces so they are typed literally.
                            If "+^%~(){}[]".Contains(Touche) Then Touche = "{" & Touche & "}"
                            SBOapp.SendKeys(Touche)
                        End If
                    Next
                    SBOapp.SendKeys("^{TAB}")
                    ' A new row is added after each card except the last, so no empty row is left
                    ' at the end.
                    If I <> TitreAlerte.Split(CChar("µ")).Length - 2 Then
                        oMatrix.AddRow(1)
                        compteur += 1
                    End If
                Next
            Else
                AddLog("FinContrat_Validation : Pas d'édition du document", LogType.lt_VALUE)

            End If
            AddLog("FinContrat_Validation : Corrige le prochain numéro de contrat de service", LogType.lt_DEBUG)
            ' Runs after the commit; its failure is only reported, and the contract end stays in
            ' place.
            If Not CorrectServiceContractNextKey() Then
                SetStatusBarMessage("NorneFen : " & LastErrorString, BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La fin du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                SetStatusBarMessage("NorneFen : Fin de contrat effectuée.", BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Fin de contrat effectuée.", 1, "Ok", "")
            End If
            AddLog("FinContrat_Validation : Terminé avec succes", LogType.lt_DEBUG)
            'Fermeture de la form
            oForm.Close()

        Catch ex As Exception
            ' The rollback runs only if the transaction is still open, so an exception after the
            ' commit does not try to undo it.
            If InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            AddLog("frmAssistantFinContrat_Validation : RollBack effectué", LogType.lt_INFO)
            SetStatusBarMessage("NorneFen : frmAssistantFinContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


    Public Sub frmAssistantFinContrat_Load()
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' The counter is read before incrementing, so the first wizard gets suffix 0.
            Dim strNewUniqueId As String = "MG2S_FAsFIN" & IXVINOR_FAssFIN_Count.ToString
            IXVINOR_FAssFIN_Count += 1

            oXmlDoc.Load(AppPath & "frmAssFIN.srf")
            ' Image paths stored in the form definition are redirected to the application folder
            ' before loading.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form UID is replaced with the generated one so that each loaded instance is
            ' unique.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                ' The end date defaults to today.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")
                frmAssistantFinContrat_LoadSelect(strNewUniqueId)
                ' One pane only: bSuivant ends the wizard.
                CType(.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                ' Both buttons start disabled; grid presses enable bSuivant once a row is
                ' selected.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .PaneLevel = 1
            End With
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantFinContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the spot-rental contracts again, those holding the serial typed in numserie, sorted on
    ''' the pressed column.
    ''' </summary>
    Public Sub frmAssistantFinContrat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantFinContrat_ReqSql
            Dim Filtre As String = GetValEditText(pFormUID, "numserie").Trim
            ' The filter keeps contracts with at least one line whose internal serial contains the
            ' typed text; the text goes through StrClean before being placed in the LIKE pattern.
            If Filtre <> "" Then Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & StrClean(Filtre, False) & "%')"
            ' The column UID is the query alias, so it is wrapped in brackets with any ] doubled;
            ' for example, "Code Client" becomes ORDER BY [Code Client].
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid).DataTable.ExecuteQuery(Qry)
            ' The re-query drops the selection, so bSuivant is disabled until a row is pressed
            ' again.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantFinContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
