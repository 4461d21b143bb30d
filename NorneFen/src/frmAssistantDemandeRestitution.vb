' Runs a two-pane SAP Business One wizard that flags customer equipment cards for return, either
' one card or the cards of a long-term rental contract. Load builds the form from its XML, and
' RefreshList fills gSelection from one of the two queries. Selecting a row calls LoadFE to fill
' gSelFe and enables Next. Next either moves to pane 2 or asks for confirmation and calls
' Validation, which hands off to DoValidationFE or DoValidationCS. Those methods update the cards,
' insert event rows, save the operation, open frmSelectionModeleContrat for an amendment and close
' the form, sharing NumOp, ContractID_AssRest and frmSelectionModeleContrat's fields.
Imports System.Runtime.InteropServices
Imports MG2S_SBOClass
Imports MG2S_WordLibrary
Imports IXVINOR_Waiter
Imports MG2S_ClassLib
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module frmAssistantDemandeRestitution

    ''' <summary>
    ''' Suffix for each new form UID, read then incremented on every Load, so the first form is
    ''' MG2S_FAsRES0, the second MG2S_FAsRES1, and so on. It is never reset here.
    ''' </summary>
    Public IXVINOR_FAssREST_Count As Integer
    Const frmAssistantDemandeRestitution_NbEcran = 2
    ''' <summary>
    ''' Operation number returned by mDMVente.Save in either validation path and passed to
    ''' UpdateActivity. It is module-level, so it keeps the last value after the form closes.
    ''' </summary>
    Public frmAssistantDemandeRestitution_NumOp As Integer
    ''' <summary>
    ''' Contract found for the card during DoValidationFE, or -1 when the card has no active rental
    ''' contract. It is overwritten on each FE validation and decides whether a contract event is
    ''' written.
    ''' </summary>
    Private ContractID_AssRest As String

    ''' <summary>
    ''' Lists active equipment ('A') not yet flagged for return that sits on a rental contract of
    ''' type 'S' with U_TypeLoc 'L'. ISNULL counts a NULL flag as not flagged. WHERE 1=1 lets
    ''' further conditions be appended, each starting with AND.
    ''' </summary>
    Public frmAssistantDemandeRestitution_ReqSqlFE As String = _
        "select distinct " &
        "OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', " &
        "OINS.internalSN as 'Numero de série', " &
        "OINS.manufSN as 'Num. série fabric.'," &
        "instLction as 'Lieu d'"&"'"&"installation', customer as 'Code Client', custmrName as 'Intitulé Client', " &
        "GroupName as 'Groupe du client' " &
        "FROM OINS " &
        "LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode " &
        "INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID " &
        "INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID " &
        "WHERE 1=1 AND OINS.Status='A' AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y' And OCTR.SrvcType='R' and OCTR.CntrcType='S' and OCTR.U_TypeLoc='L'"

    ''' <summary>
    ''' Lists rental contracts that still hold at least one card not flagged for return, so a
    ''' contract drops out of the list once its last card is flagged. Column 0 is the ContractID,
    ''' read by index elsewhere. The query ends inside a WHERE clause, so RefreshList can append AND
    ''' conditions and an ORDER BY.
    ''' </summary>
    Public frmAssistantDemandeRestitution_ReqSqlCS As String = _
        "SELECT ContractID AS 'Contrat', GroupName as 'Groupe du client', CstmrCode as 'Code Client', CstmrName as 'Nom Client', " &
        "CntctCode as 'Contact', Descriptio as 'Description', StartDate as 'Du', EndDate as 'Au' " &
        "FROM OCTR " &
        "LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode " &
        "WHERE SrvcType='R' and OCTR.U_TypeLoc='L' and OCTR.CntrcType='S' and OCTR.CntrcType='S' and OCTR.ContractID IN " &
        "(SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y')"

    ''' <summary>
    ''' Routes UI events by event type and item UID to the handlers below. pBubbleEvent is never
    ''' changed here.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType

            ' Changing the selection type reloads gSelection unsorted. Through RefreshList this
            ' also disables Next and hides tInfos, since the previous selection no longer applies.
            Case BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID

                    Case "cTypeSelec"
                        frmAssistantDemandeRestitution_RefreshList(pFormUID, Nothing)

                End Select

            Case BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID

                    ' A click in gSelection either sorts the list (header row) or selects a row.
                    Case "gSelection"
                        frmAssistantDemandeRestitution_gSelection_ItemPressed(pFormUID, pEvent)

                    ' Clicks in gSelFe only change which cards are selected for a partial return.
                    Case "gSelFe"
                        frmAssistantDemandeRestitution_gSelFE_ItemPressed(pFormUID, pEvent)

                    Case "bSuivant"
                        frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)

                    Case "bPrecedent"
                        frmAssistantDemandeRestitution_bPrecedent_Click(pFormUID)

                    ' The filter button reloads without a sort column, so any earlier column sort
                    ' is dropped.
                    Case "bfiltrer"
                        frmAssistantDemandeRestitution_bFiltre_Click(pFormUID, Nothing)

                End Select

            ' A double-click acts as Next, but only once Next is enabled, which is after a row of
            ' gSelection has been selected.
            Case BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)
                    End If
                End If
                If pEvent.ItemUID = "gSelFe" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        frmAssistantDemandeRestitution_bSuivant_Click(pFormUID)
                    End If
                End If

            ' Saves the form layout settings under the NorneFen key when the form closes. Load
            ' reads them back through FormXMLLoadSettings.
            Case BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

        End Select
    End Sub

    ''' <summary>
    ''' Keeps gSelection to a single selected row, loads that row's cards into gSelFe and refreshes
    ''' the tInfos text to match the selection.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Try
            Dim mgSelection As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            ' Clicks on the row-header column are ignored. Row -1 is the column title, and its
            ' ColUID is the query alias (for example Code Client), which RefreshList puts in
            ' brackets for ORDER BY.
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    ' On trie le grid
                    frmAssistantDemandeRestitution_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    ' Clearing first means a click replaces any earlier selection rather than
                    ' adding to it.
                    mgSelection.Rows.SelectedRows.Clear()

                    If mgSelection.Rows.IsSelected(pEvent.Row) Then
                        mgSelection.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        mgSelection.Rows.SelectedRows.Add(pEvent.Row)
                        ' Column index 2 is Code Client in ReqSqlCS and Description article in
                        ' ReqSqlFE.
                        ShowContratsConditionsSpecifics(mgSelection.DataTable.GetValue(2, mgSelection.GetDataTableRowIndex(pEvent.Row)))
                    End If
                End If

            End If

            ' Next is enabled only while a row is selected. LoadFE reads the first selected row,
            ' so it must run after the selection change above.
            If mgSelection.Rows.SelectedRows.Count > 0 Then
                frmAssistantDemandeRestitution_LoadFE(pFormUID)

                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Si on désélectionne tout alors le tinfos est effacé
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            ' tInfos is hidden whenever Renseigne_tInfos returns an empty string, for example when
            ' no row is selected.
            SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value <> ""

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Handles card selection in gSelFe on pane 2. Without Alt a click replaces the selection, and
    ''' with Alt it toggles the clicked row while keeping the others, which lets several cards be
    ''' picked.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_gSelFE_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)

        Try
            Dim mgSelFE As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelFe").Specific

            If pEvent.ColUID <> "RowsHeader" Then
                ' Title-row clicks (row -1) are ignored, so this grid is never re-sorted here.
                If pEvent.Row <> -1 Then
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_ALT Then
                        mgSelFE.Rows.SelectedRows.Clear()
                    End If

                    If mgSelFE.Rows.IsSelected(pEvent.Row) Then
                        mgSelFE.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        mgSelFE.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_gSelFE_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Either moves to the card pane or confirms and validates. The wizard advances only from pane
    ''' 1 when gSelFe holds more than one card. The first cell must be non-empty, so a row exists,
    ''' and the count must not be 1. A contract with three remaining cards therefore opens pane 2
    ''' and the button becomes Terminer. A single card, or the card of an E selection, goes straight
    ''' to the confirmation prompt.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bSuivant_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        Dim mgSelFE As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific

        If SBOforms.Item(pFormUID).PaneLevel < 2 AndAlso
            mgSelFE.DataTable.GetValue(0, 0).ToString <> "" AndAlso
            mgSelFE.DataTable.Rows.Count <> 1 Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            'Affichage de la popup de demande.

            Dim message As String
            Dim mgSelection As SAPbouiCOM.Grid
            Dim msr As SAPbouiCOM.SelectedRows
            ' In card mode the prompt lists column 3 of each selected gSelection row, which is the
            ' Numero de série alias of ReqSqlFE.
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                message = "Confirmez-vous la demande de restitution du numero de série "
                mgSelection = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                msr = mgSelection.Rows.SelectedRows

                Dim SelCount As Integer = msr.Count
                Dim i As Integer

                For i = 0 To SelCount - 1
                    message += mgSelection.DataTable.GetValue(3, mgSelection.GetDataTableRowIndex(msr.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
                Next
                ' Drops the trailing comma and space added by the loop before closing the
                ' question.
                message = message.Substring(0, message.Length - 2) & " ?"
            Else
                ' The empty-selection check applies only on pane 2. When pane 2 was skipped, the
                ' cards loaded by LoadFE are used as they are.
                If mgSelFE.Rows.SelectedRows.Count = 0 And SBOforms.Item(pFormUID).PaneLevel = 2 Then
                    SBOapp.MessageBox("Veuillez sélectionner au moins une fiche équipement à restituter")
                    Exit Sub
                End If
                message = "Confirmez-vous la demande restitution du contrat de service n° "
                mgSelection = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                msr = mgSelection.Rows.SelectedRows

                Dim msrFE As SAPbouiCOM.SelectedRows = mgSelFE.Rows.SelectedRows

                Dim SelCount As Integer = msr.Count
                Dim i As Integer

                For i = 0 To SelCount - 1
                    ' Column 0 of ReqSqlCS is the contract number.
                    message += mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(msr.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
                Next

                ' When fewer cards are selected than listed, the prompt names the selected
                ' serials. For contract 15 with cards SN1 and SN2 picked out of three, it reads
                ' "…n° 15 (équipements SN1, SN2 uniquement) ?".
                If msrFE.Count <> mgSelFE.Rows.Count Then
                    message = message.Substring(0, message.Length - 2) & " (équipements "
                    SelCount = msrFE.Count

                    For i = 0 To SelCount - 1
                        ' The column is read by name, and it must match the 'Numero de serie'
                        ' alias (without accent) used in LoadFE's query.
                        message += mgSelFE.DataTable.GetValue("Numero de serie", mgSelFE.GetDataTableRowIndex(msrFE.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
                    Next
                    message = message.Substring(0, message.Length - 2) & " uniquement) ?"
                Else
                    message = message.Substring(0, message.Length - 2) & " ?"
                End If
            End If

            ' MessageBox returns the 1-based index of the pressed button, so 1 means Oui. Any
            ' other answer leaves the wizard open without changes.
            Dim infoProgression As Int32 = SBOapp.MessageBox(message, 1, "Oui", "Non", "")

            If infoProgression = 1 Then
                ' Entrainera l'execution du bouton Valider
                frmAssistantDemandeRestitution_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors Next when going back. With an empty or single-row gSelFe, Next never showed pane 2,
    ''' so two levels are stepped back. The caption is reset to Suivant, and Previous is disabled
    ''' once at pane 1 or below.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bPrecedent_Click(ByVal pFormUID As String)
        Dim mgSelFE As SAPbouiCOM.Grid
        mgSelFE = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific

        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            If mgSelFE.DataTable.GetValue(0, 0).ToString = "" OrElse mgSelFE.DataTable.Rows.Count = 1 Then
                SBOforms.Item(pFormUID).PaneLevel -= 2
            Else
                SBOforms.Item(pFormUID).PaneLevel -= 1
            End If
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Optional sort column passed through to RefreshList.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_bFiltre_Click(ByVal pFormUID As String, Optional pOrderBy As String = Nothing)
        frmAssistantDemandeRestitution_RefreshList(pFormUID, pOrderBy)
    End Sub

    ''' <summary>
    ''' Validates the single card selected in E mode. It flags the card with the return date and
    ''' info typed in the form, logs an event for the card and, if the card sits on an active rental
    ''' contract, an event for that contract. It then saves the operation and opens the amendment
    ''' template selection for that card. Any exception is shown on the status bar, and an open
    ''' transaction is rolled back.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_DoValidationFE(ByVal pFormUID As String)
        Dim mDMVente As clsAnnulDemandeRestitution = New clsAnnulDemandeRestitution
        Try
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE", BO_enErrLevel.EL_Normal)

            Dim mRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim mRs2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim mform As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

            Dim mgSelection As SAPbouiCOM.Grid = mform.Items.Item("gSelection").Specific
            ' Column 0 of ReqSqlFE is the card's insID. Only the first selected row is used,
            ' because gSelection keeps at most one row selected.
            Dim InsID As Int32 = mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(mgSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Début : InsID=" & InsID.ToString, BO_enErrLevel.EL_Normal)

            Dim mFicheEqp As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            ' GetByKey loads the card so that Update below writes back only the changed user
            ' fields.
            If Not mFicheEqp.GetByKey(InsID) Then
                Throw New Exception("Impossible d'accéder à la FE " & InsID.ToString)
            End If
            mDMVente.AddElements(InsID, clsAnnulation.enTypeElement.FicheEquipement)

            Dim mCardCode As String = mFicheEqp.CustomerCode

            ' Setting the flag to Y removes the card from both selection queries, which filter on
            ' ISNULL(U_IXVINOR_DmdRestitu,'')<>'Y'.
            mFicheEqp.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "Y"
            mFicheEqp.UserFields.Fields.Item("U_MG2S_RestDate").Value = SBOTools.GetValDataSource(pFormUID, "RestDate", True)
            mFicheEqp.UserFields.Fields.Item("U_MG2S_RestInfos").Value = SBOTools.GetValDataSource(pFormUID, "RestInfos", True)

            If mFicheEqp.Update <> 0 Then
                Throw New Exception("Echec à la modification de la FE " & InsID.ToString & " : " & SBOcomp.GetLastErrorDescription)
            Else
                SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : FE mise à jour (Demande de restitution=Oui) ", BO_enErrLevel.EL_Informatif)
            End If

            ' Looks for an active ('A') rental ('R') contract holding the card. If several match,
            ' only the first row returned is used.
            mRs2.DoQuery("Select OCTR.ContractID from CTR1 inner join OCTR on ctr1.contractID =OCTR.ContractID where srvcType='R' and Status='A' AND InsID=" & InsID.ToString)

            If mRs2.EoF Then
                ' -1 is written as the U_ContractID of the card event, and it skips the contract
                ' event below.
                ContractID_AssRest = -1
            Else
                ContractID_AssRest = mRs2.Fields.Item(0).Value
            End If

            Dim mRequest As String = ""

            ' Code and name get the same value: the largest numeric code plus one, or '0' when the
            ' table is empty, because MAX returns NULL and COALESCE replaces it. With codes 7 and
            ' 12 present, both become '13'. The CAST requires every existing code to be numeric.
            mRequest &= "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " &
                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & InsID.ToString & ", "
            ' StrClean is applied to every text value before it is placed between quotes.
            mRequest &= "'" & Objets.StrClean(mCardCode, False) & "', "
            ' U_Date and U_Date1 take today as yyyyMMdd, and U_Heure takes the time as HHmm, so
            ' 14:05 gives '1405'.
            mRequest &= "'" & Format(Now, "yyyyMMdd") & "',"
            mRequest &= "'" & Format(Date.Now, "HHmm") & "',"
            ' Nature 12 is the value used by every event row inserted in this module, both card
            ' and contract events.
            mRequest &= "12,"
            mRequest &= "'" & Format(Now, "yyyyMMdd") & "',"
            mRequest &= "'',"
            mRequest &= "'',"
            mRequest &= "'',"
            mRequest &= "'',"
            mRequest &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
            mRequest &= "'" & Objets.StrClean(My.Computer.Name, False) & "',"
            mRequest &= ContractID_AssRest.ToString
            mRequest &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"

            SBOTools.AddLog(mRequest, BO_enErrLevel.EL_Debug)

            mRecordset.DoQuery(mRequest)
            ' Called right after each insert, the same order DoValidationCS uses for card and
            ' contract events.
            mDMVente.AddLastEvtFE()

            '----------------------------------------------------------------------------------------------------------
            If ContractID_AssRest <> -1 Then
                mRequest = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & ContractID_AssRest.ToString & ", "
                mRequest &= "'" & Objets.StrClean(mCardCode, False) & "', "
                mRequest &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                mRequest &= "'" & Format(Date.Now, "HHmm") & "',"
                mRequest &= "12,"
                mRequest &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                ' A contract with exactly one card line, or no line at all, is recorded as a total
                ' return request; two or more lines make it partial.
                mRecordset.DoQuery("select count(*) from CTR1 where contractID='" & ContractID_AssRest.ToString & "'")
                If mRecordset.EoF OrElse mRecordset.Fields.Item(0).Value = 1 Then
                    mRequest &= "'Demande de restitution totale',"
                Else
                    mRequest &= "'Demande de restitution partielle',"
                End If
                mRequest &= "'',"
                mRequest &= "'',"
                mRequest &= "'',"
                mRequest &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                mRequest &= "'" & Objets.StrClean(My.Computer.Name, False) & "'"
                mRequest &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                SBOTools.AddLog(mRequest, BO_enErrLevel.EL_Debug)
                mRecordset.DoQuery(mRequest)
                mDMVente.AddLastEvtCS()
            End If

            ' Save returns the operation number, which is also read back through NumOperation for
            ' the amendment form.
            frmAssistantDemandeRestitution_NumOp = mDMVente.Save
            UpdateActivity(pFormUID, frmAssistantDemandeRestitution_NumOp)

            ' The shared parameters are reset and then set one by one, and they must all be in
            ' place before frmSelectionModeleContrat_Load is called.
            frmSelectionModeleContrat.ResetParam()
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Edition de l'avenant", BO_enErrLevel.EL_Normal)
            frmSelectionModeleContrat.Operation = mDMVente.NumOperation
            frmSelectionModeleContrat.CardCode = mCardCode
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_restitutionFE"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.ContractID = 0
            ReDim frmSelectionModeleContrat.insID(1)
            ' Passes the same insID read at the start, again from the first selected row of
            ' gSelection.
            frmSelectionModeleContrat.insID(0) = mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(mgSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))

            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationFE : Fermeture de la fenêtre", BO_enErrLevel.EL_Informatif)
            ' The wizard closes only after the amendment form has been opened. On an exception it
            ' stays open with the error on the status bar.
            mform.Close()

            SBOTools.SetStatusBarMessage("NorneFen : Demande de restitution terminé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Demande de restitution terminé.")

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
        End Try
    End Sub

    ''' <summary>
    ''' Validates a contract. Each card selected in gSelFe is flagged and gets its own event, then a
    ''' single contract event records whether the return is total or partial. The operation is saved
    ''' and the work committed before the amendment template selection opens with all the chosen
    ''' cards.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_DoValidationCS(ByVal pFormUID As String)
        Dim mgSelection As SAPbouiCOM.Grid
        Dim mgSelFE As SAPbouiCOM.Grid
        Dim mForm As SAPbouiCOM.Form
        Dim mRecordset As SAPbobsCOM.Recordset
        Dim FE_InsID As String
        Dim CT_InsID As String
        ' Collects the insIDs of the processed cards in selection order, to fill
        ' frmSelectionModeleContrat.insID after the commit.
        Dim MyContractIDCol As New Collection
        ' One equipment card object is reused for every card, reloaded by GetByKey on each pass.
        Dim mFicheEqp As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        Dim i As Integer = 0
        Dim mRequest As String
        Dim mDMVente As clsAnnulDemandeRestitution = New clsAnnulDemandeRestitution

        Try
            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS", BO_enErrLevel.EL_Normal)

            mRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim mRs2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim mServiceContract As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            mForm = SBOforms.Item(pFormUID)

            mgSelection = mForm.Items.Item("gSelection").Specific
            mgSelFE = mForm.Items.Item("gSelFe").Specific

            ' Column 0 of ReqSqlCS is the contract number, taken from the first selected row.
            CT_InsID = mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(mgSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
            mRecordset.DoQuery("Select CstMrCode from OCTR where contractID=" & CT_InsID.ToString)

            If Not mRecordset.EoF Then
                ' The contract's customer is stored in frmSelectionModeleContrat.CardCode, and
                ' every event row below uses it. If the contract is not found, the field keeps its
                ' previous value.
                frmSelectionModeleContrat.CardCode = mRecordset.Fields.Item(0).Value.ToString
            End If

            ' A transaction is opened only if none is already running. It is committed after Save,
            ' and the catch rolls it back, so a failed card update or insert ends the operation.
            If Not SBOTools.InTransaction Then
                SBOTools.StartTransaction("")
            End If

            For i = 0 To mgSelFE.Rows.SelectedRows.Count - 1
                FE_InsID = mgSelFE.DataTable.GetValue(0, mgSelFE.GetDataTableRowIndex(mgSelFE.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                MyContractIDCol.Add(FE_InsID)
                mDMVente.AddElements(FE_InsID, clsAnnulation.enTypeElement.FicheEquipement)

                SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Mise à jour de la FE " & FE_InsID, BO_enErrLevel.EL_Normal)
                If Not mFicheEqp.GetByKey(FE_InsID) Then
                    Throw New Exception("Impossible d'accéder à la FE " & FE_InsID)
                End If

                mFicheEqp.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "Y"
                mFicheEqp.UserFields.Fields.Item("U_MG2S_RestDate").Value = SBOTools.GetValDataSource(pFormUID, "RestDate", True)
                mFicheEqp.UserFields.Fields.Item("U_MG2S_RestInfos").Value = SBOTools.GetValDataSource(pFormUID, "RestInfos", True)

                If mFicheEqp.Update <> 0 Then
                    Throw New Exception("Echec lors de la modification de la FE " & FE_InsID & " : " & SBOcomp.GetLastErrorDescription)
                Else
                    SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : FE mise à jour (Demande de restitution=Oui) ", BO_enErrLevel.EL_Informatif)
                End If

                ' Same code-numbering rule as the card event in DoValidationFE, but U_ContractID
                ' is always the selected contract here.
                mRequest = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " &
                    "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & FE_InsID.ToString & ", "
                mRequest &= "'" & Objets.StrClean(frmSelectionModeleContrat.CardCode, False) & "', "
                mRequest &= "'" & Format(Now, "yyyyMMdd") & "',"
                mRequest &= "'" & Format(Date.Now, "HHmm") & "',"
                mRequest &= "12,"
                mRequest &= "'" & Format(Now, "yyyyMMdd") & "',"
                mRequest &= "'',"
                mRequest &= "'',"
                mRequest &= "'',"
                mRequest &= "'',"
                mRequest &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
                mRequest &= "'" & Objets.StrClean(My.Computer.Name, False) & "',"
                mRequest &= CT_InsID.ToString
                mRequest &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                SBOTools.AddLog(mRequest, BO_enErrLevel.EL_Debug)
                mRecordset.DoQuery(mRequest)
                mDMVente.AddLastEvtFE()
            Next

            '-------------------------------------------------------------------------------------------------
            mRequest = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CT_InsID.ToString & ", "
            mRequest &= "'" & Objets.StrClean(frmSelectionModeleContrat.CardCode, False) & "', "
            mRequest &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            mRequest &= "'" & Format(Date.Now, "HHmm") & "',"
            mRequest &= "12,"
            mRequest &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
            ' gSelFe lists only the contract's cards not yet flagged (see LoadFE), so total means
            ' all remaining cards. For example, two of three listed cards selected gives partial.
            If mgSelFE.Rows.SelectedRows.Count <> mgSelFE.Rows.Count Then
                mRequest &= "'Restitution partielle',"
            Else
                mRequest &= "'Restitution totale',"
            End If
            mRequest &= "'',"
            mRequest &= "'',"
            mRequest &= "'',"
            mRequest &= "'" & Objets.StrClean(SBOcomp.UserName, False) & "',"
            mRequest &= "'" & Objets.StrClean(My.Computer.Name, False) & "'"
            mRequest &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"
            SBOTools.AddLog(mRequest, BO_enErrLevel.EL_Debug)
            mRecordset.DoQuery(mRequest)
            mDMVente.AddLastEvtCS()

            frmAssistantDemandeRestitution_NumOp = mDMVente.Save
            UpdateActivity(pFormUID, frmAssistantDemandeRestitution_NumOp)

            ' The commit happens before the amendment form opens, so a failure after this point no
            ' longer undoes the recorded return.
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Edition de l'avenant", BO_enErrLevel.EL_Normal)
            frmSelectionModeleContrat.Operation = mDMVente.NumOperation
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_restitutionContrat"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.ContractID = 0
            ReDim frmSelectionModeleContrat.insID(MyContractIDCol.Count)

            ' Copies the collected card IDs into insID in the order the cards were processed.
            i = 0
            For Each FE_InsID In MyContractIDCol
                frmSelectionModeleContrat.insID(i) = FE_InsID
                i += 1
            Next

            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)

            SBOTools.AddLog("frmAssistantDemandeRestitution_DoValidationCS : Fermeture de la fenêtre", BO_enErrLevel.EL_Informatif)
            mForm.Close()

            SBOTools.SetStatusBarMessage("NorneFen : Demande de restitution terminée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
            SBOapp.MessageBox("Demande de restitution terminée.")

        Catch ex As Exception
            ' The rollback is attempted before and after the status message, each time only if a
            ' transaction is still open.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
        End Try

    End Sub

    ''' <summary>
    ''' Sends the validation to the card or contract path according to cTypeSelec. It then calls
    ''' CorrectServiceContractNextKey whatever the outcome, because both paths catch their own
    ''' errors. A failure of that call is only reported on the status bar.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_Validation(ByVal pFormUID As String)
        SBOTools.AddLog("frmAssistantDemandeRestitution_Validation", BO_enErrLevel.EL_Important)

        Dim mTypeSelec As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific
        If mTypeSelec.Selected.Value = "E" Then
            frmAssistantDemandeRestitution_DoValidationFE(pFormUID)
        Else
            frmAssistantDemandeRestitution_DoValidationCS(pFormUID)
        End If

        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End If

    End Sub

    ''' <summary>
    ''' Builds the tInfos text with one block per selected gSelection row, separated by new lines.
    ''' In E mode each block comes from GetInfosFE with the card's insID, otherwise from
    ''' GetInfosContrat with the contract number. It returns an empty string when nothing is
    ''' selected and, on error, the text built so far.
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String
        Dim mgSelection As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim msr As SAPbouiCOM.SelectedRows = mgSelection.Rows.SelectedRows
        Dim SelCount As Integer = msr.Count
        Dim i As Integer = 0
        Dim mInfos As String = ""

        Try
            Dim mTypeSelec As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific

            While i < SelCount
                ' A separator is added before every block except the first.
                If mInfos <> String.Empty Then mInfos &= vbNewLine

                If mTypeSelec.Selected.Value = "E" Then
                    mInfos &= GetInfosFE(mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(msr.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                Else
                    mInfos &= GetInfosContrat(mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(msr.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                End If
                i += 1
            End While

            Renseigne_tInfos = mInfos

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Renseigne_tInfos = mInfos
        End Try

    End Function


    ''' <summary>
    ''' Opens the wizard on its first pane, listing the equipment cards ("E") of the long-term
    ''' rental contracts; cTypeSelec switches to the contracts themselves.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_Load(ByVal pTypeContrat As enTypeContrat)
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            ' Each opened wizard gets its own UID, so several can be open at once and
            ' SBOforms.Item can find this one.
            Dim strNewUniqueId As String = "MG2S_FAsRES" & IXVINOR_FAssREST_Count.ToString
            IXVINOR_FAssREST_Count += 1

            oXmlDoc.Load(AppPath & "frmAssRES.srf")
            ' Rewrites the hard-coded image folder in the form XML to AppPath, so the form's
            ' pictures load from the application directory.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form UID is replaced in the XML before LoadBatchActions creates the form.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' Saved layout settings are merged into the XML before the form is created, matching
            ' FormSaveSettings on close.
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            With SBOforms.Item(strNewUniqueId)
                Dim mTypeSelec As SAPbouiCOM.ComboBox = .Items.Item("cTypeSelec").Specific
                mTypeSelec.ValidValues.Add("E", "Fiche Equipement")
                mTypeSelec.ValidValues.Add("C", "Contrat de location")
                ' The combo is set through its bound data source, so E is selected at start.
                ' RestDate defaults to today in ddMMyyyy form.
                .DataSources.UserDataSources.Item("TypeSelec").Value = "E"
                .DataSources.UserDataSources.Item("RestDate").Value = Format(Now, "ddMMyyyy")
                ' Both navigation buttons stay disabled until a row is selected, and the wizard
                ' starts on pane 1.
                .Items.Item("bSuivant").Enabled = False
                .Items.Item("bPrecedent").Enabled = False
                .PaneLevel = 1
            End With
            ' The first load of gSelection is unsorted.
            frmAssistantDemandeRestitution_RefreshList(strNewUniqueId)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the cards or the contracts by cTypeSelec, those holding the serial typed in numserie,
    ''' sorted on the pressed column. The selection is lost, so Next is disabled.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_RefreshList(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            ' The serial filter is trimmed and passed through StrClean before being placed in a
            ' LIKE '%…%' pattern, so it matches anywhere in the serial.
            Dim Filtre As String = Objets.StrClean(SBOTools.GetValEditText(pFormUID, "numserie").Trim, False)
            Dim Qry As String
            If SBOTools.GetValComboBox(pFormUID, "cTypeSelec") = "E" Then
                Qry = frmAssistantDemandeRestitution_ReqSqlFE
                If Filtre <> "" Then Qry &= " AND OINS.internalSN LIKE '%" & Filtre & "%'"
            Else
                Qry = frmAssistantDemandeRestitution_ReqSqlCS
                ' In contract mode, a contract is kept if any of its lines carries a matching
                ' serial.
                If Filtre <> "" Then Qry &= " AND OCTR.ContractID IN (SELECT ContractID FROM CTR1 WHERE InternalSN LIKE '%" & Filtre & "%')"
            End If
            ' The column alias is wrapped in brackets with any ] doubled, so "Code Client" becomes
            ' ORDER BY [Code Client].
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' Reloading drops the grid selection, so Next and tInfos are reset to match.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            SBOforms.Item(pFormUID).Items.Item("tInfos").Visible = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills gSelFe with the cards of the selected row: the card itself ("E"), or the cards of the
    ''' contract not yet flagged for return. All are selected: the request is total unless rows
    ''' are taken out on pane 2.
    ''' </summary>
    Public Sub frmAssistantDemandeRestitution_LoadFE(ByVal pFormUID As String)
        Try
            Dim mgSelection As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim mgSelFE As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelFe").Specific
            ' Column 0 of the selected row is the card's insID in E mode and the contract number
            ' in contract mode.
            Dim Cle As Integer = CInt(mgSelection.DataTable.GetValue(0, mgSelection.GetDataTableRowIndex(mgSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            Dim Qry As String = "SELECT OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', " &
                "OINS.internalSN as 'Numero de serie', OINS.manufSN as 'Num. série fabric.' FROM OINS "
            If SBOTools.GetValComboBox(pFormUID, "cTypeSelec") = "E" Then
                Qry &= "WHERE OINS.insID=" & Cle.ToString
            Else
                ' Cards already flagged are left out, and ORDER BY CTR1.Line keeps the contract's
                ' line order. The alias 'Numero de serie' is read by name in bSuivant_Click.
                Qry &= "INNER JOIN CTR1 ON CTR1.InsID=OINS.insID WHERE CTR1.ContractID=" & Cle.ToString & " AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y' ORDER BY CTR1.Line"
            End If
            ChargeFESelectionnees(mgSelFE, Qry)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeRestitution_LoadFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
