' Runs a two-pane buy-back wizard on SAP Business One forms. Pane 1 lists equipment cards whose
' U_STATUT_FIN is 1 and that are traced to a purchase delivery or invoice. Pane 2 lists purchase
' documents for the chosen card's item. frmAssistantRachat_ItemEvent routes clicks to the grid,
' navigation and filter handlers, and bSuivant moves PaneLevel forward, loading documents on the
' last pane and then asking for confirmation. Validation sets the card to status 4, inserts an
' event row and corrects the service contract key, all inside one DI transaction that is rolled
' back on any failure. The module-level fields are shared by every open wizard instance.
Imports SAPbouiCOM
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass
Module frmAssistantRachat

    ''' <summary>
    ''' Suffix for each new form UID. It is incremented on every load and never reset in this
    ''' module.
    ''' </summary>
    Public MG2S_FAssMES_Count As Integer
    Dim frmAssistantRachat_NumeroFicheEquipementSource As String = ""
    ''' <summary>
    ''' Number of panes. bSuivant compares PaneLevel with it, so pane 2 is the last one and shows
    ''' "Terminer".
    ''' </summary>
    Private Const frmAssistantRachat_NbEcran As Integer = 2
    ''' <summary>
    ''' A single As clause types every name here as String. Of these fields, only CurSqlDocuments is
    ''' assigned in this module, by gSelDoc_LoadDoc.
    ''' </summary>
    Public frmAssistantRachat_NumDoc, frmAssistantRachat_CardCode, frmAssistantRachat_TypeDocSource, frmAssistantRachat_CurSqlDocuments As String


    ''' <summary>
    ''' Base list query. DISTINCT is needed because the serial and line joins can repeat a card. It
    ''' ends inside a WHERE clause so bFiltre_Click can append AND and ORDER BY. Other methods read
    ''' columns by position: 0 is the card ID, 1 the item code, 3 the internal serial and 6 the
    ''' customer code.
    ''' </summary>
    Public frmAssistantRachat_ReqSql As String = "select distinct OINS.insID as 'FE', " &
    "OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', internalSN as 'Numero de série', " &
    "manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', " &
    "custmrName as 'Intitulé Client', GroupName as 'Groupe du client'  FROM OINS " &
    "LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode  " &
    "left join OSRI ON OSRI.intrSerial=OINS.internalSN " &
    "left join SRI1 ON OSRI.SysSerial=SRI1.SysSerial and OSRI.itemCode=SRI1.ItemCode " &
    "left join PDN1 on  PDN1.U_IXVINOR_Serial=OINS.internalSN " &
    "left join PCH1 on  PCH1.U_IXVINOR_Serial=OINS.internalSN " &
    "where OINS.U_STATUT_FIN=1  and ( SRI1.BaseType in (18,20)" &
    "or PDN1.docentry is not null or PCh1.docentry is not null) "


    ''' <summary>
    ''' Central event dispatcher for the wizard form. It never changes pBubbleEvent, so the
    ''' platform's default handling always continues.
    ''' </summary>
    Sub frmAssistantRachat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantRachat_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelDoc"
                        frmAssistantRachat_gSelDoc_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantRachat_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantRachat_bPrecedent_Click(pFormUID)
                    Case "bfiltrer"
                        ' The filter button re-runs the list without a sort column, which also
                        ' disables Suivant.
                        frmAssistantRachat_bFiltre_Click(pFormUID, Nothing)
                End Select
            Case BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then

                    ' A double-click acts as Suivant only while Suivant is enabled. Without a
                    ' valid selection the double-click does nothing.
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        frmAssistantRachat_bSuivant_Click(pFormUID)

                    End If

                End If
                If pEvent.ItemUID = "gSelDoc" Then

                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                        frmAssistantRachat_bSuivant_Click(pFormUID)

                    End If

                End If

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form settings under the add-on key, so FormXMLLoadSettings can restore
                ' them on the next load.
                SBOTools.FormSaveSettings("NorneFen", pFormUID)

        End Select
    End Sub

    ''' <summary>
    ''' Handles the link arrow in gSelDoc. Only rows whose column 1 is "BL" open the menu and search
    ''' by the document number in column 2. Setting pBubbleEvent to False then stops the default
    ''' link action, while "FA" rows keep it.
    ''' </summary>
    Sub frmAssistantRachat_LoadDocumentPage(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.EventType = BoEventTypes.et_MATRIX_LINK_PRESSED Then
            If CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid).DataTable.GetValue(1, pEvent.Row).ToString.Equals("BL") Then
                SBOapp.Menus.Item("2306").Activate() 'affiche le menu Retour
                ' Relies on the form opened by the menu being the active form right after
                ' Activate.
                Dim FRetour As SAPbouiCOM.Form = SBOapp.Forms.ActiveForm
                'Chargement du retour

                FRetour.Mode = BoFormMode.fm_FIND_MODE
                ' The form is put in find mode before item 8 is filled, so pressing item 1 runs a
                ' search on the entered number.
                FRetour.Items.Item("8").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                CType(FRetour.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelDoc").Specific, SAPbouiCOM.Grid).DataTable.GetValue(2, pEvent.Row).ToString
                FRetour.Items.Item("1").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                pBubbleEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles clicks on the card grid. A header click (Row -1) re-runs the list sorted by that
    ''' column's UID. A row click leaves at most that row selected.
    ''' </summary>
    Sub frmAssistantRachat_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim oGrid As Grid
        Try
            oGrid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            Dim MG2S_CLIENTINT As String
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            MG2S_CLIENTINT = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString()

            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    frmAssistantRachat_bFiltre_Click(pFormUID, pEvent.ColUID)
                Else
                    ' The selection is cleared first, so the grid never ends up with more than one
                    ' selected card.
                    oGrid.Rows.SelectedRows.Clear()
                    If oGrid.Rows.IsSelected(pEvent.Row) Then
                        oGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        oGrid.Rows.SelectedRows.Add(pEvent.Row)
                        ' Column 6 is the customer code. GetDataTableRowIndex maps the grid row to
                        ' its DataTable row, which can differ once the grid is sorted.
                        ShowContratsConditionsSpecifics(oGrid.DataTable.GetValue(6, oGrid.GetDataTableRowIndex(pEvent.Row)))


                    End If
                End If
            End If

            ' Suivant follows the selection: with no selected card, the user cannot move to the
            ' documents pane.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If


            ' Fills tInfos from the selected cards and hides the box when the text is empty.
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, EditText).Value = Renseigne_tInfos(pFormUID)
            If CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, EditText).Value <> String.Empty Then
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen" & " : " & "frmAssistantRachat_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20)
        End Try

    End Sub


    ''' <summary>
    ''' On pane 1, increments PaneLevel. Reaching pane 2 renames the button "Terminer", loads the
    ''' documents for the chosen card and disables the button until a document row is picked. On
    ''' pane 2, asks for confirmation using the card's serial from column 3 and runs the validation
    ''' only when the answer is the first button, "Oui".
    ''' </summary>
    Sub frmAssistantRachat_bSuivant_Click(pFormUID As String)
        Dim oGrid As Grid
        Dim selRows As SelectedRows
        Dim Msg As String
        Dim Rep As Integer

        ' After any Suivant press there is an earlier pane, so Précédent is enabled.
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRachat_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRachat_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"

                frmAssistantRachat_gSelDoc_LoadDoc(pFormUID)


                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
        Else

            Msg = "Confirmez-vous le Rachat du numero de série "

            oGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            selRows = oGrid.Rows.SelectedRows
            ' sel is never assigned, so it stays 0 and the first selected row in row order
            ' supplies the serial.
            Dim sel As Integer
            If selRows.Count > 0 Then
                Msg &= oGrid.DataTable.GetValue(3, oGrid.GetDataTableRowIndex(selRows.Item(sel, BoOrderType.ot_RowOrder))).ToString
            End If
            Msg &= " ?"

            ' MessageBox returns the 1-based index of the pressed button, so 1 means "Oui" and 2
            ' means "Non".
            Rep = SBOapp.MessageBox(Msg, 1, "Oui", "Non")

            If Rep = 1 Then
                frmAssistantRachat_Validation(pFormUID)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Steps back one pane, restores the "Suivant" caption and disables Précédent once pane 1 is
    ''' reached. Suivant is re-enabled on every press.
    ''' </summary>
    Sub frmAssistantRachat_bPrecedent_Click(pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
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
    ''' Runs the buy-back for the selected card and document. Every failure rolls back and returns
    ''' before clsAnnul.Save. If no document is selected, nothing is changed, the empty transaction
    ''' is committed and the form stays open because bRachatOk stays False.
    ''' </summary>
    Sub frmAssistantRachat_Validation(pFormUID As String)
        Dim sSQL As String = ""
        Dim clsAnnul As New clsAnnulRachat
        Dim bRachatOk As Boolean = False

        Try
            SBOTools.AddLog("Rachat_Validation : Début", 3)

            ' Everything from here to the commit runs in one DI transaction. Each early Return
            ' ends the transaction with a rollback first.
            SBOTools.StartTransaction()
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oLCA As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim objFormAssistantRachat As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim objItemsAssistantRachat As Items = objFormAssistantRachat.Items


            Dim oGridDoc As Grid = CType(objItemsAssistantRachat.Item("gSelDoc").Specific, Grid)
            Dim oGridFE As Grid = CType(objItemsAssistantRachat.Item("gSelection").Specific, Grid)
            If oGridDoc.Rows.SelectedRows.Count > 0 Then
                Dim nRowDoc, nRowFE As Integer
                Dim numFE As String

                SBOTools.AddLog("Rachat_Validation : Mise à jour de la fiche équipement", 4)
                ' Both indexes come straight from SelectedRows and are used as DataTable indexes
                ' below.
                nRowDoc = oGridDoc.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
                nRowFE = oGridFE.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)
                numFE = CType(oGridFE.DataTable.GetValue(0, nRowFE), String)
                ' Column 0 of the card grid is the card ID. It is recorded in clsAnnul before any
                ' change is made.
                clsAnnul.AddElements(numFE, clsAnnulation.enTypeElement.FicheEquipement)
                ' The document's serial (column 8) must equal the card's internal serial (column
                ' 3). On a mismatch, the code shows a message, presses Précédent to return to pane
                ' 1 and rolls back.
                If oGridDoc.DataTable.GetValue(8, nRowDoc).Equals(oGridFE.DataTable.GetValue(3, nRowFE)) Then

                    ' A non-numeric card ID makes CType throw, and the Catch block below then
                    ' rolls back.
                    If oLCA.GetByKey(CType(numFE, Integer)) Then
                        clsAnnul.IdFE = numFE.ToString
                        ' Called while oLCA still holds the card as loaded, before the status
                        ' field is changed.
                        clsAnnul.SaveInfoFE(CType(numFE, Integer), oLCA)
                        ' Status 4 removes the card from this wizard's list, whose query keeps
                        ' only status 1.
                        oLCA.UserFields.Fields.Item("U_STATUT_FIN").Value = "4"
                        ' Update returns 0 on success. Any other value reports the DI error
                        ' description and aborts.
                        If oLCA.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("NorneFen" & " : " & "frmAssistantRachat_Validation : Erreur lors de la mise à jour de la fiche équipement " & numFE.ToString & " : " & SBOcomp.GetLastErrorDescription, 5)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            SBOTools.AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                            Return
                        End If
                        SBOTools.AddLog("Rachat_Validation : Mise à jour de la fiche équipement effectuée", 5)
                    Else
                        SBOTools.SetStatusBarMessage("NorneFen" & " : " & "frmAssistantRachat_Validation : Erreur lors de la mise à jour de la fiche équipement " & numFE.ToString & " : Fiche Equipement non trouvé", -1)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        SBOTools.AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                        Return
                    End If
                Else
                    SBOapp.MessageBox("Attention, les numéros de série de la équipement, et du documents sont différents. Veuillez vérifier votre selection")
                    SBOapp.Forms.Item(pFormUID).Items.Item("bPrecedent").Click(BoCellClickType.ct_Regular)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    SBOTools.AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                    Return
                End If
                SBOTools.AddLog("Rachat_Validation : Ajout d'une événement dans IXVINOR_NORNEFEN_EVTFE", 4)
                ' Code and Name are both computed as max(code)+1 inside the INSERT…SELECT. With
                ' existing codes 1 to 41, both become "42". An aggregate without GROUP BY returns
                ' one row even on an empty table, where coalesce yields '0', so exactly one row is
                ' inserted each time. Every existing code must cast to integer.
                sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, " &
                "U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " &
                "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CInt(numFE).ToString & ", "

                ' Each text value passes through StrClean before being placed between quotes. The
                ' customer code comes from the card loaded above.
                sSQL &= "'" & StrClean(oLCA.CustomerCode) & "', "
                ' Date as yyyyMMdd and time as HHmm, so 14:05 is stored as '1405'.
                sSQL &= "'" & Format(Date.Now(), "yyyyMMdd") & "',"
                sSQL &= "'" & Format(Date.Now(), "HHmm") & "',"
                sSQL &= "9,"
                ' U_Date1 is the document date (column 5). U_Libelle1 to U_Libelle3 take the
                ' label, the kind and the number (columns 3, 1 and 2), and U_Libelle4 is left
                ' empty.
                sSQL &= "'" & Format(CDate(oGridDoc.DataTable.GetValue(5, nRowDoc)), "yyyyMMdd") & "',"
                sSQL &= "'" & (StrClean(CType(oGridDoc.DataTable.GetValue(3, nRowDoc), String))) & "',"
                sSQL &= "'" & (StrClean(CType(oGridDoc.DataTable.GetValue(1, nRowDoc), String))) & "',"
                sSQL &= "'" & (StrClean(CType(oGridDoc.DataTable.GetValue(2, nRowDoc), String))) & "',"
                sSQL &= "'',"

                sSQL &= "'" & (StrClean(SBOcomp.UserName)) & "',"
                sSQL &= "'" & (StrClean(My.Computer.Name)) & "'"


                sSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                SBOTools.AddLog("Rachat_Validation : " & sSQL, 6)
                oRecordSet.DoQuery(sSQL)
                ' Called only after DoQuery, once the event row has been inserted.
                clsAnnul.AddLastEvtFE()

                SBOTools.AddLog("Rachat_Validation : Correction des appels de service", 4)
                ' If the key correction fails, its LastErrorString is shown and the whole buy-back
                ' is rolled back.
                If Not SBOTools.CorrectServiceContractNextKey() Then
                    SBOTools.SetStatusBarMessage("NorneFen" & " : " & SBOTools.LastErrorString, 5)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    SBOTools.AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
                    Return
                End If

                ' Reached only when every step above succeeded. This flag alone decides whether
                ' the wizard closes.
                bRachatOk = True
            Else
                SBOTools.AddLog("Rachat_Validation : Validation impossible : Aucun document sélectionner", 3)
                SBOapp.MessageBox("Veuillez sélectionner un document.")
                objItemsAssistantRachat.Item("bSuivant").Enabled = False
            End If

            ' Saved before the commit, so the recorded undo data is committed together with the
            ' changes.
            clsAnnul.Save()

            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            If bRachatOk Then
                SBOTools.AddLog("Rachat_Validation : Fermeture de l'assistant", 4)
                objFormAssistantRachat.Close()
                SBOTools.SetStatusBarMessage("NorneFen" & " : " & "Rachat effectué.", 5, False)
                SBOapp.MessageBox("Rachat effectué.")
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen" & " : " & "frmAssistantRachat_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5)
            ' The InTransaction check covers exceptions raised before StartTransaction or after
            ' EndTransaction.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            SBOTools.AddLog("frmAssistantRachat_Validation : Rollback effectué", 3)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the info text from GetInfosFE for each selected card (card ID in column 0), one per
    ''' line. With no selection the loop never runs.
    ''' </summary>
    Function Renseigne_tInfos(pFormUID As String) As String
        Dim oGrid As Grid, SelectedRows As SelectedRows
        oGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
        SelectedRows = oGrid.Rows.SelectedRows
        Dim iCountRows As Integer = SelectedRows.Count
        Dim i As Integer = 0
        Renseigne_tInfos = ""
        While i < iCountRows

            ' The newline goes only between entries, so the text never starts with a blank line.
            If Renseigne_tInfos <> String.Empty Then Renseigne_tInfos &= ControlChars.NewLine
            Renseigne_tInfos &= GetInfosFE(CType(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))), Integer))

            i += 1
        End While
        Return StrClean(Renseigne_tInfos)
    End Function


    ''' <summary>
    ''' Opens the buy-back wizard on its first pane: the equipment cards that can be bought back.
    ''' </summary>
    Public Sub frmAssistantRachat_Load()
        Dim oXmlDoc As New Xml.XmlDocument

        Try
            ' The counter suffix gives every load its own form UID.
            Dim strNewUniqueId As String = "MG2S_FAsRAC" & MG2S_FAssMES_Count.ToString
            MG2S_FAssMES_Count += 1

            ' The form definition comes from frmAssRAC.srf in AppPath. A fixed image folder inside
            ' the XML is replaced with AppPath so the images load from the install folder.
            oXmlDoc.Load(AppPath & "frmAssRAC.srf")
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The unique UID must be written into the XML before LoadBatchActions, which creates
            ' the form under that UID.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' Stored settings are applied to the XML before the form is created.
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")

            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(strNewUniqueId)
            ' Fills the card list straight away. The buttons and pane are then set for the first
            ' step.
            frmAssistantRachat_bFiltre_Click(strNewUniqueId, Nothing)

            oForm.Items.Item("bSuivant").Enabled = False
            oForm.Items.Item("bPrecedent").Enabled = False
            oForm.PaneLevel = 1
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRachat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the equipment list: the cards whose serial contains the text of "numserie", sorted by
    ''' the column whose title was pressed.
    ''' </summary>
    Public Sub frmAssistantRachat_bFiltre_Click(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantRachat_ReqSql
            Dim Filtre As String = SBOTools.GetValEditText(pFormUID, "numserie").Trim
            ' The filter matches anywhere in the internal serial, so "123" matches "A1234".
            If Filtre <> "" Then Qry &= " AND internalSN LIKE '%" & StrClean(Filtre, False) & "%'"
            ' The column UID is wrapped in brackets with any "]" doubled, so "Code Article"
            ' becomes [Code Article]. ORDER BY must come after the appended AND clause.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            Dim oGrid As Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            oGrid.DataTable.ExecuteQuery(Qry)
            ' A fresh result has no selection, so Suivant is disabled.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRachat_bFiltre_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' One document at a time: "Terminer" is enabled while a document is selected.
    ''' </summary>
    Public Sub frmAssistantRachat_gSelDoc_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelDoc").Specific, Grid)
            ' Header clicks (Row -1) and row-header clicks leave the selection unchanged.
            If pEvent.ColUID <> "RowsHeader" AndAlso pEvent.Row >= 0 Then
                ' Clicking the selected row deselects it. Any other row replaces the current
                ' selection.
                If oGrid.Rows.IsSelected(pEvent.Row) Then
                    oGrid.Rows.SelectedRows.Clear()
                Else
                    oGrid.Rows.SelectedRows.Clear()
                    oGrid.Rows.SelectedRows.Add(pEvent.Row)
                End If
            End If
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = (oGrid.Rows.SelectedRows.Count > 0)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRachat_gSelDoc_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the purchase documents of the selected card's item: deliveries ("BL") and invoices
    ''' ("FA"), through their serial-number lines or the serial written on their lines. Column 1
    ''' is the kind, 2 the number, 3 the label, 5 the date and 8 the serial.
    ''' </summary>
    Public Sub frmAssistantRachat_gSelDoc_LoadDoc(ByVal pFormUID As String)
        Try
            Dim oGridFE As Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
            ' The first selected grid row index is used directly as the DataTable row.
            Dim nRowFE As Integer = oGridFE.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)
            ' Column 1 of the card grid is the item code.
            Dim ItemCode As String = StrClean(oGridFE.DataTable.GetValue(1, nRowFE), False)

            ' Four UNION ALL branches: delivery lines with a serial field, invoice lines with a
            ' serial field, serial records based on deliveries (BaseType 20) and serial records
            ' based on invoices (BaseType 18). The first SELECT sets the column names and
            ' positions. Rows are filtered by item code only, and UNION ALL keeps duplicates, so
            ' Validation checks that the serials match.
            frmAssistantRachat_CurSqlDocuments = "SELECT T0.DocEntry AS 'N° interne', 'BL' AS 'Type', T0.DocNum AS 'Numéro', 'Livraison fournisseur n° '+CAST(T0.DocNum AS VARCHAR(20)) AS 'Libellé', T0.CardCode AS 'Fournisseur', T0.DocDate AS 'Date', T1.ItemCode AS 'Article', T0.CardName AS 'Nom fournisseur', T1.U_IXVINOR_SERIAL AS 'Numéro de série' " &
                "FROM OPDN T0 INNER JOIN PDN1 T1 ON T1.DocEntry=T0.DocEntry WHERE T1.ItemCode='" & ItemCode & "' AND ISNULL(T1.U_IXVINOR_SERIAL,'')<>'' " &
                "UNION ALL SELECT T0.DocEntry, 'FA', T0.DocNum, 'Facture fournisseur n° '+CAST(T0.DocNum AS VARCHAR(20)), T0.CardCode, T0.DocDate, T1.ItemCode, T0.CardName, T1.U_IXVINOR_SERIAL " &
                "FROM OPCH T0 INNER JOIN PCH1 T1 ON T1.DocEntry=T0.DocEntry WHERE T1.ItemCode='" & ItemCode & "' AND ISNULL(T1.U_IXVINOR_SERIAL,'')<>'' " &
                "UNION ALL SELECT T0.DocEntry, 'BL', T0.DocNum, 'Livraison fournisseur n° '+CAST(T0.DocNum AS VARCHAR(20)), T0.CardCode, T0.DocDate, SRI1.ItemCode, T0.CardName, OSRI.IntrSerial " &
                "FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OPDN T0 ON T0.DocEntry=SRI1.BaseEntry WHERE SRI1.BaseType=20 AND SRI1.ItemCode='" & ItemCode & "' " &
                "UNION ALL SELECT T0.DocEntry, 'FA', T0.DocNum, 'Facture fournisseur n° '+CAST(T0.DocNum AS VARCHAR(20)), T0.CardCode, T0.DocDate, SRI1.ItemCode, T0.CardName, OSRI.IntrSerial " &
                "FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OPCH T0 ON T0.DocEntry=SRI1.BaseEntry WHERE SRI1.BaseType=18 AND SRI1.ItemCode='" & ItemCode & "'"

            CType(SBOforms.Item(pFormUID).Items.Item("gSelDoc").Specific, Grid).DataTable.ExecuteQuery(frmAssistantRachat_CurSqlDocuments)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRachat_gSelDoc_LoadDoc : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
