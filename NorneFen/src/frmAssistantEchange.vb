' Drives a one-screen wizard in SAP Business One that exchanges one customer equipment card on a
' rental contract for another card. frmAssistantEchange_Load builds the form from its srf file,
' reads the internal customer and fills both grids through frmAssistantEchange_RefreshgSel. The
' ItemEvent handler then routes grid clicks, the filter buttons and bSuivant; bSuivant asks for
' confirmation and then runs frmAssistantEchange_Validation. Module-level fields hold the state
' these handlers share: each grid's sort column and direction, the internal customer code and the
' operation number of the last exchange. Validation reads the selected row of each grid, unlinks
' the contracts and cards, and swaps customers, addresses and contract lines inside one DI API
' transaction while recording undo data and event rows. Only after the commit does it open the
' linked quote and the amendment wizard.
Imports System.Collections.Generic
Imports System.Data
Imports System.Runtime.InteropServices
Imports MG2S_SBOClass
Imports MG2S_ClassLib

Module frmAssistantEchange

    ''' <summary>
    ''' Counter appended to the form UID in frmAssistantEchange_Load and incremented after each use,
    ''' so each opened wizard gets its own UID. The first one is MG2S_FAsECH0, the next
    ''' MG2S_FAsECH1, and so on while the add-on runs.
    ''' </summary>
    Public MG2S_FAssECH_Count As Integer

    ''' <summary>
    ''' Number of panes in the wizard. bSuivant compares PaneLevel with it, and Load sets PaneLevel
    ''' to 1. The "less than" test is therefore false from the start, and the first click already
    ''' asks for confirmation. bPrecedent only steps back when PaneLevel is above this value.
    ''' </summary>
    Private Const frmAssistantEchange_NbEcran = 1

    Public frmAssistantEchange_NumDoc As String
    Public frmAssistantEchange_CardCode As String
    Public frmAssistantEchange_TypeDocSource As String
    ''' <summary>
    ''' Code of the internal customer, read from row "1" of the IXVINOR_NorneFen_Params user table
    ''' in Load. Validation gives it to the replaced equipment card. When that card's warranty
    ''' contract covers it alone, the contract gets it too; otherwise a new warranty contract is
    ''' created for it.
    ''' </summary>
    Private frmAssistantEchange_ClientInt As String
    ''' <summary>
    ''' Operation number returned by aAnnul.Save in the last Validation that reached that step, then
    ''' passed to UpdateActivity. It keeps the previous exchange's value until a new exchange gets
    ''' that far.
    ''' </summary>
    Public frmAssistantEchange_NumOp As Integer

#Region "Revoir requetes"

    ''' <summary>
    ''' Query of grid gSel1, the units that can be replaced. It lists active cards (Status 'A') on a
    ''' service contract of type 'R' whose U_TypeLoc is 'L', leaving out cards flagged for return; a
    ''' NULL flag becomes '' and passes. The INNER JOIN on CTR1 gives one row per matching contract
    ''' line. The code reads columns by position: 0 is the insID, 3 the serial and 5 the customer
    ''' code. The text ends inside its WHERE clause, so RefreshgSel can append AND and ORDER BY.
    ''' </summary>
    Public frmAssistantEchange_ReqSql1 As String = "select OINS.insID as '#', " _
                                                                    & "OINS.itemCode as 'Code Article', " _
                                                                    & "OINS.itemName as 'Description article', " _
                                                                    & "OINS.internalSN as 'Numero de série', " _
                                                                    & "OINS.manufSN as 'Num. série fabric.', " _
                                                                    & "customer as 'Code Client', " _
                                                                    & "custmrName as 'Intitulé Client', " _
                                                                    & "GroupName as 'Groupe du client' " _
                                                                    & "FROM OINS " _
                                                                    & "INNER JOIN CTR1 ON CTR1.InsID=OINS.InsID " _
                                                                    & "INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID AND OCTR.SrvcType='R' " _
                                                                    & "INNER JOIN OCRD ON CardCode=customer " _
                                                                    & "INNER JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode " _
                                                                    & "WHERE OINS.Status='A' and OCTR.U_TypeLoc='L' " _
                                                                    & "AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"

    ''' <summary>
    ''' Query of grid gSel2, the candidate replacements. It lists every active card not flagged for
    ''' return, with no contract condition, so one unit can appear in both grids. It keeps the same
    ''' column order and the same open WHERE clause as frmAssistantEchange_ReqSql1.
    ''' </summary>
    Public frmAssistantEchange_ReqSql2 As String = "select OINS.insID as '#', " _
                                                                    & "OINS.itemCode as 'Code Article', " _
                                                                    & "OINS.itemName as 'Description article', " _
                                                                    & "OINS.internalSN as 'Numero de série', " _
                                                                    & "OINS.manufSN as 'Num. série fabric.', " _
                                                                    & "customer as 'Code Client', " _
                                                                    & "custmrName as 'Intitulé Client', " _
                                                                    & "GroupName as 'Groupe du client' " _
                                                                    & "FROM OINS " _
                                                                    & "INNER JOIN OCRD ON CardCode=customer " _
                                                                    & "INNER JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode " _
                                                                    & "WHERE OINS.Status='A' and ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"

#End Region
    ''' <summary>
    ''' Sort column of gSel1: the UID of the last clicked header, which matches the query's column
    ''' alias, for example "Code Client". An empty value means no ORDER BY is added.
    ''' </summary>
    Public frmAssistantEchange_gSel1_OrderBy As String = ""
    ''' <summary>
    ''' Sort direction of gSel1: True makes RefreshgSel add DESC. It flips only when the same header
    ''' is clicked again; clicking another header keeps the current direction.
    ''' </summary>
    Public frmAssistantEchange_gSel1_SensOrderBy As Boolean = False

    ''' <summary>
    ''' Same pair for gSel2, written by frmAssistantEchange_gSel2_ItemPressed and read by the
    ''' pGrille = 2 branch of RefreshgSel.
    ''' </summary>
    Public frmAssistantEchange_gSel2_OrderBy As String = ""
    Public frmAssistantEchange_gSel2_SensOrderBy As Boolean = False

    Private frmAssistantEchange_NumeroFicheEquipementSource As String = ""

    ''' <summary>
    ''' Entry point for the wizard form's item events. Only ITEM_PRESSED on the six listed items and
    ''' FORM_CLOSE are handled; other events pass through untouched. pBubbleEvent is never changed,
    ''' so no event is cancelled here. On close, the form settings are stored under "NorneFen".
    ''' </summary>
    Public Sub frmAssistantEchange_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        With SBOapp
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "gSel1"
                            ' Each grid handler gets the whole event, because it needs both Row,
                            ' to tell a header click from a row click, and ColUID, the column to
                            ' sort on.
                            frmAssistantEchange_gSel1_ItemPressed(pFormUID, pEvent)
                        Case "gSel2"
                            frmAssistantEchange_gSel2_ItemPressed(pFormUID, pEvent)
                        Case "bSuivant"
                            frmAssistantEchange_bSuivant_Click(pFormUID)
                        Case "bPrecedent"
                            frmAssistantEchange_bPrecedent_Click(pFormUID)
                        Case "bFiltrer1"
                            ' The filter buttons reload the grid with the text of tFiltre1 or
                            ' tFiltre2. Reloading also disables bSuivant, so the user has to click
                            ' a row again before the exchange can go on.
                            frmAssistantEchange_RefreshgSel(pFormUID, 1)
                        Case "bFiltrer2"
                            frmAssistantEchange_RefreshgSel(pFormUID, 2)
                    End Select

                Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                    SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

            End Select
        End With
    End Sub

