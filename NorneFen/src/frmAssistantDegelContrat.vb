' Runs a two-pane wizard in the SAP Business One client that takes one service contract chosen
' from a grid and reactivates it for a customer, site address, agence and market entered on the
' form. The item-event handler sends grid presses, the Next/Previous buttons, the customer
' choose-from-list and lost-focus events to the helpers below. Picking a row fills the form from
' the contract, its equipment card and its model quotation. On the last pane, Next asks for
' confirmation and calls frmAssistantDeGelContrat_Validation. Inside one transaction it approves
' the contract, moves its equipment cards and every contract sharing them to the entered customer,
' updates the model quotation and writes event rows gathered by an undo record. Module fields
' carry state between calls: a counter makes each opened form's uid unique, and
' ContractID_AssDegel is set by the validation before UpdateFE reads it.
Option Strict Off
Option Explicit On

Imports MG2S_SBOClass
Imports SAPbobsCOM
Imports System.Runtime.Serialization.Formatters.Soap
Imports MG2S_ClassLib
Imports MG2S_WordLibrary


Partial Module frmAssistantDegelContrat


#Region "Windows Management"
    ''' <summary>
    ''' Number of wizard panes. bSuivant_Click and bPrecedent_Click compare PaneLevel against the
    ''' literals 2 and 1 rather than this constant, so a change in pane count has to be made there
    ''' as well.
    ''' </summary>
    Private Const frmAssistantDegelContrat_NbEcran As Integer = 2
    ''' <summary>
    ''' Suffix for the next form uid built in frmAssistantDegelContrat_Load. It is read and then
    ''' incremented, so successive openings get MG2S_FAsDGE0, MG2S_FAsDGE1 and so on, and several
    ''' wizards can be open at once.
    ''' </summary>
    Public IXVINOR_FAssDegel_Count As Integer

    'Pour communiquer avec le frm Modèle site
    Public frmAssistantDegelContrat_NumDoc As String
    Public frmAssistantDegelContrat_CardCode As String
    Public frmAssistantDegelContrat_TypeDocSource As String
    ''' <summary>
    ''' Contract number of the row being reactivated, stored as a string.
    ''' frmAssistantDeGelContrat_Validation sets it from column 0 of the selected grid row before
    ''' anything else uses it. frmAssistantDeGelContrat_UpdateFE appends it unquoted to its EVTFE
    ''' insert, so UpdateFE must only run after the validation has filled it.
    ''' </summary>
    Private ContractID_AssDegel As String
