' Runs a two-pane wizard that takes one equipment card out of service, either from the company
' fleet (cards held by the internal client) or from the client fleet. The load routine builds a
' form from an srf file, stores the chosen fleet in a module field and fills the grid. Item events
' then filter, sort and select rows, and move between the panes. On the last pane, confirming
' calls the validation routine for the fleet. That routine checks the card and then, in one
' transaction, terminates it, writes an event row and saves the operation through
' clsAnnulDestruction. Only after the commit does it offer the document and correct the contract
' numbering.
Imports MG2S_SBOClass

Module frmAssistantDestruction
	''' <summary>
	''' Fleet handled by the wizard. It picks the grid query, the validation routine, the form type
	''' and title, and whether Précédent can step back.
	''' </summary>
	Public Enum enTypeMateriel
		ParcSociete
		ParcClient
	End Enum

	''' <summary>
	''' Number of panes. Pane 2 is the last one: there Suivant reads Terminer, and the next click
	''' asks for confirmation.
	''' </summary>
	Private Const frmAssistantDestruction_NbEcran As Int32 = 2

	' Déclaration des variables
	Public frmAssistantDestruction_NumDoc As String
	Public frmAssistantDestruction_CardCode As String
	Public frmAssistantDestruction_TypeDocSource As String
	''' <summary>
	''' Operation number returned by the client-fleet save and passed to UpdateActivity.
	''' </summary>
	Private frmAssistantDestruction_NumOp As Int32
	''' <summary>
	''' Company fleet: cards whose customer is listed as U_ClientInt in the params table, with
	''' status other than 'T' and U_STATUT_FIN equal to '4'. The aliases become the grid's column
	''' UIDs and titles. FE is column 0, the serial number column 3 and the customer code column 5,
	''' and other routines read these positions by index.
	''' </summary>
	Private frmAssistantDestruction_ReqSql As String = "select insID as 'FE', itemCode as 'Code Article', itemName as 'Description article', internalSN as 'Numero de série', manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode where customer in (select U_ClientInt from [@IXVINOR_NORNEFEN_PARAMS]) and status<>'T' and U_STATUT_FIN='4'"
	''' <summary>
	''' Client fleet: cards of customers whose code starts with C, with status 'A', not listed in
	''' any contract of type 'S' whose status is not 'T', and whose serial number has no positive
	''' stock quantity. The columns keep the same order as the company query, so the index reads
	''' work for both fleets.
	''' </summary>
	Private frmAssistantDestruction_ParcClient_ReqSql As String = "select insID as 'FE', itemCode as 'Code Article', itemName as 'Description article', internalSN as 'Numero de série', manufSN as 'Num. série fabric.', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode where customer like 'C%' and status='A' and insid not in (select distinct insid from ctr1 inner join octr on octr.contractid=ctr1.contractid where CntrcType='S' and Status<>'T') and not exists (select 1 from osrn inner join OSRQ on osrq.ItemCode=osrn.ItemCode and  osrq.SysNumber=osrn.SysNumber where OSRQ.Quantity>0 and DistNumber=internalSN)"
	''' <summary>
	''' Written as quoted text into U_ContractID of the client-fleet event row.
	''' </summary>
	Private ContractID_AssDest As String = ""

	''' <summary>
	''' Read when events arrive rather than stored per form, so it holds the fleet of the most
	''' recently loaded wizard.
	''' </summary>
	Public frmAssistantDestruction_TypeMateriel As enTypeMateriel = enTypeMateriel.ParcSociete
	''' <summary>
	''' Counter appended to form UIDs so that each opened wizard gets a distinct UID; it only grows.
	''' </summary>
	Public MG2S_FAssDES_Count As Integer

	''' <summary>
	''' Routes a wizard form's UI events by event type and item. pBubbleEvent is never set here, so
	''' no event is cancelled.
	''' </summary>
	Public Sub frmAssistantDestruction_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
		Select Case pEvent.EventType

			Case SAPbouiCOM.BoEventTypes.et_CLICK
				Select Case pEvent.ItemUID
					' The filter button reloads the list without sorting, passing Nothing as the
					' column.
					Case "bfiltrer"
						frmAssistantDestruction_bFiltre_Click(pFormUID, Nothing)
					Case Else

				End Select

			Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
				Select Case pEvent.ItemUID
					' Grid presses cover both header clicks, which sort, and row clicks, which
					' select.
					Case "gSelection"
						frmAssistantDestruction_gSelection_ItemPressed(pFormUID, pEvent)
					Case "bSuivant"
						frmAssistantDestruction_bSuivant_Click(pFormUID)
					Case "bPrecedent"
						frmAssistantDestruction_bPrecedent_Click(pFormUID)
					Case Else

				End Select

			Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
				Select Case pEvent.ItemUID
					Case Else

				End Select

			Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
				Select Case pEvent.ItemUID
					' A double-click on a row acts like Suivant only when Suivant is enabled,
					' which happens once a row is selected.
					Case "gSelection"
						If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
							frmAssistantDestruction_bSuivant_Click(pFormUID)
						End If
					Case Else

				End Select

			Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
			Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
			Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
			Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
				' Saves the form's settings under NorneFen on close; the load routine applies them
				' with FormXMLLoadSettings.
				MG2S_SBOClass.SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

		End Select
	End Sub

	''' <summary>
	''' Fills the grid with the unfiltered, unsorted list for the current fleet and fills the
	''' internal agency combo. Errors go to the status bar and the form stays open.
	''' </summary>
	Public Sub frmAssistantDestruction_LoadSelect(ByVal pFormUID As String)
		Try

			If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcSociete Then
				CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDestruction_ReqSql)
			Else
				CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDestruction_ParcClient_ReqSql)
			End If


			' The combo is filled for both fleets, but only the company-fleet validation reads it.
			loadAgence(pFormUID, "cAgenceInt")

		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
		End Try
	End Sub

	''' <summary>
	''' Handles a press on the grid. A header press re-sorts and a row press selects that single
	''' row; Suivant and the info box then follow the selection.
	''' </summary>
	Public Sub frmAssistantDestruction_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
		Dim MyGrid As SAPbouiCOM.Grid
		Dim SelectRows As SAPbouiCOM.SelectedRows
		Try

			MyGrid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

			' A press on the row-header column neither sorts nor selects, but the Suivant and info
			' updates below still run.
			If pEvent.ColUID <> "RowsHeader" Then
				' Row -1 is the title row, so the pressed column's UID becomes the ORDER BY
				' column. The reload also disables Suivant.
				If pEvent.Row = -1 Then
					frmAssistantDestruction_bFiltre_Click(pFormUID, pEvent.ColUID)
				Else
					' Clearing first keeps the selection to one row. Both validations read only
					' the first selected row.
					MyGrid.Rows.SelectedRows.Clear()
					MyGrid.Rows.SelectedRows.Add(pEvent.Row)
					' GetDataTableRowIndex maps the visible row to its data table row, so sorting
					' in the grid does not shift what is read. Column 5 is the customer code.
					ShowContratsConditionsSpecifics(MyGrid.DataTable.GetValue(5, MyGrid.GetDataTableRowIndex(pEvent.Row)))
				End If
			End If

			' Suivant is enabled exactly when at least one row is selected.
			If MyGrid.Rows.SelectedRows.Count > 0 Then
				SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
			Else
				SBOForms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
			End If


			MyGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
			SelectRows = MyGrid.Rows.SelectedRows

			Dim TW As SAPbouiCOM.EditText
			' With a selection, tInfos shows the details of the first selected card. With none,
			' the box is cleared, focus moves to the serial filter and the box is hidden.
			TW = CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText)


			If SelectRows.Count <> Nothing Then
				' Column 0 holds the FE id passed to GetInfosFE.
				TW.Value = GetInfosFE(MyGrid.DataTable.GetValue(0, MyGrid.GetDataTableRowIndex(SelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
				SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
			Else
				TW.Value = String.Empty
				SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click()
				SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
			End If

		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDestruction_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
		End Try
	End Sub


	''' <summary>
	''' Moves forward one pane; on the last pane it instead asks for confirmation and runs the
	''' validation.
	''' </summary>
	Public Sub frmAssistantDestruction_bSuivant_Click(ByVal pFormUID As String)
		SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
		If SBOforms.Item(pFormUID).PaneLevel < frmAssistantDestruction_NbEcran Then
			SBOforms.Item(pFormUID).PaneLevel += 1
			' Example: from pane 1 the click sets pane 2, which equals the pane count of 2, so the
			' caption becomes Terminer.
			If SBOforms.Item(pFormUID).PaneLevel = frmAssistantDestruction_NbEcran Then
				CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
			End If
		Else
			' Valide la destruction
			Dim MyMsg As String = "Confirmez-vous la destruction des numeros de série "
			Dim MyGrid As SAPbouiCOM.Grid
			Dim SelectRows As SAPbouiCOM.SelectedRows
			MyGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
			SelectRows = MyGrid.Rows.SelectedRows
			' Only the first selected row is named, using column 3, the serial number. Appending
			' ", " and then cutting the last two characters turns a serial SN1 into a message
			' ending "série SN1 ?".
			MyMsg += MyGrid.DataTable.GetValue(3, MyGrid.GetDataTableRowIndex(SelectRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
			MyMsg = MyMsg.Substring(0, MyMsg.Length - 2) & " ?"
			' Button 1 is Oui. Answering Non leaves the wizard on the last pane with nothing
			' written.
			If SBOapp.MessageBox(MyMsg, 1, "Oui", "Non") = 1 Then
				frmAssistantDestruction_Validation(pFormUID)
			End If
		End If
	End Sub

	''' <summary>
	''' Steps back one pane, resets the caption to Suivant and disables Précédent on reaching pane
	''' 1. This only happens in the client-fleet wizard; in the company-fleet wizard the click
	''' changes nothing.
	''' </summary>
	Public Sub frmAssistantDestruction_bPrecedent_Click(ByVal pFormUID As String)
		If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcClient Then

			If SBOforms.Item(pFormUID).PaneLevel > 1 Then
				SBOforms.Item(pFormUID).PaneLevel -= 1
				CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
				If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
					SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
				End If
			Else
				SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
			End If
		End If
	End Sub


	''' <summary>
	''' Returns False when the card belongs to a contract with service type 'R' and status 'F',
	''' after logging and showing the first matching contract number; otherwise returns True. CInt
	''' makes a non-numeric id throw before the query runs.
	''' </summary>
	Public Function CheckFrozenServiceContract(ByVal pInsId As String) As Boolean
		Dim Result As Boolean
		Dim oRs As SAPbobsCOM.Recordset
		oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

		oRs.DoQuery("Select T0.ContractId from CTR1 T0 inner join OCTR T1 on T1.ContractID=T0.ContractID where T1.SrvcType='R' and T0.InsID=" & CInt(pInsId).ToString() & " and T1.Status='F'")
		If oRs.EoF = False Then
			SBOTools.AddLog("Destruction_Validation : Validation impossible, un contrat gelé existe sur cette fiche équipement", 3)
			SBOapp.MessageBox("Cette fiche équipement est actuellement dans un contrat gelé (n° " & oRs.Fields.Item(0).Value.ToString & "). La destruction est impossible.")
			Result = False
		Else
			Result = True
		End If
		' The recordset is released on both outcomes before the result is returned.
		If System.Runtime.InteropServices.Marshal.IsComObject(oRs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRs)
		Return Result
	End Function

	Public Sub frmAssistantDestruction_Validation(ByVal pFormUID As String)
		' Chooses the validation routine from the module fleet type.
		If (frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcClient) Then
			frmAssistantDestruction_Validation_ParcClient(pFormUID)
		Else
			frmAssistantDestruction_Validation_ParcSociete(pFormUID)
		End If
	End Sub

	''' <summary>
	''' Client-fleet validation: inside one transaction it terminates the selected card under its
	''' current customer, writes an event row with nature 13, saves the operation and updates the
	''' activity.
	''' </summary>
	Public Sub frmAssistantDestruction_Validation_ParcClient(ByVal pFormUID As String)
		Dim SBOForm As SAPbouiCOM.Form
		Dim pRs As SAPbobsCOM.Recordset
		Dim pStr As String = ""
		Dim pErrCode As Int32
		Dim pErrMsg As String = ""
		Dim CustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
		Dim ServiceContract As SAPbobsCOM.ServiceContracts
		Dim MyGrid As SAPbouiCOM.Grid
		Dim MyCard As String

		Dim CardCode As String = ""

		Dim UnBind As New clsAnnulDestruction

		Try
			SBOForm = SBOforms.Item(pFormUID)
			MyGrid = CType(SBOForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

			SBOTools.AddLog("Destruction_Validation_ParcClient : Début", 3)

			' Checked before any object is created or any transaction is started, so an empty date
			' returns with nothing written.
			If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
				SBOTools.AddLog("Destruction_Validation_ParcClient : Date non valide", 3)
				SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
				Exit Sub
			End If

			pRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
			Dim pRs2 As SAPbobsCOM.Recordset
			pRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

			CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
			ServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

			' Reads the FE id from column 0 of the first selected row.
			MyCard = MyGrid.DataTable.GetValue(0, MyGrid.GetDataTableRowIndex(MyGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

			' Both checks run before the transaction, so a refusal leaves the database untouched.
			If checkServicesCallsOnFE(MyCard.ToString()) Then
				SBOTools.AddLog("Destruction_Validation_ParcClient : Validation impossible, un appel de service existe sur ce contrat", 3)
				SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE")
				Exit Sub
			End If

			If CheckFrozenServiceContract(MyCard) = False Then
				Exit Sub
			End If

			' Sauvegarde des données générales de l'opération
			SBOTools.StartTransaction("")


			' Clôture de la fiche équipement
			SBOTools.AddLog("Destruction_Validation_ParcClient : Traitement de la FE (passage au statut terminé)", 4)
			CustomerEquipmentCards.GetByKey(CInt(MyCard))
			' The customer is read before anything changes. It is later written into the event row
			' and passed to the document form.
			CardCode = CustomerEquipmentCards.CustomerCode
			UnBind.IdFE = CInt(MyCard)
			' Called while the card still has its original status.
			UnBind.SaveInfoFE(CInt(MyCard), CustomerEquipmentCards)

			' on passe le statut à Terminé
			CustomerEquipmentCards.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
			' Update returns nonzero on failure. The error is then read from the company, the
			' transaction is rolled back and the routine returns.
			If CustomerEquipmentCards.Update() <> 0 Then
				SBOcomp.GetLastError(pErrCode, pErrMsg)
				SBOTools.SetStatusBarMessage("NorneFen : Impossible de clôturer la fiche equipement : Err#" & pErrCode.ToString & ":" & pErrMsg, SAPbouiCOM.BoMessageTime.bmt_Long, True)
				SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
				SBOTools.AddLog("Destruction_Validation_ParcClient : RollBack effectué", 3)
				Exit Sub
			Else
				SBOTools.AddLog("Destruction_Validation_ParcClient : Traitement de la FE " & MyCard.ToString() & " : passage au statut ""Terminé"" réussie", 5)
			End If

			' The row is inserted by one INSERT ... SELECT over the same table, so the new code
			' and name are the highest existing code plus one. Example: codes up to 41 give 42. On
			' an empty table MAX is NULL and COALESCE yields '0'.
			pStr = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
			pStr &= "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & MyCard.ToString & ", "
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(CardCode, False) & "', "
			pStr &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
			' U_Date and U_Heure hold the time of the run, so a run at 14:05 writes '1405'.
			' U_Date1 holds the operation date typed in the Date field.
			pStr &= "'" & Format(DateTime.Now, "HHmm") & "',"
			pStr &= "13,"
			pStr &= "'" & Format(CDate(SBOForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
			' Text values go through StrClean before being quoted. Libelle2 to Libelle4 are
			' written empty.
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(SBOForm.DataSources.UserDataSources.Item("Commentair").Value.ToString(), False) & "',"
			pStr &= "'',"
			pStr &= "'',"
			pStr &= "'',"
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(SBOcomp.UserName, False) & "',"
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(My.Computer.Name, False) & "',"
			pStr &= "'" & ContractID_AssDest.ToString() & "' "
			pStr &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"

			SBOTools.AddLog("Destruction_Validation_ParcClient : " & pStr, 6)
			pRs.DoQuery(pStr)

			' Sauvegarde de l'imports de la destruction

			UnBind.AddLastEvtFE()

			' Ouvrir le document avenant
			frmSelectionModeleContrat.ResetParam()
			SBOTools.AddLog("Destruction_Validation_ParcClient : Proposition d'edition du document ", 5)

			' The return value of Save is kept as the operation number and passed to
			' UpdateActivity inside the transaction.
			frmAssistantDestruction_NumOp = UnBind.Save()

			UpdateActivity(pFormUID, frmAssistantDestruction_NumOp)

			' After this commit the card change, the event row and the saved operation are
			' permanent. The steps below cannot roll them back, and the catch only rolls back
			' while a transaction is still open.
			SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

			' The model selection form receives the operation number, the customer, the prefix and
			' the card id in the first slot of insID.
			If SBOapp.MessageBox("Voulez-vous générer le document ""Destruction de matériel""?", 1, "Oui", "Non") = 1 Then
				SBOTools.AddLog("Destruction_Validation_ParcClient : Edition du document ", 4)
				frmSelectionModeleContrat.Operation = UnBind.NumOperation
				frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
				frmSelectionModeleContrat.CardCode = CardCode
				frmSelectionModeleContrat.PrefixDoc = "Av_Destruction"
				frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
				'insID
				ReDim frmSelectionModeleContrat.insID(1)
				frmSelectionModeleContrat.insID(0) = Integer.Parse(MyCard)

				frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
			Else
				SBOTools.AddLog("Destruction_Validation_ParcClient : Pas d'édition du document", 5)
			End If

			' Corrige les prochains numéros de contrat de service
			SBOTools.AddLog("Destruction_Validation_ParcClient : Corrige le prochain numéro de contrat de service", 5)
			' A failure here is only reported; the destruction already committed stays in place.
			If Not SBOTools.CorrectServiceContractNextKey() Then
				SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
				SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
			Else
				SBOTools.SetStatusBarMessage("NorneFen : Destruction effectuée.", SAPbouiCOM.BoMessageTime.bmt_Long, False)
				SBOapp.MessageBox("Destruction effectuée.")
			End If

			SBOTools.AddLog("Destruction_Validation : Fermeture de la fenêtre de l'assistant", 5)
			' The wizard closes once the commit is done, whatever the user chose for the document.
			' Early exits above leave it open.
			SBOForm.Close()
		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : Destruction_Validation_ParcClient : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
			If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
			SBOTools.AddLog("Destruction_Validation_ParcClient : RollBack effectué", 3)
		End Try
	End Sub

	''' <summary>
	''' Company-fleet validation: inside one transaction it unlinks the card from its service
	''' contracts, moves it to the internal client with the chosen agency and terminated status, and
	''' writes an event row with nature 8.
	''' </summary>
	Public Sub frmAssistantDestruction_Validation_ParcSociete(ByVal pFormUID As String)
		Dim SBOForm As SAPbouiCOM.Form
		Dim SBOItems As SAPbouiCOM.Items
		Dim pRs, pRs2 As SAPbobsCOM.Recordset
		Dim pStr As String = ""
		Dim pErrCode As Int32
		Dim pErrMsg As String = ""
		Dim CustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
		Dim ServiceContract As SAPbobsCOM.ServiceContracts
		Dim MyGrid As SAPbouiCOM.Grid
		Dim MyCard, ClientInt As String
		Dim ColContractsToProcess As New Collection
		Dim ColToUnLink As New Collection
		Dim lastCSLoc As Int32

		Dim UnBind As New clsAnnulDestruction

		Try
			SBOForm = SBOforms.Item(pFormUID)
			SBOItems = SBOForm.Items
			MyGrid = CType(SBOItems.Item("gSelection").Specific, SAPbouiCOM.Grid)

			SBOTools.AddLog("Destruction_Validation : Début", 3)

			If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
				SBOTools.AddLog("Destruction_Validation : Date non valide", 3)
				SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
				Exit Sub
			End If

			' The agency is required only when GestionAgencesInternes returns True. Otherwise it
			' may be empty and is then not written.
			If GestionAgencesInternes() Then
				If CType(SBOItems.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
					SBOTools.AddLog("Destruction_Validation : Agence interne non valide", 3)
					SBOapp.MessageBox("Veuillez renseigner une agence interne")
					Exit Sub
				End If
			End If

			pRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
			pRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

			CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
			ServiceContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

			' Récupère le code client interne
			CType(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params"), SAPbobsCOM.UserTable).GetByKey(1)
			ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
			SBOTools.AddLog("Destruction_Validation : ClientInt=" & ClientInt, 4)

			MyCard = MyGrid.DataTable.GetValue(0, MyGrid.GetDataTableRowIndex(MyGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

			' Here the frozen-contract check runs before the service-call check, the reverse of
			' the client fleet. Both still come before the transaction.
			If CheckFrozenServiceContract(MyCard) = False Then
				Exit Sub
			End If

			If checkServicesCallsOnFE(MyCard.ToString()) Then
				SBOTools.AddLog("Destruction_Validation : Validation impossible, un appel de service existe sur ce contrat", 3)
				SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE")
				Exit Sub
			End If


			' Sauvegarde des données générales de l'opération
			SBOTools.StartTransaction("")

			' The card's contract location is read before unlinking and later written, unquoted,
			' into U_ContractID.
			lastCSLoc = GetCSLocFromFE(MyCard)
			' The card, then every contract that lists it in CTR1, is registered on the operation
			' before anything changes.
			UnBind.AddElements(MyCard.ToString, clsAnnulation.enTypeElement.FicheEquipement)

			' Stockage des contrats
			pRs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (" & MyCard & ")")
			While Not pRs.EoF
				ColContractsToProcess.Add(pRs.Fields.Item("ContractID").Value)
				UnBind.AddElements(pRs.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
				pRs.MoveNext()
			End While

			SBOTools.AddLog("Destruction_Validation : Délinkage des FE", 4)
			' Délink
			If ColContractsToProcess.Count > 0 Then
				If SBOTools.UnLinkCustomerEquipmentCard(MyCard) Then
					ColToUnLink.Add(MyCard)
				Else
					SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDestruction_Validation : Erreur lors du UnLink de la FE " & MyCard.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
					SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
					SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)
					Exit Sub
				End If
			End If

			' Mise à jour de la fiche équipement
			SBOTools.AddLog("Destruction_Validation : Traitement de la FE (affectation au client interne)", 4)
			CustomerEquipmentCards.GetByKey(CInt(MyCard))

			UnBind.IdFE = CInt(MyCard)
			UnBind.SaveInfoFE(CInt(MyCard), CustomerEquipmentCards)

			' The card now belongs to ClientInt, so the event row below records the internal
			' client rather than the former customer.
			CustomerEquipmentCards.CustomerCode = ClientInt
			' The agency field is written only when a value is selected.
			If Not CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
				CustomerEquipmentCards.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(SBOForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value
			End If
			CustomerEquipmentCards.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
			If CustomerEquipmentCards.Update() <> 0 Then
				SBOcomp.GetLastError(pErrCode, pErrMsg)
				SBOTools.SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client interne ! Err#" & pErrCode.ToString & ":" & pErrMsg, SAPbouiCOM.BoMessageTime.bmt_Long, True)
				SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
				SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)
				Exit Sub
			Else
				SBOTools.AddLog("Destruction_Validation : Traitement de la FE " & MyCard.ToString & " : Reaffectation au client interne réussie", 5)
			End If

			pStr = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) "
			' Uses the same highest-code-plus-one key as the client fleet.
			pStr &= "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & MyCard.ToString & ", "
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(CustomerEquipmentCards.CustomerCode, False) & "', "
			pStr &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
			pStr &= "'" & Format(DateTime.Now, "HHmm") & "',"
			pStr &= "8,"
			pStr &= "'" & Format(CDate(SBOForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(SBOForm.DataSources.UserDataSources.Item("Commentair").Value.ToString(), False) & "',"
			pStr &= "'',"
			pStr &= "'',"
			pStr &= "'',"
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(SBOcomp.UserName, False) & "',"
			pStr &= "'" & MG2S_ClassLib.Objets.StrClean(My.Computer.Name, False) & "',"
			' Unlike the client fleet, U_ContractID here receives the numeric lastCSLoc rather
			' than a quoted text value.
			pStr &= lastCSLoc.ToString
			pStr &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"

			SBOTools.AddLog("Destruction_Validation : " & pStr, 6)
			pRs2.DoQuery(pStr)

			' Sauvegarde de l'imports de la destruction
			UnBind.AddLastEvtFE()

			' Ouvrir le document avenant
			frmSelectionModeleContrat.ResetParam()

			SBOTools.AddLog("Destruction_Validation : Proposition d'edition du document ", 5)

			' Unlike the client fleet, the operation number is not kept here and no activity is
			' updated.
			UnBind.Save()

			SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

			If SBOapp.MessageBox("Voulez-vous générer le document ""Destruction de matériel""?", 1, "Oui", "Non") = 1 Then
				SBOTools.AddLog("Destruction_Validation : Edition du document ", 4)
				' CardCode is not set for this fleet after ResetParam.
				frmSelectionModeleContrat.Operation = UnBind.NumOperation
				frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
				frmSelectionModeleContrat.PrefixDoc = "Av_Destruction"
				frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
				'insID
				ReDim frmSelectionModeleContrat.insID(1)
				frmSelectionModeleContrat.insID(0) = Integer.Parse(MyCard)

				frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
			Else
				SBOTools.AddLog("Destruction_Validation : Pas d'édition du document", 5)
			End If

			' Corrige les prochains numéros de contrat de service
			SBOTools.AddLog("Destruction_Validation : Corrige le prochain numéro de contrat de service", 5)
			If Not SBOTools.CorrectServiceContractNextKey() Then
				SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
				SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
			Else
				SBOTools.SetStatusBarMessage("NorneFen : Destruction effectuée.", SAPbouiCOM.BoMessageTime.bmt_Long, False)
				SBOapp.MessageBox("Destruction effectuée.")
			End If

			SBOTools.AddLog("Destruction_Validation : Fermeture de la fenêtre de l'assistant", 5)
			SBOForm.Close()
		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDestruction_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
			If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
			SBOTools.AddLog("frmAssistantDestruction_Validation : RollBack effectué", 3)
		End Try
	End Sub


	''' <summary>
	''' Opens the destruction wizard for one fleet. The fleet is kept in the module, so the lists
	''' and the validation follow it; the form type tells the two wizards apart.
	''' </summary>
	Public Sub frmAssistantDestruction_Load(ByVal pTypeMateriel As enTypeMateriel)
		Dim oXmlDoc As New Xml.XmlDocument

		Try
			frmAssistantDestruction_TypeMateriel = pTypeMateriel
			' Example: with the counter at 0 the form UID is MG2S_FAsDES0, and the counter moves
			' to 1.
			Dim strNewUniqueId As String = "MG2S_FAsDES" & MG2S_FAssDES_Count.ToString
			MG2S_FAssDES_Count += 1

			oXmlDoc.Load(AppPath & "frmAssDES.srf")
			' The image folder path written in the srf is replaced by AppPath, so the form's
			' images load from the application folder.
			oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
			oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
			' Only the client fleet changes the form type and title; the company fleet keeps those
			' of the srf.
			If pTypeMateriel = enTypeMateriel.ParcClient Then
				oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssDESc"
				oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Destruction de matériel client"
			End If
			' Saved settings are applied to the XML before the form is created.
			MG2S_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")

			SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

			' The form is reached through its new UID, so it must exist once LoadBatchActions
			' returns.
			Dim oForm As SAPbouiCOM.Form = SBOforms.Item(strNewUniqueId)
			frmAssistantDestruction_LoadSelect(strNewUniqueId)

			' Both buttons start disabled on pane 1; Suivant is enabled once a row is selected.
			oForm.Items.Item("bSuivant").Enabled = False
			oForm.Items.Item("bPrecedent").Enabled = False
			oForm.PaneLevel = 1
		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDestruction_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
		End Try
	End Sub

	''' <summary>
	''' Fills the list of the wizard's fleet with the cards whose serial contains the text of
	''' "numserie", sorted by the column whose title was pressed.
	''' </summary>
	Public Sub frmAssistantDestruction_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
		Try
			Dim Qry As String
			If frmAssistantDestruction_TypeMateriel = enTypeMateriel.ParcSociete Then
				Qry = frmAssistantDestruction_ReqSql
			Else
				Qry = frmAssistantDestruction_ParcClient_ReqSql
			End If
			' The filter text is trimmed, and an empty filter adds no condition. Both base queries
			' end in a WHERE clause, so the condition is appended with "and".
			Dim Filtre As String = SBOTools.GetValEditText(pFormUID, "numserie").Trim
			If Filtre <> "" Then Qry &= " and internalSN like '%" & MG2S_ClassLib.Objets.StrClean(Filtre, False) & "%'"
			' The grid's column UIDs are the query aliases. The name is put in brackets with any ]
			' doubled, so pressing "Code Article" gives ORDER BY [Code Article].
			If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
			CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
			' The reloaded list has no selection, so Suivant stays disabled until a row is
			' pressed.
			SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
		Catch ex As Exception
			SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDestruction_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
		End Try
	End Sub
End Module