#Region " Click dans gSel1 "
    ''' <summary>
    ''' Handles a click in gSel1. A header click (Row = -1) changes the sort and reloads the grid. A
    ''' row click makes that row the only selection and shows the special conditions for its
    ''' customer. Clicks on the RowsHeader column are ignored entirely, so they neither select a row
    ''' nor enable bSuivant. After any other click, bSuivant is enabled only when both grids have a
    ''' selected row, which is what Validation depends on.
    ''' </summary>
    Public Sub frmAssistantEchange_gSel1_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim SBOGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSel1").Specific, SAPbouiCOM.Grid)
            Dim aForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

            If (pEvent.ColUID <> "RowsHeader") Then
                If pEvent.Row = -1 Then
                    ' Sort rule: clicking the current sort column toggles the direction, while
                    ' another column becomes the sort column and keeps the previous direction.
                    ' Example: after an ascending sort on "Code Client", a second click on it
                    ' gives DESC, and a click on "Code Article" then sorts that column DESC.
                    If frmAssistantEchange_gSel1_OrderBy = pEvent.ColUID Then
                        frmAssistantEchange_gSel1_SensOrderBy = Not frmAssistantEchange_gSel1_SensOrderBy
                    Else
                        frmAssistantEchange_gSel1_OrderBy = pEvent.ColUID
                    End If
                    frmAssistantEchange_RefreshgSel(pFormUID, 1)
                Else
                    ' Clearing before adding leaves at most one selected row. bSuivant and
                    ' Validation only ever read item 0 of SelectedRows.
                    SBOGrid.Rows.SelectedRows.Clear()
                    ' The row for ShowContratsConditionsSpecifics is looked up through
                    ' GetDataTableRowIndex rather than by the visible row number. Column 5 of that
                    ' DataTable row is the customer code of the clicked unit.
                    SBOGrid.Rows.SelectedRows.Add(pEvent.Row)
                    ' L'évènement ROW_SELECT ne déclenche pas toujours lorsque l'on sélectionne une ligne,
                    ' surement dû à la création manuelle de la liste. Donc on appelle directement la fonction

                    ShowContratsConditionsSpecifics(CType(SBOGrid.DataTable.GetValue(5, SBOGrid.GetDataTableRowIndex(pEvent.Row)), String))
                End If

                ' The button state is computed again after each click, including after a header
                ' reload, which has just disabled bSuivant. With And rather than AndAlso, both
                ' grids are read every time.
                If (SBOGrid.Rows.SelectedRows.Count > 0 And CType(SBOforms.Item(pFormUID).Items.Item("gSel2").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0) Then
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                End If
            End If
        Catch exc As Exception
            ' Errors only go to the status bar, with their stack trace. The form stays as it was
            ' and no exception reaches the event loop.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_gSel1_ItemPressed : " & exc.Message & " (Stacktrace=" & exc.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

#End Region

#Region " Click dans gSel2"
    ''' <summary>
    ''' Mirror of the gSel1 handler for the replacement grid, without the special-conditions call.
    ''' It writes the gSel2 sort fields and reloads grid 2.
    ''' </summary>
    Public Sub frmAssistantEchange_gSel2_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim aForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim SBOGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSel2").Specific, SAPbouiCOM.Grid)

            If (pEvent.ColUID <> "RowsHeader") Then
                If pEvent.Row = -1 Then
                    If frmAssistantEchange_gSel2_OrderBy = pEvent.ColUID Then
                        frmAssistantEchange_gSel2_SensOrderBy = Not frmAssistantEchange_gSel2_SensOrderBy
                    Else
                        frmAssistantEchange_gSel2_OrderBy = pEvent.ColUID
                    End If
                    frmAssistantEchange_RefreshgSel(pFormUID, 2)
                Else
                    SBOGrid.Rows.SelectedRows.Clear()
                    SBOGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If

                ' Same enabling rule as in gSel1, with the grids swapped, so the button state does
                ' not depend on which grid was clicked last.
                If (SBOGrid.Rows.SelectedRows.Count > 0 And CType(SBOforms.Item(pFormUID).Items.Item("gSel1").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0) Then
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                End If
            End If
        Catch exc As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_gSel2_ItemPressed : " & exc.Message & " (Stacktrace=" & exc.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

#End Region

#Region " Click sur Suivant "
    ''' <summary>
    ''' Handles bSuivant. While PaneLevel is below frmAssistantEchange_NbEcran, it moves one pane
    ''' forward and renames the button "Terminer" on the last pane. Otherwise it asks for
    ''' confirmation and runs the exchange. With a single pane, every click takes the second branch.
    ''' </summary>
    Public Sub frmAssistantEchange_bSuivant_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantEchange_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantEchange_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            ' The confirmation names both serial numbers, read from column 3 of each grid's
            ' selected row. When a grid has no selection, its number is simply left out, giving a
            ' text such as "...numero de série SN1 par le n°  ?".
            Dim Message As String = "Confirmez-vous l'échange du numero de série "
            Dim SBOGrid As SAPbouiCOM.Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSel1").Specific, SAPbouiCOM.Grid)
            Dim SBOSRows As SAPbouiCOM.SelectedRows = SBOGrid.Rows.SelectedRows

            If SBOSRows.Count > 0 Then
                Message = Message & SBOGrid.DataTable.GetValue(3, SBOGrid.GetDataTableRowIndex(SBOSRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString()
            End If

            Message = Message & " par le n° "

            ' SBOGrid and SBOSRows are reused for the second grid. The replaced unit is read
            ' first, so it comes first in the message.
            SBOGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSel2").Specific, SAPbouiCOM.Grid)
            SBOSRows = SBOGrid.Rows.SelectedRows

            If SBOSRows.Count > 0 Then
                Message = Message & SBOGrid.DataTable.GetValue(3, SBOGrid.GetDataTableRowIndex(SBOSRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString()
            End If

            Message = Message & " ?"


            ' MessageBox returns the 1-based index of the pressed button, so 1 means "Oui". Any
            ' other answer leaves the data and the form untouched.
            Dim result As Integer = SBOapp.MessageBox(Message, 1, "Oui", "Non")

            If result = 1 Then
                frmAssistantEchange_Validation(pFormUID)
            End If

        End If
    End Sub
#End Region

#Region " Click sur Précédent "
    ''' <summary>
    ''' Handles bPrecedent. It steps back one pane only when PaneLevel is above
    ''' frmAssistantEchange_NbEcran, restoring the "Suivant" caption and disabling itself at pane 1.
    ''' With the single pane Load sets, the else branch runs and the button is just disabled.
    ''' </summary>
    Public Sub frmAssistantEchange_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > frmAssistantEchange_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub
#End Region

#Region " Clique sur le bouton Valider "

    ''' <summary>
    ''' Shorter exchange flow. It looks up the rental contract and both warranty contracts. It then
    ''' gives the replaced card and its warranty contract to the internal customer, and the
    ''' replacement card and its warranty contract to the former customer, writing one event row per
    ''' card. No transaction is opened. Any contract or card not found stops it before the first
    ''' write; after that, each save stands on its own.
    ''' </summary>
    Public Sub frmOldAssistantEchange_Validation(ByVal pFormUID As String)
        Dim sSQL As String = ""

        Dim aRS As SAPbobsCOM.Recordset
        Dim aForm As SAPbouiCOM.Form
        Dim aItems As SAPbouiCOM.Items

        Try
            SBOTools.AddLog("frmOldAssistantEchange_Validation : Début", 3)

            aRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            aForm = SBOforms.Item(pFormUID)
            aItems = aForm.Items

            ' MAJ du champs custom du contrat de service pour tagguer la modification 
            ' grâce à l'évènement ciblé à mettre dans le tableau "evenements commerciaux"

            Dim SBOGrid As SAPbouiCOM.Grid = CType(aItems.Item("gSel1").Specific, SAPbouiCOM.Grid)
            Dim aCustomerEquipmentCards_Source As SAPbobsCOM.CustomerEquipmentCards
            Dim aCustomerEquipmentCards_Remplacant As SAPbobsCOM.CustomerEquipmentCards
            aCustomerEquipmentCards_Source = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            aCustomerEquipmentCards_Remplacant = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

            Dim aServiceContract_Location As SAPbobsCOM.ServiceContracts
            Dim aServiceContract_Garantie_source As SAPbobsCOM.ServiceContracts
            Dim aServiceContract_Garantie_Remplacant As SAPbobsCOM.ServiceContracts
            aServiceContract_Location = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            aServiceContract_Garantie_source = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            aServiceContract_Garantie_Remplacant = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' Column 0 of the grid is the insID. It is read as a String here and used both in
            ' GetByKey and inside SQL text.
            Dim InsID_FERemplacee As String = CType(SBOGrid.DataTable.GetValue(0, SBOGrid.GetDataTableRowIndex(SBOGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), String)
            If aCustomerEquipmentCards_Source.GetByKey(InsID_FERemplacee) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Impossible d'accéder à la fiche équipement à remplacer !", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            SBOGrid = CType(aItems.Item("gSel2").Specific, SAPbouiCOM.Grid)
            Dim InsId_FERemplacante As String = CType(SBOGrid.DataTable.GetValue(0, SBOGrid.GetDataTableRowIndex(SBOGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), String)
            If aCustomerEquipmentCards_Remplacant.GetByKey(InsId_FERemplacante) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Impossible d'accéder à la fiche équipement de remplacement !", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ' The rental contract is a CTR1 line of this card in a contract with service type 'R'
            ' and contract type 'S'. When several match, only the first row is read.
            aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S' AND insID=" & InsID_FERemplacee.ToString)

            ' Recherche du n° du contrat de service associé
            Dim ContractID_Location As Integer
            If aRS.EoF Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ContractID_Location = CType(aRS.Fields.Item("ContractID").Value, Integer)
            If aServiceContract_Location.GetByKey(ContractID_Location) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat inaccessible.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ' Recherche du n° du contrat de garantie associé à la FE remplacée
            aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & InsID_FERemplacee.ToString)

            Dim ContractID As Integer
            ' Warranty contracts are those with service type 'W'. In this flow, a missing warranty
            ' contract for either card stops the exchange; frmAssistantEchange_Validation accepts
            ' a missing one.
            If aRS.EoF Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de garantie de l'équipement à remplacer : contrat introuvable.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ContractID = CType(aRS.Fields.Item("ContractID").Value, Integer)
            If aServiceContract_Garantie_source.GetByKey(ContractID) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de garantie de l'équipement à remplacer : contrat inaccessible.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ' Recherche du n° du contrat de garantie associé à la FE remplacante
            aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & InsId_FERemplacante.ToString)

            Dim ContractID_FERemplacante As Integer
            If aRS.EoF Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de garantie de l'équipement de remplacement : contrat introuvable.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ContractID_FERemplacante = CType(aRS.Fields.Item("ContractID").Value, Integer)
            If aServiceContract_Garantie_Remplacant.GetByKey(ContractID_FERemplacante) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de garantie de l'équipement de remplacement : contrat inaccessible.", CType(5, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If

            ' on recuèrer le LNUM de l'instance de l'article manquante dans le contrat de location
            sSQL = "SELECT Line FROM CTR1 WHERE ContractID=" & ContractID_Location.ToString & " AND insID=" & InsID_FERemplacee.ToString
            aRS.DoQuery(sSQL)
            Dim LineNumFE As Integer
            ' A missing contract line only shows a status message. The flow goes on with LineNumFE
            ' at 0.
            If aRS.EoF Then
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de location de la fiche équipement à remplacer : ligne introuvable.", CType(5, SAPbouiCOM.BoMessageTime), True)
            Else
                LineNumFE = CType(aRS.Fields.Item("Line").Value, Integer)
            End If

            ' MAJ de la fiche équipement X pour y modifier le client associé
            Dim OldCardCode As String = aCustomerEquipmentCards_Source.CustomerCode
            aCustomerEquipmentCards_Source.CustomerCode = frmAssistantEchange_ClientInt

            ' Enregistrement des modifs dans la table "événements commerciaux"
            sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] " & _
                   "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                   "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                          "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                          InsID_FERemplacee & ", "
            sSQL &= "'" & Objets.StrClean(OldCardCode, False) & "', "
            sSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
            sSQL &= "6,"
            ' U_Date1 is the operation date from the form's "Date" user data source, written as
            ' yyyyMMdd. U_Date and U_Heure above are the current date and time; for example 14:07
            ' is written '1407'.
            sSQL &= "'" & Format(CType(aForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
            sSQL &= "'" & Objets.StrClean(aForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            sSQL &= "'',"
            sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Source.InternalSerialNum, False) & "',"
            sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Remplacant.InternalSerialNum, False) & "',"
            sSQL &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
            sSQL &= "'" & Objets.StrClean(My.Computer.Name, False) & "'"
            sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
            ' Code and Name of the new row are both MAX(code)+1 over the whole table, computed
            ' inside the same INSERT ... SELECT ... FROM that table. The aggregate returns one row
            ' even on an empty table, where COALESCE gives '0'. Example: existing codes '0', '3'
            ' and '4' give '5' for both columns.
            aRS.DoQuery(sSQL)

            aCustomerEquipmentCards_Source.Update()

            ' Mise à jour du contrat de garantie de l'équipement à remplacer
            aServiceContract_Garantie_source.CustomerCode = frmAssistantEchange_ClientInt

            ' DI API Update returns 0 on success, so a non-zero result is the error case. Here it
            ' only shows GetLastErrorDescription, and the flow continues.
            If aServiceContract_Garantie_source.Update Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement à remplacer impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
            End If

            ' Saisie des événements dans la table commerciale
            aCustomerEquipmentCards_Remplacant.CustomerCode = OldCardCode
            ' Second event row, for the replacement card. U_CardCode again holds the former
            ' customer, and U_Libelle3 and U_Libelle4 hold the replaced and replacement serials in
            ' the same order as in the first row.
            sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] " & _
                   "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                   "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                          "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                          InsId_FERemplacante.ToString & ", "
            sSQL &= "'" & Objets.StrClean(OldCardCode, False) & "', "
            sSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            sSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
            sSQL &= "6,"
            sSQL &= "'" & Format(CType(aForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
            sSQL &= "'" & Objets.StrClean(aForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            sSQL &= "'',"
            sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Source.InternalSerialNum, False) & "',"
            sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Remplacant.InternalSerialNum, False) & "',"
            sSQL &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
            sSQL &= "'" & Objets.StrClean(My.Computer.Name, False) & "'"
            sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
            aRS.DoQuery(sSQL)

            aCustomerEquipmentCards_Remplacant.Update()

            ' Mise à jour du contrat de garantie de l'équipement de remplacement
            aServiceContract_Garantie_Remplacant.CustomerCode = OldCardCode

            If aServiceContract_Garantie_Remplacant.Update Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement de remplacement impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
            End If

            aForm.Close()
            SBOTools.SetStatusBarMessage("NorneFen : Echange effectué.", CType(5, SAPbouiCOM.BoMessageTime), False)
            SBOapp.MessageBox("Echange effectué.", 1, "Ok")

        Catch exc As Exception
            ' An exception stops the remaining steps. Anything already written stays, since no
            ' transaction is open in this flow.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & exc.Message & " (" & exc.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

    ''' <summary>
    ''' Main exchange, run after confirmation. It first checks the date, the internal agency and
    ''' open service calls, then collects every contract and card involved into clsAnnulEchangeLD.
    ''' Inside one transaction it unlinks the rental and warranty contracts and both cards. It then
    ''' swaps customer, market, agency and address between the cards, rebuilds the rental contract
    ''' with the replacement card, and relinks or splits each warranty contract. Each failure in the
    ''' transaction rolls back and exits; the commit comes before the quote and the amendment wizard
    ''' open.
    ''' </summary>
    Public Sub frmAssistantEchange_Validation(ByVal pFormUID As String)
        Dim sSQL As String = ""

        Dim aRS As SAPbobsCOM.Recordset
        Dim aForm As SAPbouiCOM.Form
        Dim aItems As SAPbouiCOM.Items

        Dim SBOGridFESource As SAPbouiCOM.Grid
        Dim SBOGridFERemplacante As SAPbouiCOM.Grid

        Dim InsID_FERemplacee As Integer
        Dim InsID_FERemplacante As Integer

        Dim ContractID_Location As Integer

        ' Other cards on the replaced card's warranty contract. It is set to Nothing when there is
        ' no warranty contract or no other card. Later code reads Nothing as "relink the contract
        ' as it is" and a filled collection as "split it".
        Dim aCollFEGarantieSource As New Collection
        ' Set to -1 when the replaced card has no 'W' contract. The unlink, update and relink
        ' steps below test for it.
        Dim ContractID_Garantie_FESource As Integer

        Dim aCollFEGarantieRemplacante As New Collection
        Dim ContractID_Garantie_FERemplacante As Integer

        ' InsIDs of the other cards on the rental contract. They are saved before unlinking, so
        ' the contract lines can be rebuilt afterwards.
        Dim colFEcs As New Collection()

        Dim aCustomerEquipmentCards_Source As SAPbobsCOM.CustomerEquipmentCards
        Dim aCustomerEquipmentCards_Remplacant As SAPbobsCOM.CustomerEquipmentCards

        Dim aServiceContract_Garantie_source As SAPbobsCOM.ServiceContracts
        Dim aServiceContract_Garantie_Remplacant As SAPbobsCOM.ServiceContracts
        Dim aServiceContract_Garantie_Nouveau As SAPbobsCOM.ServiceContracts
        Dim aServiceContract_Location As SAPbobsCOM.ServiceContracts

        With SBOcomp

            Dim CardCode_FEARemplacer As String

            Dim InstallLocation_FEARemplacer As String
            Dim Street_FEARemplacer As String
            Dim Block_FEARemplacer As String
            Dim ZipCode_FEARemplacer As String
            Dim City_FEARemplacer As String
            Dim State_FEARemplacer As String
            Dim County_FEARemplacer As String
            Dim Country_FEARemplacer As String

            ' Undo record of this exchange. It receives the contracts, cards, card and contract
            ' data and event rows through AddElements, SaveInfoFE, SaveInfoCS and AddLastEvtFE/CS.
            ' Its Save returns the operation number written into the activity.
            Dim aAnnul As New clsAnnulEchangeLD

            Dim MarcheSourceID As String

            ' Quote forms opened after the commit. They are handed to frmSelectionModeleContrat
            ' along with the amendment settings.
            Dim aCollFrmDevis As New Collection

            Try
                SBOTools.AddLog("Echange_Validation : Début", 4)

                ' Checked before any DI API object is created: every event row below reads this
                ' date into U_Date1.
                If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                    SBOTools.AddLog("Echange_Validation : Date non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner la date de l'opération", 1, "Ok")
                    Exit Sub
                End If

                ' The agency combo is required only when GestionAgencesInternes() is true.
                ' Otherwise it may stay empty, and U_MG2S_AgenceInt is then left unchanged on the
                ' replaced card.
                If GestionAgencesInternes() AndAlso CType(SBOforms.Item(pFormUID).Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                    SBOTools.AddLog("Echange_Validation : Agence interne non valide", 3)
                    SBOapp.MessageBox("Veuillez renseigner une agence interne", 1, "Ok")
                    Exit Sub
                End If

                aRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                aForm = SBOforms.Item(pFormUID)
                aItems = aForm.Items

                aCustomerEquipmentCards_Source = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                aCustomerEquipmentCards_Remplacant = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

                aServiceContract_Garantie_source = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                aServiceContract_Garantie_Remplacant = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                aServiceContract_Location = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                SBOGridFESource = CType(aItems.Item("gSel1").Specific, SAPbouiCOM.Grid)
                ' Reading item 0 of SelectedRows needs a selected row in each grid, which the
                ' bSuivant enabling rule ensures. Column 0 is converted to Integer here.
                InsID_FERemplacee = CType(SBOGridFESource.DataTable.GetValue(0, SBOGridFESource.GetDataTableRowIndex(SBOGridFESource.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)

                SBOGridFERemplacante = CType(aItems.Item("gSel2").Specific, SAPbouiCOM.Grid)
                InsID_FERemplacante = CType(SBOGridFERemplacante.DataTable.GetValue(0, SBOGridFERemplacante.GetDataTableRowIndex(SBOGridFERemplacante.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)

                ' vérif si appel de serv sur FE source autorisé
                If checkServicesCallsOnFE(InsID_FERemplacee.ToString) Then
                    ' A service call on either card blocks the exchange before any lookup or
                    ' write. Both cards are checked, the replaced one first.
                    SBOTools.AddLog("Echange_Validation : Validation impossible, un appel de service existe sur la FE " & InsID_FERemplacee.ToString, 3)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE", 1, "Ok")
                    Exit Sub
                End If

                ' vérif si appel de serv sur FE remplacante autorisé
                If checkServicesCallsOnFE(InsID_FERemplacante.ToString) Then
                    SBOTools.AddLog("Echange_Validation : Validation impossible, un appel de service existe sur la FE " & InsID_FERemplacante.ToString, 3)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE", 1, "Ok")
                    Exit Sub
                End If

#Region "Recherche des contrats à traiter"
                ' Only the first contract of type 'R'/'S' is used. When none exists, the exchange
                ' stops before the transaction starts.
                aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S' AND insID=" & InsID_FERemplacee.ToString)

                ' Recherche du n° du contrat de service associé
                If aRS.EoF Then
                    SBOTools.AddLog("Echange_Validation : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", 3)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le contrat de location de l'équipement à remplacer : contrat introuvable.", CType(5, SAPbouiCOM.BoMessageTime), True)
                    Exit Sub
                Else
                    ContractID_Location = CType(aRS.Fields.Item("ContractID").Value, Integer)
                    aAnnul.ContractID_Location = CInt(ContractID_Location.ToString())
                    aAnnul.InsID_Remplacee = CInt(InsID_FERemplacee.ToString)
                    aAnnul.InsID_Remplacante = CInt(InsID_FERemplacante.ToString)

                    ' Undo list, in order: the rental contract; each contract and card found by
                    ' the next query; the replacement card; then each contract holding the
                    ' replacement card. The same contract or card can be passed more than once.
                    ' For example, the rental contract comes back from the query once per line it
                    ' holds.
                    aAnnul.AddElements(ContractID_Location, clsAnnulation.enTypeElement.ContratDeService)

                    ' Returns every CTR1 line whose card is also on the rental contract. A card on
                    ' both the rental contract and a warranty contract therefore brings in both
                    ' contracts.
                    aRS.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & ContractID_Location.ToString & ")")

                    While Not aRS.EoF
                        aAnnul.AddElements(aRS.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                        aAnnul.AddElements(aRS.Fields.Item(1).Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                        aRS.MoveNext()
                    End While

                    aAnnul.AddElements(InsID_FERemplacante.ToString, clsAnnulation.enTypeElement.FicheEquipement)

                    ' Si on a des joints à faire avec des contrats de prolongation alors 
                    ' il faut les récupérer ici.D'ailleur ces contrats ne peuvent avoir
                    ' qu'une ligne (normalement ;)).

                    aRS.DoQuery("select ContractID from CTR1 where INSID =" & InsID_FERemplacante.ToString)

                    While Not aRS.EoF
                        aAnnul.AddElements(aRS.Fields.Item(0).Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                        aRS.MoveNext()
                    End While

                End If

                ' Recherche du n° contrat de garantie autres matériels associés à la FE Source
                aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & InsID_FERemplacee.ToString)
                ' The values -1 and Nothing mark "no warranty contract". The later steps test
                ' ContractID_Garantie_FESource <> -1 before unlinking, updating or relinking it.
                If aRS.EoF Then
                    ContractID_Garantie_FESource = -1
                    aCollFEGarantieSource = Nothing
                Else
                    ContractID_Garantie_FESource = CType(aRS.Fields.Item("ContractID").Value, Integer)

                    ' Recherche d'autres équipements liés à ce contrat de garantie
                    aRS.DoQuery("SELECT Insid FROM CTR1 where ContractID=" & ContractID_Garantie_FESource.ToString & " and Insid<>" & InsID_FERemplacee.ToString)
                    ' Nothing here means the warranty contract covers only the replaced card, so
                    ' the contract follows the card to the internal customer. Otherwise the
                    ' collected cards stay with the former customer, and the contract is split
                    ' later. Example: a warranty contract covering cards 10, 11 and 12, with 11
                    ' replaced, collects "10" and "12".
                    If aRS.EoF Then
                        aCollFEGarantieSource = Nothing
                    Else
                        While Not aRS.EoF
                            aCollFEGarantieSource.Add(aRS.Fields.Item("insID").Value.ToString)
                            aRS.MoveNext()
                        End While
                    End If

                End If

                ' The old and new warranty ids start out equal. The new one changes only if the
                ' contract is split and a new contract is added.
                aAnnul.AncienContratGarantieFEremplacee = ContractID_Garantie_FESource
                aAnnul.NouveauContratGarantieFEremplacee = ContractID_Garantie_FESource

                ' Recherche du n° contrat de garantie autres matériels associés à la FE Remplacante
                aRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & InsID_FERemplacante.ToString)
                If aRS.EoF Then
                    ContractID_Garantie_FERemplacante = -1
                    aCollFEGarantieRemplacante = Nothing
                Else
                    ContractID_Garantie_FERemplacante = CType(aRS.Fields.Item("ContractID").Value, Integer)

                    ' Recherche d'autres équipements liés à ce contrat de garantie
                    aRS.DoQuery("SELECT Insid FROM CTR1 where CTR1.ContractID=" & ContractID_Garantie_FERemplacante.ToString & " and InsId<>" & InsID_FERemplacante.ToString)
                    If aRS.EoF Then
                        aCollFEGarantieRemplacante = Nothing
                    Else
                        While Not aRS.EoF
                            aCollFEGarantieRemplacante.Add(aRS.Fields.Item("insID").Value.ToString)
                            aRS.MoveNext()
                        End While
                    End If

                End If

                ' Only the old id is set for the replacement's warranty contract here.
                ' NouveauContratGarantieFEremplacante is set later, and only if that contract is
                ' split.
                aAnnul.AncienContratGarantieFEremplacante = ContractID_Garantie_FERemplacante

#End Region

                ' MAJ de la fiche équipement X pour y modifier le client associé

                '--------------------------------------------------------------------------------
                SBOTools.StartTransaction("")
                '--------------------------------------------------------------------------------

                'on sauvegarde les autres fe liée à la fe source
                SBOTools.AddLog("Echange_Validation : Sauvegarde des autres FE du contrat de loc.", 4)
                ' The other cards of the rental contract are read before the unlinking below
                ' changes CTR1.
                aRS.DoQuery("SELECT ItemCode, InsID FROM CTR1 WHERE ContractID=" & ContractID_Location.ToString & " AND InsID<>" & InsID_FERemplacee.ToString)
                While Not aRS.EoF()
                    colFEcs.Add(aRS.Fields.Item("InsId").Value.ToString)
                    aRS.MoveNext()
                End While

                SBOTools.AddLog("Echange_Validation : Délinkage", 4)
                SBOTools.AddLog("Echange_Validation : a. Délinkage de ContractIDlocation", 5)
                ' Unlinking order: the rental contract, then each existing warranty contract, then
                ' both cards. Any failure rolls back through SBOTools.EndTransaction and leaves
                ' the wizard open.
                If Not SBOTools.UnLinkServiceContract(ContractID_Location) Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                    Exit Sub
                End If

                SBOTools.AddLog("Echange_Validation : a. Délinkage de ContractIDgarantie_FE1", 5)
                If ContractID_Garantie_FESource <> -1 Then
                    If Not SBOTools.UnLinkServiceContract(ContractID_Garantie_FESource) Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                        Exit Sub
                    End If
                End If

                SBOTools.AddLog("Echange_Validation : a. Délinkage de ContractIDgarantie_FE2", 5)
                If ContractID_Garantie_FERemplacante <> -1 Then
                    If Not SBOTools.UnLinkServiceContract(ContractID_Garantie_FERemplacante) Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                        Exit Sub
                    End If
                End If

                SBOTools.AddLog("Echange_Validation : b. Délinkage de insID_FE1", 5)
                If Not SBOTools.UnLinkCustomerEquipmentCard(InsID_FERemplacee) Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                    Exit Sub
                End If

                SBOTools.AddLog("Echange_Validation : b. Délinkage de insID_FE2", 5)
                If Not SBOTools.UnLinkCustomerEquipmentCard(InsID_FERemplacante) Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                    Exit Sub
                End If

                SBOTools.AddLog("Echange_Validation : Délinkage effectué", 4)
                SBOTools.AddLog("Echange_Validation : Mise a jour de la FE à remplacer (" & InsID_FERemplacee.ToString & ")", 4)

                ' Both cards are reloaded after unlinking, so the edits start from their current
                ' state. The GetByKey results are not checked.
                aCustomerEquipmentCards_Source.GetByKey(InsID_FERemplacee)
                aCustomerEquipmentCards_Remplacant.GetByKey(InsID_FERemplacante)

                ' LOG : FE RData
                aAnnul.SaveInfoFE(InsID_FERemplacee, aCustomerEquipmentCards_Source)

                ' The market moves from the replaced card to the replacement card. It is read here
                ' and cleared on the source, then written on the replacement below, or cleared
                ' there too when empty.
                MarcheSourceID = CType(aCustomerEquipmentCards_Source.UserFields.Fields.Item("U_MARCHE").Value, String)
                aCustomerEquipmentCards_Source.UserFields.Fields.Item("U_MARCHE").SetNullValue()

                ' The customer, agency and full address of the replaced card are kept. The
                ' replacement card takes them over further down.
                CardCode_FEARemplacer = aCustomerEquipmentCards_Source.CustomerCode
                Dim AgenceCode_FEARemplacer As String = CType(aCustomerEquipmentCards_Source.UserFields.Fields.Item("U_IXVINOR_Agence").Value, String)
                InstallLocation_FEARemplacer = aCustomerEquipmentCards_Source.InstallLocation
                Street_FEARemplacer = aCustomerEquipmentCards_Source.Street
                Block_FEARemplacer = aCustomerEquipmentCards_Source.Block
                ZipCode_FEARemplacer = aCustomerEquipmentCards_Source.ZipCode
                City_FEARemplacer = aCustomerEquipmentCards_Source.City
                County_FEARemplacer = aCustomerEquipmentCards_Source.County
                Country_FEARemplacer = aCustomerEquipmentCards_Source.CountryCode
                State_FEARemplacer = aCustomerEquipmentCards_Source.StateCode

                ' Only the customer and, when one is selected, the internal agency change on the
                ' replaced card. Its address fields stay as they were.
                aCustomerEquipmentCards_Source.CustomerCode = frmAssistantEchange_ClientInt

                If CType(aForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then aCustomerEquipmentCards_Source.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = CType(aForm.Items.Item("cAgenceInt").Specific, SAPbouiCOM.ComboBox).Selected.Value

                ' Enregistrement des modifs dans la table "événements commerciaux"
                SBOTools.AddLog("Echange_Validation : Création de l'événement dans IXVINOR_NORNEFEN_EVTFE", 5)
                ' Event row for the replaced card. U_CardCode is its former customer, U_Libelle1
                ' the form comment, U_Libelle3 and U_Libelle4 the replaced and replacement
                ' serials, and U_ContractID the rental contract. Code and Name use the same MAX+1
                ' expression as the other inserts.
                sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] " & _
                       "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                       "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              InsID_FERemplacee.ToString & ", "
                sSQL &= "'" & Objets.StrClean(CardCode_FEARemplacer, False) & "', "
                sSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                sSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                sSQL &= "6,"
                sSQL &= "'" & Format(CType(aForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                sSQL &= "'" & Objets.StrClean(aForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                sSQL &= "'',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Source.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Remplacant.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                sSQL &= "'" & Objets.StrClean(My.Computer.Name, False) & "',"
                sSQL &= ContractID_Location.ToString
                sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                aRS.DoQuery(sSQL)

                ' Called right after the insert, before any other event row is written.
                aAnnul.AddLastEvtFE()
                SBOTools.AddLog("Echange_Validation : " & sSQL, 6)

                ' A non-zero Update result means failure: the transaction is rolled back and Exit
                ' Sub skips aForm.Close, so the wizard stays open.
                If aCustomerEquipmentCards_Source.Update Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : La mise à jour de la fiche équipement à remplacer a échouée : " & SBOcomp.GetLastErrorDescription(), CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                    Exit Sub
                Else
                    SBOTools.AddLog("Echange_Validation : Mise à jour de la FE " & InsID_FERemplacee.ToString & " effectuée", 5)
                End If

                ' Mise à jour des contrats de garantie éventuellement liés à l'équipement source
                If ContractID_Garantie_FESource <> -1 AndAlso aCollFEGarantieSource Is Nothing Then
                    SBOTools.AddLog("Echange_Validation : Mise à jour du contrat de garantie " & ContractID_Garantie_FESource.ToString, 4)

                    aServiceContract_Garantie_source.GetByKey(ContractID_Garantie_FESource)

                    ' Annul LD : sauvegarde des infos du CS
                    aAnnul.SaveInfoCS(aServiceContract_Garantie_source)

                    aServiceContract_Garantie_source.CustomerCode = frmAssistantEchange_ClientInt

                    If aServiceContract_Garantie_source.Update Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement à remplacer impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                        Exit Sub
                    Else
                        SBOTools.AddLog("Echange_Validation : Mise à jour du contrat " & ContractID_Garantie_FESource.ToString & " effectuée", 5)
                    End If
                End If

                SBOTools.AddLog("Echange_Validation : Mise à jour de la nouvelle FE (" & InsID_FERemplacante.ToString & ")", 4)
                aCustomerEquipmentCards_Remplacant.GetByKey(InsID_FERemplacante)

                ' LOG : FE CData
                aAnnul.SaveInfoFE(InsID_FERemplacante, aCustomerEquipmentCards_Remplacant)

                ' The replacement card takes over the former customer of the replaced card.
                aCustomerEquipmentCards_Remplacant.CustomerCode = CardCode_FEARemplacer

                'récupération de la marche sur la fiche remplaçante
                If MarcheSourceID <> "" Then
                    aCustomerEquipmentCards_Remplacant.UserFields.Fields.Item("U_MARCHE").Value = MarcheSourceID
                Else
                    aCustomerEquipmentCards_Remplacant.UserFields.Fields.Item("U_MARCHE").SetNullValue()
                End If


                aCustomerEquipmentCards_Remplacant.UserFields.Fields.Item("U_IXVINOR_Agence").Value = AgenceCode_FEARemplacer
                ' The replacement card's previous site is put in front of its site history,
                ' separated by a carriage return. For example, history "B" and site "A" give "A" &
                ' vbCr & "B". This must run before InstallLocation is overwritten below.
                aCustomerEquipmentCards_Remplacant.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = (aCustomerEquipmentCards_Remplacant.InstallLocation & vbCr) + aCustomerEquipmentCards_Remplacant.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value

                ' MAJ des Adresses de la FE celles de la FE équipée
                aCustomerEquipmentCards_Remplacant.InstallLocation = InstallLocation_FEARemplacer
                ' The address is copied field by field from the values saved for the replaced
                ' card, so the replacement card sits at the same site.
                aCustomerEquipmentCards_Remplacant.Street = Street_FEARemplacer
                aCustomerEquipmentCards_Remplacant.Block = Block_FEARemplacer
                aCustomerEquipmentCards_Remplacant.ZipCode = ZipCode_FEARemplacer
                aCustomerEquipmentCards_Remplacant.City = City_FEARemplacer
                aCustomerEquipmentCards_Remplacant.County = County_FEARemplacer
                aCustomerEquipmentCards_Remplacant.CountryCode = Country_FEARemplacer
                aCustomerEquipmentCards_Remplacant.StateCode = State_FEARemplacer

                ' Enregistrement des modifs dans la table "événements commerciaux"
                SBOTools.AddLog("Echange_Validation : Ajout de l'événement dans IXVINOR_NORNEFEN_EVTFE ", 5)
                ' Event row for the replacement card. U_CardCode again holds the former customer
                ' of the replaced card, and the serial columns keep the same order as in the first
                ' row.
                sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] " & _
                       "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " & _
                       "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              InsID_FERemplacante.ToString & ", "
                sSQL &= "'" & Objets.StrClean(CardCode_FEARemplacer, False) & "', "
                sSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                sSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                sSQL &= "6,"
                sSQL &= "'" & Format(CType(aForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                sSQL &= "'" & Objets.StrClean(aForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                sSQL &= "'',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Source.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Remplacant.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                sSQL &= "'" & Objets.StrClean(My.Computer.Name, False) & "',"
                sSQL &= ContractID_Location.ToString
                sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                aRS.DoQuery(sSQL)

                aAnnul.AddLastEvtFE()
                SBOTools.AddLog("Echange_Validation : " & sSQL, 6)

                If aCustomerEquipmentCards_Remplacant.Update Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : La mise à jour de la fiche équipement de remplacement a échouée : " & SBOcomp.GetLastErrorDescription(), CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                Else
                    SBOTools.AddLog("Echange_Validation : Mise à jour de la FE " & InsID_FERemplacante.ToString & " effectuée", 5)
                End If

                ' Mise à jour des contrats de garantie éventuellement liés à l'équipement de remplacement
                If ContractID_Garantie_FERemplacante <> -1 AndAlso aCollFEGarantieRemplacante Is Nothing Then
                    ' The replacement's warranty contract follows it to the former customer only
                    ' when that contract covers the replacement card alone.
                    SBOTools.AddLog("Echange_Validation : Mise à jour du contrat de garantie " & ContractID_Garantie_FERemplacante.ToString, 4)
                    aServiceContract_Garantie_Remplacant.GetByKey(ContractID_Garantie_FERemplacante)

                    ' Annul LD : sauvegarde des infos du CS
                    aAnnul.SaveInfoCS(aServiceContract_Garantie_Remplacant)

                    aServiceContract_Garantie_Remplacant.CustomerCode = CardCode_FEARemplacer

                    If aServiceContract_Garantie_Remplacant.Update Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Mise à jour du contrat de garantie de l'équipement de remplacement impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        SBOTools.AddLog("Echange_Validation : Mise à jour du contrat " & ContractID_Garantie_FERemplacante.ToString & " effectuée", 5)
                    End If
                End If

                ' Rétablissement du contrat de location avec la nouvelle FE
                SBOTools.AddLog("Echange_Validation : Rétablissement du contrat de location", 4)

                ' The rental contract is reloaded and set to serial-number type before its lines
                ' are written. The GetByKey result is not checked.
                aServiceContract_Location.GetByKey(ContractID_Location)
                aServiceContract_Location.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                For Each enreg As String In colFEcs
                    ' A line is added only when the current line already holds an item. An empty
                    ' current line is filled first, and each later card gets a new line. Example:
                    ' a rental contract holding 101, 102 and 103, with 102 replaced, is rebuilt
                    ' with 101, 103 and then the replacement card.
                    If aServiceContract_Location.Lines.ItemCode <> "" Then aServiceContract_Location.Lines.Add()
                    ' A card no longer in OINS is skipped. If the current line is still empty, the
                    ' next card fills it.
                    aRS.DoQuery("select * from OINS where insId=" & enreg)
                    If aRS.EoF = False Then
                        aServiceContract_Location.Lines.ItemCode = CType(aRS.Fields.Item("itemCode").Value, String)
                        aServiceContract_Location.Lines.InternalSerialNum = CType(aRS.Fields.Item("InternalSN").Value, String)
                    End If
                Next

                ' On ajoute ensuite l'instance remplacante
                If aServiceContract_Location.Lines.ItemCode <> "" Then aServiceContract_Location.Lines.Add()
                aServiceContract_Location.Lines.ItemCode = aCustomerEquipmentCards_Remplacant.ItemCode
                aServiceContract_Location.Lines.InternalSerialNum = aCustomerEquipmentCards_Remplacant.InternalSerialNum

                ' Enregistrement des modifs dans la table "événements commerciaux"
                SBOTools.AddLog("frmAssistantEchange_Validation : Traitement du contrat " & ContractID_Location.ToString & " : Ajout de l'enregistrement dans la table évènement", 5)
                ' The EVTCS event row is built here but only run after the rental contract update
                ' succeeds.
                sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] " & _
                       "([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                       "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                              ContractID_Location.ToString & ", "
                sSQL &= "'" & Objets.StrClean(Objets.StrClean(CardCode_FEARemplacer, False), False) & "', "
                sSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                sSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                sSQL &= "6,"
                sSQL &= "'" & Format(CType(aForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                sSQL &= "'" & Objets.StrClean(aForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                sSQL &= "'',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Source.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(aCustomerEquipmentCards_Remplacant.InternalSerialNum, False) & "',"
                sSQL &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                sSQL &= "'" & Objets.StrClean(My.Computer.Name, False) & "'"
                sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                SBOTools.AddLog("Gel_Validation : " & sSQL, 6)

                ' A failed rebuild of the rental contract rolls back everything done since
                ' StartTransaction, including the card updates.
                If aServiceContract_Location.Update Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : La reconstitution du contrat de location a échoué : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                Else
                    SBOTools.AddLog("Echange_Validation : Mise à jour de " & ContractID_Location.ToString & " effectuée", 5)
                End If

                ' The contract event is written only now, after the rental contract update has
                ' succeeded. AddLastEvtCS follows right after, as AddLastEvtFE does for the card
                ' rows.
                aRS.DoQuery(sSQL)
                aAnnul.AddLastEvtCS()

                SBOTools.AddLog("Echange_Validation : Relinkage des CS", 4)
                ' On lance le relinkage uniquement pour les contrats qui n'ont pas été splités
                If aCollFEGarantieSource Is Nothing Then
                    ' Relink branch for a warranty contract that is not split, or does not exist.
                    ' ReLinkServiceContract is skipped when the id is -1, but this log line still
                    ' prints -1.
                    SBOTools.AddLog("Echange_Validation : Relinkage auto du CS " & ContractID_Garantie_FESource.ToString, 5)
                    If ContractID_Garantie_FESource <> -1 AndAlso Not SBOTools.ReLinkServiceContract(ContractID_Garantie_FESource) Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' Création du nouveau contrat
                Else
                    ' Split branch. A new warranty contract, copied from the old one through
                    ' CopyInfosOfCS, is created for the replaced card alone under the internal
                    ' customer. The old contract is then rebuilt with the remaining cards and
                    ' keeps its customer.
                    SBOTools.AddLog("Echange_Validation : Création d'un contrat de garantie pour la FE remplacée", 4)
                    aServiceContract_Garantie_Nouveau = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                    aServiceContract_Garantie_source.GetByKey(ContractID_Garantie_FESource)
                    SBOTools.CopyInfosOfCS(aServiceContract_Garantie_source, aServiceContract_Garantie_Nouveau)
                    aServiceContract_Garantie_Nouveau.CustomerCode = frmAssistantEchange_ClientInt
                    aServiceContract_Garantie_Nouveau.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    ' The single line of the new contract describes the replaced card from OINS:
                    ' serial, item, name, group and manufacturer serial.
                    aRS.DoQuery("select * from OINS where InsId=" & InsID_FERemplacee.ToString)
                    If aRS.EoF = False Then
                        aServiceContract_Garantie_Nouveau.Lines.InternalSerialNum = CType(aRS.Fields.Item("InternalSN").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemCode = CType(aRS.Fields.Item("ItemCode").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemName = CType(aRS.Fields.Item("ItemName").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemGroup = CType(aRS.Fields.Item("ItemGroup").Value, Integer)
                        aServiceContract_Garantie_Nouveau.Lines.ManufacturerSerialNum = CType(aRS.Fields.Item("manufSN").Value, String)
                    End If

                    ' Add returns 0 on success. The key from GetNewObjectKey is then loaded back,
                    ' and if that load fails the transaction is also rolled back.
                    If aServiceContract_Garantie_Nouveau.Add() Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Création du nouveau contrat de garantie de l'équipement à remplacer impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        ' Le contrat a été ajouté, mais on ne peut vérifier son existence
                        ' On arrete tout, et on rollback
                        If Not aServiceContract_Garantie_Nouveau.GetByKey(CType(SBOcomp.GetNewObjectKey, Integer)) Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : La création du nouveau contrat de garantie a été effectuée, mais on ne peut pas y accéder", CType(5, SAPbouiCOM.BoMessageTime), True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        Else
                            ' maj des infos leiés à l'annul LD
                            aAnnul.NouveauContratGarantieFEremplacee = aServiceContract_Garantie_Nouveau.ContractID

                            SBOTools.AddLog("frmAssistantEchange_Validation : mise à jour des dates du nouveau contrat de garantie", 4)
                            ' The dates are copied after Add, from the header and current line of
                            ' the old contract, and need a second Update.
                            aServiceContract_Garantie_Nouveau.StartDate = aServiceContract_Garantie_source.StartDate
                            aServiceContract_Garantie_Nouveau.Lines.StartDate = aServiceContract_Garantie_source.Lines.StartDate

                            aServiceContract_Garantie_Nouveau.EndDate = aServiceContract_Garantie_source.EndDate
                            aServiceContract_Garantie_Nouveau.Lines.EndDate = aServiceContract_Garantie_source.Lines.EndDate
                            aServiceContract_Garantie_Nouveau.TerminationDate = aServiceContract_Garantie_source.TerminationDate
                            aServiceContract_Garantie_Nouveau.Lines.TerminationDate = aServiceContract_Garantie_source.Lines.TerminationDate

                            If aServiceContract_Garantie_Nouveau.Update Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : modification des dates du nouveau contrat de garantie de l'équipement à remplacer impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Exit Sub
                            End If
                        End If
                    End If

                    SBOTools.AddLog("Echange_Validation : Relinkage manuel du CS " & ContractID_Garantie_FESource.ToString, 5)

                    ' The old contract is reloaded, and its lines are overwritten with the other
                    ' cards collected before the transaction.
                    aServiceContract_Garantie_source.GetByKey(ContractID_Garantie_FESource)
                    aServiceContract_Garantie_source.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    For Each enreg As String In aCollFEGarantieSource
                        aRS.DoQuery("select * from OINS where Insid=" & enreg)
                        If aRS.EoF = False Then
                            aServiceContract_Garantie_source.Lines.InternalSerialNum = CType(aRS.Fields.Item("InternalSN").Value, String)
                            aServiceContract_Garantie_source.Lines.ItemCode = CType(aRS.Fields.Item("ItemCode").Value, String)
                            aServiceContract_Garantie_source.Lines.ItemName = CType(aRS.Fields.Item("ItemName").Value, String)
                            aServiceContract_Garantie_source.Lines.ItemGroup = CType(aRS.Fields.Item("ItemGroup").Value, Integer)
                            aServiceContract_Garantie_source.Lines.ManufacturerSerialNum = CType(aRS.Fields.Item("manufSN").Value, String)
                            If aServiceContract_Garantie_source.Lines.Count < aCollFEGarantieSource.Count Then
                                aServiceContract_Garantie_source.Lines.Add()
                            End If
                        End If
                    Next

                    If aServiceContract_Garantie_source.Update Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Erreur lors de la modification de l'ancien contrat de garantie de la FE remplacée : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        ' The contract was rebuilt here instead of through ReLinkServiceContract,
                        ' so its entry is removed from SBOTools.colBackupLinkServiceContract.
                        SBOTools.colBackupLinkServiceContract.Remove(ContractID_Garantie_FESource.ToString)
                        SBOTools.AddLog("frmAssistantEchange_Validation : Relinkage manuel du CS " & ContractID_Garantie_FESource.ToString & " effectué", 3)
                    End If
                End If

                ' On lance le relinkage uniquement pour les contrats qui n'ont pas été splités
                If aCollFEGarantieRemplacante Is Nothing Then

                    ' Same relink-or-split choice for the replacement's warranty contract. Here
                    ' the new contract goes to the former customer, and the old one keeps the
                    ' other cards.
                    SBOTools.AddLog("Echange_Validation : Relinkage auto du CS " & ContractID_Garantie_FERemplacante.ToString, 5)

                    If ContractID_Garantie_FERemplacante <> -1 AndAlso Not SBOTools.ReLinkServiceContract(ContractID_Garantie_FERemplacante) Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    ' Création du nouveau contrat
                Else

                    SBOTools.AddLog("Echange_Validation : Création d'un contrat de garantie pour la FE de remplacement", 4)
                    aServiceContract_Garantie_Nouveau = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                    aServiceContract_Garantie_Remplacant.GetByKey(ContractID_Garantie_FERemplacante)
                    aServiceContract_Garantie_Nouveau.CustomerCode = CardCode_FEARemplacer
                    SBOTools.CopyInfosOfCS(aServiceContract_Garantie_Remplacant, aServiceContract_Garantie_Nouveau)
                    aServiceContract_Garantie_Nouveau.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    aRS.DoQuery("select * from OINS where InsId=" & InsID_FERemplacante.ToString)
                    If aRS.EoF = False Then
                        aServiceContract_Garantie_Nouveau.Lines.InternalSerialNum = CType(aRS.Fields.Item("InternalSN").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemCode = CType(aRS.Fields.Item("ItemCode").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemName = CType(aRS.Fields.Item("ItemName").Value, String)
                        aServiceContract_Garantie_Nouveau.Lines.ItemGroup = CType(aRS.Fields.Item("ItemGroup").Value, Integer)
                        aServiceContract_Garantie_Nouveau.Lines.ManufacturerSerialNum = CType(aRS.Fields.Item("manufSN").Value, String)
                    End If

                    If aServiceContract_Garantie_Nouveau.Add() Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Création du nouveau contrat de garantie de l'équipement de remplacement impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        ' Le contrat a été ajouté, mais on ne peut vérifier son existence
                        ' On arrete tout, et on rollback
                        If Not aServiceContract_Garantie_Nouveau.GetByKey(CType(SBOcomp.GetNewObjectKey, Integer)) Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : La création du nouveau contrat de garantie a été effectuée, mais il est impossible d'y accéder", CType(5, SAPbouiCOM.BoMessageTime), True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        Else
                            ' Cas du nouveau CS
                            aAnnul.NouveauContratGarantieFEremplacante = aServiceContract_Garantie_Nouveau.ContractID

                            SBOTools.AddLog("frmAssistantEchange_Validation : mise à jour des dates du nouveau contrat de garantie", 4)
                            ' Same date copy as for the replaced card's new contract, taken from
                            ' the replacement's old warranty contract.
                            aServiceContract_Garantie_Nouveau.StartDate = aServiceContract_Garantie_Remplacant.StartDate
                            aServiceContract_Garantie_Nouveau.Lines.StartDate = aServiceContract_Garantie_Remplacant.Lines.StartDate

                            aServiceContract_Garantie_Nouveau.EndDate = aServiceContract_Garantie_Remplacant.EndDate
                            aServiceContract_Garantie_Nouveau.Lines.EndDate = aServiceContract_Garantie_Remplacant.Lines.EndDate

                            aServiceContract_Garantie_Nouveau.TerminationDate = aServiceContract_Garantie_Remplacant.TerminationDate
                            aServiceContract_Garantie_Nouveau.Lines.TerminationDate = aServiceContract_Garantie_Remplacant.Lines.TerminationDate

                            If aServiceContract_Garantie_Nouveau.Update Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : modification des dates du nouveau contrat de garantie de l'équipement de remplacement impossible : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Exit Sub
                            End If
                        End If
                    End If

                    SBOTools.AddLog("Echange_Validation : Relinkage manuel du CS " & ContractID_Garantie_FERemplacante.ToString, 5)
                    aServiceContract_Garantie_Remplacant.GetByKey(ContractID_Garantie_FERemplacante)
                    aServiceContract_Garantie_Remplacant.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    For Each enreg As String In aCollFEGarantieRemplacante
                        aRS.DoQuery("select * from OINS where Insid=" & enreg)
                        If aRS.EoF = False Then
                            aServiceContract_Garantie_Remplacant.Lines.InternalSerialNum = CType(aRS.Fields.Item("InternalSN").Value, String)
                            aServiceContract_Garantie_Remplacant.Lines.ItemCode = CType(aRS.Fields.Item("ItemCode").Value, String)
                            aServiceContract_Garantie_Remplacant.Lines.ItemName = CType(aRS.Fields.Item("ItemName").Value, String)
                            aServiceContract_Garantie_Remplacant.Lines.ItemGroup = CType(aRS.Fields.Item("ItemGroup").Value, Integer)
                            aServiceContract_Garantie_Remplacant.Lines.ManufacturerSerialNum = CType(aRS.Fields.Item("manufSN").Value, String)
                            ' Same line-count rule as for the replaced card's old contract: one
                            ' line per collected card.
                            If aServiceContract_Garantie_Remplacant.Lines.Count < aCollFEGarantieRemplacante.Count Then
                                aServiceContract_Garantie_Remplacant.Lines.Add()
                            End If
                        End If
                    Next

                    If aServiceContract_Garantie_Remplacant.Update Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : Erreur lors de la modification de l'ancien contrat de garantie de la FE de remplacement : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    Else
                        ' This contract was also rebuilt by hand, so its backup entry is removed
                        ' as well.
                        SBOTools.colBackupLinkServiceContract.Remove(ContractID_Garantie_FERemplacante.ToString)
                        SBOTools.AddLog("frmAssistantEchange_Validation : Relinkage manuel du CS " & ContractID_Garantie_FERemplacante.ToString & " effectué", 3)
                    End If
                End If

                ' MAJ du NumOperation dans l'activité
                frmAssistantEchange_NumOp = aAnnul.Save
                ' The undo record is saved, and its operation number written into the activity,
                ' while still inside the transaction, just before the commit.
                UpdateActivity(pFormUID, frmAssistantEchange_NumOp)

                SBOTools.AddLog("Echange_Validation : Commit", 5)

                ' Tout s'est bien passé, je fais un commit
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                ' Traitement du devis lié au CS concerné appel loc
                UpdateDevisModeleContractID(ContractID_Location)

                ' After the commit, the quote is found through U_NUMDEVIS of
                ' IXVINOR_CONTRATSERVICE, keyed by the rental contract id. An empty result skips
                ' the quote.
                SBOTools.AddLog("Echange_Validation : Ouverture du devis du contrat " & ContractID_Location.ToString & " : récupération du numéro du devis", 5)

                Dim strNumDevis As String = SBOTools.GetSelect("SELECT U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='" & ContractID_Location.ToString.Trim & "'")
                If strNumDevis <> "" Then
                    SBOTools.AddLog("Echange_Validation : Ouverture du devis " & strNumDevis & " du contrat " & ContractID_Location.ToString & " : message à l'utilisateur", 5)
                    SBOapp.MessageBox("Le devis " & strNumDevis & " associé au contrat de location " & ContractID_Location.ToString & " va maintenant être affiché pour que vous puissiez le modifier.", 1, "Ok")

                    SBOTools.AddLog("Echange_Validation : Ouverture du devis " & strNumDevis & " du contrat " & ContractID_Location.ToString & " : ouverture du devis", 4)
                    ' The opened quote form is kept in aCollFrmDevis and passed to the amendment
                    ' wizard below.
                    aCollFrmDevis.Add(frmDevis.OpenDevisUpdateByDocEntry(CStr(GetDocEntryDevisModele(strNumDevis, ContractID_Location, "")), "Devis à modifier"))
                Else
                    SBOTools.AddLog("Echange_Validation : Ouverture du devis du contrat " & ContractID_Location.ToString & " : aucun devis associé", 5)
                End If

                ' Proposition d'édition d'avenant
                SBOTools.AddLog("Echange_Validation : Proposition d'édition d'avenant", 5)
                ' For the amendment, frmSelectionModeleContrat is reset and given several values.
                ' Its customer code comes from column 5 of the replaced card's grid row, which
                ' still shows the customer as listed before the exchange. Positions 0 and 1 of
                ' insID get the replaced and replacement cards.
                If SBOapp.MessageBox("Voulez-vous générer le document ""Avenant d'Echange""?", 1, "Oui", "Non") = 1 Then
                    SBOTools.AddLog("Echange_Validation : édition de l'avenant", 4)
                    frmSelectionModeleContrat.ResetParam()
                    frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = aCollFrmDevis
                    frmSelectionModeleContrat.CardCode = CType(SBOGridFESource.DataTable.GetValue(5, SBOGridFESource.GetDataTableRowIndex(SBOGridFESource.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), String)
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_Ech"
                    frmSelectionModeleContrat.Operation = aAnnul.NumOperation
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    ReDim frmSelectionModeleContrat.insID(2)
                    frmSelectionModeleContrat.insID(0) = CType(SBOGridFESource.DataTable.GetValue(0, SBOGridFESource.GetDataTableRowIndex(SBOGridFESource.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)
                    frmSelectionModeleContrat.insID(1) = CType(SBOGridFERemplacante.DataTable.GetValue(0, SBOGridFERemplacante.GetDataTableRowIndex(SBOGridFERemplacante.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer)
                    frmSelectionModeleContrat.ContractID = 0
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                End If

                ' Il faut être certain à ce stade que le lien de sauvegarde ne contient plus les contrats du contrat
                SBOTools.colBackupLinkServiceContract.Remove(ContractID_Location.ToString)

                ' C'est pas forcément très joli mais en attentant mieux
                SBOTools.colBackupLinkCustomerEquipmentCard.Remove(InsID_FERemplacee.ToString)
                SBOTools.colBackupLinkCustomerEquipmentCard.Remove(InsID_FERemplacante.ToString)

                SBOTools.AddLog("Echange_Validation : Corrige le prochain numéro de contrat de service", 4)

                ' CorrectServiceContractNextKey runs after the commit. If it fails, only a message
                ' is shown, and the exchange stays in place.
                If Not SBOTools.CorrectServiceContractNextKey Then
                    SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, CType(5, SAPbouiCOM.BoMessageTime), True)
                    SBOapp.MessageBox("L'échange a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.", 1, "Ok")
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : Echange effectué.", CType(5, SAPbouiCOM.BoMessageTime), False)
                    SBOapp.MessageBox("Echange effectué.", 1, "Ok")
                End If

                SBOTools.AddLog("Echange_Validation : Fermeture de l'assistant", 4)
                ' The wizard closes only at the end of this path. Each early Exit Sub above leaves
                ' it open.
                aForm.Close()

            Catch exc As Exception
                ' A rollback runs only when a transaction is open. Exceptions raised before
                ' StartTransaction, or after the commit, end here without one.
                If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                SBOTools.AddLog("frmAssistantEchange_Validation : RollBack effectué", 3)
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Validation : " & exc.Message & " (StackTrace=" & exc.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Process de l'avenant d'échange du matériel
    ''' </summary>
    Public Sub frmAssistantEchange_Build_Avenant(ByVal pFormUID As String)

        ' Starts a visible Word instance and opens ModeleAvenant.doc from the application folder.
        ' Item "2" of the calling form gives the customer code and item "10" the contract id.
        ' FusionWord receives the document and the recordset.
        Dim MyWord As New MG2S_WordLibrary.MG2S_WordLibrary
        Try
            Dim aEditText As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item("2").Specific, SAPbouiCOM.EditText)

            Dim aContractID As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item("10").Specific, SAPbouiCOM.EditText)

            SBOTools.StatusBarSetText("Chargement de MS Word...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)
            ' Start Word.

            Dim WORDApp As Microsoft.Office.Interop.Word.Application = New Microsoft.Office.Interop.Word.Application
            WORDApp.Visible = True

            SBOTools.StatusBarSetText("Chargement du modèle de document...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

            Dim WORDDoc As Microsoft.Office.Interop.Word.Document
            Dim WORDDocs As Microsoft.Office.Interop.Word.Documents = WORDApp.Documents

            WORDDoc = WORDDocs.Open(ModNorneFen.AppPath & "ModeleAvenant.doc")

            ' Construction du dataset et appel de word
            SBOTools.StatusBarSetText("Fusion du document...", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_None)

            Dim aRS As SAPbobsCOM.Recordset
            aRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The query combines company data, the customer with its bill-to addresses (adrestype
            ' 'B') and one contract. Val keeps the leading number of the contract text, so "12"
            ' gives 12 and non-numeric text gives 0.
            aRS.DoQuery("select * from oadm, adm1, ocrd, crd1, octr where ocrd.cardcode='" & Objets.StrClean(aEditText.Value.ToString, False) & "' and crd1.cardcode=ocrd.cardcode and adrestype='B' and ContractID=" & CLng(Val(aContractID.Value.ToString)).ToString)

            ' The merge runs only when a row exists. Otherwise Word stays open on the template as
            ' it was loaded.
            If aRS.EoF = False Then MG2S_WordLibrary.MG2S_WordLibrary.FusionWord(WORDDoc, aRS)

        Catch exc As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_Avenant_Click : " & exc.Message & " (Stacktrace=" & exc.StackTrace & ")")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Opens the exchange wizard: the internal customer of the settings receives the replaced
    ''' units, the internal agencies fill cAgenceInt, and both grids list their units.
    ''' </summary>
    Public Sub frmAssistantEchange_Load()
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' The counter makes each form UID unique, so several wizards can be open at once
            ' without a UID clash in SBOforms.
            Dim strNewUniqueId As String = "MG2S_FAsECH" & MG2S_FAssECH_Count.ToString
            MG2S_FAssECH_Count += 1

            oXmlDoc.Load(AppPath & "frmAssECH.srf")
            ' Image paths in the srf file point to a fixed folder. They are rewritten to AppPath
            ' before the XML is loaded.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form's uid attribute is replaced by the new UID before LoadBatchActions, so
            ' SBOforms.Item(strNewUniqueId) finds this form.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            ' The internal customer is read once per load. Validation depends on it and does not
            ' read it again. The GetByKey result is not checked.
            frmAssistantEchange_ClientInt = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            With SBOforms.Item(strNewUniqueId)
                ' The "Date" user data source is set to today's date in ddMMyyyy format.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")
                loadAgence(strNewUniqueId, "cAgenceInt")
                ' Both grids are filled using the module-level sort fields, which keep their
                ' values from wizards opened earlier in the session.
                frmAssistantEchange_RefreshgSel(strNewUniqueId, 1)
                frmAssistantEchange_RefreshgSel(strNewUniqueId, 2)
                ' One pane only: bSuivant ends the wizard.
                CType(.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                ' Pane 1 equals frmAssistantEchange_NbEcran, so bSuivant starts on its final,
                ' confirming branch.
                .PaneLevel = 1
            End With
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the units of grid pGrille again (1: unit to replace, 2: replacement), those whose
    ''' serial holds the grid's filter, sorted on the grid's column and direction.
    ''' </summary>
    Public Sub frmAssistantEchange_RefreshgSel(ByVal pFormUID As String, ByVal pGrille As Integer)
        Try
            ' pGrille 1 selects the replaced-unit query and sort fields. Any other value selects
            ' those of grid 2, while the filter and grid item names are built from the number
            ' itself.
            Dim Qry As String = If(pGrille = 1, frmAssistantEchange_ReqSql1, frmAssistantEchange_ReqSql2)
            Dim OrderBy As String = If(pGrille = 1, frmAssistantEchange_gSel1_OrderBy, frmAssistantEchange_gSel2_OrderBy)
            Dim Desc As Boolean = If(pGrille = 1, frmAssistantEchange_gSel1_SensOrderBy, frmAssistantEchange_gSel2_SensOrderBy)
            Dim Filtre As String = SBOTools.GetValEditText(pFormUID, "tFiltre" & pGrille.ToString).Trim
            ' The filter is a substring match on the internal serial. For example, "AB" appends
            ' AND OINS.internalSN LIKE '%AB%'. A blank filter adds nothing.
            If Filtre <> "" Then Qry &= " AND OINS.internalSN LIKE '%" & Objets.StrClean(Filtre, False) & "%'"
            ' The column UID is wrapped in brackets, with any ']' doubled. For example, "Numero de
            ' série" sorted descending gives " ORDER BY [Numero de série] DESC".
            If OrderBy <> "" Then Qry &= " ORDER BY [" & OrderBy.Replace("]", "]]") & "]" & If(Desc, " DESC", "")
            ' ExecuteQuery replaces the grid's DataTable contents with the query result.
            CType(SBOforms.Item(pFormUID).Items.Item("gSel" & pGrille.ToString).Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' bSuivant is disabled after every reload. A row click in each grid is needed before
            ' the exchange can be confirmed.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantEchange_RefreshgSel : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
