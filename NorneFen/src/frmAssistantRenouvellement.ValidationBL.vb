' Validates the renewal wizard and replaces the source rental contract with a new service contract
' built from the selected delivery notes, using one transaction for the writes. The single
' procedure first checks that the selected notes share one partner channel and that the form input
' is complete. It then updates the template quotation and passes each equipment card to
' ModifFEetGarantie. Next it creates the contract with one line per card, writes event rows, marks
' the notes and adds the contract extension row. A clsAnnulRenouvellementLD_BL object gathers the
' touched keys and is saved before the commit; failing steps roll back and leave, while the print
' prompts and the next-key correction run only after the commit.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

Partial Module frmAssistantRenouvellement

#Region "Method"

    ''' <summary>
    ''' Runs when the user confirms the wizard identified by pFormUID. Exits taken before the
    ''' transaction opens only close the waiter. Inside the Try, each failure path shown ends the
    ''' transaction with a rollback, closes the waiter and leaves, so a new step added there must
    ''' follow the same pattern.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ValidationBL(ByVal pFormUID As String)
        Dim strSQL As String = ""
        Dim ErrCode As Integer
        Dim ErrMsg As String = ""
        Dim ContractID As String
        ' Equipment card IDs added to the new contract, in query order. They are reused to write
        ' one event row per card and are handed to the print form as insID. The array starts empty
        ' and is resized once the equipment query has run.
        Dim ElemToDelete() As Integer = {}
        Dim oWaiter As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter
        ' Tracking object filled throughout: delivery notes, template quotation, equipment
        ' elements, new contract keys and events. Its Save call, just before the commit, yields
        ' the operation number.
        Dim oParentContractCompo As NorneFen.clsAnnulRenouvellementLD_BL = New NorneFen.clsAnnulRenouvellementLD_BL
        ' Chooses the classic branch when True and the long-duration branch otherwise; it is read
        ' at the quotation step, the extension row and the print prompts.
        Dim IsLP As Boolean

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim oItems As SAPbouiCOM.Items = oForm.Items
        ' gSelection lists delivery notes with the DocEntry in column 0, while gSelFE pairs new
        ' and replaced equipment cards for the long-duration form.
        Dim oGrid As SAPbouiCOM.Grid = CType(oItems.Item("gSelection").Specific, SAPbouiCOM.Grid)
        Dim oGridFE As SAPbouiCOM.Grid = CType(oItems.Item("gSelFE").Specific, SAPbouiCOM.Grid)

        ' Partner channel shared by the selected delivery notes, where an empty string means no
        ' note has been checked yet.
        Dim canalpartenaire As String = ""
        Dim oDoc As SAPbobsCOM.Documents

        ' Only the two wizard form types are recognised. The long-duration type also sets
        ' IsDealRenew on the tracking object, and any other type passes through with no log line
        ' and no flag.
        Select Case oForm.TypeEx
            Case "MG2S_FAssREN"                     ' Renouvellement Classique
                SBOTools.AddLog("Renouvellement_ValidationBL : Debut (Classique)", LogLevel.Infos)
            Case "MG2S_FAssREND"                    ' Renouvellement longue durée
                SBOTools.AddLog("Renouvellement_ValidationBL : Debut (Longue durée)", LogLevel.Infos)
                oParentContractCompo.IsDealRenew = True

        End Select
        ' The module-level key is set by an earlier wizard step. Without it, validation stops
        ' before the waiter is shown or anything is written.
        If frmAssistantRenouvellement_Key Is Nothing Then
            SBOTools.AddLog("Renouvellement_ValidationBL : frmAssistantRenouvellement_Key Is Nothing : validation annulée", LogLevel.Errors)
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        oWaiter.Show("Traitement en cours..." & vbCrLf & "Merci de bien vouloir patienter...", "CC")
        ' Selection type L means the renewal source is delivery notes, and only then are the notes
        ' checked. The same test later decides whether a contract is created at all.
        If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then
            'Vérif canal partenaire
            SBOTools.AddLog("Renouvellement_ValidationBL : Vérification du canal paratenaire", LogLevel.Details)
            ' One delivery-note object is reused for every GetByKey in this check loop.
            oDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oDeliveryNotes)
            For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                ' GetDataTableRowIndex maps the selected visual row to its data table row, so a
                ' sorted grid still yields the right DocEntry. Each entry is also recorded in
                ' ColBLs.
                Dim strBLEntry As String = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))).ToString
                oParentContractCompo.ColBLs.Add(strBLEntry)
                oDoc.GetByKey(strBLEntry)
                ' A note without a channel aborts the whole validation. No transaction is open
                ' yet, so there is nothing to roll back.
                If oDoc.BPChannelCode = "" Then
                    SBOTools.AddLog("Renouvellement_ValidationBL : Le BL n°" & oDoc.DocNum.ToString & " n'a pas de canal partenaire renseigné", LogLevel.Details)
                    oWaiter.Close()
                    SBOapp.MessageBox("Echec du renouvellement : Le BL n°" & oDoc.DocNum.ToString & " n'a pas de canal partenaire renseigné")
                    Exit Sub
                End If
                ' The first note fixes the reference channel and each later note must match it
                ' exactly. Example: notes with channels X, X, Y stop on the third note with the
                ' mixed-channel message.
                If canalpartenaire = "" Then
                    canalpartenaire = oDoc.BPChannelCode
                ElseIf Not canalpartenaire = oDoc.BPChannelCode Then
                    SBOTools.AddLog("Renouvellement_ValidationBL : Les canaux partenaires des BL sélectionnés sont différents", LogLevel.Details)
                    oWaiter.Close()
                    SBOapp.MessageBox("Echec du renouvellement : Les canaux partenaires des BL sélectionnés sont différents")
                    Exit Sub

                End If
            Next

        End If

        SBOTools.AddLog("Renouvellement_ValidationBL : Vérification de la saisie", LogLevel.Details)
        ' CheckSaisie returns an empty string when the input is complete. Otherwise it returns a
        ' field label, tagged (Err) when the value is present but wrong, and the final Else turns
        ' that label into a message.
        Dim msgErreur As String = frmAssistantRenouvellement_CheckSaisie(pFormUID)
        If msgErreur = String.Empty Then
            Try
                ' SBOTools opens the transaction that every later rollback and the final commit
                ' close.
                SBOTools.StartTransaction("")
                ' oRS is reused for every query below, and each DoQuery replaces its previous
                ' result, so a loop reading oRS must finish before the next query runs on it.
                Dim oRS As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                Dim oRSEx As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                Dim oCusEquipCard As CustomerEquipmentCards = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
                Dim oCTR As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

                If Not IsLP Then 'Renouvellement Longue durée
                    ' GenereDevisModele must succeed before the template quotation, identified by
                    ' the module-level DevisModele_DocEntry, is read. If it fails, the transaction
                    ' is rolled back and the procedure stops.
                    If frmAssistantRenouvellement_GenereDevisModele(pFormUID) = False Then
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        oWaiter.Close()
                        Exit Sub
                    End If
                    SBOTools.AddLog("Renouvellement_ValidationBL (Longue durée) : Mise à jour du devis modèle (DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString & ")", LogLevel.Details)
                    ' Reads the quotation key and its ship-to code, aliased agence, which becomes
                    ' the channel passed to the equipment updates.
                    oRS.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString)
                    If Not oRS.EoF Then
                        Dim oQUT As Documents = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
                        If oQUT.GetByKey(oRS.Fields.Item("DocEntry").Value.ToString) Then
                            oParentContractCompo.DevisModele = oRS.Fields.Item("DocEntry").Value.ToString
                            ' The quotation's current Chantier value is kept on the tracking
                            ' object before it is overwritten with the wizard's tNom field. The
                            ' document and due dates are then moved to now.
                            oParentContractCompo.Chantier = oQUT.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                            oQUT.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                            oQUT.DocDate = Now
                            oQUT.DocDueDate = Now
                            ' Update returns 0 on success; any other result shows the DI API error
                            ' text and rolls back.
                            If Not oQUT.Update = 0 Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationBL : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("Renouvellement_ValidationBL (Longue durée) : Mise à jour du devis modèle effectuée", LogLevel.Details)
                            End If
                        Else
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationBL : Impossible de modifier le devis modèles : Devis inaccessible", BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                            oWaiter.Close()
                            Exit Sub
                        End If

                        ' From here canalpartenaire no longer holds the channel checked on the
                        ' delivery notes. It becomes the quotation ship-to code, or Nothing when
                        ' that code is empty or the quotation row is missing, while the classic
                        ' branch sets it to an empty string.
                        If oRS.Fields.Item("agence").Value.ToString <> "" Then
                            canalpartenaire = oRS.Fields.Item("agence").Value.ToString
                        Else
                            canalpartenaire = Nothing
                        End If
                    Else
                        canalpartenaire = Nothing
                    End If
                Else
                    canalpartenaire = ""
                End If
                ' Only a delivery-note selection creates a contract; any other selection type
                ' reaches the message at the end of this If with nothing created.
                If CType(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then

                    If oForm.TypeEx = "MG2S_FAssREND" Then
                        Dim intRows As Integer
                        ' The long-duration form walks every row of gSelFE, not only the selected
                        ' ones. Column 0 is the new equipment card and the Ancien équipement
                        ' column is the card it replaces; both go to ModifFEetGarantie with the
                        ' channel and the tracking object.
                        For i As Integer = 0 To oGridFE.Rows.Count - 1
                            intRows = CType(oGridFE.DataTable.GetValue("Ancien équipement", i), Integer)
                            Dim NewRows As Integer = CType(oGridFE.DataTable.GetValue(0, i), Integer)

                            If Not ModifFEetGarantie(pFormUID, NewRows, canalpartenaire, oParentContractCompo, intRows) Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationBL : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", BoMessageTime.bmt_Short, True)
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", LogLevel.Trace)
                            End If
                        Next
                    Else
                        SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour de la FE et du contrat de garantie ", LogLevel.Details)
                        ' Finds equipment cards whose item code and internal serial pair appears
                        ' in serial-number rows based on the selected delivery notes (base type 15
                        ' is the delivery note object type). Item groups are limited to names
                        ' starting with A, IMO or OCC. Joining code and serial with the @*@
                        ' separator lets one IN test match both columns.
                        strSQL = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN " &
                        "(SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI " &
                        "ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " &
                        "INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode " &
                         "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " &
                                    "WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND " &
                                    "SRI1.BaseEntry in ("
                        ' Appends each selected DocEntry followed by a comma.
                        For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                            strSQL &= oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))).ToString & ","
                        Next
                        ' Drops the trailing comma, then closes the IN list and the subquery.
                        ' Example: entries 12 and 15 give in (12,15, which becomes in (12,15)).
                        ' With no selected row, the character removed would be the opening
                        ' parenthesis instead.
                        strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")" & ")"
                        SBOTools.AddLog(strSQL, LogLevel.Debug)
                        oRS.DoQuery(strSQL)
                        While Not oRS.EoF
                            ' Classic renewal has no replaced card, so -1 is passed as the old
                            ' equipment ID.
                            If Not ModifFEetGarantie(pFormUID, oRS.Fields.Item("insID").Value, canalpartenaire, oParentContractCompo, -1) Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationBL : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", BoMessageTime.bmt_Short, True)
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour de la FE et du contrat de garantie pour " & oRS.Fields.Item("insID").Value.ToString, LogLevel.Trace)
                            End If
                            oRS.MoveNext()
                        End While
                    End If
                    'Creation du contrat loc

                    SBOTools.AddLog("Renouvellement_ValidationBL : Creation du contrat de service (Location)", LogLevel.Details)
                    'Remplissage objet de suivi
                    oParentContractCompo.BaseContractID = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)
                    ' Together with the source contract number read just above, this tells the
                    ' tracking object which contract and which follow-up value the renewal
                    ' replaces.
                    oParentContractCompo.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen

                    Dim oNewContract As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
                    ' The remarks put the source contract number on the first line and the
                    ' wizard's free remarks after a carriage return; the contract template comes
                    ' from ModeleCon.
                    oNewContract.Remarks = "Renouvellement du contrat n°" & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & vbCr & SBOTools.GetValDataSource(pFormUID, "Remarques", True)
                    oNewContract.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)

                    oNewContract.ServiceType = BoServiceTypes.bst_Regular
                    oNewContract.Status = BoSvcContractStatus.scs_Approved
                    oNewContract.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    ' The tDateFIN date is written to EndDate and to the FININIT and FINCTR user
                    ' fields, so all three start equal.
                    oNewContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oNewContract.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oNewContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oNewContract.CustomerCode = frmAssistantRenouvellement_CardCode
                    oNewContract.UserFields.Fields.Item("U_MG2S_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                    ' SaveRIBData receives the contract along with the RIB and RUM values from the
                    ' form.
                    SaveRIBData(oNewContract, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))
                    oNewContract.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)
                    ' The owner is set only when the combo has a selection whose value is not 0;
                    ' otherwise the contract keeps the owner the DI API assigns.
                    If CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                        If CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                            oNewContract.Owner = CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                        End If
                    End If

                    'Ajout des fiches équipements
                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout des fiches équipements", LogLevel.Details)
                    ' Same equipment selection as the classic update query, plus the columns the
                    ' contract lines need.
                    strSQL = "SELECT InsID, InternalSN, ItemCode, ItemName, ItemGroup, manufSN " &
                    " FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN " &
                            "(SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI " &
                            "ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " &
                            "INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode " &
                             "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " &
                            "WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND " &
                            "SRI1.BaseEntry in("

                    ' Builds the IN list from the selected rows of gSelection and strips the
                    ' trailing comma the same way as the earlier query.
                    For i As Integer = 0 To CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count - 1
                        strSQL &= CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder)).ToString & ","
                    Next
                    strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")" & ")"
                    SBOTools.AddLog(strSQL, LogLevel.Debug)
                    oRS.DoQuery(strSQL)
                    ' ReDim with upper bound RecordCount gives RecordCount+1 slots. Counter
                    ' records how many slots were filled and is the bound used by the event loop.
                    ReDim ElemToDelete(oRS.RecordCount)
                    Dim Counter As Integer = 0
                    While Not oRS.EoF

                        ' Each card is registered on the tracking object as a FicheEquipement
                        ' element.
                        oParentContractCompo.AddElements(oRS.Fields.Item("InsID").Value, clsAnnulation.enTypeElement.FicheEquipement)

                        ' Fields go to the current line of Lines. The object starts with one line,
                        ' so a new line is added only when another record follows, which avoids an
                        ' empty trailing line. Example: 3 cards fill the initial line and call Add
                        ' twice.
                        oNewContract.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                        oNewContract.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                        oNewContract.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                        oNewContract.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                        oNewContract.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value
                        ElemToDelete(Counter) = oRS.Fields.Item("InsID").Value
                        Counter += 1
                        oRS.MoveNext()
                        If oRS.EoF = False Then oNewContract.Lines.Add()
                    End While
                    'Création du contrat selon le modèle

                    If oNewContract.Add <> 0 Then
                        ' Add failed: the DI API error code and text are read before the rollback
                        ' so the status bar can show them.
                        SBOcomp.GetLastError(ErrCode, ErrMsg)
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de créer le contrat de service de location ! Err#" & ErrCode.ToString & ":" & ErrMsg, BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                        oWaiter.Close()
                        Exit Sub
                    End If

                    ' GetNewObjectKey returns the key of the contract just added. That key
                    ' identifies the new contract in the tracking object, the SQL below, the
                    ' extension row and the print form.
                    ContractID = SBOcomp.GetNewObjectKey
                    oParentContractCompo.ColNewCS.Add(ContractID)

                    'Modification du contrat renouvellé

                    SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour du contrat renouvellé", LogLevel.Details)
                    ' Links the source contract to its successor through U_IXVINOR_CTRREN and sets
                    ' U_IXVINOR_SUIVIREN to '-'. The contract numbers are concatenated without
                    ' quotes, so NumContrat must hold a numeric contract ID.
                    strSQL = "UPDATE OCTR SET U_IXVINOR_CTRREN=" & ContractID.ToString & ", U_IXVINOR_SUIVIREN='-' " &
                    "WHERE ContractID=" & SBOTools.GetValDataSource(pFormUID, "NumContrat", True).ToString
                    SBOTools.AddLog("Renouvellement_ValidationBL : " & strSQL, LogLevel.Debug)
                    oRS.DoQuery(strSQL)
                    ' Writes one event per equipment card added to the contract, reading the first
                    ' Counter slots of ElemToDelete.
                    For i As Integer = 0 To Counter - 1
                        'IXVINOR_NORNEFEN_EVTFE
                        SBOTools.AddLog("Renouvellement_ValidationBL : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE", LogLevel.Details)
                        ' The new code is computed in the same statement as max(code)+1 over the
                        ' existing rows, cast to varchar, and coalesce yields '0' on an empty
                        ' table. Example: a highest code of 41 gives code and name 42. Every
                        ' existing code must cast to an integer.
                        strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, " &
                                "U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, " &
                                "U_User, U_Computer, U_ContractID) " &
                                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " &
                                "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " &
                                ElemToDelete(i).ToString & ", "
                        strSQL &= "'" & StrClean(frmAssistantRenouvellement_CardCode, False) & "', "
                        ' Date as yyyyMMdd and time as HHmm, taken separately from Date.Now. Then
                        ' come nature 11, an empty Date1 and four empty labels.
                        strSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        strSQL &= "'" & Format(Date.Now, "HHmm") & "',"
                        strSQL &= "11,"
                        strSQL &= "'',"
                        strSQL &= "'',"
                        strSQL &= "'',"
                        strSQL &= "'',"
                        strSQL &= "'',"
                        ' StrClean is applied to each text value placed between quotes; the user
                        ' and machine names record who ran the renewal and where.
                        strSQL &= "'" & StrClean(SBOcomp.UserName, False) & "',"
                        strSQL &= "'" & StrClean(My.Computer.Name, False) & "',"
                        strSQL &= ContractID.ToString
                        strSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                        SBOTools.AddLog("Renouvellement_ValidationBL : " & strSQL, LogLevel.Debug)
                        oRS.DoQuery(strSQL)
                        ' Called once per inserted row so the tracking object stays paired with
                        ' each equipment event written.
                        oParentContractCompo.AddLastEvtFE()
                    Next


                    'IXVINOR_NORNEFEN_EVTCS
                    SBOTools.AddLog("Renouvellement_ValidationBL : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", LogLevel.Details)
                    ' Uses the same max+1 code scheme for a single contract event, whose Libelle1
                    ' holds the source contract number.
                    strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature," &
                            "U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, " &
                            "U_User, U_Computer) " &
                            "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " &
                            "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " &
                            ContractID.ToString & ", "
                    strSQL &= "'" & StrClean(frmAssistantRenouvellement_CardCode, False) & "', "
                    strSQL &= "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    strSQL &= "'" & Format(Date.Now, "HHmm") & "',"
                    strSQL &= "11,"
                    strSQL &= "'',"
                    strSQL &= "'" & StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True), False) & "',"
                    strSQL &= "'',"
                    strSQL &= "'',"
                    strSQL &= "'',"
                    strSQL &= "'" & StrClean(SBOcomp.UserName, False) & "',"
                    strSQL &= "'" & StrClean(My.Computer.Name, False) & "'"
                    strSQL &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                    SBOTools.AddLog("Renouvellement_ValidationBL : " & strSQL, LogLevel.Debug)
                    oRS.DoQuery(strSQL)
                    oParentContractCompo.AddLastEvtCS()

                    SBOTools.AddLog("Renouvellement_ValidationBL : Création du contrat effectuée", LogLevel.Trace)

                    'Modification de la date de fin du nouveau contrat du à un bug DI API
                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification de la date du contrat (Bug DI API)", LogLevel.Details)
                    ' Reloads the stored contract so the end-date correction described above
                    ' applies to what the DI API saved.
                    oNewContract.GetByKey(CType(ContractID, Integer))
                    If oForm.TypeEx = "MG2S_FAssREND" Then
                        ' The deal type code from the TypeEng data source selects a row of
                        ' @MG2S_DEALFE; a missing total duration reads as 0.
                        Dim extDureeTotale As Integer = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'")
                        Dim extDureeInit As Integer = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'")
                        Dim Duree As Integer = CInt(oForm.DataSources.UserDataSources.Item("Duree").Value)
                        Dim ModifDuree As Integer = Duree
                        'Si on dépasse la durée totale si on applique la nouvelle durée
                        If xVal(oForm.DataSources.UserDataSources.Item("DureeFact").Value) + Duree > extDureeTotale Then
                            ModifDuree = extDureeTotale - xVal(oForm.DataSources.UserDataSources.Item("DureeFact").Value)
                            oNewContract.Description = "Location full service " & Duree.ToString & " mois dont " & ModifDuree.ToString & " mois fermes (Renouvellement)"
                        Else
                            oNewContract.Description = "Location full service " & Duree.ToString & " mois fermes (Renouvellement)"
                        End If
                        ' Problèmes avec DI API, lorsque l'on affecte la durée et la durée fact (champs utilisateur), la date de fin est modifiée
                    End If

                    ' Re-applies the form end date, then clamps each line end date so no line ends
                    ' after the contract.
                    oNewContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    For i As Integer = 0 To oNewContract.Lines.Count - 1
                        oNewContract.Lines.SetCurrentLine(i)
                        If oNewContract.Lines.EndDate > oNewContract.EndDate Then oNewContract.Lines.EndDate = oNewContract.EndDate
                    Next

                    ' Writes the description and dates. On failure the transaction is rolled back,
                    ' so the contract added above does not survive either.
                    If oNewContract.Update <> 0 Then
                        SBOcomp.GetLastError(ErrCode, ErrMsg)
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & ErrCode.ToString & ":" & ErrMsg, BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                        oWaiter.Close()
                        Exit Sub
                    Else
                        SBOTools.AddLog("Renouvellement_ValidationBL : Modification du contrat effectuée", LogLevel.Trace)
                    End If

                    'Modification du ou des BL
                    SBOTools.AddLog("Renouvellement_ValidationBL : Mise à jour des ZU du/des BL", LogLevel.Details)
                    ' Each selected delivery note gets U_IXVINOR_MES = "O" through a freshly
                    ' fetched document object. A failure on any note rolls back the whole renewal.
                    For i As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                        oDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oDeliveryNotes)
                        Dim strBLEntry As String = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(i, BoOrderType.ot_RowOrder))).ToString()
                        oDoc.GetByKey(strBLEntry)
                        oDoc.UserFields.Fields.Item("U_IXVINOR_MES").Value = "O"
                        If oDoc.Update <> 0 Then
                            SBOcomp.GetLastError(ErrCode, ErrMsg)
                            SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le BL! Annulation du renouvellement Err#" & ErrCode.ToString & ":" & ErrMsg, BoMessageTime.bmt_Short, True)
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                            oWaiter.Close()
                            Exit Sub
                        Else
                            SBOTools.AddLog("Renouvellement_ValidationBL : Modification du BL effectuée (DocEntry=" & strBLEntry & ")", LogLevel.Trace)
                        End If
                    Next

                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification du/des BL effectuée", LogLevel.Trace)
                    SBOTools.AddLog("Renouvellement_ValidationBL : Modification du contrat effectuée", LogLevel.Trace)

                    'Ajout des extentions de contrat IXVINOR_ContratService
                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService", LogLevel.Details)
                    ' One extension row per new contract, keyed by the contract ID in both Code
                    ' and Name.
                    Dim oUserTable As UserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                    oUserTable.Code = ContractID
                    oUserTable.Name = ContractID

                    ' Classic rows get fixed defaults: frequency unit A, document type F, other
                    ' fields empty. Long-duration rows take the alert, frequency, generation day,
                    ' document type and series from the form, plus the template quotation number.
                    If IsLP Then
                        'Renouvellement Classique
                        oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                        oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = ""
                        oUserTable.UserFields.Fields.Item("U_FrequQte").Value = ""
                        oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                        oUserTable.UserFields.Fields.Item("U_JourGen").Value = ""
                        oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                        oUserTable.UserFields.Fields.Item("U_NumDevis").Value = ""
                        oUserTable.UserFields.Fields.Item("U_Souche").Value = ""
                    Else
                        'Renouvellement Longue Durée
                        oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                        oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                        oUserTable.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                        oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                        oUserTable.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                        oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                        oUserTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString
                        oUserTable.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                    End If
                    If oUserTable.Add <> 0 Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_Validation : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Short, True)
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                        oWaiter.Close()
                        Exit Sub
                    End If

                    SBOTools.AddLog("Renouvellement_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", LogLevel.Trace)

                    If oForm.TypeEx = "MG2S_FAssREND" Then
                        ' Long-duration renewals also close the old contract inside the same
                        ' transaction, so a failure there undoes the new contract too.
                        If frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, ContractID, oParentContractCompo) = False Then
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("Renouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                            oWaiter.Close()
                            Exit Sub
                        Else
                            SBOTools.AddLog("Renouvellement_ValidationBL : Rupture de l'ancien contrat effectuée", LogLevel.Trace)
                        End If
                    End If

                    ' Save returns the operation number, which is kept at module level and passed
                    ' to UpdateActivity; both run before the commit.
                    frmAssistantRenouvellement_NumOp = oParentContractCompo.Save
                    UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)
                    ' Commit point: nothing after this is rolled back, so later failures only
                    ' warn.
                    SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                    ' Runs after the commit, outside the transaction.
                    UpdateDevisModeleContractID(ContractID)
                    oWaiter.Close()
                    SBOTools.AddLog("Renouvellement_ValidationBL : Proposition d'impression de document", LogLevel.Trace)
                    '-----------------------------------------------------------------
                    '-----------PROPOSER L'IMPRESSION DU DOC--------------------------
                    '-----------------------------------------------------------------

                    frmSelectionModeleContrat.ResetParam()
                    ' Reloads the new contract to read the customer code and contract ID for the
                    ' print form.
                    oNewContract.GetByKey(CType(ContractID, Integer))
                    frmSelectionModeleContrat.Operation = oParentContractCompo.NumOperation
                    If IsLP Then
                        ' MessageBox returns 1 for the first button, Oui.
                        If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", , "Oui", "Non") = 1 Then
                            SBOTools.AddLog("Renouvellement_ValidationBL : Impression de document (Contrat de loc Ponctuelle)", LogLevel.Details)
                            frmSelectionModeleContrat.insID = ElemToDelete
                            frmSelectionModeleContrat.CardCode = oNewContract.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                            frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = oNewContract.ContractID
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                    Else
                        ' Load is called with True when both the amendment and the direct-debit
                        ' authorisation were accepted, and with False for the amendment alone.
                        ' Refusing the amendment still offers the authorisation on its own, with
                        ' insID cleared.
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de renouvellement""?", , "Oui", "Non") = 1 Then
                            frmSelectionModeleContrat.insID = ElemToDelete
                            frmSelectionModeleContrat.CardCode = oNewContract.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_Renouv"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = oNewContract.ContractID
                            'proposer aussi le doc "Autorisation de prélèvement"
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                SBOTools.AddLog("Renouvellement_ValidationBL :  Impression de document (Avenant de renouvellement & Autorisation de prélèvement)", LogLevel.Details)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                            Else
                                SBOTools.AddLog("Renouvellement_ValidationBL :  Impression de document (Avenant de renouvellement)", LogLevel.Details)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                            SBOTools.AddLog("Renouvellement_ValidationBL : Impression de document (Autorisation de prélèvement)", LogLevel.Details)
                            frmSelectionModeleContrat.insID = Nothing
                            frmSelectionModeleContrat.CardCode = oNewContract.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                            frmSelectionModeleContrat.ContractID = oNewContract.ContractID
                            frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If

                    End If

                    SBOTools.AddLog("Renouvellement_ValidationBL : Corrige le prochain numéro de contrat de service", LogLevel.Trace)
                    ' Corrects the service contract next key after the commit. A failure leaves
                    ' the renewal in place and only asks the user to contact support.
                    If Not SBOTools.CorrectServiceContractNextKey Then
                        SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, BoMessageTime.bmt_Short, True)
                        SBOapp.MessageBox("Le renouvellement a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                    Else
                        SBOTools.SetStatusBarMessage("NorneFen : Renouvellement effectuée.", BoMessageTime.bmt_Short, False)
                        SBOapp.MessageBox("Renouvellement effectuée.")
                    End If

                    SBOTools.AddLog("Renouvellement_ValidationBL : Fermeture de la fenêtre de l'assistant", LogLevel.Trace)
                    ' The wizard closes only on the successful path; failure paths leave it open
                    ' for another attempt.
                    oForm.Close()
                Else
                    SBOapp.MessageBox("Désolé, le renouvellement depuis une Fiche d'Equipement n'est actuellement pas gérée.")
                End If
            Catch ex As Exception
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationBL : " & ex.Message & vbCrLf & ex.StackTrace, BoMessageTime.bmt_Long, True)
                ' An exception may occur before the transaction starts or after the commit, so a
                ' rollback is attempted only when a transaction is open.
                If SBOTools.InTransaction Then SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                SBOTools.AddLog("frmAssistantRenouvellement_ValidationBL : RollBack effectué", LogLevel.Infos)
                oWaiter.Close()
            End Try
        Else
            ' The (Err) marker from CheckSaisie separates an incorrect value from a missing one,
            ' and it is stripped before display.
            If msgErreur.Contains("(Err)") Then
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & msgErreur.Replace("(Err)", ""))
                SBOTools.AddLog("Renouvellement_ValidationBL : Erreur : les champs ne sont pas correctement renseigné", LogLevel.Details)
            Else
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & msgErreur)
                SBOTools.AddLog("Renouvellement_ValidationBL : Erreur : la saisie est incomplète", LogLevel.Details)
            End If
        End If
        ' Closes the waiter on the input-error path, which has not closed it yet; the paths
        ' through the Try have already closed it.
        oWaiter.Close()
    End Sub

#End Region

End Module
