' Runs a two-pane SAP Business One wizard that terminates an active service contract. Load builds
' the form from an SRF file under a unique uid and fills the gSelection grid, and ItemEvent routes
' the grid, filter, Suivant, Précédent and early-termination checkbox events to the handlers.
' Selecting a row enables Suivant and stores the customer code in a module field, which
' bSuivant_Click reads when moving to pane 2; on the last pane it asks for confirmation and calls
' Validation. Validation records the contract, its equipment cards and the contracts linked
' through them in a cancellation object, terminates the contract inside a transaction, writes
' event rows, saves the operation, and then offers a document and a penalty invoice. The form's
' TypeEx, "MG2S_FAssRUPT" or "MG2S_FAssRUPTE", chooses the query, the cancellation class and the
' invoice series.
Imports System.Runtime.CompilerServices
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools

Partial Module frmAssistantRuptureContrat


    ''' <summary>
    ''' Counter appended to "MG2S_FAsRUP" so each wizard opened in the session gets its own form
    ''' uid; Load reads it and then increments it.
    ''' </summary>
    Public IXVINOR_FAssRUPT_Count As Integer
    ''' <summary>
    ''' Number of panes: bSuivant_Click advances while PaneLevel is below this value and runs the
    ''' validation once PaneLevel has reached it.
    ''' </summary>
    Private Const frmAssistantRuptureContrat_NbEcran As Integer = 2
    Public frmAssistantRuptureContrat_NumDoc As String
    ''' <summary>
    ''' Customer code of the last row selected in gSelection, read by bSuivant_Click. It is
    ''' module-level, so every open wizard shares it and the latest selection in any of them wins.
    ''' </summary>
    Public frmAssistantRuptureContrat_CardCode As String
    Public frmAssistantRuptureContrat_TypeDocSource As String
    ''' <summary>
    ''' Operation number returned by saving the cancellation object in Validation and passed to
    ''' UpdateActivity.
    ''' </summary>
    Public frmAssistantRuptureContrat_NumOp As Integer

    ''' <summary>
    ''' Column order matters: the handlers read column 0 as the contract ID and column 1 as the
    ''' customer code. bFiltre_Click appends AND and ORDER BY clauses, so the query must end inside
    ''' its WHERE clause.
    ''' </summary>
    Private frmAssistantRuptureContrat_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='A' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S'"
    Private frmAssistantRuptureContratEntretien_ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode as 'Code Client', CstmrName as 'Nom Client', CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' FROM OCTR WHERE SrvcType='R' AND Status='A' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E') and OCTR.CntrcType='S'"

    ''' <summary>
    ''' Entry point for this form's item events. Each case reads the form again by pFormUID, so
    ''' several wizard instances can be open at once.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                Case "gSelection"
                    frmAssistantRuptureContrat_gSelection_ItemPressed(pFormUID, pEvent)
                Case "bSuivant"
                    frmAssistantRuptureContrat_bSuivant_Click(pFormUID)
                Case "bPrecedent"
                    frmAssistantRuptureContrat_bPrecedent_Click(pFormUID)
                ' Ticking early termination shows the penalty checkbox, its label and the detail
                ' comment. Unticking hides them and resets WithPen to "N" and AntComm to empty, so
                ' hidden values never reach the event rows written by Validation.
                Case "chAntRupt"
                        Dim f As SAPbouiCOM.Form
                        f = SBOapp.Forms.Item(pFormUID)
                        Dim vWithPen As Boolean = (f.DataSources.UserDataSources.Item("AntRupt").ValueEx = "Y")
                        ' Focus moves to the comment field before any of the penalty items changes
                        ' visibility.
                        f.Items.Item("Commentair").Click()
                        f.Items.Item("chWithPen").Visible = vWithPen
                        f.Items.Item("lAntDet").Visible = vWithPen
                        f.Items.Item("tCommAnt").Visible = vWithPen
                        If Not vWithPen Then
                            f.DataSources.UserDataSources.Item("WithPen").ValueEx = "N"
                            f.DataSources.UserDataSources.Item("AntComm").ValueEx = ""
                        End If
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                ' Passing Nothing as the sort column makes bFiltre_Click re-run the query with the
                ' serial filter but without an ORDER BY.
                Case "bfiltrer"
                    frmAssistantRuptureContrat_bFiltre_Click(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double-click on the grid acts as Suivant only when Suivant is enabled, which
                ' gSelection_ItemPressed allows only while a row is selected.
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantRuptureContrat_bSuivant_Click(pFormUID)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Stores the form's settings under "NorneFen" when it closes; Load reads them back
                ' through FormXMLLoadSettings before the form is created.
                FormSaveSettings("NorneFen", pFormUID, True, False, "")
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS

        End Select
    End Sub

    Public Sub frmAssistantRuptureContrat_LoadSelect(ByVal pFormUID As String)
        Try
            ' MG2S_FAssRUPT lists rental contracts (U_TypeLoc 'L'), and any other type lists
            ' the 'A' and 'E' contracts. Both queries return only active ('A') contracts with
            ' SrvcType 'R' and CntrcType 'S'.
            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRUPT" Then
                ' ExecuteQuery replaces the grid's DataTable contents, so any earlier selection
                ' and sort are lost.
                CType(CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable, SAPbouiCOM.DataTable).ExecuteQuery(frmAssistantRuptureContrat_ReqSql)
            Else
                CType(CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable, SAPbouiCOM.DataTable).ExecuteQuery(frmAssistantRuptureContratEntretien_ReqSql)

            End If

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles a press on the grid. A press on a column header (Row = -1) re-queries the grid
    ''' sorted on that column; a press on a cell selects only that row. The handler then enables or
    ''' disables Suivant, fills tInfos and stores the customer code to match the selection.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            With CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
                ' Presses on the row-header column are left to the grid, so its own selection
                ' stays as it is.
                If pEvent.ColUID <> "RowsHeader" Then
                    If pEvent.Row = -1 Then
                        frmAssistantRuptureContrat_bFiltre_Click(pFormUID, pEvent.ColUID)
                    Else
                        ' Clearing before adding keeps at most one selected row, so the later
                        ' reads of SelectedRows.Item(0) always refer to the row pressed.
                        .Rows.SelectedRows.Clear()
                        .Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
                If .Rows.SelectedRows.Count > 0 Then
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                Else
                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                End If

                Dim gCE As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                Dim rowsCE As SAPbouiCOM.SelectedRows = gCE.Rows.SelectedRows
                Dim tInfosCE As SAPbouiCOM.EditText = SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific
                If rowsCE.Count <> 0 Then
                    ' GetDataTableRowIndex maps the visible grid row to its DataTable row, which
                    ' can differ once the grid is sorted. Column 0, the contract ID, is passed to
                    ' GetInfosContrat.
                    tInfosCE.Value = GetInfosContrat(gCE.DataTable.GetValue(0, gCE.GetDataTableRowIndex(rowsCE.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                    SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
                    ' Column 1 holds the customer code; bSuivant_Click later uses it to show the
                    ' customer's special conditions.
                    frmAssistantRuptureContrat_CardCode = gCE.DataTable.GetValue(1, gCE.GetDataTableRowIndex(rowsCE.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                Else
                    tInfosCE.Value = String.Empty
                    ' Focus moves to the serial field first, because SAP Business One cannot hide
                    ' an item that has focus.
                    SBOapp.Forms.Item(pFormUID).Items.Item("numserie").Click()
                    SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
                End If

            End With
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Moves back one pane. It restores the "Suivant" caption that pane 2 had replaced with
    ''' "Terminer", and disables itself once pane 1 is reached. For example, going from pane 2 to
    ''' pane 1 leaves Précédent disabled.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bPrecedent_Click(ByVal pFormUID As String)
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
    ''' Terminates the contract selected in the grid. The checks on the date, the internal customer
    ''' and open service calls come first and exit before anything changes. The writes between
    ''' StartTransaction and the commit form one unit, and each failure path in between rolls back.
    ''' After the commit, the document, the invoice and the service-call correction run outside the
    ''' transaction.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_Validation(ByVal pFormUID As String)
        Dim oRs, oRsA As SAPbobsCOM.Recordset
        Dim erreur As Integer
        Dim sqlString, txt As String
        Dim oCStmrServ As SAPbobsCOM.ServiceContracts
        Dim oCustomerEqu As SAPbobsCOM.CustomerEquipmentCards
        Dim oForm As SAPbouiCOM.Form
        Dim oGrid As SAPbouiCOM.Grid

        Dim oItm, insId As Integer
        ' Holds the insID of every equipment card on the contract; the loop after the contract
        ' update clears their fields and writes one event row for each.
        Dim v As New Collection
        Dim vv As New Collection
        Dim insIdGE As New Collection

        Dim contractID, ClientInt1, cardNameC As String
        ' Declared as Object so that the same late-bound calls work on either cancellation class.
        Dim annulationOperation As Object


        ' Only "MG2S_FAssRUPTE" selects the maintenance cancellation class; any other form type
        ' selects the other one.
        If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRUPTE" Then
            annulationOperation = New clsAnnulRuptureCE
        Else
            annulationOperation = New clsAnnulRuptureLD
        End If

        Try
            AddLog("RuptureContrat_Validation : Début", 3)

            ' Returns before any recordset is created or transaction started, so nothing needs to
            ' be undone.
            If SBOTools.GetValEditText(pFormUID, "Date") = "" Then
                AddLog("RuptureContrat_Validation : Date d'opération non valide", 4)
                SBOapp.MessageBox("Veuillez renseigner la date de l'opération", , "Ok")
                Exit Sub
            End If

            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRsA = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oCustomerEqu = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oCStmrServ = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            oForm = SBOforms.Item(pFormUID)
            oGrid = oForm.Items.Item("gSelection").Specific

            ' Loads the parameter row with key 1; the internal customer, the penalty item and the
            ' invoice series are all read from this table.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey(1)
            ClientInt1 = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)

            ' Trim makes a value made only of spaces count as missing, which stops the
            ' termination.
            If ClientInt1.Equals("") Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_Validation : Rupture du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            Else
                AddLog("RuptureContrat_Validation : ClientInt=" & ClientInt1, 4)
            End If

            ' Uses the first row in selection order; because the grid keeps a single selection,
            ' this is the same row that bSuivant_Click showed in its confirmation.
            contractID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))

            annulationOperation.ContractID = contractID

            'Vérification existence appel de service
            If checkServicesCallsOnCS(contractID.ToString) Then
                AddLog("RuptureContrat_Validation : Validation impossible, un appel de service existe sur ce contrat (" & contractID.ToString & ")", 4)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                AddLog("RuptureContrat_Validation : Rollback effectué", 3)
                Exit Sub
            End If

            ' The selected contract is registered first, ahead of its equipment cards and the
            ' linked contracts.
            annulationOperation.AddElements(contractID, clsAnnulation.enTypeElement.ContratDeService)

            'On parcourt d'abord les fiches équipement
            oRs.DoQuery("SELECT insID FROM CTR1 WITH (NOLOCK) WHERE ContractID=" & contractID)
            While Not oRs.EoF
                annulationOperation.AddElements(oRs.Fields.Item("insID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                v.Add(oRs.Fields.Item("insID").Value)
                oRs.MoveNext()
            End While

            'On parcourt ensuite les autres contrats liés par les fiches équipement
            oRs.DoQuery("SELECT ContractID FROM CTR1 WITH (NOLOCK) WHERE insID IN (SELECT insID FROM CTR1 WITH (NOLOCK) WHERE ContractID=" & contractID & ")")

            While Not oRs.EoF
                annulationOperation.AddElements(oRs.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                insIdGE.Add(oRs.Fields.Item("ContractID").Value)
                oRs.MoveNext()
            End While

            AddLog("RuptureContrat_Validation : mise à jour du status Terminé et de la date d'expiration du contrat " & contractID.ToString, 4)
            ' Same contract ID as above. cardNameC takes column 1, which is the customer code, not
            ' the name.
            contractID = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
            cardNameC = oGrid.DataTable.GetValue(1, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString

            ' From here until the commit, the contract update, the quote closing, the card
            ' updates, the event rows and the cancellation save either all commit or are rolled
            ' back.
            SBOTools.StartTransaction("")

            If Not oCStmrServ.GetByKey(contractID) Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_Validation : Impossible d'accéder au contrat de service numéro " & contractID.ToString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog("RuptureContrat_Validation : Rollback effectué", 3)
                Exit Sub
            End If

            ' The original customer and end date are copied into the cancellation object before
            ' EndDate is overwritten a few lines below; swapping the order would record the new
            ' date.
            annulationOperation.client = oCStmrServ.CustomerCode
            annulationOperation.DateDeFinDuContrat = oCStmrServ.EndDate

            oCStmrServ.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            ' The termination date is the wizard date. It is copied into EndDate, U_IXVINOR_FINCTR
            ' and every line's EndDate so that all of them agree.
            oCStmrServ.TerminationDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "Date"))
            oCStmrServ.EndDate = oCStmrServ.TerminationDate
            oCStmrServ.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oCStmrServ.TerminationDate
            oCStmrServ.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            ' Each contract line gets the new end date, so no line outlives the terminated header.
            For oItm = 0 To oCStmrServ.Lines.Count - 1
                oCStmrServ.Lines.SetCurrentLine(oItm)
                oCStmrServ.Lines.EndDate = oCStmrServ.EndDate
            Next

            ' The DI API Update returns 0 on success and an error code otherwise, so the True
            ' branch is the failure case, and GetLastError supplies its text.
            If oCStmrServ.Update Then
                SBOcomp.GetLastError(erreur, txt)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de rompre le contrat de service de location ! Err#" & erreur.ToString & ":" & txt, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog("RuptureContrat_Validation : Rollback effectué", 3)

                Exit Sub
            Else
                AddLog("RuptureContrat_Validation : Mise à jour terminé du contrat effectuée", 5)
            End If

            ' The quote number linked to the contract is kept in the cancellation object and the
            ' quote is closed; when there is no row, both steps are skipped.
            oRs.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code='" & contractID & "'")

            If Not oRs.EoF Then
                annulationOperation.AncienDevis = oRs.Fields.Item(0).Value.ToString

                'Clos le document de vente assoicé à la localisation
                frmDevis.CloseDevis(oRs.Fields.Item(0).Value.ToString, contractID, "", -1)
            End If

            ' Third label of the event rows: empty for a normal termination, "Rupture anticipée"
            ' for an early one, and with " avec pénalités" added when penalties are also ticked.
            ' WithPen only counts when AntRupt is "Y".
            Dim commentairSup As String = ""

            If oForm.DataSources.UserDataSources.Item("AntRupt").ValueEx = "Y" Then
                commentairSup = "Rupture anticipée"
                If oForm.DataSources.UserDataSources.Item("WithPen").ValueEx = "Y" Then commentairSup = commentairSup & " avec pénalités"
            End If

            For Each insId In v
                ' The current U_MARCHE and U_IXVINOR_MotifPrl values are copied into
                ' annulationOperation before they are cleared, so the cancel operation can put
                ' them back. Nothing is cleared when there is no OINS row.
                oRsA.DoQuery("Select U_IXVINOR_MotifPrl, U_MARCHE from OINS where insid = " & insId.ToString)
                If Not oRsA.EoF Then
                    annulationOperation.LastMarche.add(insId, oRsA.Fields.Item(1).Value.ToString)
                    annulationOperation.LastMotifPrl.add(insId, oRsA.Fields.Item(0).Value.ToString)
                    oRsA.DoQuery("Update OINS set  U_MARCHE = NULL , U_IXVINOR_MotifPrl = '' where insid = " & insId.ToString)
                End If

                AddLog("RuptureContrat_Validation : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE pour la FE " & insId.ToString, 4)


                ' The new code is max(code)+1 computed inside the same INSERT...SELECT, with '0'
                ' when the table is empty. For example, existing codes 41 and 42 give 43, and Name
                ' receives the same value. Every existing code must cast to an integer.
                sqlString = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID)" & " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insId.ToString & ", "
                sqlString = sqlString & "'" & StrClean(cardNameC, False) & "', "
                ' Now gives the entry date and the HHmm time; U_Date1 further down takes the
                ' operation date typed in the wizard.
                sqlString = sqlString & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                sqlString = sqlString & "'" & Format(DateTime.Now, "HHmm") & "',"
                sqlString = sqlString & "5,"
                sqlString = sqlString & "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
                ' The labels hold, in order: the contract ID, the user's comment, the
                ' early-termination text and the early-termination detail.
                sqlString = sqlString & "'" & StrClean(contractID.ToString, False) & "',"
                sqlString = sqlString & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
                sqlString = sqlString & "'" & StrClean(commentairSup, False) & "',"
                sqlString = sqlString & "'" & StrClean(oForm.DataSources.UserDataSources.Item("AntComm").Value.ToString, False) & "',"
                sqlString = sqlString & "'" & StrClean(SBOcomp.UserName, False) & "',"
                sqlString = sqlString & "'" & StrClean(My.Computer.Name, False) & "',"
                sqlString = sqlString & contractID.ToString
                sqlString = sqlString & " FROM [@IXVINOR_NORNEFEN_EVTFE]"

                AddLog("RuptureContrat_Validation : " & sqlString, 6)
                oRsA.DoQuery(sqlString)
                ' Called right after each insert, so the cancellation object records the row just
                ' added for this card.
                annulationOperation.AddLastEvtFE()

            Next

            AddLog("RuptureContrat_Validation : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTCS pour le CS " & contractID.ToString, 4)

            ' One contract event row with the same code scheme as the card rows. The customer
            ' comes from the contract object, and the second label is left empty because the
            ' contract ID already has its own column.
            sqlString = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer)" & " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & contractID & ", "
            sqlString = sqlString & "'" & StrClean(oCStmrServ.CustomerCode, False) & "', "
            sqlString = sqlString & "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            sqlString = sqlString & "'" & Format(DateTime.Now, "HHmm") & "',"
            sqlString = sqlString & "5,"
            sqlString = sqlString & "'" & Format(CType(oForm.DataSources.UserDataSources.Item("Date").Value, Date), "yyyyMMdd") & "',"
            sqlString = sqlString & "'" & StrClean(oForm.DataSources.UserDataSources.Item("Commentair").Value.ToString, False) & "',"
            sqlString = sqlString & "'" & "" & "',"
            sqlString = sqlString & "'" & StrClean(commentairSup, False) & "',"
            sqlString = sqlString & "'" & StrClean(oForm.DataSources.UserDataSources.Item("AntComm").Value.ToString, False) & "',"
            sqlString = sqlString & "'" & StrClean(SBOcomp.UserName, False) & "',"
            sqlString = sqlString & "'" & StrClean(My.Computer.Name, False) & "'"
            sqlString = sqlString & " FROM [@IXVINOR_NORNEFEN_EVTCS]"

            AddLog("RuptureContrat_Validation : " & sqlString, 6)
            oRsA.DoQuery(sqlString)
            ' Records the contract event row just inserted, before the cancellation object is
            ' saved.
            annulationOperation.AddLastEvtCS()

            'création de la rupture des contrats
            frmSelectionModeleContrat.ResetParam()
            ' Save returns the operation number, which is kept in the module field and stored
            ' against the form by UpdateActivity before the commit.
            frmAssistantRuptureContrat_NumOp = annulationOperation.Save()
            UpdateActivity(pFormUID, frmAssistantRuptureContrat_NumOp)

            ' From here on, a failure no longer undoes the termination; the catch block only rolls
            ' back while InTransaction is still true.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            SBOTools.AddLog("RuptureContrat_Validation : Proposition d'édition de document", 5)
            ' MessageBox returns 1 for the first button, "Oui".
            If SBOapp.MessageBox("Voulez-vous générer le document ""Rupture de Contrat""?", 1, "Oui", "Non") = 1 Then
                SBOTools.AddLog("RuptureContrat_Validation : Edition du document de rupture de contrat", 4)
                ' The document is built for the customer code and the contract. Setting insID to
                ' Nothing means no single equipment card is targeted.
                frmSelectionModeleContrat.CardCode = cardNameC
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_Ruptu"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.insID = Nothing
                frmSelectionModeleContrat.ContractID = contractID
                frmSelectionModeleContrat.Operation = annulationOperation.NumOperation
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If

            SBOTools.AddLog("RuptureContrat_Validation : Proposition d'édition de Facture", 5)
            If SBOapp.MessageBox("Voulez vous créer une facture de pénalité pour cette rupture?", 1, "Oui", "Non") = 1 Then

                Dim vFormRupture As SAPbouiCOM.Form

                SBOTools.AddLog("RuptureContrat_Validation : Edition de la facture de pénalité", 4)
                ' Activates menu 2053, then waits up to 3 seconds for a form of type 133 to become
                ' active; otherwise it falls back to the most recent form of that type.
                SBOapp.Menus.Item("2053").Activate()

                If WaitForm("133", True, 3) Then
                    SBOTools.AddLog("La form de la facture est bien la form active.", 5)
                    vFormRupture = SBOforms.ActiveForm
                Else
                    SBOTools.AddLog("Malgrés l'attente de 3 secondes, la form de la facture n'est pas la form active -> On prend la dernière form de type 133 à la place.", 2)
                    vFormRupture = SBOTools.GetLastFormByType("133")
                End If

                CType(vFormRupture.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = cardNameC
                ' The form of type -133 with the same TypeCount is the user-field panel paired
                ' with this invoice window, and it receives the contract ID.
                CType(SBOforms.GetFormByTypeAndCount(-133, vFormRupture.TypeCount).Items.Item("U_IXVINOR_ContractID").Specific, SAPbouiCOM.EditText).Value = contractID
                ' The first row of matrix 38 gets the penalty item code from the parameter table.
                CType(CType(vFormRupture.Items.Item("38").Specific, SAPbouiCOM.Matrix).Columns.Item("1").Cells.Item(1).Specific, SAPbouiCOM.EditText).Value = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ArtPen").Value.ToString)

                If oForm.TypeEx = "MG2S_FAssRUPTE" Then
                    ' The maintenance form uses the U_SoucheE series and the other form uses
                    ' U_Souche; the series name is looked up in NNM1 because the combo box is
                    ' selected by description.
                    oRs.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_SoucheE").Value.ToString))
                Else
                    oRs.DoQuery("Select seriesName FROM NNM1 Where Series=" & Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_Souche").Value.ToString))
                End If
                If Not oRs.EoF Then
                    Try
                        ' A failed selection is ignored, so the invoice stays open with its
                        ' default series.
                        CType(vFormRupture.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(oRs.Fields.Item("SeriesName").Value.ToString.Trim, SAPbouiCOM.BoSearchKey.psk_ByDescription)
                    Catch
                    End Try
                End If
            End If

            SBOTools.AddLog("RuptureContrat_Validation : Correction des appels de services", 4)
            ' Runs after the commit, so a failure here is reported as a partial success rather
            ' than rolled back.
            If Not SBOTools.CorrectServiceContractNextKey Then
                SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                SBOapp.MessageBox("La rupture du contrat a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                SBOTools.SetStatusBarMessage("NorneFen : Rupture du contrat effectué.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                SBOapp.MessageBox("Rupture du contrat effectué.")
            End If

            AddLog("RuptureContrat_Validation : Fermeture de l'assistant", 4)
            ' Closing raises et_FORM_CLOSE, which saves the form settings.
            oForm.Close()

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            ' Only rolls back while the transaction is still open; an error after the commit only
            ' shows the message.
            If InTransaction Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
            AddLog("RuptureContrat_Validation : Rollback effectué", 3)
        End Try
    End Sub


    ''' <summary>
    ''' Creates a new wizard window for the given contract kind, fills its grid and starts it on
    ''' pane 1 with nothing selected.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_Load(ByVal pTypeContrat As enTypeContrat)
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' The uid is built before the increment: the first wizard gets "MG2S_FAsRUP0" and the
            ' next one "MG2S_FAsRUP1".
            Dim strNewUniqueId As String = "MG2S_FAsRUP" & IXVINOR_FAssRUPT_Count.ToString
            IXVINOR_FAssRUPT_Count += 1

            oXmlDoc.Load(AppPath & "frmAssRUPT.srf")
            ' Image paths written into the SRF file are redirected to AppPath before the form is
            ' created.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' The maintenance contracts have their own form type, read by LoadSelect and Validation.
            If pTypeContrat = enTypeContrat.Entretien Then
                ' The maintenance contracts get their own form type, which LoadSelect, Validation
                ' and bFiltre_Click test.
                oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssRUPTE"
                oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Rompre un contrat d'entretien"
            End If
            ' Saved settings are merged into the XML before LoadBatchActions creates the form.
            FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                ' The operation date defaults to today, in ddMMyyyy format; Validation turns it
                ' back into a date with DStr2Date.
                .DataSources.UserDataSources.Item("Date").Value = Format(DateAndTime.Now, "ddMMyyyy")
                ' Early termination and penalties start at "N", and the three items that depend on
                ' them start hidden, matching the state the chAntRupt handler produces when the
                ' box is unticked.
                .DataSources.UserDataSources.Item("AntRupt").ValueEx = "N"
                .DataSources.UserDataSources.Item("WithPen").ValueEx = "N"
                .Items.Item("chWithPen").Visible = False
                .Items.Item("lAntDet").Visible = False
                .Items.Item("tCommAnt").Visible = False
                frmAssistantRuptureContrat_LoadSelect(strNewUniqueId)
                ' Both navigation buttons start disabled: no row is selected and this is the first
                ' pane.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .PaneLevel = 1
            End With
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 1 to 2 shows the customer's special conditions; on pane 2 the termination is confirmed
    ''' and validated.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bSuivant_Click(ByVal pFormUID As String)
        ' Précédent is enabled on every press, since any press on Suivant either leaves pane 1 or
        ' is already past it.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRuptureContrat_NbEcran Then
            ' The customer's special conditions are shown using the code stored when the row was
            ' selected, before moving to the next pane.
            ShowContratsConditionsSpecifics(frmAssistantRuptureContrat_CardCode)
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRuptureContrat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            ' The confirmation shows the contract ID from column 0 of the selected row; choosing
            ' "Non" leaves the wizard open on its last pane.
            If SBOapp.MessageBox("Confirmez-vous la rupture du contrat n°" & oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & " ?", 1, "Oui", "Non") = 1 Then
                frmAssistantRuptureContrat_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists the contracts of the form's kind again, those holding the serial typed in numserie,
    ''' sorted on the pressed column.
    ''' </summary>
    Public Sub frmAssistantRuptureContrat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            ' Starts from the same base query that LoadSelect chose for this form type.
            Dim Qry As String = If(SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRUPT", frmAssistantRuptureContrat_ReqSql, frmAssistantRuptureContratEntretien_ReqSql)
            Dim Filtre As String = GetValEditText(pFormUID, "numserie").Trim
            ' Keeps only the contracts with a line whose serial number contains the text typed in
            ' numserie. For example, "AB12" matches the serial "XAB123".
            If Filtre <> "" Then Qry &= " AND ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & StrClean(Filtre, False) & "%')"
            ' pOrderBy is the grid column UID, which is the column alias such as "Nom Client". It
            ' is bracketed, and any "]" in it is doubled so it stays one identifier.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' Re-querying clears the grid selection, so Suivant is disabled until a row is pressed
            ' again.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRuptureContrat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
