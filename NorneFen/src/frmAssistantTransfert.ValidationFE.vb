' Validates the transfer of one equipment card, chosen in the gSelection grid, to the customer
' held in the CardCode user data source. Inside one transaction it unlinks every service contract
' that lists the card from CTR1. A contract holding only this card moves to the new customer. A
' contract shared with other cards is copied for the new customer, when its end date is not past,
' and its other cards are linked back to it by hand. The card is then updated and linked to each
' moved or copied contract, and, outside the MG2S_FAssTRFW type, the template quotes are rebuilt.
' Each touched element is registered on the undo object, whose Save yields the operation number;
' after commit the quote follow-ups, amendment prompt and form close run.
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets
Imports SAPbouiCOM

Partial Module frmAssistantTransfert


    ''' <summary>
    ''' Runs the whole wizard validation for form pFormUID and returns nothing: results are database
    ''' changes, undo records and frmAssistantTransfert_NumOp. It needs a selected row in
    ''' gSelection, plus the CardCode and DateTRF user data sources and the Nom, tDateDeb, cAgence,
    ''' cMarche, DepLiv, tAlerteTex and tAlerteDat items used below. Any failing step shows a status
    ''' bar message, rolls the transaction back and leaves with Exit Sub, so nothing is partly
    ''' applied.
    ''' </summary>
    Public Sub frmAssistantTransfert_DoValidationFE(ByVal pFormUID As String)

        ' Shared recordset reused for many queries; each DoQuery discards the previous result, so
        ' the loop over rows from a query must finish before FE is queried again.
        Dim FE As SAPbobsCOM.Recordset
        ' Second recordset, used wherever FE still holds rows that a loop needs, for example
        ' during the relink loop and the quote loop.
        Dim RecSetDevisModele As SAPbobsCOM.Recordset
        Dim CSID As Integer
        Dim OrigCSID As Integer
        ' Contract IDs read from CTR1 for the card, collected first because FE is queried again
        ' inside the loop that walks them.
        Dim GrpCSID As New Collection
        ' Keyed by contract ID as text: True marks a contract that held only this card and is
        ' relinked automatically; False marks shared contracts and new copies, which are relinked
        ' by hand. It is read in the relink loop.
        Dim GrpCSIDToDelink As New Collection
        ' Item code and serial of one other card on a shared contract, copied into GrpBackupFE so
        ' that card can be put back on the contract by hand.
        Dim BackupFE As modNorneFen.structBackupFE
        Dim GrpBackupFE As New Collection
        Dim oCS As SAPbobsCOM.ServiceContracts
        Dim oNewCS As SAPbobsCOM.ServiceContracts
        ' Customer code of the contract before the transfer; it goes into U_Libelle3 of the event
        ' rows and into the undo object as Client.
        Dim oFEClient As String
        ' Set when any contract is shared with other cards, and passed on to
        ' QuotationSuperUpdate_ByDocEntry.
        Dim flagDevisModifie As Boolean = False

        Dim strSQL As String = ""
        Dim OldQuoteNo As String = ""
        Dim NewQuoteNo As String = ""
        Dim NewQuote As String = ""
        ' Filled in pairs, original contract ID then the ID of its new copy, only for shared
        ' contracts whose custom row has a quote number; used after commit to handle both quotes.
        Dim colListNewContrat As New Collection
        ' Quote forms opened for editing after commit, handed to the amendment selection form.
        Dim colUpdateDevis As New Collection

        ' Contracts the card must be linked to at the end: contracts that held only this card and
        ' new copies of shared contracts.
        Dim colNewCSID As New Collection

        Dim currentForm As SAPbouiCOM.Form
        Dim currentItems As Items
        Dim currentGrid As Grid
        Dim resID As Integer

        ' Late bound because it holds either undo class; member calls such as AddElements,
        ' SaveInfoCS and Save are resolved at run time.
        Dim CGTransfertObject As Object

        ' The MG2S_FAssTRFW form type picks a different undo class and contract lookup,
        ' re-dates contracts from tDateDeb, and skips both the quote update and the amendment
        ' prompt. Every other type of this wizard takes the other branch.
        If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssTRFW" Then
            CGTransfertObject = New clsAnnulTransfertCG_FE
        Else
            CGTransfertObject = New clsAnnulTransfertLD_FE
        End If


        ' Errors raised before StartTransaction only reach the status bar, while later ones also
        ' lead to a rollback in the Catch block.
        Try
            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE", LogState.Information)

            FE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            RecSetDevisModele = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' This object is replaced by the result of CopyServiceContracts in the shared-contract
            ' branch.
            oNewCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            currentForm = SBOforms.Item(pFormUID)
            currentItems = currentForm.Items
            currentGrid = currentItems.Item("gSelection").Specific
            ' SelectedRows.Item(0, ot_RowOrder) gives the first selected row in display order, and
            ' GetDataTableRowIndex maps it to the data table row, so sorting the grid does not
            ' change which card is read; column 0 holds the card ID. For example, if display row 0
            ' is data row 5, the ID comes from data row 5.
            resID = currentGrid.DataTable.GetValue(0, currentGrid.GetDataTableRowIndex(currentGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))

            ' Ajout de la FE
            CGTransfertObject.IdFE = resID.ToString
            ' The transfer goes ahead only when checkServicesCallsOnFE returns False; otherwise
            ' the Else branch at the end blocks validation with a message about an existing
            ' service call.
            If Not checkServicesCallsOnFE(resID.ToString) Then
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" & resID.ToString, LogState.Information)

                ' Sinon on lance la validation
                SBOTools.StartTransaction("")

                ' Récupération du contrat d'origine de la fiche équipement
                If currentForm.TypeEx = "MG2S_FAssTRFW" Then
                    ' For the MG2S_FAssTRFW type the original contract comes from
                    ' GetCSWarantyFromFE, for other types from GetCSLocFromFE. The same value is
                    ' later passed to frmAssistantTransfert_majFE, to UpdateDevisModeleContractID
                    ' and to the quote follow-up check.
                    OrigCSID = GetCSWarantyFromFE(resID)
                Else
                    OrigCSID = GetCSLocFromFE(resID)
                End If
                CGTransfertObject.AncienContractId = OrigCSID.ToString

                ' Ajout de la FE
                CGTransfertObject.AddElements(resID, clsAnnulation.enTypeElement.FicheEquipement)

                ' Ajout des contrats de la FE
                FE.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & resID.ToString)

                ' Each contract listing the card is registered with the undo object before any
                ' change is made, and queued in GrpCSID.
                While Not FE.EoF

                    CGTransfertObject.AddElements(FE.Fields.Item("ContractID").Value, clsAnnulation.enTypeElement.ContratDeService)

                    GrpCSID.Add(FE.Fields.Item("ContractID").Value)
                    FE.MoveNext()
                End While
                For Each CSID In GrpCSID
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString, LogState.Debugging)
                    ' Lists the other cards on the same contract, leaving out the transferred one.
                    ' No rows means the contract holds only this card. Example: contract 120 lists
                    ' cards 7 and 9 and resID is 7; the query returns card 9, so the shared branch
                    ' runs.
                    FE.DoQuery("SELECT InsID, ItemCode, InternalSN FROM CTR1 INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.ContractID=" & CSID & " AND InsID<>" & resID)
                    If FE.EoF Then
                        ' On travail sur un contrat n'ayant que celui_ci
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : le contrat ne contient que cette FE", LogState.Information)
                        ' Key is the contract ID as text, matching the CSID.ToString lookup in the
                        ' relink loop.
                        GrpCSIDToDelink.Add(True, CSID.ToString)

                        ' For the MG2S_FAssTRFW type the contract is re-dated to start on tDateDeb
                        ' and keeps its length in days. Example: a contract spanning 364 days
                        ' starts on the tDateDeb date and ends 364 days after it.
                        If currentForm.TypeEx = "MG2S_FAssTRFW" Then
                            If oCS.GetByKey(CSID) Then

                                ' Keeps the start date from before the move on the undo object.
                                CGTransfertObject.ancienneDate = oCS.StartDate
                                Dim dureContract As Integer = DateDiff(DateInterval.Day, oCS.StartDate, oCS.EndDate)

                                oCS.StartDate = SBOTools.DStr2Date(currentItems.Item("tDateDeb").Specific.Value)
                                oCS.EndDate = DateAdd(DateInterval.Day, dureContract, oCS.StartDate)
                                ' Every line is given the new header period so no line keeps dates
                                ' outside it.
                                For i = 0 To oCS.Lines.Count - 1
                                    oCS.Lines.SetCurrentLine(i)
                                    oCS.Lines.StartDate = oCS.StartDate
                                    oCS.Lines.EndDate = oCS.EndDate
                                Next

                                ' On met à jour le tiers
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Mise à jour du client du contrat (nouveau client=" & oCS.CustomerCode & ")", LogState.Debugging)
                                ' This update stores the new dates only; the customer is changed
                                ' further down, after the contract is unlinked and reloaded.
                                If oCS.Update <> 0 Then
                                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat " & CSID.ToString & " : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Long, True)
                                    ' Rolling back here undoes every change made since
                                    ' StartTransaction, including earlier contracts of this loop.
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")
                                    Exit Sub
                                Else
                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Mise à jour réussie.", LogState.Debugging)
                                End If

                            Else
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " + CSID.ToString + " inaccessible.", BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                Exit Sub
                            End If
                        End If


                        ' On délinke le contrat
                        If SBOTools.UnLinkServiceContract(CSID) = False Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors du délinkage du contrat " + CSID.ToString + " : " + SBOTools.LastErrorString, BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                            Exit Sub
                        End If
                        ' On change le client du contrat
                        If oCS.GetByKey(CSID) Then
                            ' Keeps the contract's state from before the change on the undo
                            ' object; this must come before any field is changed.
                            CGTransfertObject.SaveInfoCS(oCS)
                            oFEClient = oCS.CustomerCode


                            CGTransfertObject.Client = oFEClient
                            ' New customer from the CardCode user data source, trimmed; Remarks
                            ' receives the text of the Nom item.
                            oCS.CustomerCode = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim
                            oCS.Remarks = CType(currentItems.Item("Nom").Specific, EditText).Value.ToString
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Mise à jour du client du contrat (nouveau client=" & oCS.CustomerCode & ")", LogState.Debugging)
                            If oCS.Update <> 0 Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat " & CSID.ToString & " : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Long, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                Exit Sub
                            Else
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Mise à jour réussie.", LogState.Debugging)
                                ' A history entry is written only after the update succeeds.
                                AddHistoCtr(CSID)
                            End If

                        Else
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " & CSID.ToString & " inaccessible.", BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                            Exit Sub
                        End If
                        ' On crée l'événement associé
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", LogState.Information)
                        ' The event code and name are max(code)+1 over the whole table, cast as
                        ' integer. On an empty table the coalesce gives '0'. Example: highest code
                        ' 41 gives code and name '42'. Every existing code must cast to integer or
                        ' the insert fails.
                        strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & CSID.ToString & ", "
                        strSQL += "'" + StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) + "', "
                        strSQL += "'" + Format(Date.Now, "yyyyMMdd") + "',"
                        strSQL += "'" + Format(Date.Now, "HHmm") + "',"
                        ' Nature 2, then U_Date1 is the transfer date from DateTRF; U_Date and
                        ' U_Heure above are the current date and time as yyyyMMdd and HHmm.
                        strSQL += "2,"
                        strSQL += "'" + Format(CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") + "',"
                        strSQL += "'',"
                        strSQL += "'',"
                        ' U_Libelle3 holds the previous customer and U_Libelle4 the new one,
                        ' followed by the SAP user name and the machine name.
                        strSQL += "'" + StrClean(oFEClient, False) + "',"
                        strSQL += "'" + StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) + "',"
                        strSQL += "'" + StrClean(SBOcomp.UserName, False) + "',"
                        strSQL += "'" + StrClean(My.Computer.Name, False) + "'"
                        strSQL += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : " + strSQL, LogState.Informations)
                        FE.DoQuery(strSQL)

                        ' Registers the event just inserted with the undo object, so it must
                        ' directly follow the insert.
                        CGTransfertObject.AddLastEvtCS()

                        ' The contract joins the relink list; its GrpCSIDToDelink value True sends
                        ' it to ReLinkServiceContract.
                        colNewCSID.Add(CSID, , , )


                    Else
                        ' On travaille sur un contrat comportant d'autres FEs : on crée un CS spécifique
                        GrpCSIDToDelink.Add(False, CSID.ToString)
                        ' A False entry was stored just above for this contract; the flag set
                        ' below makes the quote update aware that a contract was split.
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : le contrat contient d'autres FE", LogState.Information)
                        flagDevisModifie = True
                        ' Cleared for each contract, so the hand relink only restores this
                        ' contract's own other cards.
                        GrpBackupFE.Clear()
                        ' Walks the rows still held from the query of other cards on this
                        ' contract; FE must not be queried again before this loop ends.
                        While Not FE.EoF
                            ' Each other card is also registered with the undo object.
                            CGTransfertObject.AddElements(FE.Fields.Item("InsId").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : le contrat contient aussi la FE correspondant à " + FE.Fields.Item("ItemCode").Value + " / " + FE.Fields.Item("InternalSN").Value, LogState.Debugging)
                            BackupFE.ItemCode = FE.Fields.Item("ItemCode").Value
                            BackupFE.Serial = FE.Fields.Item("InternalSN").Value
                            GrpBackupFE.Add(BackupFE)

                            FE.MoveNext()
                        End While
                        ' On délinke le contrat

                        If SBOTools.UnLinkServiceContract(CSID) = False Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors du délinkage du contrat " + CSID.ToString + " : " + SBOTools.LastErrorString, BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                            Exit Sub
                        End If

                        ' Reloaded after the unlink; this in-memory object is reused further down
                        ' for the hand relink of the other cards.
                        If oCS.GetByKey(CSID) Then

                            ' Copie Info Avant suppression
                            CGTransfertObject.SaveInfoCS(oCS)
                            oFEClient = oCS.CustomerCode


                            CGTransfertObject.Client = oFEClient


                            ' Only contracts ending now or later are copied for the new customer.
                            ' A contract already ended gets no copy, so the card is not linked to
                            ' any contract coming from it, but its other cards are still relinked.
                            If oCS.EndDate >= Now Then

                                ' cas des contrats dont la date de fin est dans le futur
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Copie du contrat", LogState.Debugging)

                                ' The copy is built from the reloaded original and replaces the
                                ' object created at the start.
                                oNewCS = SBOTools.CopyServiceContracts(oCS)

                                ' Modif contrat Fin

                                oNewCS.Remarks = CType(currentItems.Item("Nom").Specific, EditText).Value.ToString
                                ' The copy is first added as a serial number contract with a
                                ' one-day period and a single placeholder line, then reloaded and
                                ' reworked below.
                                oNewCS.EndDate = DateAdd(DateInterval.Day, 1, oNewCS.StartDate)

                                ' Changement de type groupe article => Article

                                oNewCS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                                ' référence fictive

                                FE.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")

                                ' The placeholder card with serial 'NE PAS UTILISER' must exist in
                                ' OINS, otherwise the transfer is rolled back. This query replaces
                                ' the earlier FE rows, which the loop over other cards has already
                                ' used.
                                If FE.EoF Then
                                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Impossible de créer le nouveau contrat : Numéro de série 'NE PAS UTILISER' introuvable.", BoMessageTime.bmt_Medium, True)
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                    Exit Sub
                                End If


                                ' The placeholder item ZTRFLOCA1 and serial go on the copy's
                                ' current line, with the same one-day period as the header.
                                oNewCS.Lines.ItemCode = "ZTRFLOCA1"
                                oNewCS.Lines.InternalSerialNum = "NE PAS UTILISER"
                                oNewCS.Lines.StartDate = oNewCS.StartDate
                                oNewCS.Lines.EndDate = DateAdd(DateInterval.Day, 1, oNewCS.StartDate)


                                ' For the first Add the copy takes the placeholder card's
                                ' customer; the real new customer is set before the later Update.
                                oNewCS.CustomerCode = FE.Fields.Item("Customer").Value.ToString
                                ' Add CS Fin
                                If oNewCS.Add = 0 Then
                                    ' GetNewObjectKey returns the key of the contract just added,
                                    ' which becomes NewContractId and an undo element.
                                    CGTransfertObject.NewContractId = SBOcomp.GetNewObjectKey
                                    CGTransfertObject.AddElements(SBOcomp.GetNewObjectKey, clsAnnulation.enTypeElement.ContratDeService)

                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Copie du contrat : Création avec modifications réussie", LogState.Debugging)
                                    ' The copy is reloaded by its new key so the following changes
                                    ' apply to the stored contract.
                                    If oNewCS.GetByKey(SBOcomp.GetNewObjectKey) Then
                                        ' On applique les modifs en copyInfosOfCS

                                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Copie du contrat : CopyInfosOfCS", LogState.Debugging)

                                        ' A regular service type gets back the original end date.
                                        ' For any other type the one-day end from the Add remains,
                                        ' so the MG2S_FAssTRFW step below keeps a one-day length
                                        ' from tDateDeb.
                                        If oCS.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular Then

                                            oNewCS.EndDate = oCS.EndDate
                                        End If
                                        If currentForm.TypeEx = "MG2S_FAssTRFW" Then
                                            ' Same duration rule as for single-card contracts:
                                            ' whole days between start and end are kept from the
                                            ' new start date.
                                            Dim dureContrat As Integer = DateDiff(DateInterval.Day, oNewCS.StartDate, oNewCS.EndDate)

                                            oNewCS.StartDate = SBOTools.DStr2Date(currentItems.Item("tDateDeb").Specific.Value)
                                            oNewCS.EndDate = DateAdd(DateInterval.Day, dureContrat, oNewCS.StartDate)
                                        End If


                                        ' The copy is switched to item group type, and each line
                                        ' gets SBOTools.oItemGroupsDeLink and the header period;
                                        ' the relink loop only accepts item group contracts for
                                        ' hand linking.
                                        oNewCS.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup


                                        ' On spécifique le bon itemgroup
                                        For i = 0 To oNewCS.Lines.Count - 1
                                            oNewCS.Lines.SetCurrentLine(i)
                                            oNewCS.Lines.ItemGroup = SBOTools.oItemGroupsDeLink
                                            oNewCS.Lines.StartDate = oNewCS.StartDate
                                            oNewCS.Lines.EndDate = oNewCS.EndDate
                                        Next
                                        ' Update Tiers

                                        oNewCS.CustomerCode = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim


                                        If oNewCS.Update = 0 Then
                                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Copie du contrat : CopyInfosOfCS : Update réussi.", LogState.Debugging)
                                            AddHistoCtr(CGTransfertObject.NewContractId)

                                            ' Suppression des contrats rattaches
                                            FE.DoQuery("Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & oNewCS.ContractID.ToString)
                                            FE.DoQuery("DELETE FROM CTR1 WHERE ContractID=" & oNewCS.ContractID.ToString & " and Line>1")
                                            ' The copy is queued for relinking with a False entry,
                                            ' so the card is linked to it by hand.
                                            colNewCSID.Add(SBOcomp.GetNewObjectKey, , , )
                                            GrpCSIDToDelink.Add(False, SBOcomp.GetNewObjectKey, , )

                                            ' Reads the original contract's custom row; Code is
                                            ' compared unquoted with the numeric contract ID.
                                            FE.DoQuery("SELECT * FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" + CSID.ToString)
                                            If FE.EoF = False Then
                                                ' A quote number longer than one character counts as
                                                ' a linked quote. Example: U_NumDevis '1534' has
                                                ' length 4, so the pair (original, copy) is queued;
                                                ' an empty value is skipped.
                                                If FE.Fields.Item("U_NumDevis").Value.ToString.Length > 1 Then ' Cas pour les contrats avec un devis lié
                                                    colListNewContrat.Add(CSID.ToString, , , )
                                                    colListNewContrat.Add(SBOcomp.GetNewObjectKey.ToString, , , )
                                                End If

                                                ' The IXVINOR_CONTRATSERVICE row is copied under the
                                                ' new contract key. U_NumDevis, U_FrequQte and
                                                ' U_JourGen go in unquoted, so they must hold
                                                ' numeric text.
                                                strSQL = "INSERT INTO [@IXVINOR_CONTRATSERVICE] ([Code] ,[Name] ,[U_NumDevis] ,[U_FrequQte] ,[U_FrequUnite] ,[U_TypeDoc] ,[U_JourGen] ,[U_Souche]) VALUES ("
                                                strSQL += "'" & SBOcomp.GetNewObjectKey.ToString & "','" & SBOcomp.GetNewObjectKey.ToString & "'," & FE.Fields.Item("U_NumDevis").Value.ToString
                                                strSQL += "," & FE.Fields.Item("U_FrequQte").Value.ToString & ",'" & StrClean(FE.Fields.Item("U_FrequUnite").Value.ToString, False) & "','" & StrClean(FE.Fields.Item("U_TypeDoc").Value.ToString, False)
                                                strSQL += "'," & FE.Fields.Item("U_JourGen").Value.ToString & ",'" & StrClean(FE.Fields.Item("U_Souche").Value.ToString, False) & "')"
                                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : " + strSQL, LogState.Informations)

                                                ' The copied custom row is written inside the
                                                ' transaction, so a later rollback removes it too.
                                                FE.DoQuery(strSQL)

                                            End If


                                            ' On crée l'événement associé
                                            SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", LogState.Information)
                                            ' Same event format as for single-card contracts, but
                                            ' U_ContractID is the copy's key.
                                            strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " + CGTransfertObject.NewContractId.ToString + ", "
                                            strSQL += "'" + StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) + "', "
                                            strSQL += "'" + Format(Date.Now, "yyyyMMdd") + "',"
                                            strSQL += "'" + Format(Date.Now, "HHmm") + "',"
                                            strSQL += "2,"
                                            strSQL += "'" + Format(CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") + "',"
                                            strSQL += "'',"
                                            strSQL += "'',"
                                            strSQL += "'" + StrClean(oFEClient, False) + "',"
                                            strSQL += "'" + StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) + "',"
                                            strSQL += "'" + StrClean(SBOcomp.UserName, False) + "',"
                                            strSQL += "'" + StrClean(My.Computer.Name, False) + "'"
                                            strSQL += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                                            SBOTools.AddLog("frmAssistantTransfert_DoValidationCS : " + strSQL, LogState.Informations)

                                            FE.DoQuery(strSQL)

                                            ' Registers this event with the undo object right
                                            ' after its insert.
                                            CGTransfertObject.AddLastEvtCS()
                                        Else

                                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : La modification du nouveau contrat a échouée : " + SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                                            ' The copy is dumped to dbg_cnt2.txt in the temp
                                            ' folder before the rollback, which leaves a trace of
                                            ' the failing contract.
                                            oNewCS.SaveToFile(My.Computer.FileSystem.SpecialDirectories.Temp + "\dbg_cnt2.txt")
                                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                            Exit Sub
                                        End If
                                    Else
                                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Impossible de retrouver le contrat que l'on vient de créer: " + SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                        Exit Sub

                                    End If

                                Else
                                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : La création du nouveau contrat a échouée : " + SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)

                                    oNewCS.SaveToFile(My.Computer.FileSystem.SpecialDirectories.Temp + "\dbg_cnt2.txt")
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                    Exit Sub
                                End If
                            Else
                                ' Nothing is created for an ended contract; execution continues to
                                ' the hand relink of its other cards.
                                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : le contrat n'a pas été copié car sa date de fin est dans le passé", LogState.Debugging)

                            End If
                        Else
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : Contrat " + CSID.ToString + " inaccessible.", BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                            Exit Sub

                        End If
                        ' Relinkage manuel
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Relinkage manuel", LogState.Debugging)
                        ' Hand relink on the original contract: it returns to serial number type
                        ' and gets one line for each card saved in GrpBackupFE.
                        oCS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                        For Each BackupFE In GrpBackupFE
                            ' The current line is reused while its ItemCode is empty, otherwise a
                            ' line is appended. Example: with two other cards and an empty current
                            ' line, the first fills it and the second triggers Lines.Add.
                            If oCS.Lines.ItemCode <> "" Then oCS.Lines.Add()
                            oCS.Lines.ItemCode = BackupFE.ItemCode
                            oCS.Lines.InternalSerialNum = BackupFE.Serial
                            oCS.Lines.StartDate = oCS.StartDate
                            oCS.Lines.EndDate = oCS.EndDate
                        Next
                        If oCS.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Le relinkage manuel du contrat a échoué : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                            Exit Sub
                        End If
                        ' Expects the unlink to have left a backup entry keyed by the contract ID;
                        ' Collection.Remove raises an error when the key is absent, and the Catch
                        ' block then rolls back.
                        SBOTools.colBackupLinkServiceContract.Remove(CStr(CSID))
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : InsID=" + resID.ToString + ", ContractID=" + CSID.ToString + " : Relinkage manuel Ok", LogState.Debugging)
                        AddHistoCtr(CSID)

                    End If
                Next
                ' The card itself is updated only after all contracts are handled; it receives the
                ' original contract ID and the undo object.
                If frmAssistantTransfert_majFE(pFormUID, resID, OrigCSID, CGTransfertObject) = False Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : La modification de la FE a échouée : " + SBOTools.LastErrorString, BoMessageTime.bmt_Long, True)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")
                    Exit Sub
                End If


                ' Relink de la FE
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage de la FE", LogState.Debugging)
                ' The card's item code and serial are read once; FE keeps this row through the
                ' relink loop, which queries only RecSetDevisModele.
                FE.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" & resID.ToString)
                If FE.EoF = False Then

                    For Each CSID In colNewCSID

                        ' True comes from a contract that held only this card and is relinked with
                        ' ReLinkServiceContract; False marks a copy linked by hand.
                        If CBool(GrpCSIDToDelink.Item(CSID.ToString)) = True Then
                            ' Cas pour le relink auto car uniquement une FE dans le contrat
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage auto du contrat " & CSID.ToString, LogState.Debugging)
                            If SBOTools.ReLinkServiceContract(CSID.ToString) = False Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Le relinkage automatique du contrat " & CSID.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                Exit Sub
                            End If
                        Else
                            ' On link la FE à un contrat commun a plusieurs FE (manuel)
                            SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage manuel de la FE au contrat " & CSID.ToString, LogState.Debugging)
                            If oCS.GetByKey(CSID) Then

                                ' Enregistrement dans le contrat Fantome de la correspondance
                                RecSetDevisModele.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" + StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteTex"), False) + "' , U_AlerteDate='" + StrClean(SBOTools.GetValEditText(pFormUID, "tAlerteDat"), False) + "' where Code='" & CSID.ToString & "'")

                                ' Hand linking needs an item group contract, as the copies are;
                                ' any other type is logged as a warning and the whole transfer is
                                ' rolled back.
                                If oCS.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup Then
                                    ' Annulation du passage en groupe d'équipements
                                    oCS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                                    ' Link de l'item
                                    If oCS.Lines.ItemCode <> "" Then oCS.Lines.Add()
                                    ' The transferred card becomes a serial number line of the
                                    ' contract, reusing the current line if it is empty.
                                    oCS.Lines.ItemCode = FE.Fields.Item("ItemCode").Value
                                    oCS.Lines.InternalSerialNum = FE.Fields.Item("InternalSN").Value
                                    If oCS.Update <> 0 Then
                                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Le relinkage manuel de la FE avec le contrat " & CSID.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription, BoMessageTime.bmt_Medium, True)
                                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                        Exit Sub
                                    Else
                                        ' Si Ajout manuel OK on supprime le backup
                                        If SBOTools.colBackupLinkServiceContract.Contains(CStr(CSID)) Then
                                            SBOTools.colBackupLinkServiceContract.Remove(CStr(CSID))
                                        End If
                                        ' Création de l'historique
                                        AddHistoCtr(CSID)
                                    End If
                                Else
                                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Relinkage de la FE au contrat " & CSID.ToString & " : ce contrat n'est pas/plus en type groupe d'article", LogState.Warning)
                                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")
                                    Exit Sub
                                End If
                            Else
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification du contrat : contrat " + CSID.ToString + " inaccessible.", BoMessageTime.bmt_Medium, True)
                                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                                Exit Sub
                            End If
                        End If
                    Next
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationFE : Erreur lors de la modification de la FE " + resID.ToString + " : FE inaccessible.", BoMessageTime.bmt_Medium, True)

                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

                    Exit Sub
                End If

                ' Nettoyage de colBackupLinkCustomerEquipmentCard
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Nettoyage de colBackupLinkCustomerEquipmentCard", LogState.Debugging)
                ' Walks the 1-based collection backwards and stops at the first entry for this
                ' card, so removing by index does not shift entries still to be read.
                For i = SBOTools.colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
                    Dim monItem As SBOTools.structBackupLinkCustomerEquipmentCard = SBOTools.colBackupLinkCustomerEquipmentCard.Item(i)
                    If monItem.InsID = resID Then
                        SBOTools.colBackupLinkCustomerEquipmentCard.Remove(i)
                        Exit For
                    End If
                Next

                ' Modification du devis si on est dans un contrat barème
                Dim bMarcheModifie As Boolean = False
                ' Quotes are rebuilt only outside the MG2S_FAssTRFW type; that type also skips the
                ' amendment prompt.
                If Not currentForm.TypeEx = "MG2S_FAssTRFW" Then
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Modification du devis", LogState.Information)
                    ' Runs after relinking, so it covers every contract now listing the card that
                    ' has a quote number, including new copies.
                    FE.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code IN (SELECT ContractID FROM CTR1 WHERE InsId=" & resID.ToString & ") AND U_NUMDEVIS<>'' AND U_NUMDEVIS IS NOT NULL")
                    While Not FE.EoF

                        Dim contractid As Integer = FE.Fields.Item("Code").Value
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Modification du devis : Contrat #" + contractid.ToString, LogState.Debugging)

                        OldQuoteNo = FE.Fields.Item("U_NUMDEVIS").Value
                        ' OldQuoteNo and the quote fields are overwritten on each pass, so after
                        ' the loop they hold the last contract's values, which the post-commit
                        ' checks use.
                        Dim oldDocEntryDevis As Integer = GetDocEntryDevisModele(OldQuoteNo, contractid, "")
                        CGTransfertObject.AncienDevis = OldQuoteNo
                        ' The market is read before the update so the value from cMarche can be
                        ' compared with it further down.
                        Dim oldMarche As String = SBOTools.GetSelect("Select U_Marche from OQUT where DocEntry = '" + oldDocEntryDevis.ToString() + "'")

                        ' The header fields are read in a fixed order and stored by name for the
                        ' undo object, in the same positions as the SELECT list.
                        RecSetDevisModele.DoQuery("select Address2, U_IXVINOR_Chantier,CardCode,ShipToCode, U_DEP_LIV, U_MARCHE from OQUT where DocEntry=" & oldDocEntryDevis.ToString)
                        Dim dictInfosDevis As New Hashtable()
                        If FE.EoF = False Then
                            dictInfosDevis.Add("Address2", RecSetDevisModele.Fields.Item(0).Value.ToString)
                            dictInfosDevis.Add("U_IXVINOR_Chantier", RecSetDevisModele.Fields.Item(1).Value.ToString)
                            dictInfosDevis.Add("CardCode", RecSetDevisModele.Fields.Item(2).Value.ToString)
                            dictInfosDevis.Add("ShipToCode", RecSetDevisModele.Fields.Item(3).Value.ToString)
                            dictInfosDevis.Add("U_DEP_LIV", RecSetDevisModele.Fields.Item(4).Value.ToString)
                            dictInfosDevis.Add("U_MARCHE", RecSetDevisModele.Fields.Item(5).Value.ToString)
                        End If

                        CGTransfertObject.InfosDevis = dictInfosDevis
                        ' Builds the new quote from the old DocEntry with the new customer, the
                        ' cAgence agency, the Nom site name, the template series, flagDevisModifie
                        ' and the DepLiv value; GetDocNumDevisModele turns the result into a quote
                        ' number.
                        NewQuote = SBOTools.QuotationSuperUpdate_ByDocEntry(oldDocEntryDevis, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardCode").Value, True, True, SBOTools.GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", SBOTools.GetValEditText(pFormUID, "Nom"), GetSoucheDevisModele("U_Souche"), True, flagDevisModifie, "U_DEP_LIV", SBOTools.GetValEditText(pFormUID, "DepLiv"))

                        NewQuoteNo = GetDocNumDevisModele(NewQuote)

                        ' OrElse skips the line update when no quote number came back; both
                        ' failure cases roll back.
                        If NewQuoteNo = "" OrElse UpdateQuotationLineChantierByDocEntry(oldDocEntryDevis) = False Then
                            SBOTools.SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & SBOTools.LastErrorSource & " : " & SBOTools.LastErrorString, BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")
                            Exit Sub
                        End If

                        ' The contract's quote number is written unquoted, so it must be numeric
                        ' text.
                        If NewQuoteNo <> OldQuoteNo Then

                            RecSetDevisModele.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" + StrClean(NewQuoteNo, False) + " WHERE Code=" & contractid.ToString)
                        End If
                        ' The market from cMarche is always written to the old quote's DocEntry.
                        ' bMarcheModifie records whether it differs from the market read before.
                        RecSetDevisModele.DoQuery("UPDATE OQUT SET U_MARCHE='" + StrClean(SBOTools.GetValComboBox(pFormUID, "cMarche"), False) + "' WHERE DocEntry=" & oldDocEntryDevis.ToString)

                        ' The comparison uses the market read before the update.
                        If SBOTools.GetValComboBox(pFormUID, "cMarche") <> oldMarche Then
                            bMarcheModifie = True
                        End If
                        ' FE advances only here; the quote queries inside the loop use
                        ' RecSetDevisModele, so the row position is kept.
                        FE.MoveNext()
                    End While

                End If
                ' Save stores the undo record and returns the operation number, which is kept in
                ' frmAssistantTransfert_NumOp and passed to UpdateActivity before commit.
                frmAssistantTransfert_NumOp = CGTransfertObject.Save
                UpdateActivity(pFormUID, frmAssistantTransfert_NumOp)

                ' After this commit the changes below run outside the transaction, so a later
                ' failure does not undo the transfer.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, LogState.Error, False, "Opération annulée")
                UpdateDevisModeleContractID(OrigCSID)
                If NewQuoteNo <> "" AndAlso NewQuoteNo <> OldQuoteNo Then
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Devis " & OldQuoteNo & " devenu " & NewQuoteNo, LogState.Information)

                    ' Recherche des devis associés à des contrats déjà supprimés
                    RecSetDevisModele.DoQuery("SELECT DocEntry, CNT.Code FROM OQUT LEFT JOIN [@IXVINOR_CONTRATSERVICE] CNT ON CNT.U_NumDevis=OQUT.DocNum AND CNT.Code=OQUT.U_IXVINOR_ContractID WHERE COALESCE(OQUT.U_IXVINOR_ContractID,'')<>'' AND CNT.Code IS NULL AND OQUT.DocNum='" & StrClean(OldQuoteNo, False) & "'")
                    ' Only the first quote found that still bears the old number but whose
                    ' contract has no matching custom row is closed.
                    If RecSetDevisModele.EoF = False Then
                        ' On ferme les devis associés à des contrats déjà supprimés
                        frmDevis.CloseDevis(OldQuoteNo, "", "", RecSetDevisModele.Fields.Item(0).Value)
                    End If

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Demande à l'utilisateur de modifier le devis dupliqué ainsi que l'ancien", LogState.Information)

                    ' A non-empty pair list means a shared contract with a quote was split, so the
                    ' user is told to check both the new quote and the old one.
                    If colListNewContrat.Count > 0 Then
                        SBOapp.MessageBox("Le transfert de la fiche équipement a généré un nouveau devis modèle. Veuillez vérifier le contenu du nouveau devis, ainsi que celui de l'ancien.", 1, "Ok", "", "")
                        If bMarcheModifie Then SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.", 1, "Ok", "", "")
                        For Each contract As String In colListNewContrat
                            FE.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code='" + StrClean(contract.ToString, False) + "' AND U_NUMDEVIS<>'' AND U_NUMDEVIS IS NOT NULL")
                            If FE.EoF = False Then
                                Dim DocentryDevisContrat As Integer = GetDocEntryDevisModele((FE.Fields.Item(1).Value).ToString, CInt((FE.Fields.Item(0).Value).ToString), "")
                                ' For the original contract its quote is closed, duplicated into a
                                ' new template quote and recorded on the custom row, then opened
                                ' as 'Contrat Initial'. Every other contract in the list opens its
                                ' current quote as 'Nouveau Contrat'.
                                If OrigCSID.ToString = FE.Fields.Item(0).Value.ToString Then
                                    frmDevis.CloseDevis(FE.Fields.Item(1).Value.ToString, FE.Fields.Item(0).Value.ToString, DocentryDevisContrat, -1)

                                    Dim oNewQuote As String = SBOTools.DuplicateClosedQuotations_ByDocEntry(DocentryDevisContrat, GetSoucheDevisModele("U_Souche"), True).ToString
                                    Dim DocNumNewDevis As String = GetDocNumDevisModele(oNewQuote)
                                    RecSetDevisModele.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NUMDEVIS='" & StrClean(DocNumNewDevis, False) & "' where Code='" + StrClean(contract.ToString, False) + "'")

                                    colUpdateDevis.Add(frmDevis.OpenDevisUpdateByDocEntry(oNewQuote, "Contrat Initial (" & FE.Fields.Item(0).Value.ToString & ")"))
                                Else

                                    colUpdateDevis.Add(frmDevis.OpenDevisUpdateByDocEntry(DocentryDevisContrat, "Nouveau Contrat (" & FE.Fields.Item(0).Value.ToString & ")"))
                                End If
                            End If
                        Next
                    Else
                        ' Without split contracts the new quote is opened only when the market
                        ' changed.
                        If NewQuoteNo <> "" And bMarcheModifie Then
                            SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.", 1, "Ok", "", "")
                            colUpdateDevis.Add(frmDevis.OpenDevisUpdateByDocEntry(NewQuote, "contrat n°" & CSID.ToString))
                        End If
                    End If
                ElseIf NewQuoteNo <> "" And bMarcheModifie Then
                    SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.", 1, "Ok", "", "")
                    colUpdateDevis.Add(frmDevis.OpenDevisUpdateByDocEntry(NewQuote, "contrat n°" & CSID.ToString))
                Else
                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Devis " & OldQuoteNo & " conservé", LogState.Information)
                End If

                ' Parameters of the selection form are reset before they are filled for the
                ' amendment.
                frmSelectionModeleContrat.ResetParam()
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then

                    SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Proposition d'édition de document", LogState.Debugging)
                    If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de transfert de fiche d'équipement""?", 1, "Oui", "Non", "") = 1 Then
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Edition de l'avenant", LogState.Information)
                        frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = colUpdateDevis
                        frmSelectionModeleContrat.CardCode = SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx
                        frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                        frmSelectionModeleContrat.Operation = CGTransfertObject.NumOperation
                        frmSelectionModeleContrat.PrefixDoc = "Av_TransfertFE"
                        frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                        frmSelectionModeleContrat.insID = Nothing
                        ' ReDim with 1 creates slots 0 and 1; only slot 0 receives the card ID,
                        ' read again from the same selected grid row as at the start.
                        ReDim frmSelectionModeleContrat.insID(1)
                        frmSelectionModeleContrat.insID(0) = currentGrid.DataTable.GetValue(0, currentGrid.GetDataTableRowIndex(currentGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))

                        ' Opens the template selection, which receives the quote forms opened
                        ' above and the operation number.
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                    Else
                        SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Pas d'edition de l'avenant", LogState.Debugging)

                    End If
                End If
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Fermeture de la fenêtre", LogState.Debugging)
                ' The form closes only after commit and the follow-ups; the early exits leave it
                ' open.
                currentForm.Close()
                SBOTools.SetStatusBarMessage("NorneFen : Transfert terminé.", BoMessageTime.bmt_Medium, False)
                SBOapp.MessageBox("Transfert terminé.", 1, "Ok", "", "")
            Else
                ' Reached when checkServicesCallsOnFE reports a service call on the card; nothing
                ' has been changed yet.
                SBOTools.AddLog("frmAssistantTransfert_DoValidationFE : Validation impossible, un appel de service existe sur cette FE", LogState.Error)
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette FE", 1, "Ok", "", "")
            End If


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, True)
            ' Rolls back only while SBOTools.InTransaction reports an open transaction, so errors
            ' after the commit leave committed data in place.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, LogState.Error, False, "Opération annulée")

        End Try
    End Sub


End Module