#End Region
#Region "Declarations"
    ''' <summary>
    ''' Operation number returned by the undo record's Save during validation. It is public so other
    ''' forms can read the last operation produced by this wizard.
    ''' </summary>
    Public frmAssistantDegelContrat_NumOp As String

    ''' <summary>
    ''' Base grid query over OCTR with fixed filters on service type, status, rental type and
    ''' contract type. Other methods read grid column 0 as the contract id and column 1 as the
    ''' customer code, so the column order must be kept. bFiltre_Click appends AND and ORDER BY
    ''' clauses to this text, so it must keep ending inside its WHERE clause with no ORDER BY of its
    ''' own.
    ''' </summary>
    Private frmAssistantDegelContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', " & _
                                                        "CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' " & _
                                                        "FROM OCTR " & _
                                                        "WHERE SrvcType='R' AND Status='F' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S'"

#End Region
#Region "FormManagement"

    ''' <summary>
    ''' Central dispatcher for the wizard's item events, keyed first on event type and then on item
    ''' uid. pBubbleEvent is never changed, so every event also continues to the client's default
    ''' handling after the helper returns.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)


        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case ""
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    ' A press on the grid either re-sorts it (header) or selects a single row and
                    ' loads that contract into the form.
                    Case "gSelection"
                        frmAssistantDegelContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantDegelContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantDegelContrat_bPrecedent_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    ' Re-runs the filtered query with no sort column; pressing a header instead
                    ' passes that column uid through gSelection_ItemPressed.
                    Case "bfiltrer"
                        frmAssistantDegelContrat_bFiltre_Click(pFormUID, Nothing)
                    ' Opens the site creation form for the customer in tCardCode; the button is
                    ' only enabled once a customer has been chosen through the list.
                    Case "bCreerCh"
                        frmAssistantDegelContrat_bCreer_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Select Case pEvent.ItemUID
                    Case "tCardCode"
                        ' Choose-from-list on the customer field; the event object is passed on as
                        ' the list event so its SelectedObjects can be read.
                        frmAssistantDeGelContrat_CFL_Client_event(pFormUID, pEvent)
                End Select
                ' *********************************************************************************
                '   Item LOST FOCUS
                ' *********************************************************************************
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site name field looks up a site for the current customer and
                        ' typed name, and fills or blanks the address fields accordingly.
                        frmAssistantDegelContrat_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "tCardCode"
                        ' Leaving the customer field rebuilds the agence list, so a code typed by
                        ' hand (not via the list) still refreshes the addresses offered.
                        frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                End Select
                ' *********************************************************************************
                '   Item Double Click
                ' *********************************************************************************
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A double click acts as Next only when Next is enabled, which
                        ' gSelection_ItemPressed does once a row is selected. On the last pane
                        ' this leads to the confirmation and the validation.
                        If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                            frmAssistantDegelContrat_bSuivant_Click(pFormUID)
                        End If
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form's layout under the "NorneFen" key; frmAssistantDegelContrat_Load
                ' reapplies it through FormXMLLoadSettings when the wizard is next opened.
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
        End Select


    End Sub

    ''' <summary>
    ''' Fills the grid with the unfiltered base query; it is called once from Load, and later
    ''' refreshes go through bFiltre_Click.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_LoadSelect(ByVal pFormUID As String)

        Try
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantDegelContrat_ReqSql)

        Catch ex As Exception
            ' Query errors are only shown on the status bar with the stack trace and are not
            ' rethrown to the caller.
            SBOTools.SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a press in the selection grid. A header press (row -1) re-sorts through
    ''' bFiltre_Click, which also disables Next. A cell press replaces the selection with that
    ''' single row. Row-header presses skip both and leave the grid's own selection as it is. After
    ''' that, the current selection decides everything: with a row, the form is loaded from the
    ''' contract, Next is enabled, and the info text and market are shown. With none, they are
    ''' cleared and hidden.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try

            Dim Grid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    frmAssistantDegelContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing before adding keeps exactly one selected row. Later steps always
                    ' read selected row 0, and bSuivant_Click and the validation read it in
                    ' different orders, so a single row keeps them pointing at the same contract.
                    Grid.Rows.SelectedRows.Clear()
                    Grid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
            If Grid.Rows.SelectedRows.Count > 0 Then
                ' GetDataTableRowIndex maps the grid's visual row to the DataTable row, so the
                ' contract read is the one shown even after the grid has been re-sorted.
                frmAssistantDegelContrat_LoadDataFromCS(pFormUID, Grid.GetDataTableRowIndex(Grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            Dim oGrid As SAPbouiCOM.Grid
            Dim oSelectedRows As SAPbouiCOM.SelectedRows

            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelectedRows = oGrid.Rows.SelectedRows

            Dim tInfos As SAPbouiCOM.EditText = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
            If oSelectedRows.Count <> 0 Then
                ' Contract id comes from column 0; CInt throws on a non-numeric value and the
                ' exception falls to the catch below, leaving the remaining fields as they were.
                tInfos.Value = GetInfosContrat(CInt(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))))
                ' Selects the market of the first equipment card returned for the contract's lines
                ' (TOP 1 with no ORDER BY), matched by value in cMarche.
                CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select(SBOTools.GetSelect("SELECT TOP 1 U_MARCHE FROM OINS INNER JOIN CTR1 on OINS.InsId=CTR1.InsId where CTR1.ContractId=" & oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString), SAPbouiCOM.BoSearchKey.psk_ByValue)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                tInfos.Value = String.Empty
                CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox).Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
                ' Focus is moved to numserie before tInfos is hidden, since the UI API does not
                ' let an item be made invisible while it has focus.
                SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' On pane 1 it moves to pane 2 and relabels Next as "Terminer". On pane 2 it builds a
    ''' confirmation from the selected contract number and, on "Oui", runs the full validation.
    ''' Previous is enabled first in both cases, so it is usable as soon as the user has left pane
    ''' 1.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bSuivant_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' Only pane levels 1 and 2 exist; any level of 2 or more is treated as the final pane.
        If SBOforms.Item(pFormUID).PaneLevel < 2 Then
            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else

            Dim message As String
            message = "Confirmez-vous le dégel du contrat "
            Dim oGrid As SAPbouiCOM.Grid
            Dim oSelectedRows As SAPbouiCOM.SelectedRows

            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelectedRows = oGrid.Rows.SelectedRows
            ' Reads the row in row order, while the validation reads it in selection order. Both
            ' give the same contract as long as only one row is selected, which
            ' gSelection_ItemPressed ensures for cell presses.
            message = message + "n°" + (oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))).ToString
            message = message + " ?"

            ' MessageBox returns the 1-based index of the pressed button, so 1 is "Oui"; "Non" or
            ' closing the box does nothing.
            If SBOapp.MessageBox(message, 1, "Oui", "Non") = 1 Then

                frmAssistantDeGelContrat_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Requires a customer in tCardCode and then opens the site form for it, passing this wizard's
    ''' uid as the caller. An empty customer shows a message and stops.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim Rec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value = "" Then
                SBOapp.MessageBox("Veuillez d'abord renseigner un client")
                Exit Sub
            End If
            frmChantiers.frmChantiers_Load(pFormUID, CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantDegelContrat_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    ''' <summary>
    ''' Steps back one pane and restores the "Suivant" caption. Previous is disabled once pane 1 is
    ''' reached, while Next keeps its enabled state.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bPrecedent_Click(ByVal pFormUID As String)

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
    ''' Applies the customer choose-from-list result. A missing event or no selected objects (list
    ''' cancelled) blanks code and name, rebuilds the agence list (which then blanks the site fields
    ''' and disables cAgence and tNom) and disables site creation. A selection writes columns 0 and
    ''' 1 of the first chosen row as code and name, rebuilds the agence list, shows the customer's
    ''' special price conditions and enables site creation.
    ''' </summary>
    Public Sub frmAssistantDeGelContrat_CFL_Client_event(ByVal pFormUID As String, ByVal pTmpCFLEvent As SAPbouiCOM.ChooseFromListEvent)

        Try
            If pTmpCFLEvent Is Nothing Then
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
            Else
                If pTmpCFLEvent.SelectedObjects Is Nothing Then
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                    frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                Else
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(0, 0)
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(1, 0)
                    ' loadAdresseLiv reads tCardCode, so it has to run after the new code has been
                    ' written to the data source.
                    frmAssistantDegelContrat_loadAdresseLiv(pFormUID)
                    'ajout de l'onglet conditions tarifaires
                    NorneFen.ShowContratsConditionsSpecifics(pTmpCFLEvent.SelectedObjects.GetValue(0, 0))
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantDegelContrat_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try


    End Sub

    ''' <summary>
    ''' Rebuilds the cAgence choices from the customer's CRD1 addresses of type 'S', followed by one
    ''' empty entry. It keeps the previous choice when that address still exists and falls back to
    ''' blank otherwise. With no customer code it blanks customer and site fields and disables
    ''' cAgence and tNom. It is called from the choose-from-list handler, from the customer
    ''' lost-focus event and from LoadDataFromCS.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_loadAdresseLiv(ByVal pFormUID As String)
        Dim ObjRec As SAPbobsCOM.Recordset
        Dim cAgence As SAPbouiCOM.ComboBox
        Dim cardCode As String = CType(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString.Trim
        cAgence = SBOforms.Item(pFormUID).Items.Item("cAgence").Specific
        Dim agenceSelectionnee As String
        Try
            ' Selected is Nothing when no value is chosen, so reading Value throws; the catch
            ' turns that into an empty previous choice.
            agenceSelectionnee = cAgence.Selected.Value
        Catch
            agenceSelectionnee = ""
        End Try

        ' Removes by index from the last entry down to 0 so the remaining indexes do not shift
        ' during removal; with 3 entries it removes index 2, then 1, then 0.
        For i As Integer = cAgence.ValidValues.Count To 1 Step -1
            cAgence.ValidValues.Remove(i - 1, SAPbouiCOM.BoSearchKey.psk_Index)
        Next

        If cardCode Is Nothing Or cardCode = "" Then
            SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
            SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
            ' Runs the site lookup by customer and typed name; when no site row matches, its else
            ' branch blanks all six address fields.
            frmAssistantDegelContrat_RenseigneAdresse(Nothing, pFormUID, Nothing)
            SBOforms.Item(pFormUID).Items.Item("cAgence").Enabled = False
            SBOforms.Item(pFormUID).Items.Item("tNom").Enabled = False
            Exit Sub
        End If

        Try
            ObjRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ObjRec.DoQuery("Select Address from CRD1 where cardcode='" & Objets.StrClean(cardCode, False) & "' AND AdresType='S'")
            While Not ObjRec.EoF
                cAgence.ValidValues.Add(ObjRec.Fields.Item("Address").Value.ToString, Nothing)
                ObjRec.MoveNext()
            End While
            ' The trailing empty entry lets the user clear the agence and guarantees that the
            ' blank fallback selection below succeeds.
            cAgence.ValidValues.Add("", "")
            SBOforms.Item(pFormUID).Items.Item("cAgence").Enabled = True
            SBOforms.Item(pFormUID).Items.Item("tNom").Enabled = True
            Try
                ' Select by value throws when the previous agence is not among the new customer's
                ' addresses; the catch then selects the blank entry.
                cAgence.Select(agenceSelectionnee, SAPbouiCOM.BoSearchKey.psk_ByValue)
            Catch
                cAgence.Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
            End Try
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_loadAdresseLiv : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reactivates the selected contract without opening a transaction, so each Update below is
    ''' kept even if a later step fails. It optionally sets the end date, sets status to approved,
    ''' puts every equipment card of the contract back on the contract's current customer, writes
    ''' one EVTFE row per card and one EVTCS row for the contract, offers the amendment document and
    ''' closes the form.
    ''' </summary>
    Public Sub frmAssistantOldDegelContrat_Validation(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelectedRows As SAPbouiCOM.SelectedRows
        Dim oForm As SAPbouiCOM.Form
        Dim ObjRec As SAPbobsCOM.Recordset
        Dim ObjRec2 As SAPbobsCOM.Recordset
        Dim queryString As String = ""
        Dim erreur As Integer
        Dim msgErreur As String = ""

        Try
            ObjRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ObjRec2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim CustomerEq As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim oCSService As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oForm = SBOforms.Item(pFormUID)
            Dim oGridSelection As SAPbouiCOM.Grid = oForm.Items.Item("gSelection").Specific
            Dim ContratID As String = CStr(oGridSelection.DataTable.GetValue(0, oGridSelection.GetDataTableRowIndex(oGridSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))))

            If Not oCSService.GetByKey(CInt(ContratID)) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_Validation : Impossible d'accéder au contrat de service numéro " & ContratID.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                Exit Sub
            End If

            ' The contract's own customer is kept and copied to each card; the customer typed on
            ' the form is not used on this path.
            Dim ancienCardCode As String = oCSService.CustomerCode
            ' DateFIN is optional; when it is blank the contract keeps its existing end date.
            If SBOTools.GetValEditText(pFormUID, "DateFIN").ToString.Trim <> "" Then
                oCSService.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))
            End If
            oCSService.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved

            ' Update returns 0 on success; any other value is reported through GetLastError and
            ' stops before cards or events are touched.
            If oCSService.Update() <> 0 Then
                SBOcomp.GetLastError(erreur, msgErreur)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de dégeler le contrat de service de location ! Err#" & erreur.ToString() & ":" & msgErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            End If

            ObjRec.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContratID)
            While Not ObjRec.EoF
                CustomerEq.GetByKey(CInt(ObjRec.Fields.Item("insID").Value))
                CustomerEq.CustomerCode = ancienCardCode
                ' A failed card update is only reported; the loop carries on and still writes the
                ' event row for that card.
                If CustomerEq.Update() <> 0 Then
                    SBOcomp.GetLastError(erreur, msgErreur)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client ! Err#" & erreur.ToString() & ":" & msgErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                End If
                ' The new code and name are both max(code)+1 over the existing rows, cast to text.
                ' Codes 1 to 41 give '42', and an empty table gives '0' through coalesce. Every
                ' existing code must be numeric for the cast to succeed.
                queryString = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ObjRec.Fields.Item("insID").Value.ToString & ", "
                queryString = queryString & "'" & Objets.StrClean(CustomerEq.CustomerCode, False) & "', "
                ' Date and time of the insert are stored as text, e.g. 14:05 gives '1405' in
                ' U_Heure.
                queryString = queryString & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                queryString = queryString & "'" & Format(DateTime.Now, "HHmm") & "',"
                ' Nature value 4 is the same value written by every event insert in this module.
                queryString = queryString & "4,"
                ' U_Date1 is the operation date entered on the form, reformatted to yyyyMMdd.
                queryString = queryString & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
                queryString = queryString & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                queryString = queryString & "'',"
                queryString = queryString & "'',"
                queryString = queryString & "'',"
                queryString = queryString & "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                queryString = queryString & "'" & Objets.StrClean(My.Computer.Name, False) & "'"
                ' Selecting FROM the same table lets the aggregate see existing codes. An
                ' aggregate without GROUP BY always returns one row, so exactly one event is
                ' inserted even into an empty table.
                queryString = queryString & " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                ObjRec2.DoQuery(queryString)
                ObjRec.MoveNext()
            End While

            queryString = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContratID & ", "
            queryString = queryString & "'" & Objets.StrClean(oCSService.CustomerCode, False) & "', "
            queryString = queryString & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            queryString = queryString & "'" & Format(DateTime.Now, "HHmm") & "',"
            queryString = queryString & "4,"
            queryString = queryString & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            queryString = queryString & "'" & Objets.StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            queryString = queryString & "'',"
            queryString = queryString & "'',"
            queryString = queryString & "'',"
            queryString = queryString & "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
            queryString = queryString & "'" & Objets.StrClean(My.Computer.Name, False) & "'"
            queryString = queryString & " FROM [@IXVINOR_NORNEFEN_EVTCS]"
            ObjRec2.DoQuery(queryString)

            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelectedRows = oGrid.Rows.SelectedRows

            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Dégel de Contrat""?", 1, "Oui", "Non") = 1 Then
                ' Customer code is read from grid column 1 using the selected row's visual index
                ' directly, without GetDataTableRowIndex.
                frmSelectionModeleContrat.CardCode = CStr(oGrid.DataTable.GetValue(1, oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Degel"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.ContractID = CInt(oGrid.DataTable.GetValue(0, oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            ' The wizard is closed before the final confirmation is shown, so nothing on the form
            ' can be used afterwards.
            oForm.Close()
            SBOTools.SetStatusBarMessage("NorneFen : Degel du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Degel du contrat effectué.")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form from the contract on DataTable row rowNum. The customer comes from the
    ''' contract, the agence from the equipment card whose serial matches the contract line, and the
    ''' site address from the contract's model quotation. A contract that cannot be loaded leaves
    ''' the form unchanged.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_LoadDataFromCS(ByVal pFormUID As String, ByVal rowNum As Integer)
        Dim NumContrat As String = CType(CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, rowNum), String)
        Dim CustomerEquipment As SAPbobsCOM.CustomerEquipmentCards
        Dim OCSService As SAPbobsCOM.ServiceContracts
        Dim cAgence As SAPbouiCOM.ComboBox
        Try
            CustomerEquipment = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            OCSService = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            Dim ObjectRec As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim intSN As String
            Dim numDevis As String
            '[Debut Connexion objets SBO]
            cAgence = CType(SBOforms.Item(pFormUID).Items.Item("cAgence").Specific, SAPbouiCOM.ComboBox)
            ' GetByKey returning False falls into the empty branch, so an unknown contract number
            ' is ignored without a message.
            If Not OCSService.GetByKey(CInt(NumContrat)) Then
            Else
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").ValueEx = OCSService.CustomerCode
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = OCSService.CustomerName
                ' The agence list must be rebuilt for the new customer before an agence can be
                ' selected in it below.
                Call frmAssistantDegelContrat_loadAdresseLiv(pFormUID)

                '******* Ajout de la sélection de l'agence depuis la FE ************
                intSN = OCSService.Lines.InternalSerialNum

                ObjectRec.DoQuery("select InsID FROM OINS where internalSN='" & intSN & "'")
                If Not ObjectRec.EoF Then
                    If CustomerEquipment.GetByKey(CInt(ObjectRec.Fields.Item("InsID").Value.ToString)) Then
                        Dim Agence As String = CustomerEquipment.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString.Trim
                        If Agence <> "" Then
                            Try
                                ' The card's agence may not be one of the customer's addresses;
                                ' the failed Select is swallowed and the choice kept by
                                ' loadAdresseLiv stays.
                                cAgence.Select(Agence, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            Catch
                            End Try
                        End If
                    End If
                End If

                '********** Ajout Recuperation code chantier depuis Devis ****************
                numDevis = "select [U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] where code=" & NumContrat
                ' The contract service table is keyed by contract number, and U_NumDevis holds the
                ' model quotation's document number, which is passed on to fill the site address.
                ObjectRec.DoQuery(numDevis)
                If Not ObjectRec.EoF Then
                    Call frmAssistantDegelContrat_RenseigneAdresse(ObjectRec.Fields.Item("devis").Value.ToString, pFormUID, Nothing)
                End If
                '**********************************************************************


            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_LoadDataFromCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    Public Sub frmAssistantDegelContrat_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Dim requete As String
        Dim ObjRec As SAPbobsCOM.Recordset
        Dim codeChantier2 As String = ""
        Dim nomClient As String = ""

        Try
            ObjRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If NumDevis Is Nothing Then
                If codeChantier Is Nothing Then
                    ObjRec.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value.ToString, False) & "' and U_Nom = '" & Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString.Trim, False) & "'")
                    If Not ObjRec.EoF Then
                        ' Writing the stored name back into Nom replaces the typed text with the
                        ' name as held on the site row.
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(ObjRec.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(ObjRec.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(ObjRec.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(ObjRec.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(ObjRec.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(ObjRec.Fields.Item("U_Ville").Value, String)
                    Else
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    End If
                Else
                    '********************************************************************
                    'Récupération du code chantier à partir du nom renseigné dans le chantier
                    '********************************************************************

                    '******* Ajout d'un message si le nom Chantier renseigné ne correspond à aucun chantier******
                    ObjRec.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & Objets.StrClean(codeChantier, False) & "'")
                    If Not ObjRec.EoF Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(ObjRec.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(ObjRec.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(ObjRec.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(ObjRec.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(ObjRec.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(ObjRec.Fields.Item("U_Ville").Value, String)
                    Else
                        ' Unlike the name lookup, an unknown site code leaves the current address
                        ' fields as they are.
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    End If
                End If
            Else

                requete = "select cardCode, U_IXVINOR_Chantier from OQUT where Docnum='" & NumDevis & "'"
                ObjRec.DoQuery(requete)
                ' When no quotation has that number, codeChantier2 stays empty and the fields are
                ' blanked in the branch further down.
                If Not ObjRec.EoF Then
                    codeChantier2 = CType(ObjRec.Fields.Item("U_IXVINOR_Chantier").Value, String)
                    nomClient = CType(ObjRec.Fields.Item("CardCode").Value, String)
                End If
                '********************************************************************
                'Récupération du code chantier à partir du nom renseigné dans le chantier
                '********************************************************************
                If Not codeChantier2.Trim = "" Then
                    ObjRec.DoQuery("select * from [@IXVINOR_Chantiers] where U_codecli='" & Objets.StrClean(nomClient, False) & "' and U_Nom = '" & Objets.StrClean(codeChantier2, False) & "'")
                    ' No matching site for the quotation's value leaves the fields unchanged,
                    ' while an empty value blanks them.
                    If Not ObjRec.EoF Then
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = CType(ObjRec.Fields.Item("U_Nom").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CType(ObjRec.Fields.Item("U_Adr1").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CType(ObjRec.Fields.Item("U_Adr2").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CType(ObjRec.Fields.Item("U_Adr3").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = CType(ObjRec.Fields.Item("U_CP").Value, String)
                        SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = CType(ObjRec.Fields.Item("U_Ville").Value, String)
                    End If
                Else
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Moves one equipment card to pNouveauClient and applies the form's site, agence and market.
    ''' Values held before the change go into pInfosFEs under the card id for the undo record. On
    ''' Update failure it rolls back the whole transaction, and callers detect this through
    ''' SBOTools.InTransaction. On success it writes an EVTFE event row carrying
    ''' ContractID_AssDegel.
    ''' </summary>
    Public Sub frmAssistantDeGelContrat_UpdateFE(ByVal pInsID As String, ByVal pNouveauClient As String, ByVal pFormUID As String, ByRef pInfosFEs As Hashtable)
        Dim CustomerEq As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim erreur As Integer
        Dim msgErreur As String = ""
        Dim queryString As String = ""
        Dim oRec2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim oForm As SAPbouiCOM.Form
        oForm = SBOapp.Forms.Item(pFormUID)

        CustomerEq.GetByKey(CInt(pInsID))
        CustomerEq.CustomerCode = pNouveauClient

        Dim nInfosFE As New InfosFE
        '***************** Historisation du chantier si le chantier doit changer ******
        If SBOTools.GetValEditText(pFormUID, "tNom").ToString.Trim <> "" Then
            nInfosFE.HistoChantiers = CType(CustomerEq.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value, String)
            ' The previous location is put in front of the history with a carriage return. A
            ' location "A" and a history "B" become "A", CR, "B", so the newest entry comes first.
            CustomerEq.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = CustomerEq.InstallLocation + vbCr + CustomerEq.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
            nInfosFE.InstallLocation = CustomerEq.InstallLocation
            CustomerEq.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
            nInfosFE.Street = CustomerEq.Street
            CustomerEq.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
            nInfosFE.Block = CustomerEq.Block
            CustomerEq.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
            nInfosFE.County = CustomerEq.County
            CustomerEq.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
            nInfosFE.City = CustomerEq.City
            CustomerEq.City = SBOTools.GetValEditText(pFormUID, "tVille")
            nInfosFE.ZipCode = CustomerEq.ZipCode
            CustomerEq.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")
        End If

        '******** ajout agence dans l'informations client **********
        nInfosFE.Agence = CType(CustomerEq.UserFields.Fields.Item("U_IXVINOR_Agence").Value, String)
        ' Agence and market are always overwritten from the combos, even with a blank choice, and
        ' U_MG2S_AgenceInt is always cleared.
        CustomerEq.UserFields.Fields.Item("U_IXVINOR_Agence").Value = SBOTools.GetValComboBox(pFormUID, "cAgence")
        nInfosFE.AgenceInt = CType(CustomerEq.UserFields.Fields.Item("U_MG2S_AgenceInt").Value, String)
        CustomerEq.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
        nInfosFE.Marche = CType(CustomerEq.UserFields.Fields.Item("U_MARCHE").Value, String)
        CustomerEq.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")

        ' Only the first call for a card records its old values, so a card processed twice still
        ' keeps its state from before the operation.
        If Not pInfosFEs.ContainsKey(pInsID) Then
            pInfosFEs.Add(pInsID, nInfosFE)
        End If

        If CustomerEq.Update() <> 0 Then
            SBOcomp.GetLastError(erreur, msgErreur)
            SBOTools.SetStatusBarMessage("NorneFen : Impossible de réaffecter un equipement au client ! Err#" + erreur.ToString() + ":" + msgErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' Rolling back ends the transaction; the remaining steps here are skipped because they
            ' sit in the Else branch.
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
        Else
            SBOTools.AddLog("DegelContrat_Validation : Mise à jour de la FE " & pInsID.ToString & " effectuée", 5)
            '*** Creation d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE
            SBOTools.AddLog("DegelContrat_Validation : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE", 4)
            queryString = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure, " & _
                    "U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & pInsID.ToString & ", "
            queryString = queryString + "'" + Objets.StrClean(CustomerEq.CustomerCode, False) + "', "
            queryString = queryString + "'" + DateTime.Now.ToString("yyyyMMdd") + "',"
            queryString = queryString + "'" + DateTime.Now.ToString("HHmm") + "',"
            queryString = queryString + "4,"
            queryString = queryString + "'" + CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date).ToString("yyyyMMdd") + "',"
            queryString = queryString + "'" + Objets.StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) + "',"
            queryString = queryString + "'',"
            queryString = queryString + "'',"
            queryString = queryString + "'',"
            queryString = queryString + "'" + Objets.StrClean(SBOcomp.UserName, False) + "',"
            queryString = queryString + "'" + Objets.StrClean(My.Computer.Name, False) + "',"
            ' ContractID_AssDegel is appended without quotes as a numeric value, so it must
            ' already hold the contract number set by the validation.
            queryString = queryString + ContractID_AssDegel.ToString
            queryString = queryString + " FROM [@IXVINOR_NORNEFEN_EVTFE]"
            SBOTools.AddLog("DegelContrat_Validation : " & queryString, 6)
            oRec2.DoQuery(queryString)
        End If
    End Sub

    '*****************************************************************************
    '* Nom          : frmAssistantDegelContrat_Validation
    '* Date         : 09/03/2010
    '* Description  : Traite le dégel du contrat, mise à jour des objets (C. de S, FE, devis modèles....) dans ajout
    '*****************************************************************************
    Public Sub frmAssistantDeGelContrat_Validation(ByVal pFormUID As String)

        ' Reused further down to hold the text of the EVTCS insert statement.
        Dim message As String = ""

        '--------------les objets --------------

        'Objet service contra
        Dim oGrid As SAPbouiCOM.Grid
        ' Reloaded several times below; each GetByKey replaces what the object holds, so values
        ' must be set after the latest load.
        Dim oForm As SAPbouiCOM.Form
        Dim ObjRec As SAPbobsCOM.Recordset
        Dim ObjRec2 As SAPbobsCOM.Recordset
        Dim erreur As Integer
        Dim msgErreur As String = ""
        ' Loop variable for the other contracts listed in Col_CSoFE.
        Dim ContratID As Integer
        Dim oCSService As SAPbobsCOM.ServiceContracts
        Dim CSoldCardCode As String

        ' Card ids on this contract, keyed by the id as a string so Contains(CStr(id)) can test
        ' membership. A repeated id on the contract would make Add throw and send the run to the
        ' catch.
        Dim Col_FE As New Collection
        ' Ids of the cards whose unlink succeeded, added in the unlink loop.
        Dim Col_FE_UnLinked As New Collection
        ' Other contracts that share at least one card with this contract. A contract sharing
        ' several cards appears once per shared card and is updated that many times.
        Dim Col_CSoFE As New Collection
        ' Every card of those other contracts, including cards of this contract, which the later
        ' loop skips.
        Dim Col_FEoCSoFE As New Collection
        Dim InsID As Integer
        Dim ancientDevis As String
        Dim nouveauDevis As Integer
        Dim AncienDevisModele As String
        '-----------------------------------
        ' classe annulation pour la compatibilité des evenements
        Dim EvtAnnuDegel As New clsAnnulDegelLD
        Dim InfosCS As New System.Collections.Hashtable  'Liste des infos du contrat de service ancien devis, anciennes date et autres qui sont à garder sur l'evt
        Dim InfosFE As New System.Collections.Hashtable 'Liste des infos spécifiques des FE associés a garder sur l'événement
        Dim InfosDevisModele As New System.Collections.Hashtable  'Liste des infos spécifiques associés a garder sur l'événement
        ' Quotation forms opened for price review after commit, handed to the amendment document
        ' form.
        Dim Col_Devis_MAJ_Contract As New Collection
        Dim marche As String
        ' Quotations whose prices must be reviewed, keyed by DocEntry as text with a "Contrat n°"
        ' label as value.
        Dim ListeDevisMAJ As Collections.Hashtable

        Try


            SBOTools.AddLog("DegelContrat_Validation : Début", 3)

            '*** Si Le client n'est pas renseigné c'est qu'il ne connait pas le chantier est donc qu'il ne peut pas générer de devis
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = "" Or SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = "" Then
                SBOTools.AddLog("DegelContrat_Validation : Le chantier et/ou le client n'est pas renseigné. Validation Impossible", 4)
                SBOapp.MessageBox("Le chantier et/ou le client n'est pas renseigné. Validation Impossible")
                Exit Sub
            End If

            '*** Test Entrée date de l'opération seule case vide permise

            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("DegelContrat_Validation : Date de l'opération vide", 4)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
                Exit Sub
            End If

            '***** Test date opération doit être obligatoirement le 1er du mois ******
            Dim dateOperation As Date
            ' The operation date must be the first of a month: day 1 passes and day 15 is refused.
            ' Load pre-fills day 1 of the current month.
            dateOperation = CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Date").Value, Date)

            If dateOperation.Day <> 1 Then
                SBOTools.AddLog("DegelContrat_Validation : La date de l'opération n'est pas le 1er du mois", 4)
                SBOapp.MessageBox("La date de l'opération doit obligatoirement être le 1er du mois")
                Exit Sub
            End If

            ObjRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ObjRec2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim CE As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

            oCSService = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oForm = SBOforms.Item(pFormUID)
            With oForm.Items
                'récupération du grid avec les elements contenus dedans (tous les contrats concernant cette rech)
                oGrid = .Item("gSelection").Specific
                ' The customer entered on the form becomes the customer of the contract, its cards
                ' and the related contracts.
                CSoldCardCode = CType(.Item("tCardCode").Specific, SAPbouiCOM.EditText).Value
                If CSoldCardCode.Trim = "" Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Dégel du contrat impossible : Il faut au minimum indiquer un code client.", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    Exit Sub
                End If
                ' Contract number from column 0 of the first selected row in selection order,
                ' stored in the module field used by UpdateFE.
                ContractID_AssDegel = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
            End With
            Dim isMarchePrixModBloque As Boolean = False
            Dim newMarche As String = SBOTools.GetValComboBox(pFormUID, "cMarche")

            ' Compares the model quotation's market with cMarche. A different market needs
            ' confirmation and marks the new quotation for a price review after commit. An
            ' unchanged non-empty market also needs confirmation. An unchanged empty market, or no
            ' model quotation, goes on without a prompt. "Annuler" stops with nothing written.
            ObjRec.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & ContractID_AssDegel.ToString & "'")
            If Not ObjRec.EoF Then
                marche = SBOTools.GetSelect("Select U_MARCHE from OQUT where DocNum = '" & Objets.StrClean(ObjRec.Fields.Item(0).Value.ToString, False) & "'")
                If marche <> newMarche Then
                    If SBOapp.MessageBox("ATTENTION. Vous avez modifié le marché du contrat." & vbCrLf & "Vous devrez vérifier les conditions tarifaires liées sur le devis modèle.", 2, "Confirmer", "Annuler") <> 1 Then
                        Exit Sub
                    Else
                        isMarchePrixModBloque = True
                    End If
                Else
                    If marche <> "" Then

                        If SBOapp.MessageBox("ATTENTION. Le marché du contrat n'a pas été modifié." & vbCrLf & "Merci de confirmer que le marché est correct.", 2, "Confirmer", "Annuler") <> 1 Then
                            Exit Sub
                        End If
                    End If

                End If
            End If

            ' Initialisation de la classe annulation avec les infos propres a la creation
            EvtAnnuDegel.ContractID = ContractID_AssDegel

            ' Test pour savoir si il y a des appels de service associés au CS
            If checkServicesCallsOnCS(ContractID_AssDegel.ToString) Then
                ' This check runs before the transaction is started, so stopping here needs no
                ' rollback.
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                Exit Sub
            End If

            '[Debut Traitement de création de l'EVT et devis]
            SBOTools.StartTransaction("")

            '--------------on récupère les fiches équipements (affectées et locations) associées au contrat de service --------------
            ObjRec.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel)
            ' Collects the cards on this contract's lines; these are the cards unlinked,
            ' reassigned and relinked below.
            While Not ObjRec.EoF
                Col_FE.Add(ObjRec.Fields.Item("insID").Value, CType(ObjRec.Fields.Item("insID").Value, String))
                ObjRec.MoveNext()
            End While
            ' AddLog de la donnée dans la class annulation
            EvtAnnuDegel.AddElements(ContractID_AssDegel, clsAnnulation.enTypeElement.ContratDeService)
            ' Records for the undo record every contract and card linked to this contract's cards,
            ' including this contract itself.
            ObjRec.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContractID_AssDegel & ")")
            While Not ObjRec.EoF
                EvtAnnuDegel.AddElements(ObjRec.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                EvtAnnuDegel.AddElements(ObjRec.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                ObjRec.MoveNext()
            End While


            '--------------on récupère les CS autres que le CS en cours associés aux fiches équipements --------------
            ObjRec.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel & ") AND ContractID<>" & ContractID_AssDegel)
            ' The other contracts found here get the same customer later in the transaction.
            While Not ObjRec.EoF
                Col_CSoFE.Add(ObjRec.Fields.Item("ContractID").Value)
                ObjRec.MoveNext()
            End While

            '----------------on recupère toutes les FE en liaison avec un Contrat de service autre que le contrat en cours
            ObjRec.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID IN (SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & ContractID_AssDegel & ") AND ContractID<>" & ContractID_AssDegel & ")")
            ' DISTINCT over the cards of those contracts keeps each card once in this list.
            While Not ObjRec.EoF
                Col_FEoCSoFE.Add(ObjRec.Fields.Item("InsID").Value)
                ObjRec.MoveNext()
            End While


            '[Debut Mise à jour de C. service historisé mais non encore créé]
            SBOTools.AddLog("DegelContrat_Validation : Délinkage des FE", 4)
            ' Loads the contract, keeps its old end date for the undo record and applies an
            ' optional new end date. The date goes to the header, to U_IXVINOR_FINCTR and to every
            ' line, so header and lines stay aligned.
            If Not oCSService.GetByKey(CInt(ContractID_AssDegel)) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Impossible d'accéder au contrat de service numéro " + ContractID_AssDegel.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            Else
                InfosCS.Add("DateFin", oCSService.EndDate)
                If SBOTools.GetValEditText(pFormUID, "DateFIN").ToString.Trim <> "" Then
                    oCSService.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))
                    oCSService.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "DateFIN"))

                    ' Each line's end date is set from the header's new end date.
                    For i As Integer = 0 To oCSService.Lines.Count - 1
                        oCSService.Lines.SetCurrentLine(i)
                        oCSService.Lines.EndDate = oCSService.EndDate
                    Next

                End If

                ' Any failing Update below follows the same pattern: report the error, roll back,
                ' log and leave.
                If oCSService.Update() <> 0 Then
                    SBOcomp.GetLastError(erreur, msgErreur)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de dégeler le contrat de service de location ! Err#" + erreur.ToString() + ":" + msgErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                Else
                    SBOTools.AddLog("DegelContrat_Validation : Mise à jour du contrat effectuée", 5)

                End If
            End If

            '*** is mise à jour des client des FE concernées
            For Each InsID In Col_FE
                ' Every card is unlinked before customers change and relinked once contracts are
                ' updated; the first failed unlink rolls back all earlier changes.
                If Not SBOTools.UnLinkCustomerEquipmentCard(InsID) Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Erreur lors du UnLink de la FE " + InsID.ToString + " : " + SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
                Col_FE_UnLinked.Add(InsID)
            Next
            '[Fin Mise à jour de C. de service historisé mais non encore créé]
            SBOTools.AddLog("DegelContrat_Validation : Mise à jour du status du contrat à approuvé", 4)
            '*** MAJ du client du contrat ****
            If Not oCSService.GetByKey(CInt(ContractID_AssDegel)) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Impossible d'accéder au contrat de service numéro " + ContractID_AssDegel.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub
            End If
            oCSService.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
            oCSService.CustomerCode = CSoldCardCode
            If oCSService.Update() <> 0 Then
                SBOcomp.GetLastError(erreur, msgErreur)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de dégeler le contrat de service de location ! Err#" + erreur.ToString() + ":" + msgErreur, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                Exit Sub

            End If


            SBOTools.AddLog("DegelContrat_Validation : Mise à jour du contrat effectuée", 5)

            SBOTools.AddLog("DegelContrat_Validation : Affectation des FE au nouveau Client", 4)

            ' After each card update the transaction state is checked, since a failed UpdateFE has
            ' already rolled back. The undo record then picks up the event row just written for
            ' that card.
            For Each InsID In Col_FE
                frmAssistantDeGelContrat_UpdateFE(CStr(InsID), CSoldCardCode, pFormUID, InfosFE)
                If Not SBOTools.InTransaction Then Exit Sub
                EvtAnnuDegel.AddLastEvtFE()
            Next


            SBOTools.AddLog("DegelContrat_Validation : Traitement des FE des CS des FE associées au CS (affectation au nouveau client )", 4)
            For Each InsID In Col_FEoCSoFE
                ' Cards already handled as part of this contract are skipped, so each card is
                ' reassigned and logged once.
                If Not Col_FE.Contains(CStr(InsID)) Then
                    frmAssistantDeGelContrat_UpdateFE(CStr(InsID), CSoldCardCode, pFormUID, InfosFE)
                    If Not SBOTools.InTransaction Then Exit Sub
                    EvtAnnuDegel.AddLastEvtFE()
                End If
            Next
            ' Old card values (first call per card) and the old end date are handed to the undo
            ' record.
            EvtAnnuDegel.setinfosFE(InfosFE)

            '*** sauvegarde des informations du CS avant la création du nouveau CS
            EvtAnnuDegel.setinfosCS(InfosCS)
            ' Alert text and date from the form are stored on the contract's row in the contract
            ' service table.
            ObjRec.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" & Objets.StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteTex"), False) & "' , U_AlerteDate='" & Objets.StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteDat"), False) & "' where Code='" & ContractID_AssDegel.ToString & "'")

            '*** Pour les contrats autres que celui à modifier associés au FE qui sont dégelés on les modifie pour qu'ils suivent la FE
            SBOTools.AddLog("DegelContrat_Validation : Modification des contrats de ces FE", 4)
            For Each ContratID In Col_CSoFE
                SBOTools.AddLog("DegelContrat_Validation : Modification du contrat " + ContratID.ToString, 4)
                ' A contract that cannot be loaded is skipped silently. The Update result is
                ' ignored, and failure is detected through GetLastErrorCode instead.
                If oCSService.GetByKey(ContratID) Then
                    oCSService.CustomerCode = CSoldCardCode
                    oCSService.Update()
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Impossible de modifier le contrat " & ContratID.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                        Exit Sub
                    Else
                        SBOTools.AddLog("DegelContrat_Validation : Modification du contrat " + ContratID.ToString + " effectuée", 4)
                    End If

                End If
            Next

            '[Debut Mise à jour de C. de service historisé avec nouvelle date de modif et nouveau document]
            SBOTools.AddLog("DegelContrat_Validation : Relinkage des FE", 4)
            For Each InsID In Col_FE
                ' Relinks each card in the same order as the unlink; a failure rolls back the
                ' whole operation.
                If Not SBOTools.ReLinkCustomerEquipmentCard(InsID) Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : Echec lors du relinkage de la FE " & InsID.ToString & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                End If
            Next

            ListeDevisMAJ = New System.Collections.Hashtable

            '*** Modif du devis modèle
            SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle", 4)
            ' Reads the model quotation number of this contract from the contract service table
            ' and updates that quotation.
            ObjRec.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractID_AssDegel)
            While Not ObjRec.EoF
                ancientDevis = CType(ObjRec.Fields.Item("U_NUMDEVIS").Value, String)
                EvtAnnuDegel.AncienDevis = ancientDevis

                '*** Récupération du nouveau docentry du devis modèle

                Dim docEntryDevisModele As Integer
                ' Converts the stored document number into the DocEntry of the model quotation for
                ' this contract.
                docEntryDevisModele = GetDocEntryDevisModele(ancientDevis, CInt(ContractID_AssDegel), "")
                ' The quotation's address, site, customer, date and market before the change are
                ' stored for the undo record.
                ObjRec2.DoQuery("select Address2, U_IXVINOR_Chantier,CardCode,DocDate, U_MARCHE from OQUT where DocEntry=" & docEntryDevisModele.ToString)
                If Not ObjRec2.EoF Then
                    InfosDevisModele.Add("Address2", ObjRec2.Fields.Item(0).Value.ToString)
                    InfosDevisModele.Add("U_IXVINOR_Chantier", ObjRec2.Fields.Item(1).Value.ToString)
                    InfosDevisModele.Add("CardCode", ObjRec2.Fields.Item(2).Value.ToString)
                    InfosDevisModele.Add("DocDate", ObjRec2.Fields.Item(3).Value)
                    InfosDevisModele.Add("U_MARCHE", ObjRec2.Fields.Item(4).Value.ToString)
                End If

                EvtAnnuDegel.InfosDevis = InfosDevisModele

                ' Moves the quotation to the new customer, agence and site name. The returned
                ' DocEntry is used from here on as the quotation to work on.
                nouveauDevis = CInt(SBOTools.QuotationSuperUpdate_ByDocEntry(CStr(docEntryDevisModele), CSoldCardCode, True, True, SBOTools.GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", SBOTools.GetValEditText(pFormUID, "tNom"), GetSoucheDevisModele("U_Souche"), True, False, "", ""))

                ' Holds the document number of the quotation returned above; an empty value means
                ' the update failed.
                AncienDevisModele = CStr(GetDocNumDevisModele(nouveauDevis))

                If AncienDevisModele = "" Then
                    SBOTools.SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub

                ElseIf Not UpdateQuotationLineChantierByDocEntry(nouveauDevis) Then
                    SBOTools.SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
                    Exit Sub
                Else
                    ' When the quotation's number changed, the contract row is pointed at the new
                    ' one: 1200 becoming 1350 stores U_NUMDEVIS = 1350.
                    If AncienDevisModele <> ancientDevis Then
                        SBOTools.AddLog("DegelContrat_Validation : Devis " & ancientDevis & " devenu " & AncienDevisModele, 5)
                        '*** Test Modification du devis modèle créer un devis ou modifier une copie
                        ObjRec2.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" + Objets.StrClean(AncienDevisModele, False) + " WHERE Code=" + ObjRec.Fields.Item("Code").Value.ToString)
                        SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle : nouveau devis créé", 4)
                    Else
                        SBOTools.AddLog("DegelContrat_Validation : Modification du devis modèle : ancien devis conservé", 4)
                    End If
                    ' The market from the form is written straight to the quotation, whichever
                    ' branch above was taken.
                    ObjRec2.DoQuery("UPDATE OQUT SET U_MARCHE ='" & Objets.StrClean(newMarche, False) & "' where DocEntry=" & nouveauDevis.ToString & "")

                    ' Only quotations with a confirmed change of market are queued to be opened
                    ' for a price review after commit.
                    If isMarchePrixModBloque Then
                        ListeDevisMAJ.Add(nouveauDevis.ToString, "Contrat n°" & ContractID_AssDegel)
                    End If
                End If
                ObjRec.MoveNext()
            End While
            '[Fin Mise à jour de C. de service historisé avec nouvelle date de modif et nouveau document]

            SBOTools.AddLog("DegelContrat_Validation : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
            ' Contract event row built like the card events: code = max(code)+1, or '0' on an
            ' empty table, with the contract's customer, which is now the one from the form.
            message = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " + ContractID_AssDegel + ", "
            message = message + "'" + Objets.StrClean(oCSService.CustomerCode, False) + "', "
            message = message + "'" + DateTime.Now.ToString("yyyyMMdd") + "',"
            message = message + "'" + DateTime.Now.ToString("HHmm") + "',"
            message = message + "4,"
            message = message + "'" + CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date).ToString("yyyyMMdd") + "',"
            message = message + "'" + Objets.StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) + "',"
            message = message + "'',"
            message = message + "'',"
            message = message + "'',"
            message = message + "'" + Objets.StrClean(SBOcomp.UserName, False) + "',"
            message = message + "'" + Objets.StrClean(My.Computer.Name, False) + "'"
            message = message + " FROM [@IXVINOR_NORNEFEN_EVTCS]"
            SBOTools.AddLog("DegelContrat_Validation : " & message, 6)
            ObjRec2.DoQuery(message)

            ' The contract event just written is added to the undo record before it is saved.
            EvtAnnuDegel.AddLastEvtCS()

            frmSelectionModeleContrat.ResetParam()

            ' Save returns the operation number, which is kept in the module field and attached to
            ' the activity before the commit.
            frmAssistantDegelContrat_NumOp = CStr(EvtAnnuDegel.Save)
            UpdateActivity(pFormUID, CInt(frmAssistantDegelContrat_NumOp))

            ' Commits everything done since StartTransaction. The steps after this are outside the
            ' transaction, so a failure there reaches the catch with nothing left to roll back.
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            ' Runs after commit on the contract's model quotation.
            UpdateDevisModeleContractID(CInt(ContractID_AssDegel))
            If isMarchePrixModBloque Then
                SBOapp.MessageBox("Le dégel du contrat a été effectué sur un marché différent. Veuillez vérifier les prix du devis modèle.")
                ' Opens each queued quotation for a price review and keeps the forms for the
                ' amendment document.
                For Each keyDevis As String In ListeDevisMAJ.Keys
                    Col_Devis_MAJ_Contract.Add(frmDevis.OpenDevisUpdateByDocEntry(keyDevis, CStr(ListeDevisMAJ(keyDevis))))
                Next
            End If

            SBOTools.AddLog("DegelContrat_Validation : Proposition d'édition de document", 5)
            ' Optional amendment document, passed the new customer, the operation number, the
            ' contract and the quotation forms to update.
            If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant de Dégel de Contrat""?", 1, "Oui", "Non") = 1 Then
                SBOTools.AddLog("DegelContrat_Validation : Edition du document Avenant de dégel du contrat.", 4)
                frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = Col_Devis_MAJ_Contract
                frmSelectionModeleContrat.CardCode = CSoldCardCode
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Degel"
                frmSelectionModeleContrat.Operation = EvtAnnuDegel.NumOperation
                frmSelectionModeleContrat.insID = Nothing
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.ContractID = CInt(ContractID_AssDegel)
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If
            SBOTools.AddLog("DegelContrat_Validation : Correction des appels de service", 4)
            ' A failure here is only reported; the contract stays reactivated because the
            ' transaction is already committed.
            If Not SBOTools.CorrectServiceContractNextKey() Then

                SBOTools.SetStatusBarMessage("NorneFen : " + SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("Le degel du contrat a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.")

            Else
                SBOTools.SetStatusBarMessage("NorneFen : Degel du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Degel du contrat effectué.")
            End If
            '[Fin Traitement de création de l'EVT et devis]
            SBOTools.AddLog("DegelContrat_Validation : Fermeture de l'assistant.", 4)
            oForm.Close()
        Catch ex As Exception
            ' Rolls back only when a transaction is still open, since early exits and UpdateFE may
            ' already have ended it.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDeGelContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            SBOTools.AddLog("frmAssistantDeGelContrat_Validation : RollBack effectué", 3)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Opens a new instance of the wizard. It gives the form a unique uid and loads its XML
    ''' definition with image paths pointed at AppPath, then applies saved settings. It then fills
    ''' the market list (with an empty "Aucun" entry), defaults the date to the first of the current
    ''' month, lists the contracts, disables the buttons and shows pane 1.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_Load()
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' Three letters after "MG2S_FAs", so that the sites form recognises this wizard when it
            ' hands a new site back.
            Dim strNewUniqueId As String = "MG2S_FAsDGE" & IXVINOR_FAssDegel_Count.ToString
            IXVINOR_FAssDegel_Count += 1

            oXmlDoc.Load(AppPath & "frmAssDGEL.srf")
            ' Every occurrence of the image folder written in the form file is replaced with
            ' AppPath, so pictures load from the application folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The uid in the XML must be replaced before loading; each open wizard is then found
            ' through SBOforms by this uid.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                SBOTools.UI.ComboBox.LoadValidValuesByInLine(.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)
                ' DateSerial with day 1 gives the first of the current month, written as ddMMyyyy:
                ' any day in March gives "01", then "03", then the year. It matches the
                ' first-of-month rule checked during validation.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateSerial(Now.Year, Now.Month, 1), "ddMMyyyy")
                frmAssistantDegelContrat_LoadSelect(strNewUniqueId)
                ' Next stays disabled until a row is selected. Previous and site creation stay
                ' disabled until pane 2 is reached or a customer is chosen.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .Items.Item("bCreerCh").Enabled = False
                .PaneLevel = 1
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the frozen contracts again, those holding the serial typed in numserie, sorted on the
    ''' pressed column.
    ''' </summary>
    Public Sub frmAssistantDegelContrat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantDegelContrat_ReqSql
            ' Serial filter typed in numserie; blank lists every contract of the base query.
            Dim Filtre As String = SBOTools.GetValEditText(pFormUID, "numserie").Trim
            ' Matches any contract with a line whose internal serial contains the text, with
            ' wildcards on both sides, so "AB" matches "X-AB-7".
            If Filtre <> "" Then Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & Objets.StrClean(Filtre, False) & "%')"
            ' The pressed column uid is wrapped in brackets, with any closing bracket doubled so
            ' it stays one identifier. Grid columns carry the query's aliases, so the ORDER BY
            ' uses names such as [Code Client].
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' Reloading the grid drops the selection, so Next is disabled until a row is picked
            ' again.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDegelContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
End Module
