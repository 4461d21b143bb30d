' Runs a two-pane SAP Business One wizard that extends a rental or maintenance service contract to
' a new end date. _Load builds the form from frmAssPRL.srf, fills its combos and lists contracts
' through LoadSelect, and ItemEvent then routes grid presses, header sorting, filtering and the
' Suivant/Précédent buttons. The form's TypeEx chooses the contract query and, on the last pane,
' whether Validation or ValidationCD runs. Validation checks card deals against the motive, may
' split the contract through ScindeContrat, then extends end dates, logs an event, reworks
' quotations and records the operation inside one transaction. ValidationCD extends in place and
' can prefill a document from the contract's cards.
Imports MG2S_ClassLib
Imports MG2S_SBOClass

Partial Module frmAssistantProlongeContrat
    ''' <summary>
    ''' Suffix for the form UID built in _Load: it is read, then incremented, so the first wizard is
    ''' "MG2S_FAsPRL0", the next "MG2S_FAsPRL1", and two open wizards never share a UID.
    ''' </summary>
    Public IXVINOR_FAssPRL_Count As Integer
    Public frmAssistantProlongeContrat_NumDoc As String
    Public frmAssistantProlongeContrat_CardCode As String
    Public frmAssistantProlongeContrat_TypeDocSource As String
    ''' <summary>
    ''' Receives the operation number returned by _obj.Save() in Validation, and is then passed to
    ''' UpdateActivity. ValidationCD does not set it.
    ''' </summary>
    Public frmAssistantProlongeContrat_NumOp As Integer
    ''' <summary>
    ''' Number of panes. bSuivant_Click compares PaneLevel with it: below it, Suivant only moves
    ''' forward a pane; at it, Suivant asks for confirmation and validates. With 2, pane 1 is
    ''' contract choice and pane 2 is the last one.
    ''' </summary>
    Public frmAssistantProlongeContrat_NbEcran As Integer = 2
    ''' <summary>
    ''' The three queries differ only in the U_TypeLoc filter: L, then C/P, then A/E/empty/NULL. All
    ''' of them exclude any contract holding an equipment card flagged U_IXVINOR_DmdRestitu='Y'.
    ''' Column 0 must stay ContractID and column 1 CstmrCode, because the handlers read grid values
    ''' by those positions.
    ''' </summary>
    Public frmAssistantProlongeContrat_ReqSqlLD As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND OCTR.CntrcType='S' AND Status='A' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"
    ''' <summary>
    ''' Each query ends with a WHERE clause and no ORDER BY, which bFiltre_Click relies on when it
    ''' appends an "AND ContractID IN (...)" condition and then an ORDER BY.
    ''' </summary>
    Public frmAssistantProlongeContrat_ReqSqlCD As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND OCTR.CntrcType='S' AND Status='A' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y') and (U_TypeLoc='C' OR U_TypeLoc='P')"
    Public frmAssistantProlongeContrat_ReqSqlCE As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND OCTR.CntrcType='S' AND Status='A' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E' OR OCTR.U_TypeLoc='' OR OCTR.U_TypeLoc IS NULL) and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ''' <summary>
    ''' Dispatches the wizard's UI events by event type and item UID. pBubbleEvent is left untouched
    ''' here, so SAP's own handling of every event goes on after these handlers.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Dim _ItemActive As String = pEvent.ItemUID
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        ' A press on the grid covers both a header click (re-sort) and a row click
                        ' (select a contract); gSelection_ItemPressed tells them apart by
                        ' pEvent.Row.
                        frmAssistantProlongeContrat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantProlongeContrat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantProlongeContrat_bPrecedent_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    ' Nothing for pOrderBy means the filtered list comes back in the query's own
                    ' order, without an ORDER BY.
                    Case "bfiltrer"
                        frmAssistantProlongeContrat_bFiltre_Click(pFormUID, Nothing)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click acts as Suivant only once Suivant is enabled, which
                ' gSelection_ItemPressed does after a row is selected, so it cannot reach
                ' validation with no contract chosen.
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        frmAssistantProlongeContrat_bSuivant_Click(pFormUID)
                    End If
                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form layout under "NorneFen"; _Load reads the same settings back
                ' through FormXMLLoadSettings before the form is created.
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
        End Select
    End Sub

    ''' <summary>
    ''' Fills gSelection with the query matching the form type: MG2S_FAssPRL uses the long-rental
    ''' list, MG2S_FAssPRLE the maintenance list and MG2S_FAssPRLC the spot-rental list. For any
    ''' other type the grid is not queried.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_LoadSelect(ByVal pFormUID As String)
        Dim [Type] As String

        Try
            [Type] = SBOforms.Item(pFormUID).TypeEx
            Select Case [Type]
                Case "MG2S_FAssPRL"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlLD)
                Case "MG2S_FAssPRLE"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlCE)
                Case "MG2S_FAssPRLC"
                    CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantProlongeContrat_ReqSqlCD)
            End Select

        Catch ex As Exception
            ' Errors go only to the status bar; the wizard stays open with whatever the grid held
            ' before.
            SBOTools.SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub frmAssistantProlongeContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oEditText As SAPbouiCOM.EditText
        Dim oRs As SAPbobsCOM.Recordset

        Try
            ' Recordset used further down to read the contract's row in @IXVINOR_ContratService.
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            Dim oGridSel As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            ' "RowsHeader" is the row-selector column; pressing it skips both sorting and the
            ' manual selection below, so only the enable/disable and info steps run.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is the header. The column's UID is passed as the sort key, so pressing
                ' the "Du" header reloads the list with " ORDER BY [Du]"; bFiltre_Click also
                ' disables Suivant.
                If pEvent.Row = -1 Then   'Click on column Header.
                    frmAssistantProlongeContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing before adding keeps exactly one selected row, which every later
                    ' reader takes as item 0 of SelectedRows.
                    oGridSel.Rows.SelectedRows.Clear()
                    oGridSel.Rows.SelectedRows.Add(pEvent.Row)
                    ' GetDataTableRowIndex maps the visible row to its DataTable row, which
                    ' differs once the grid is sorted; column 1 is CstmrCode, as set by the
                    ' queries.
                    ShowContratsConditionsSpecifics(CStr(oGridSel.DataTable.GetValue(1, oGridSel.GetDataTableRowIndex(pEvent.Row))))
                End If
            End If

            ' After a header click the reloaded grid may have no selection, so Suivant is switched
            ' off again until a row is picked.
            If oGridSel.Rows.SelectedRows.Count > 0 Then
                oForm.Items.Item("bSuivant").Enabled = True
                ' Spot-rental forms hide gSelFE (see _Load), so their card list is not loaded.
                If oForm.TypeEx <> "MG2S_FAssPRLC" Then
                    frmAssistantProlongeContrat_LoadFE(pFormUID)
                End If
                '
                oForm.DataSources.UserDataSources.Item("Date").Value = Format(oGridSel.DataTable.GetValue("Au", oGridSel.GetDataTableRowIndex(pEvent.Row)), "ddMMyyyy")
            Else
                oForm.Items.Item("bSuivant").Enabled = False
            End If

            oGridSel = oForm.Items.Item("gSelection").Specific
            With oGridSel.Rows.SelectedRows
                oEditText = SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
                If .Count Then
                    ' Column 0 is ContractID; CInt needs the value to be numeric, which
                    ' OCTR.ContractID is.
                    oEditText.Value = GetInfosContrat(CInt(oGridSel.DataTable.GetValue(0, .Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))

                    If oForm.TypeEx <> "MG2S_FAssPRLC" Then
                        ' The contract's extension row is keyed by the contract ID as a string.
                        ' Its stored frequency preselects cFrequUnit by value (one of J, S, M, A
                        ' added in _Load) and FreqQte; Validation later compares the form against
                        ' these same stored values to detect a changed frequency.
                        oRs.DoQuery("select * from [@IXVINOR_ContratService] where code='" & oGridSel.DataTable.GetValue(0, .Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString & "'")
                        If Not oRs.EoF Then
                            oCombo = CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox)
                            oCombo.Select(oRs.Fields.Item("U_FrequUnite").Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FreqQte").Value = CStr(oRs.Fields.Item("U_FrequQte").Value)
                        End If
                    End If

                    SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
                Else
                    ' With no selection the info text is emptied, focus goes to the serial filter
                    ' field numserie, and tInfos is hidden.
                    oEditText.Value = String.Empty
                    SBOApp.Forms.Item(pFormUID).Items.Item("numserie").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    SBOApp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
                End If
            End With

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub frmAssistantProlongeContrat_bSuivant_Click(ByVal pFormUID As String)
        Dim _NumContrat As String

        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelRows As SAPbouiCOM.SelectedRows

        ' Any Suivant press makes going back possible, whatever pane it leaves.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        ' With NbEcran = 2: on pane 1 the form moves to pane 2 and the button reads "Terminer"; on
        ' pane 2 the same button asks for confirmation and runs validation.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantProlongeContrat_NbEcran Then   ' 1ere fenetre 
            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantProlongeContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else    'Ecran suivant
            _NumContrat = "Confirmez-vous la prolongation du contrat "
            oGrid = SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            oSelRows = oGrid.Rows.SelectedRows
            ' Builds e.g. "Confirmez-vous la prolongation du contrat n°1234 ?" from column 0 of
            ' the first selected row; Suivant is only enabled once a row is selected, so item 0
            ' exists.
            _NumContrat = _NumContrat & "n°" & oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & " ?"

            ' MessageBox returns 1 for the first button, "Oui"; any other answer leaves the wizard
            ' on its last pane with nothing written.
            If SBOApp.MessageBox(_NumContrat, 1, "Oui", "Non", "") = 1 Then
                ' Spot rentals take the in-place path ValidationCD; long rental and maintenance
                ' take Validation, which handles cards, splits and quotations.
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssPRLC" Then
                    frmAssistantProlongeContrat_ValidationCD(pFormUID)
                Else
                    frmAssistantProlongeContrat_Validation(pFormUID)
                End If
            End If
        End If
    End Sub

    Public Sub frmAssistantProlongeContrat_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            ' Going back always leaves the last pane, so the caption returns to "Suivant" and the
            ' next press moves forward instead of validating.
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            ' Précédent is disabled on pane 1 because there is no earlier pane.
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If

    End Sub

    Public Function IsOKCoherenceDateFinContrat(ByVal pContractID As String) As Boolean
        ' The contract counts as coherent when GetSelect yields "" for a query that only returns
        ' the contract if one of its CTR1 lines has an EndDate different from the OCTR header's.
        ' The ID goes into the SQL unquoted, so it must be numeric.
        Return SBOTools.GetSelect("SELECT T0.ContractID FROM OCTR T0 INNER JOIN CTR1 T1 ON T1.ContractID=T0.ContractID WHERE T0.ContractID=" & StrClean(pContractID, False) & " AND T1.EndDate<>T0.EndDate") = ""
    End Function

    Public Sub EnsureCoherenceDateFinContrat(ByVal pContractID As String, ByVal pContractDeService As SAPbobsCOM.ServiceContracts, Optional ByVal pPrefixeLog As String = "")
        ' Contexte :  Sur le contrat 39783, la date de fin de contrat dans l'entête est antérieure aux dates de fin de ligne :
        '
        '   T0.EndDate    =20230615
        '   T1.LineNum=0, T1.EndDate=20230931
        '   T1.LineNum=1, T1.EndDate=20230931
        '
        ' En focntionnel on ne doit jamais avoir de date de fin plus tardive dans les lignes. Donc l'entête doit remonter
        ' jusqu'à la plus lointaine date de fin de ligne.
        '
        ' Il semble que cela arrive rarement, sur une indemnisation pour le moment. En pratique, on a déjà eu à le corriger
        ' manuellement sur le contrat 35328.
        '
        ' Explication probable :
        ' frmAssistantIndemnisation_Validation alterne les mises à jour de contrat de service et de FE. On peut penser
        ' que la date de fin de contrat ne soit pas redescendue en cas d'erreur SAP ou d'exception non gérée pendant
        ' la mise à jour des FE.

        Dim nbTentatives As Integer = 0
        ' At most three extra Update calls; a mismatch still present after the third is only
        ' logged and the method returns normally, so callers do not learn the outcome.
        Dim nbTentativesMax As Integer = 3

        If pPrefixeLog <> "" Then
            ' Gives log lines such as "ProlongeContrat_Validation : La mise à jour ..."; with an
            ' empty prefix the message starts directly.
            pPrefixeLog = pPrefixeLog & " : "
        End If

        ' 3 tentatives possibles healing the OCTR.
        Dim Ok As Boolean = IsOKCoherenceDateFinContrat(pContractID)
        ' Each try re-sends the same already-loaded object, not a fresh read of the contract.
        ' Example: a mismatch that never clears gives three Update calls, three level-1 log lines
        ' and ends with nbTentatives = 3.
        While Not Ok And nbTentatives < nbTentativesMax
            nbTentatives = nbTentatives + 1
            ' Str puts a leading space before positive numbers, so the log shows "( 1/ 3)" rather
            ' than "(1/3)".
            SBOTools.AddLog(pPrefixeLog & "La mise à jour du contrat " & pContractID & " a échoué : Les date de fin de contrat sont différentes entre les lignes et l'entête. Nouvelle tentative (" & Str(nbTentatives) & "/" & Str(nbTentativesMax) & ")...", 1)
            Try
                ' A nonzero return is a DI API failure, whose description is read right away
                ' before another call can overwrite it.
                If pContractDeService.Update() <> 0 Then
                    SBOTools.AddLog(pPrefixeLog & "La mise à jour du contrat " & pContractID & " a échoué parceque les date de fin de contrat sont différentes entre les lignes et l'entête, et la nouvelle tentative a généré l'erreur DI API suivante : " & SBOComp.GetLastErrorDescription, 0)
                End If

            Catch ex As Exception
                SBOTools.AddLog(pPrefixeLog & "La mise à jour du contrat " & pContractID & " a échoué parceque les date de fin de contrat sont différentes entre les lignes et l'entête, et la nouvelle tentative a généré l'exception " & ex.Message, 0)
            End Try
            ' Re-checked after every try, whether Update succeeded, failed or threw.
            Ok = IsOKCoherenceDateFinContrat(pContractID)
        End While
    End Sub

    Public Sub frmAssistantProlongeContrat_Validation(ByVal pFormUID As String)
        Dim message As String = ""
        Dim motif As String = ""
        Dim newContractStatus As Integer
        Dim NewContractID As String

        Dim ContractDeService As SAPbobsCOM.ServiceContracts
        Dim oRs As SAPbobsCOM.Recordset
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGridSel As SAPbouiCOM.Grid
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelRows As SAPbouiCOM.SelectedRows
        Dim dateFinNouvelle As Date
        Dim dev_Old As String
        Dim devis As String
        Dim ListeOfFrmDevisToUpdate As New Collection

        Dim indexRow As Integer = 0

        Dim _obj As Object
        Dim _desc As String
        ' _obj collects every contract and card touched plus the values replaced, and Save returns
        ' the operation number. MG2S_FAssPRL uses the LD class; any other type reaching here
        ' (maintenance, since spot rentals go to ValidationCD) uses the CE class. Members are
        ' late-bound on Object.
        If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssPRL" Then
            _obj = New clsAnnulProlongationLD()
            _desc = "de location"
        Else
            _obj = New clsAnnulProlongationCE()
            _desc = "d'entretien"
        End If

        ' Every check up to StartTransaction exits without writing, so those exits need no
        ' rollback.
        Try
            SBOTools.AddLog("ProlongeContrat_Validation : Début", 3)

            ContractDeService = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oForm = SBOforms.Item(pFormUID)
            oItems = oForm.Items
            oGrid = oItems.Item("gSelection").Specific

            'Récupération des variables
            Dim oGridFE As SAPbouiCOM.Grid = oItems.Item("gSelFE").Specific
            'Vérifie si une FE est sélectionnée
            If oGridFE.Rows.SelectedRows.Count < 1 Then
                ' At least one card of the contract must be ticked in gSelFE; the extension
                ' applies only to ticked cards.
                SBOTools.AddLog("ProlongeContrat_Validation : Pas de FE sélectionnées, Abandon de la prolongation", 4)
                SBOApp.MessageBox("Veuillez sélectionner au moins une fiche équipement à prolonger", 1, "Ok", "", "")
                Exit Sub
            End If

            ' An empty date is refused here, before DStr2Date ever parses it.
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("ProlongeContrat_Validation : Date d'opération non valide", 4)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub    'Message d'erreur : Veuillez renseigner la date d'opération
            End If

            'Informations contrat
            Dim NumContrat As String = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
            ' NumContrat is the first selected row in selection order; gSelection_ItemPressed
            ' keeps a single row selected when rows are clicked.
            _obj.ContractID = NumContrat

            ' Loads the current header to compare its end date; NumContrat is converted implicitly
            ' to the key.
            If Not ContractDeService.GetByKey(NumContrat) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_Validation : Impossible d'accéder au contrat de service numéro " & NumContrat.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            'Passage de la date de fin du contrat avec message de confirmation si l'ancienne est depassé par rapport a la nouvelle
            If ContractDeService.EndDate > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date")) Then
                If SBOApp.MessageBox("La nouvelle date de fin de contrat est inférieure à la date actuelle. Etes-vous sûr?", 1, "Oui", "Non", "") <> 1 Then
                    Exit Sub
                End If
            End If

            'Test la présence d'un appel de service en cours sur ce contrat.
            If checkServicesCallsOnCS(NumContrat.ToString) Then
                SBOTools.AddLog("ProlongeContrat_Validation : Validation impossible, un appel de service existe sur ce contrat (" & NumContrat.ToString & ")", 4)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok", "", "")
                Exit Sub
            End If

            ' Motif de prolongation
            Dim MotifContrat As String = oForm.Items.Item("cMotif").Specific.Value

            ' Engagement des FE
            Dim ListeFEs As String = ""
            Dim Deal As String = ""

            ' Column 0 of gSelFE is InsID. Example: rows 0 and 2 ticked with InsID 101 and 103
            ' give "101, 103, ", trimmed to "101, 103" for the IN list.
            For i As Integer = 0 To oGridFE.Rows.Count - 1
                If oGridFE.Rows.IsSelected(i) Then
                    ListeFEs = ListeFEs & oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(i)).ToString & ", "
                End If
            Next

            If ListeFEs.EndsWith(", ") Then
                ListeFEs = ListeFEs.Substring(0, ListeFEs.Length - 2)
            End If

            SBOTools.AddLog("ProlongeContrat_Validation : Vérification engagements FE " & ListeFEs, 4)
            ' One DISTINCT row per deal value among the ticked cards; two or more rows mean
            ' differing deals and the operation stops. A mix of NULL and empty-string deals gives
            ' two rows and is refused as well.
            oRs.DoQuery("SELECT DISTINCT(U_IXVINOR_Deal) FROM OINS WHERE InsID IN (" & ListeFEs & ")")
            If oRs.RecordCount > 1 Then
                SBOTools.AddLog("ProlongeContrat_Validation : Des FE ont des engagements différents.", 4)
                SBOApp.MessageBox("Des FE ont des engagements différents. Les FE doivent avoir toutes le même engagement (ou pas d'engagement)", 1, "Ok", "", "")
                Exit Sub
            End If
            If oRs.RecordCount > 0 Then
                ' With exactly one distinct value, Deal takes it; with no row it stays "".
                Deal = CStr(oRs.Fields.Item(0).Value)
            End If

            ' When the cards carry a deal, or the chosen motive starts with "DEAL", the motive
            ' code must equal the deal exactly. Example: deal "DEAL24" with motive "DEAL24"
            ' passes; deal "DEAL24" with no motive, or no deal with motive "DEAL24", is refused.
            If Deal <> "" OrElse MotifContrat.StartsWith("DEAL") Then
                If Deal <> MotifContrat Then
                    SBOTools.AddLog("ProlongeContrat_Validation : Engagement FE différent du motif de prolongation", 4)
                    SBOApp.MessageBox("Le motif de prolongation " & MotifContrat & " ne correspond pas à l'engagement FE " & Deal, 1, "Ok", "", "")
                    Exit Sub
                End If
            End If

            'Liste des lignes du contrat de service
            '=======================================
            _obj.AddElements(NumContrat, clsAnnulation.enTypeElement.ContratDeService)

            ' Registers every contract that shares a card with this one, and each of those cards,
            ' so _obj covers contracts besides the one being extended; a card on several contracts
            ' appears once per row.
            oRs.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & NumContrat & ")")
            While Not oRs.EoF
                _obj.AddElements(oRs.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                _obj.AddElements(oRs.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                oRs.MoveNext()
            End While

            ' From here every exit must roll back: each failure branch calls EndTransaction with
            ' wf_RollBack, and the Catch rolls back when SBOTools.InTransaction is still set.
            SBOTools.StartTransaction("")
            '=======================================================================================================
            '1ere étape : Scindage du contrat de service
            '=======================================================================================================
            '   Créer un nouveau contrat avec date de debut( entete et ligne ) = a la date de debut de début du contrat d'origine
            '   Date de fin de contrat (entête et ligne) 
            '      Ligne principale du contrat = Date saisie dans le formulaire
            '      Lignes associées (ou liées) à celle du contrat = Date de fin de contrat de l'entête du contrat d'origine
            '------------------------------------------------------------------------------------------
            '       Ajout de la case 'DEAL' dans l'entête si tous est concerné pas scindage

            If oGridFE.Rows.Count <> oGridFE.Rows.SelectedRows.Count Then
                ' Only part of the cards is ticked, so the contract is split: ticked InsIDs go in
                ' one list and the others in another, and the contract ID ScindeContrat returns is
                ' the one extended below.
                NewContractID = frmAssistantProlongeContrat_ScindeContrat(pFormUID)
                _obj.NewContractID = NewContractID

            Else
                ' Every card is ticked, so no split happens and the original contract itself is
                ' extended.
                NewContractID = NumContrat
            End If

            ' "" comes from frmAssistantProlongeContrat_ScindeContrat when the split threw; the
            ' transaction is rolled back and the form stays open.
            If NewContractID = "" Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                Exit Sub
            End If

            _obj.AddElements(NewContractID, clsAnnulation.enTypeElement.ContratDeService)

            If NumContrat <> NewContractID Then
                SBOTools.AddLog("ProlongeContrat_Validation : Prolongation partielle du contrat " & NumContrat & ". Nouveau Contrat : " & NewContractID, 4)
            End If

            ' The motive is written to each ticked card's U_IXVINOR_MotifPrl. A card that cannot
            ' be read or updated throws, and the Catch rolls back the whole transaction, split
            ' included.
            If MotifContrat <> "" Then
                SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour des FE pour indiquer le motif de prolongation (" & MotifContrat & ").", 4)
                For i As Integer = 0 To oGridFE.Rows.Count - 1
                    If oGridFE.Rows.IsSelected(i) Then
                        SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour de la FE " & oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(i)).ToString & " (Motif prolongation=" & MotifContrat & ")", 5)
                        Dim FE As SAPbobsCOM.CustomerEquipmentCards = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

                        ' InsID from column 0 of the visible row's DataTable row.
                        Dim InsID As Integer = CType(oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(i)), Integer)
                        If FE.GetByKey(InsID) Then
                            FE.UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value = MotifContrat
                        Else
                            Throw New Exception("La modification de la fiche équipement " & InsID.ToString & " a échouée : Impossible d'accéder à la FE : " & SBOComp.GetLastErrorDescription())
                        End If

                        If FE.Update() <> 0 Then
                            Throw New Exception("La modification de la fiche équipement " & InsID.ToString & " a échouée : " & SBOComp.GetLastErrorDescription())
                        End If
                        ' Each card object is released before the next one is created, so one COM
                        ' object is held per loop turn.
                        If System.Runtime.InteropServices.Marshal.IsComObject(FE) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(FE)
                        FE = Nothing
                    End If
                Next
            End If

            '2 eme étape : prolongation du contrat d'origine 
            '=================================================================================================================
            SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour du contrat " & _desc, 4)
            ' Reloads the contract to extend; after a split this is the ID ScindeContrat returned,
            ' not the header read for the checks above.
            If Not ContractDeService.GetByKey(CInt(NewContractID)) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_Validation : Impossible d'accéder au contrat de service numéro " & NumContrat.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                Exit Sub
            End If
            Dim dateFinAncienne As Date
            dateFinAncienne = ContractDeService.EndDate
            ' The end date before extension is kept in _obj and written to U_Date1 of the event
            ' row.
            _obj.DatedeFin = dateFinAncienne

            ' Ancien suivi de renouvellement 
            _obj.AncienSuiviRen = ContractDeService.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value
            '-------------------------------------------------------------------------------
            dateFinNouvelle = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))

            Dim nbLigneCt As Integer
            ' Every line of the reloaded contract gets the new date in the loop below.
            nbLigneCt = ContractDeService.Lines.Count

            SBOTools.AddLog("ProlongeContrat_Validation : ContractId=" & NumContrat.ToString & ", Ancienne date de fin = " & dateFinAncienne.ToString & ", Nouvelle date de fin = " & dateFinNouvelle.ToString & " NbFE=" & nbLigneCt.ToString, 3)

            ' The header, U_IXVINOR_FINCTR and every line all receive the same date. This keeps
            ' header and line end dates equal, which is the condition IsOKCoherenceDateFinContrat
            ' checks after the update.
            ContractDeService.EndDate = dateFinNouvelle
            ' MAJ date de fin de contrat dans l'entete
            ContractDeService.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = dateFinNouvelle
            ' MAJ de suivi de renouvellement a tiret
            ContractDeService.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            For indexRow = 0 To nbLigneCt - 1
                ContractDeService.Lines.SetCurrentLine(indexRow)
                ContractDeService.Lines.EndDate = dateFinNouvelle
            Next

            ' On failure GetLastError fills the error code and text for the status bar, and the
            ' transaction is rolled back.
            If ContractDeService.Update() <> 0 Then
                SBOComp.GetLastError(newContractStatus, message)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de prolonger le contrat de service " & _desc & " ! Err#" & newContractStatus.ToString & ":" & message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                Exit Sub
            Else
                ' Runs only after a successful Update, on the contract just extended, and retries
                ' while header and line end dates differ.
                EnsureCoherenceDateFinContrat(NewContractID, ContractDeService, "ProlongeContrat_Validation")
                SBOTools.AddLog("ProlongeContrat_Validation : Mise à jour du contrat " & _desc & " effectuée", 5)
            End If

            'MAJ du log
            'intégration des valeurs dans l'evenement
            SBOTools.AddLog("ProlongeContrat_Validation : Ajout de l'événement dans IXVINOR_NORNEFEN_EVTCS", 4)
            ' The code is computed in the INSERT itself: codes "1", "2" and "41" give max 41+1 =
            ' "42". An aggregate without GROUP BY yields one row even on an empty table, where max
            ' is NULL and coalesce gives "0".
            Motif = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1,U_Date2, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NumContrat & ", "
            Motif = Motif + "'" & StrClean(ContractDeService.CustomerCode, False) & "', "
            Motif = Motif & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            Motif = Motif & "'" & Format(DateTime.Now, "HHmm") & "',"
            ' Nature 10 is the same value ValidationCD writes for its event.
            Motif = Motif & "10,"
            Motif = Motif & "'" & Format(dateFinAncienne, "yyyyMMdd") & "',"
            ' U_Date2 is the new end date from the Date field; U_Libelle1 is the comment,
            ' U_Libelle2 the motive, U_Libelle3 and U_Libelle4 stay empty.
            Motif = Motif & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            Motif = Motif & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            Motif = Motif & "'" & StrClean(oForm.Items.Item("cMotif").Specific.Value.ToString, False) & "',"
            Motif = Motif & "'',"
            Motif = Motif & "'',"
            Motif = Motif & "'" & StrClean(SBOComp.UserName, False) & "',"
            Motif = Motif & "'" & StrClean(My.Computer.Name, False) & "'"
            Motif = Motif & " FROM [@IXVINOR_NORNEFEN_EVTCS]"

            SBOTools.AddLog("ProlongeContrat_Validation : " & Motif, 6)
            oRs.DoQuery(Motif)

            _obj.AddLastEvtCS()

            'Gestion des devis
            '=================

            If NumContrat = NewContractID Then
                'MODIF 17 01 ==============================================================
                SBOTools.AddLog("ProlongeContrat_Validation : Modification du Devis ; prolongation totale (maj motif prolongation à '" & MotifContrat & "')", 4)
                ' The contract's quotation is found through @IXVINOR_CONTRATSERVICE.U_NumDevis =
                ' OQUT.DocNum plus OQUT.U_IXVINOR_ContractID; when one exists, every line of it
                ' gets the motive. With none, nothing changes.
                oRs.DoQuery("Select T0.U_NumDevis,T1.docentry from [@IXVINOR_CONTRATSERVICE] T0 inner join OQUT T1 on T0.U_NumDevis=T1.DocNum AND T1.U_IXVINOR_ContractID=T0.Code where T0.code='" & NumContrat & "'")
                If Not oRs.EoF Then
                    oRs.DoQuery("UPDATE QUT1 SET U_MG2S_NorneFen_MotPr='" & StrClean(MotifContrat, False) & "' WHERE DocEntry=" & oRs.Fields.Item(1).Value.ToString)
                End If
                '============================================================================================
            Else

                SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis ; prolongation partielle.", 4)
                ' Same quotation lookup on the original contract, for the split case.
                oRs.DoQuery("Select T0.U_NumDevis,T1.docentry from [@IXVINOR_CONTRATSERVICE] T0 inner join OQUT T1 on T0.U_NumDevis=T1.DocNum AND T1.U_IXVINOR_ContractID=T0.Code where T0.code='" & NumContrat & "'")
                If Not oRs.EoF Then

                    Dim Old_DevisNumDoc As String = oRs.Fields.Item(0).Value.ToString
                    _obj.AncienDevis = Old_DevisNumDoc

                    SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Clôture de l'ancien devis (" & Old_DevisNumDoc.ToString & ")", 4)
                    ' The original quotation is closed first; both copies below are then made from
                    ' that closed document.
                    frmDevis.CloseDevis(Old_DevisNumDoc, NumContrat, "", oRs.Fields.Item(1).Value.ToString)

                    'il ne reste plus qu'a le copier
                    'cloture ancien devis et duplication
                    dev_Old = ""
                    If dev_Old = "" Then
                        ' The closed quotation is duplicated twice from the same DocEntry into the
                        ' series given by GetSoucheDevisModele("U_Souche"): the first copy,
                        ' dev_Old, stays with the original contract, the second, devis, goes to
                        ' the new contract.
                        dev_Old = SBOTools.DuplicateClosedQuotations_ByDocEntry(oRs.Fields.Item(1).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                    End If
                    If dev_Old = "" Then
                        ' An empty DocEntry means the copy failed; the whole operation, split
                        ' included, is rolled back.
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de prolonger le contrat de service " & _desc & " ! la modification des devis à échouée : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                        Exit Sub
                    End If
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Devis ancien contrat (DocEntry): " & dev_Old, 4)


                    devis = ""
                    If devis = "" Then
                        devis = SBOTools.DuplicateClosedQuotations_ByDocEntry(oRs.Fields.Item(1).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                    End If

                    If devis = "" Then
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de prolonger le contrat de service " & _desc & " ! la modification des devis à échouée : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
                        Exit Sub
                    End If
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification des Devis : Devis nouveau contrat (DocEntry): " & devis & " : Affectation motif prélèvement '" & MotifContrat & "'", 4)
                    'MODIF 17 01 ==============================================================
                    oRs.DoQuery("UPDATE QUT1 SET U_MG2S_NorneFen_MotPr='" & StrClean(MotifContrat, False) & "' WHERE DocEntry=" & devis.ToString)

                    'modification pour utilisation des RTE sur la partie des articles 19012021
                    SBOTools.AddLog("ProlongeContrat_Validation : Modification des extentions des CS avec les nouveaux devis", 4)
                    ' U_NumDevis stores a DocNum while the copies are known by DocEntry, so each
                    ' UPDATE converts through a subquery on OQUT.
                    oRs.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & dev_Old & "') where code='" & NumContrat.ToString & "'")
                    oRs.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & devis & "') where code='" & NewContractID.ToString & "'")

                    'fin maj 

                    SBOTools.AddLog("ProlongeContrat_Validation : Nouveaux devis générés, il faudra modifier les devis manuellement", 4)
                End If
            End If

            Dim ModifDeviseModele As Boolean = False
            Dim DocEntryDevisModele As String = ""

            ' Only long-rental forms carry a billing frequency to update; maintenance forms skip
            ' this step.
            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssPRL" Then
                SBOTools.AddLog("ProlongeContrat_Validation : Modification de l'extention du CS", 4)
                oRs.DoQuery("select * from [@IXVINOR_CONTRATSERVICE] where code='" & NewContractID & "'")
                If Not oRs.EoF Then
                    'Récupération de la périodicité du contrat d'origine
                    If Not (oRs.Fields.Item("U_FrequUnite").Value = oForm.DataSources.UserDataSources.Item("FreqUnit").ValueEx And oRs.Fields.Item("U_FrequQte").Value = oForm.DataSources.UserDataSources.Item("FreqQte").ValueEx) Then
                        ModifDeviseModele = True
                        DocEntryDevisModele = GetDocEntryDevisModele(CStr(oRs.Fields.Item("U_numDevis").Value), CInt(NewContractID), "")

                        'Alimentation de la périodicité du nouveau contrat avec celle du contrat d'origine
                        _obj.U_FrequQte = oRs.Fields.Item("U_FrequQte").Value.ToString
                        _obj.U_FrequUnite = oRs.Fields.Item("U_FrequUnite").Value.ToString

                        ' Parsed and printed with the invariant culture so the SQL number keeps a
                        ' dot: "1.5" stays 1.5, whereas a comma culture would write "1,5" into the
                        ' statement.
                        Dim FrequQte As Double = Double.Parse(oForm.DataSources.UserDataSources.Item("FreqQte").ValueEx, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
                        motif = "Update [@IXVINOR_CONTRATSERVICE] set U_FrequUnite='" & StrClean(oForm.DataSources.UserDataSources.Item("FreqUnit").ValueEx, False) & "', " & " U_FrequQte=" & FrequQte.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where code='" & NewContractID.ToString & "'"
                        SBOTools.AddLog("ProlongeContrat_Validation : " & motif, 6)
                        oRs.DoQuery(motif)
                    End If
                End If
            End If
            ' Save records the operation gathered in _obj and returns its number, which
            ' UpdateActivity uses before the commit.
            frmAssistantProlongeContrat_NumOp = _obj.Save()

            UpdateActivity(pFormUID, frmAssistantProlongeContrat_NumOp)
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' Runs after the commit, outside the transaction.
            UpdateDevisModeleContractID(CInt(NewContractID))


            ' The frequency warning comes after the commit, so the extension already holds even if
            ' the user ignores it.
            If ModifDeviseModele Then
                SBOApp.MessageBox("ATTENTION. Vous avez modifié la périodicité de facturation de ce contrat. Vous devrez modifier manuellement le devis modèle pour ajuster le montant de la facture.", 1, "Ok", "", "")
            End If

            If NumContrat = NewContractID Then
                If ModifDeviseModele Then
                    ' Full extension with a changed frequency: the model quotation is opened for
                    ' editing and the form is kept for the model-selection step.
                    ListeOfFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdateByDocEntry(DocEntryDevisModele, ""))
                End If
            Else
                ' Split case: both quotation copies are opened, each labelled with its contract.
                SBOApp.MessageBox("ATTENTION : La prolongation du contrat étant partielle, deux devis ont été générés. Vous devez les modifier manuellement.", 1, "Ok", "", "")
                ListeOfFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdateByDocEntry(dev_Old, "Contrat non prolongé (" & NumContrat & ")"))
                ListeOfFrmDevisToUpdate.Add(frmDevis.OpenDevisUpdateByDocEntry(devis, "Nouveau Contrat (" & NewContractID & ")"))
            End If

            '--------------------------
            '    V. Edition du doc

            oGridSel = CType(SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            ' The contract grid is read again for the customer code of the selected row, column 1.
            oSelRows = oGridSel.Rows.SelectedRows

            SBOTools.AddLog("ProlongeContrat_Validation : Proposition d'édition de document", 5)
            ' The amendment document is optional; its parameters are reset and then set for an
            ' "Av_Prolong" document on the extended contract and the operation number.
            If SBOApp.MessageBox("Voulez-vous générer le document ""Prolongation de Contrat""?", 1, "Oui", "Non", "") = 1 Then
                If NumContrat <> NewContractID Then
                    SBOApp.MessageBox("ATTENTION : Pour que les tarifs apparaissent correctement sur l'avenant, vous devez avoir correctement modifié les devis et validé les modifications. Veillez donc à ce que les devis soient bien validés avant de sélectionner le modèle d'édition.", 1, "Ok", "", "")
                End If

                SBOTools.AddLog("ProlongeContrat_Validation : Edition du document (Prolongation de contrat)", 4)
                frmSelectionModeleContrat.ResetParam()
                frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = ListeOfFrmDevisToUpdate
                frmSelectionModeleContrat.CardCode = CStr(oGridSel.DataTable.GetValue(1, oGridSel.GetDataTableRowIndex(oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Prolong"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = Nothing
                frmSelectionModeleContrat.Operation = _obj.NumOperation
                frmSelectionModeleContrat.ContractID = CInt(NewContractID)
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            SBOTools.AddLog("ProlongeContrat_Validation : Correction des appels de service", 4)
            ' Runs after the commit, so a failure here is reported but the extension stays in
            ' place.
            If Not SBOTools.CorrectServiceContractNextKey() Then
                SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOApp.MessageBox("La prolongation du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("NorneFen : Prolongation du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOApp.MessageBox("Prolongation du contrat effectué.", 1, "Ok", "", "")
            End If
            SBOTools.AddLog("ProlongeContrat_Validation : Fermeture de la fenêtre", 4)
            ' The form closes only on this success path; every earlier exit leaves it open so the
            ' user can change the input.
            oForm.Close()

        Catch ex As Exception
            ' Exceptions after StartTransaction are rolled back here; earlier ones only show the
            ' message.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
        End Try
    End Sub

    ''' <summary>
    ''' Spot-rental path: no card selection, motive, split, quotation or _obj; every line of the
    ''' contract gets the new end date and an event row is logged.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_ValidationCD(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items
        Dim oRs As SAPbobsCOM.Recordset
        Dim Motif As String = ""
        Dim newContractStatus As Integer
        Dim message As String = ""
        Dim dateFinAncienne As Date
        Dim ContractDeService As SAPbobsCOM.ServiceContracts
        Dim dateFinNouvelle As Date
        Dim oGrid As SAPbouiCOM.Grid = oItems.Item("gSelection").Specific


        Try
            SBOTools.AddLog("ProlongeContrat_ValidationCD : Début", 3)

            ContractDeService = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' An empty date is refused before anything is read.
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Date d'opération non valide", 4)
                SBOApp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok", "", "")
                Exit Sub
            End If

            'Prolongation d'un contrat déjà prolongé :
            Dim NumContrat As String = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

            ' The service-call check runs before the contract is loaded here, unlike Validation.
            If checkServicesCallsOnCS(NumContrat.ToString) Then
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Validation impossible, un appel de service existe sur ce contrat (" & NumContrat.ToString & ")", 4)
                SBOApp.MessageBox("Validation impossible, un appel de service existe sur ce contrat", 1, "Ok", "", "")
                Exit Sub
            End If

            ' CInt needs a numeric ID, which column 0 (ContractID) holds.
            If Not ContractDeService.GetByKey(CInt(NumContrat)) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_ValidationCD : Impossible d'accéder au contrat de service numéro " & NumContrat.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
            'Passage de la date de fin du contrat avec message de confirmation si l'ancienne est depassé par rapport a la nouvelle
            If ContractDeService.EndDate > SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date")) Then
                If SBOApp.MessageBox("La nouvelle date de fin de contrat est inférieure à la date actuelle. Etes-vous sûr?", 1, "Oui", "Non", "") <> 1 Then
                    Exit Sub
                End If
            End If

            dateFinAncienne = ContractDeService.EndDate

            dateFinNouvelle = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))

            Dim nbLigneCt As Integer
            nbLigneCt = ContractDeService.Lines.Count

            SBOTools.AddLog("ProlongeContrat_ValidationCD : ContractId=" & NumContrat.ToString & ", Ancienne date de fin = " & dateFinAncienne.ToString & ", Nouvelle date de fin = " & dateFinNouvelle.ToString & " NbFE=" & nbLigneCt.ToString, 3)

            ContractDeService.EndDate = dateFinNouvelle
            ' MAJ date de fin de contrat dans l'entete
            ContractDeService.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = dateFinNouvelle
            ' MAJ de suivi de renouvellement a tiret
            ContractDeService.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            ' Each line gets the same date as the header, so IsOKCoherenceDateFinContrat can pass.
            For indexRow As Integer = 0 To nbLigneCt - 1
                ContractDeService.Lines.SetCurrentLine(indexRow)
                ContractDeService.Lines.EndDate = dateFinNouvelle
            Next

            If ContractDeService.Update() <> 0 Then
                SBOComp.GetLastError(newContractStatus, message)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de prolonger le contrat de service ! Err#" & newContractStatus.ToString & ":" & message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Rollback effectué", 3)
                Exit Sub
            Else

                ' Retries the update while header and line end dates still differ.
                EnsureCoherenceDateFinContrat(NumContrat, ContractDeService, "ProlongeContrat_ValidationCD")
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Mise à jour du contrat effectuée", 5)
            End If

            'EditDoc
            '---------------------
            Dim nom As String = ""
            Dim serie As String = ""
            ' Builds two "µ"-terminated lists from the contract's cards. Example with two cards:
            ' nom = "Pompe n°S1µRadiateur n°S2µ" and serie = "S1µS2µ"; splitting on "µ" gives
            ' three parts, the last one empty.
            oRs.DoQuery("select itemName , internalSN  from OINS where InsId in (SELECT insID FROM CTR1 WHERE ContractID=" & NumContrat & ")")

            While Not oRs.EoF
                nom = nom & oRs.Fields.Item(0).Value.ToString & " n°" & oRs.Fields.Item(1).Value.ToString & "µ"
                serie = serie & oRs.Fields.Item(1).Value.ToString & "µ"
                oRs.MoveNext()
            End While

            'MAJ du log
            SBOTools.AddLog("ProlongeContrat_ValidationCD : Ajout de l'événement dans IXVINOR_NORNEFEN_EVTCS", 4)
            ' Same event row as Validation, nature 10, except that U_Libelle2 stays empty because
            ' there is no motive.
            Motif = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1,U_Date2, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NumContrat & ", "
            Motif = Motif + "'" & StrClean(ContractDeService.CustomerCode, False) & "', "
            Motif = Motif & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            Motif = Motif & "'" & Format(DateTime.Now, "HHmm") & "',"
            Motif = Motif & "10,"
            Motif = Motif & "'" & Format(dateFinAncienne, "yyyyMMdd") & "',"
            Motif = Motif & "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("Date").Value), "yyyyMMdd") & "',"
            Motif = Motif & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            Motif = Motif & "'',"
            Motif = Motif & "'',"
            Motif = Motif & "'',"
            Motif = Motif & "'" & StrClean(SBOComp.UserName, False) & "',"
            Motif = Motif & "'" & StrClean(My.Computer.Name, False) & "'"
            Motif = Motif & " FROM [@IXVINOR_NORNEFEN_EVTCS]"

            SBOTools.AddLog("ProlongeContrat_ValidationCD : " & Motif, 6)
            oRs.DoQuery(Motif)

            '-----------------------------------------------------------------
            'Edition du doc
            '-----------------------------------------------------------------
            SBOTools.AddLog("ProlongeContrat_ValidationCD : Proposition d'edition du document ", 5)
            Dim oGridSel As SAPbouiCOM.Grid = CType(SBOApp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            Dim oSelRows As SAPbouiCOM.SelectedRows = oGridSel.Rows.SelectedRows

            ' Document creation is optional; "Non" only logs and goes on to the final steps.
            If SBOApp.MessageBox("Voulez vous créer le bon de livraison ?", 1, "Oui", "Non", "") = 1 Then
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Edition du document ", 4)

                ' The form opened by menu "2051" becomes the active form that the following lines
                ' fill.
                SBOApp.Menus.Item("2051").Activate()

                ' Item "4" of the active form gets the customer code from column 1 of the selected
                ' contract.
                CType(SBOforms.ActiveForm.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = oGridSel.DataTable.GetValue(1, oGridSel.GetDataTableRowIndex(oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString
                ' The contract header is re-read for its StartDate and EndDate.
                oRs.DoQuery("select * from [OCTR] where contractId=" & oGridSel.DataTable.GetValue(0, oGridSel.GetDataTableRowIndex(oSelRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString)
                Dim FrmIDbefore As String
                Try
                    ' When no form of type -140 matches the active form's TypeCount, the call
                    ' throws; menu "6913" is then activated and the form active before it is
                    ' selected again, so the lookups below find it.
                    SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount)
                Catch ex As Exception
                    FrmIDbefore = SBOforms.ActiveForm.UniqueID
                    SBOApp.ActivateMenuItem("6913")
                    SBOforms.Item(FrmIDbefore).Select()
                End Try

                ' The header user fields receive the contract ID and its StartDate and EndDate as
                ' yyyyMMdd.
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, SAPbouiCOM.EditText).Value = oRs.Fields.Item("ContractID").Value.ToString
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_MG2S_DebPer").Specific, SAPbouiCOM.EditText).Value = Format(oRs.Fields.Item("StartDate").Value, "yyyyMMdd")
                CType(SBOforms.GetFormByTypeAndCount(-140, SBOforms.ActiveForm.TypeCount).Items.Item("U_MG2S_FinPer").Specific, SAPbouiCOM.EditText).Value = Format(oRs.Fields.Item("EndDate").Value, "yyyyMMdd")

                ' Params row "1" supplies U_SoucheP, whose series name is then looked up in NNM1,
                ' and U_ArtLocP, the item code put on each card line below.
                SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
                oRs.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_SoucheP").Value.ToString))
                If Not oRs.EoF Then
                    Try
                        ' The series is chosen by description; if it cannot be selected the error
                        ' is ignored and the document keeps its current series.
                        CType(SBOforms.ActiveForm.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(oRs.Fields.Item("SeriesName").Value.ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                    Catch ex As Exception
                    End Try
                End If

                Dim oMatrixLines As SAPbouiCOM.Matrix = CType(SBOforms.ActiveForm.Items.Item("38").Specific, SAPbouiCOM.Matrix)
                ' Matrix rows start at 1, and row 1 takes the first card.
                Dim currentIndex As Integer = 1

                ' One turn per card: Length - 2 skips the empty part after the last "µ". Two cards
                ' give turns 0 and 1.
                For nbLignes As Integer = 0 To nom.Split(New Char() {CType("µ", Char)}).Length - 2
                    ' Column "1" of the current row gets the item code from U_ArtLocP and the
                    ' serial column gets that card's serial.
                    CType(oMatrixLines.Columns.Item("1").Cells.Item(currentIndex).Specific, SAPbouiCOM.EditText).Value = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ArtLocP").Value.ToString)
                    CType(oMatrixLines.Columns.Item("U_IXVINOR_SERIAL").Cells.Item(currentIndex).Specific, SAPbouiCOM.EditText).Value = serie.Split(New Char() {CType("µ", Char)})(nbLignes)

                    ' A second row follows for the same card, with "-" in column "1" and the name
                    ' text typed into column "3".
                    oMatrixLines.AddRow(1, -1)
                    currentIndex += 1
                    CType(oMatrixLines.Columns.Item("1").Cells.Item(currentIndex).Specific, SAPbouiCOM.EditText).Value = "-"
                    Dim oEditTextDescription As SAPbouiCOM.EditText = oMatrixLines.Columns.Item("3").Cells.Item(currentIndex).Specific
                    ' The cell is clicked so the keystrokes below land in it.
                    oMatrixLines.Columns.Item("3").Cells.Item(currentIndex).Click(SAPbouiCOM.BoCellClickType.ct_Regular, 0)

                    For Margin As Integer = 0 To nom.Split(New Char() {CType("µ", Char)})(nbLignes).Length - 1
                        If nom.Split(New Char() {CType("µ", Char)})(nbLignes)(Margin) <> "µ" Then
                            Dim Touche As String = nom.Split(New Char() {CType("µ", Char)})(nbLignes)(Margin)
                            ' SendKeys treats these characters as commands, so each is wrapped in
                            ' braces: "Pompe (A)" sends "(" as "{(}" and ")" as "{)}".
                            If "+^%~(){}[]".Contains(Touche) Then Touche = "{" & Touche & "}"
                            SBOApp.SendKeys(Touche)
                        End If
                    Next
                    ' Ctrl+Tab is sent after the text.
                    SBOApp.SendKeys("^{TAB}")


                    ' A row is added between cards only, not after the last. With two cards the
                    ' rows are 1 item, 2 "-" and name, 3 item, 4 "-" and name.
                    If nbLignes <> nom.Split(New Char() {CType("µ", Char)}).Length - 2 Then
                        oMatrixLines.AddRow(1, -1)
                        currentIndex += 1
                    End If
                Next

            Else
                SBOTools.AddLog("ProlongeContrat_ValidationCD : Pas d'édition du document", 5)
            End If
            ' Runs whether or not the document was created; a failure is reported while the
            ' extension stays.
            If Not SBOTools.CorrectServiceContractNextKey() Then
                SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOApp.MessageBox("La prolongation du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("NorneFen : Prolongation du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOApp.MessageBox("Prolongation du contrat effectué.", 1, "Ok", "", "")
            End If
            SBOTools.AddLog("ProlongeContrat_ValidationCD : Fermeture de la fenêtre", 4)
            oForm.Close()
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_ValidationCD : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            ' Errors are only shown and logged here; the form stays open.
            SBOTools.AddLog("ProlongeContrat_Validation : Rollback effectué", 3)
        End Try
    End Sub

    Public Function frmAssistantProlongeContrat_ScindeContrat(ByVal pFormUID As String) As String
        Dim lists As New Collection
        Dim listd As New Collection

        Try
            Dim oGridFE As SAPbouiCOM.Grid
            Dim oGridSel As SAPbouiCOM.Grid
            Dim NumContrat As String
            Dim indexRow As Integer

            Dim items As SAPbouiCOM.Items = SBOforms.Item(pFormUID).Items

            oGridSel = CType(items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            oGridFE = CType(items.Item("gSelFE").Specific, SAPbouiCOM.Grid)

            ' The contract is the first selected row of gSelection in selection order.
            NumContrat = oGridSel.DataTable.GetValue(0, oGridSel.GetDataTableRowIndex(oGridSel.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

            For indexRow = 0 To oGridFE.Rows.Count - 1
                'Test si la ligne est sélectionnée
                If oGridFE.Rows.IsSelected(indexRow) Then
                    'Si la ligne est sélectionnée, alors on la prolonge
                    'Récupération des infos dans la liste via l'index
                    SBOTools.AddLog("frmAssistantProlongeContrat_ScindeContrat : contrat : " & NumContrat & " : Scindage du contrat : Transfert de la FE " & oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(indexRow)).ToString & " vers le nouveau Contrat", 4)
                    ' Ticked cards go into listd, the others into lists; the log line above calls
                    ' the ticked ones those moved to the new contract.
                    listd.Add(oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(indexRow)))
                Else
                    lists.Add(oGridFE.DataTable.GetValue(0, oGridFE.GetDataTableRowIndex(indexRow)))
                End If
            Next

            ' Returns the ID ScindeContrat gives back, which Validation then extends and records
            ' as NewContractID.
            Return ScindeContrat(NumContrat, lists, listd)

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("ProlongeContrat_ValidationPartielle :" & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' "" is the failure signal Validation checks right after the call, triggering the
            ' rollback.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Opens the extension wizard of long-term rentals (FAssPRL), spot rentals (FAssPRLC) or
    ''' maintenance contracts (FAssPRLE): frequency units, extension motives, then the contracts of
    ''' that kind. A spot rental extends every card without motive or frequency.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_Load(ByVal pTypeContrat As enTypeContrat)
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' Example: with the counter at 0 the UID is "MG2S_FAsPRL0" and the counter moves to 1,
            ' so a second wizard gets "MG2S_FAsPRL1".
            Dim strNewUniqueId As String = "MG2S_FAsPRL" & IXVINOR_FAssPRL_Count.ToString
            IXVINOR_FAssPRL_Count += 1

            oXmlDoc.Load(AppPath & "frmAssPRL.srf")
            ' A fixed image folder path in the .srf is replaced by AppPath so the form's pictures
            ' load from the install folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' Only spot-rental and maintenance types override the form type and title; other
            ' values keep those of the .srf, which LoadSelect and bFiltre_Click then match.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssPRLC"
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Prolonger un contrat de location ponctuelle"
                Case enTypeContrat.Entretien
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssPRLE"
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Prolonger un contrat d'entretien"
            End Select
            ' Saved layout settings are merged into the XML before the form is created from it.
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                Dim oCombo As SAPbouiCOM.ComboBox = .Items.Item("cFrequUnit").Specific
                ' These values are the ones gSelection_ItemPressed selects from U_FrequUnite and
                ' Validation compares against the stored frequency.
                oCombo.ValidValues.Add("J", "Jour(s)")
                oCombo.ValidValues.Add("S", "Semaine(s)")
                oCombo.ValidValues.Add("M", "Mois(s)")
                oCombo.ValidValues.Add("A", "An(s)")

                Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Motive codes are the combo values, so cMotif's value is a Code, which Validation
                ' compares with the cards' deal.
                oRs.DoQuery("SELECT Code, Name FROM [@MG2S_NorneFen_MotPrl]")
                oCombo = .Items.Item("cMotif").Specific
                While Not oRs.EoF
                    oCombo.ValidValues.Add(oRs.Fields.Item(0).Value.ToString, oRs.Fields.Item(1).Value.ToString)
                    oRs.MoveNext()
                End While

                If pTypeContrat = enTypeContrat.LocationCourteDuree Then
                    ' Spot rentals extend every card without a motive or frequency, so the card
                    ' grid and those fields are hidden.
                    For Each uid As String In New String() {"lTitre2", "gSelFE", "lMotif", "cMotif", "lFrequ", "tFreqQte", "cFrequUnit"}
                        .Items.Item(uid).Visible = False
                    Next
                End If

                ' The date starts as today in ddMMyyyy until a contract row replaces it with that
                ' contract's end date.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")
                frmAssistantProlongeContrat_LoadSelect(strNewUniqueId)
                ' Both buttons start disabled on pane 1: Suivant waits for a contract row,
                ' Précédent has no earlier pane.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .PaneLevel = 1
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the contracts of the form's kind again, those holding the serial typed in numserie,
    ''' sorted on the pressed column.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String
            ' Any type other than maintenance or spot rental falls back to the long-rental query.
            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "MG2S_FAssPRLE"
                    Qry = frmAssistantProlongeContrat_ReqSqlCE
                Case "MG2S_FAssPRLC"
                    Qry = frmAssistantProlongeContrat_ReqSqlCD
                Case Else
                    Qry = frmAssistantProlongeContrat_ReqSqlLD
            End Select
            Dim Filtre As String = SBOTools.GetValEditText(pFormUID, "numserie").Trim
            ' Keeps contracts having a line whose serial contains the typed text: "AB12" matches
            ' "XAB123". The text goes through StrClean before being put in the LIKE pattern.
            If Filtre <> "" Then Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & StrClean(Filtre, False) & "%')"
            ' The column name is bracketed and any "]" doubled, so a column named "Code Client"
            ' gives " ORDER BY [Code Client]".
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' The reload drops the previous selection, so a row must be picked again before going
            ' on.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the cards of the selected contract in gSelFE, all selected: the cards left unselected
    ''' are split off onto a contract of their own, which keeps the current end date.
    ''' </summary>
    Public Sub frmAssistantProlongeContrat_LoadFE(ByVal pFormUID As String)
        Try
            Dim oGridSel As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oGridFE As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelFE").Specific
            ' Uses the first selected contract row; gSelection_ItemPressed calls this only after a
            ' row is selected.
            Dim NumContrat As Integer = CInt(oGridSel.DataTable.GetValue(0, oGridSel.GetDataTableRowIndex(oGridSel.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))

            ' Column 0 must stay InsID: Validation and frmAssistantProlongeContrat_ScindeContrat
            ' read the card ID from that position. Rows follow CTR1.Line order.
            ChargeFESelectionnees(oGridFE, "SELECT CTR1.InsID AS 'InsID', CTR1.ItemCode AS 'Code Article', OINS.itemName AS 'Description article', CTR1.InternalSN AS 'Numero de serie', " &
                                           "OINS.U_IXVINOR_Deal AS 'Engagement', OINS.U_IXVINOR_MotifPrl AS 'Dernier motif' " &
                                           "FROM CTR1 INNER JOIN OINS ON OINS.insID=CTR1.InsID WHERE CTR1.ContractID=" & NumContrat.ToString & " ORDER BY CTR1.Line")
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantProlongeContrat_LoadFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
