' Validates the commissioning assistant when equipment is put into service from selected delivery
' notes. For the "L" selection type, it builds one rental service contract from the notes'
' serialized equipment inside a single DI API transaction. The order is: form-type and key checks,
' a partner-channel pass over the selected notes, frmAssistantMiseEnService_CheckSaisie, then the
' transactional work. That work updates the model quote, updates equipment cards through
' ModifFEetGarantie, adds the contract, writes the event rows, flags the delivery notes and adds
' the contract extension row. cLPM_BL gathers every touched note, element and event along the way
' and is saved just before commit. A failing step rolls everything back; after commit the user is
' offered printing, the next contract key is corrected and the assistant closes.
Imports MG2S_SBOClass
Imports SAPbobsCOM
Imports SAPbouiCOM

Imports MG2S_ClassLib

Imports NorneFen.clsAnnulation

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Entry point for the Validate action of a delivery-note-based assistant form identified by
    ''' pFormUID. It reads module-level values (frmAssistantMiseEnService_Key, _CardCode, the model
    ''' quote fields) that are not set in this method. It reports every outcome through message
    ''' boxes, the status bar and log lines rather than a return value.
    ''' </summary>
    Sub frmAssistantMiseEnService_ValidationBL(ByVal pFormUID As String)

        ' A local Boolean with no initializer and no assignment in this method, so by VB rules it
        ' holds False here. That selects the model-quote branch below and the non-long-term values
        ' for the extension row and the print prompts.
        Dim strLongueDurée As Boolean
        Dim oCardCmRS As Recordset
        Dim sSQL As String = ""
        Dim valAgence As String
        ' Starts empty and is re-dimensioned once the equipment cards are queried; it ends up
        ' holding their InsID values for the print form.
        Dim DocEntries(-1) As Integer
        Dim oServContract As ServiceContracts
        Dim oServDoc As Documents
        Dim lngErrNum As Integer
        Dim sErrMsg As String = ""
        Dim NewContractDocEntry As String
        Dim oUserTable As SAPbobsCOM.UserTable
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim strVal As String
        Dim oGrid As Grid
        Dim strCdPart As String = ""

        ' Progress window shown while the work runs. Every early exit after Show closes it before
        ' returning.
        Dim oWaiter As New IXVINOR_Waiter.clsWaiter
        ' Collects what this commissioning touches (delivery notes, equipment cards, the new
        ' contract, event rows, the model quote). Its Save call returns the operation number used
        ' by UpdateActivity and the print form.
        Dim cLPM_BL As New clsAnnulMiseEnServiceLD_BL

        oForm = SBOforms.Item(pFormUID)
        oItems = oForm.Items
        oGrid = oItems.Item("gSelection").Specific

        ' Only MG2S_FAssMES carries on. The one-off and maintenance variants stop here, and any
        ' other TypeEx falls through without a log line.
        Select Case oForm.TypeEx
            ' Only the long-term form type logs a start line here. Forms of any unlisted TypeEx
            ' continue without a log line, because there is no Case Else.
            Case "MG2S_FAssMES"
                SBOTools.AddLog("MiseEnService_ValidationBL : Debut (Longue durée)", 3)
            Case "MG2S_FAssMESP"
                SBOTools.SetStatusBarMessage("Il n'est pas prévu de faire une mise en service ponctuelle depuis un BL.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
            Case "MG2S_FAssMESE"
                SBOTools.SetStatusBarMessage("Il n'est pas prévu de faire une mise en service de contrat d'entretien depuis un BL.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Exit Sub
        End Select

        ''--------------------------------
        ''Contrôle que la CardCode est initialisé
        ''--------------------------------
        If frmAssistantMiseEnService_Key Is Nothing Then
            ' Checked before the waiter is shown and before any transaction, so this exit has
            ' nothing to close or roll back.
            SBOTools.AddLog("MiseEnService_ValidationBL : frmAssistantMiseEnService_Key Is Nothing : validation annulée", 0)
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        oWaiter.Show("Traitement en cours..." & ControlChars.CrLf & _
                     "Merci de bien vouloir patienter...", "CC")

        ' The partner-channel check and the filling of cLPM_BL.ColBLs happen only for selection
        ' type "L". Other types skip straight to input checking.
        If DirectCast(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then
            ''--------------------------------
            ''Contrôle la cohérence des canaux partenaires
            ''--------------------------------
            SBOTools.AddLog("MiseEnService_ValidationBL : Vérification du canal partenaire", 4)

            ' One delivery note object is reused for every selected row in this loop. GetByKey
            ' reloads it each time.
            oServDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oDeliveryNotes)

            For index As Integer = 0 To CInt(oGrid.Rows.SelectedRows.Count - 1)
                ' GetDataTableRowIndex maps the grid's visual row to the data table row, so
                ' sorting the grid does not change which DocEntry is read. Column 0 of the data
                ' table holds the delivery note DocEntry.
                Dim docentry As String = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(index, BoOrderType.ot_SelectionOrder))).ToString
                ' The DocEntry is added as an item with no key. Selecting the same note twice
                ' would therefore add it twice.
                cLPM_BL.ColBLs.Add(docentry, Nothing, Nothing, Nothing)

                oServDoc.GetByKey(docentry)

                ' A note without a partner channel aborts the whole validation before any
                ' transaction starts, so only the waiter needs closing.
                If oServDoc.BPChannelCode = "" Then
                    SBOTools.AddLog("MiseEnService_ValidationBL : Le BL n°" & oServDoc.DocNum.ToString & " n'a pas de canal partenaire renseigné", 4)

                    oWaiter.Close()
                    SBOapp.MessageBox("Echec de la mise en service : Le BL n°" & oServDoc.DocNum.ToString & " n'a pas de canal partenaire renseigné")
                    Exit Sub
                Else
                    ' The first note's channel becomes the reference. For example, channels X, X
                    ' and Y stop at the third note, while X, X, X passes with strCdPart = X.
                    If strCdPart = "" Then
                        strCdPart = oServDoc.BPChannelCode
                    ElseIf Not oServDoc.BPChannelCode = strCdPart Then
                        SBOTools.AddLog("MiseEnService_ValidationBL : Les canaux partenaires des BL sélectionnés sont différents", 4)

                        oWaiter.Close()
                        SBOapp.MessageBox("Echec de la mise en service : Les canaux partenaires des BL sélectionnés sont différents")
                        Exit Sub
                    End If
                End If

            Next
        End If

        ''--------------------------------
        ''Contrôle de la saisie
        ''--------------------------------
        SBOTools.AddLog("MiseEnService_ValidationBL : Vérification de la saisie", 4)
        ' An empty return means every required field is filled and valid. A non-empty return names
        ' the offending field, as handled by the ElseIf branches at the end.
        strVal = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If strVal = String.Empty Then
            ''--------------------------------
            ''Démarre la transaction
            ''--------------------------------
            Try
                ' From here until the commit, every failure path calls EndTransaction with
                ' wf_RollBack. That undoes the quote update, equipment card changes, contract,
                ' event rows, note flags and extension row together.
                SBOTools.StartTransaction()

                oCardCmRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim oINSRS As Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim oCSCardEquipement As CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                Dim oServContract_L As ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ''--------------------------------
                ''Génération du devis modèle pour les mises en service depuis les chantiers
                ''--------------------------------
                If strLongueDurée = False Then

                    ' GenereDevisModele returning False rolls back with no message of its own
                    ' here. Any user feedback for that failure has to come from the called
                    ' function.
                    If frmAssistantMiseEnService_GenereDevisModele(pFormUID) = False Then
                        ''Rollback de la transaction
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)

                        oWaiter.Close()
                        Exit Sub
                    Else
                        ' The DocEntry read here is
                        ' frmAssistantMiseEnService_DevisModele_DocEntry, which the preceding
                        ' GenereDevisModele call is expected to have filled.
                        SBOTools.AddLog("MiseEnService_ValidationBL (Longue durée) : Mise à jour du devis modèle (DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString & ")", 4)
                        ''Récupérations des valeurs du devis modèle (agence généralement)
                        oCardCmRS.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)

                        ' No matching quote row leaves valAgence as Nothing. The quote is not
                        ' touched, and processing continues.
                        If Not oCardCmRS.EoF Then
                            Dim oDevis As Documents

                            oDevis = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
                            ' The DocEntry is taken from the recordset, so the quote is reopened
                            ' through the DI API to allow an Update.
                            If oDevis.GetByKey(oCardCmRS.Fields.Item("DocEntry").Value.ToString) Then

                                ' The quote's key and its Chantier value before the overwrite are
                                ' both stored in cLPM_BL, so the previous Chantier remains known
                                ' after it is replaced by the tNom text.
                                cLPM_BL.DevisModele = oCardCmRS.Fields.Item("DocEntry").Value.ToString

                                cLPM_BL.Chantier = CStr(oDevis.UserFields.Fields.Item("U_IXVINOR_Chantier").Value)
                                oDevis.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = DirectCast(oItems.Item("tNom").Specific, EditText).Value.ToString
                                oDevis.DocDate = Now
                                oDevis.DocDueDate = Now
                                ' Update returns 0 on success. VB converts 0 to False (success,
                                ' else branch) and any non-zero error code to True (rollback
                                ' branch).
                                If oDevis.Update() Then
                                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationBL : " & SBOcomp.GetLastErrorDescription)

                                    ''Rollback de la transaction
                                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)

                                    oWaiter.Close()
                                    Exit Sub
                                Else
                                    SBOTools.AddLog("MiseEnService_ValidationBL (Longue durée) : Mise à jour du devis modèle effectuée", 4)
                                End If

                            Else
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationBL : Impossible de modifier le devis modèles : Devis inaccessible")

                                ''Rollback de la transaction
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                                SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                                oWaiter.Close()
                                Exit Sub
                            End If

                            ' The quote's ship-to code becomes the agency passed to
                            ' ModifFEetGarantie for every equipment card. An empty code is passed
                            ' as Nothing.
                            If Not oCardCmRS.Fields.Item("agence").Value.ToString = "" Then
                                valAgence = oCardCmRS.Fields.Item("agence").Value.ToString
                            Else
                                valAgence = Nothing
                            End If

                        Else
                            valAgence = Nothing
                        End If

                    End If

                Else
                    ''Pas de devis modèle pour les mises en service ponctuelles
                    ''donc pas d'agence également
                    valAgence = ""
                End If

                ' Same combo test as the partner-channel check. Only "L" creates a contract; any
                ' other value rolls back in the Else branch at the end.
                If DirectCast(oItems.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "L" Then
                    ''--------------------------------
                    ''On modifie les fiches equipements 
                    ''On cree le contrat de location/service
                    ''On met à jours les FE avec le lien vers le contrat de service d'origine
                    ''On ajoute un enregistrement dans la table de liaison
                    ''On met à jour le champs MES sur les BL pour ne plus le proposer
                    ''On met à jour le prochain numéro de contrat de service (bug tout con de SAP)
                    ''--------------------------------
                    SBOTools.AddLog("MiseEnService_ValidationBL : Mise à jour de la FE et du contrat de garantie ", 4)

                    ' Selects equipment cards (OINS) whose item code plus serial number match
                    ' serials issued by delivery notes (SRI1.BaseType 15) with item groups
                    ' starting A, IMO or OCC. The item code and serial are joined with '@*@' so
                    ' the pair is compared as one string.
                    sSQL = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND SRI1.BaseEntry in ("
                    For index As Integer = 0 To CInt(oGrid.Rows.SelectedRows.Count - 1)
                        ' Each selected row's DocEntry is appended with a trailing comma. This
                        ' reads the data table at the selection index directly, without
                        ' GetDataTableRowIndex.
                        sSQL = sSQL & oGrid.DataTable.GetValue(0, DirectCast(oForm.Items.Item("gSelection").Specific, Grid).Rows.SelectedRows.Item(index, BoOrderType.ot_SelectionOrder)).ToString & ","
                    Next
                    ' Drops the last comma and closes both the IN list and the subquery. For
                    ' example, "...BaseEntry in (12,15," becomes "...BaseEntry in (12,15))".
                    sSQL = sSQL.Substring(0, sSQL.Length - 1) & "))"
                    SBOTools.AddLog(sSQL, 6)

                    ' Each matching equipment card goes through ModifFEetGarantie with the same
                    ' agency and cLPM_BL. The first failure stops the loop and rolls back every
                    ' card already changed.
                    oCardCmRS.DoQuery(sSQL)
                    Do While oCardCmRS.EoF = False

                        ''On met à jours la commande de vente sur la FE
                        If ModifFEetGarantie(pFormUID, _
                                             oCardCmRS.Fields.Item("insID").Value, _
                                             valAgence, _
                                             cLPM_BL) = False Then

                            ' The error text and source come from SBOTools.LastErrorString and
                            ' LastErrorSource, which ModifFEetGarantie is expected to set.
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationBL : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")")

                            ''Rollback de la transaction
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                            SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                            oWaiter.Close()
                            Exit Sub
                        End If

                        SBOTools.AddLog("MiseEnService_ValidationBL : Mise à jour de la FE et du contrat de garantie pour " & oCardCmRS.Fields.Item("insID").Value.ToString, 5)
                        oCardCmRS.MoveNext()
                    Loop

                    ''on créer le contrat de location
                    SBOTools.AddLog("MiseEnService_ValidationBL : Creation du contrat de service (Location)", 4)
                    ' A fresh contract object. Its header comes from the form's data sources and
                    ' edit texts, and its lines come from the second equipment query below.
                    oServContract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                    oServContract.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon")
                    oServContract.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular
                    oServContract.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                    ' The same tDateFIN value is written to EndDate, U_IXVINOR_FININIT and
                    ' U_IXVINOR_FINCTR, so the initial end, the current end and the contract end
                    ' start out equal.
                    oServContract.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    oServContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oServContract.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oServContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    oServContract.CustomerCode = frmAssistantMiseEnService_CardCode
                    oServContract.Remarks = DirectCast(oItems.Item("tNom").Specific, EditText).Value.ToString

                    oServContract.UserFields.Fields.Item("U_MG2S_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu")
                    ' A model quote payment method of "PRE ENC" sets U_AUTO_PRELVT to "0". Any
                    ' other method leaves the field at its default.
                    If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                        oServContract.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                    End If

                    ' The RIB and RUM values selected on the form are passed with the contract
                    ' object before it is added.
                    SaveRIBData(oServContract, SBOTools.GetValDataSource(pFormUID, "RIB"), SBOTools.GetValDataSource(pFormUID, "RUM"))

                    oServContract.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc")
                    ' Owner is set only when an owner is selected and its value is non-zero. Zero
                    ' or no selection leaves the contract's default owner.
                    If Not DirectCast(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                        If CDbl(DirectCast(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value) <> 0 Then
                            oServContract.Owner = DirectCast(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                        End If
                    End If

                    ''_____________________________________________________________________________________________________________________________________
                    ''On ajoute les fiches equipement
                    SBOTools.AddLog("MiseEnService_ValidationBL : Ajout des fiches équipements", 4)
                    ' Counts the equipment cards put on the contract. It bounds both the InsID
                    ' array fill and the later loop that writes one EVTFE row per card.
                    Dim increment As Integer = 0
                    With oForm.Items
                        ' Same filter as the first query, with the extra columns a contract line
                        ' needs. The cards updated above are therefore the ones listed on the
                        ' contract.
                        sSQL = "SELECT InsID, InternalSN, ItemCode, ItemName, ItemGroup, manufSN "
                        sSQL = sSQL & " FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial INNER JOIN OITM ON OITM.ItemCode=SRI1.ItemCode INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE (SRI1.BaseType = 15) AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%') AND SRI1.BaseEntry in("
                        For index As Integer = 0 To CInt(DirectCast(.Item("gSelection").Specific, Grid).Rows.SelectedRows.Count - 1)
                            sSQL = sSQL & DirectCast( _
                                                .Item("gSelection").Specific, Grid) _
                                                .DataTable.GetValue(0, _
                                                DirectCast(.Item("gSelection").Specific, Grid) _
                                                .Rows.SelectedRows.Item(index, _
                                                BoOrderType.ot_SelectionOrder)).ToString & ","
                        Next
                        ' Same trailing-comma trim as for the first query.
                        sSQL = sSQL.Substring(0, sSQL.Length - 1) & "))"

                        SBOTools.AddLog(sSQL, 6)
                        oCardCmRS.DoQuery(sSQL)

                        ' Bounds 0 To RecordCount give one more slot than there are cards. For
                        ' example, 3 cards fill indices 0 to 2 and index 3 keeps 0.
                        ReDim DocEntries(0 To oCardCmRS.RecordCount)

                        ' Each card is recorded in cLPM_BL as an equipment element, copied onto
                        ' the current contract line and its InsID stored in DocEntries.
                        Do While oCardCmRS.EoF = False

                            cLPM_BL.AddElements(CStr(oCardCmRS.Fields.Item("InsID").Value), _
                                                enTypeElement.FicheEquipement)

                            oServContract.Lines.InternalSerialNum = CStr(oCardCmRS.Fields.Item("InternalSN").Value)
                            oServContract.Lines.ItemCode = CStr(oCardCmRS.Fields.Item("ItemCode").Value)
                            oServContract.Lines.ItemName = CStr(oCardCmRS.Fields.Item("ItemName").Value)
                            oServContract.Lines.ItemGroup = CInt(oCardCmRS.Fields.Item("ItemGroup").Value)
                            oServContract.Lines.ManufacturerSerialNum = CStr(oCardCmRS.Fields.Item("manufSN").Value)

                            DocEntries(increment) = CInt(oCardCmRS.Fields.Item("InsID").Value)
                            increment = increment + 1

                            oCardCmRS.MoveNext()
                            ' The contract's Lines already hold one empty line. A new line is
                            ' added only when another record follows, so the last card does not
                            ' leave a blank trailing line.
                            If Not oCardCmRS.EoF Then
                                oServContract.Lines.Add()
                            End If
                        Loop
                        ' Extra contract user fields are filled from the form after the lines and
                        ' before Add.
                        frmAssistantMiseEnService_SetCSUserFields(pFormUID, oServContract)
                    End With
                    ''_____________________________________________________________________________________________________________________________________

                    If Not oServContract.Add = 0 Then
                        ' Add returned a non-zero code. GetLastError fills the number and text
                        ' shown in the status bar before the rollback.
                        SBOcomp.GetLastError(lngErrNum, sErrMsg)
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de créer le contrat de service de location ! Err#" & lngErrNum.ToString & ":" & sErrMsg)

                        ''Rollback de la transaction
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                        SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                        oWaiter.Close()
                        Exit Sub
                    Else
                        ''----------------------------------------------------------------------------------
                        ''Ajout d'un Historique d'action contrat
                        ''----------------------------------------------------------------------------------
                        NewContractDocEntry = SBOcomp.GetNewObjectKey
                        ' GetNewObjectKey returns the key of the contract just added. That key is
                        ' reused for the history entry, cLPM_BL, the event rows, the reload and
                        ' the extension row.
                        modNorneFen.AddHistoCtr(CInt(NewContractDocEntry))

                        ''----------------------------------------------------------------------------------
                        ''Ajout de la création du contrat dans la gestion fine
                        ''----------------------------------------------------------------------------------

                        cLPM_BL.AddElements(NewContractDocEntry, enTypeElement.ContratDeService)
                        ' The new contract is recorded both as an element and in ColNewCS.
                        cLPM_BL.ColNewCS.Add(NewContractDocEntry, Nothing, Nothing, Nothing)

                        ' One EVTFE row per equipment card on the contract, each tied to the
                        ' card's InsID and the new contract ID. AddLastEvtFE is called once after
                        ' each insert.
                        For i As Integer = 0 To increment - 1

                            SBOTools.AddLog("MiseEnService_ValidationBL : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE", 4)

                            ' The new code is computed in the INSERT itself as the highest numeric
                            ' code plus one. For example, existing codes up to 41 give 42. An
                            ' empty table yields NULL, which coalesce turns into '0'. Code and
                            ' name get the same value.
                            sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " &
                                  "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & DocEntries(i).ToString & ", "
                            sSQL = sSQL & "'" & StrClean(frmAssistantMiseEnService_CardCode, False) & "', "
                            ' Date is written as an eight-digit yyyyMMdd string and time as HHmm.
                            ' For example, 09:30 gives "0930".
                            sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                            sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                            ' Nature 1 is written for both the equipment event here and the
                            ' contract event below. The four label fields and Date1 are left
                            ' empty.
                            sSQL = sSQL & "1,"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            sSQL = sSQL & "'',"
                            ' User name and computer name are passed through StrClean before being
                            ' placed inside the quoted SQL literals, as the card code is.
                            sSQL = sSQL & "'" & StrClean(SBOcomp.UserName, False) & "',"
                            sSQL = sSQL & "'" & StrClean(My.Computer.Name, False) & "',"
                            sSQL = sSQL & NewContractDocEntry.ToString
                            sSQL = sSQL & " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                            SBOTools.AddLog("MiseEnService_ValidationBL : " & sSQL, 6)

                            ' This DoQuery's result is not checked. An INSERT error surfaces only
                            ' as an exception caught by the Catch block.
                            oCardCmRS.DoQuery(sSQL)

                            cLPM_BL.AddLastEvtFE()
                        Next

                        ''----------------------------------------------------------------------------------
                        ''Ajout de la création du contrat dans la gestion fine
                        ''----------------------------------------------------------------------------------
                        SBOTools.AddLog("MiseEnService_ValidationBL : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)


                        ' A single EVTCS row for the contract, built with the same max-plus-one
                        ' code scheme as the EVTFE rows.
                        sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                              "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NewContractDocEntry.ToString & ", "
                        sSQL = sSQL & "'" & StrClean(frmAssistantMiseEnService_CardCode, False) & "', "
                        sSQL = sSQL & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        sSQL = sSQL & "'" & Format(Date.Now, "HHmm") & "',"
                        sSQL = sSQL & "1,"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'',"
                        sSQL = sSQL & "'" & StrClean(SBOcomp.UserName, False) & "',"
                        sSQL = sSQL & "'" & StrClean(My.Computer.Name, False) & "'"
                        sSQL = sSQL & " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                        SBOTools.AddLog("MiseEnService_ValidationBL : " & sSQL, 6)

                        oCardCmRS.DoQuery(sSQL)

                        ' Called once, after the single contract event insert.
                        cLPM_BL.AddLastEvtCS()

                        SBOTools.AddLog("MiseEnService_ValidationBL : Création du contrat effectuée", 5)

                        SBOTools.AddLog("MiseEnService_ValidationBL : Modification de la date du contrat (Bug DI API)", 4)
                        ' The saved contract is reloaded so its stored lines can be adjusted. The
                        ' header end date is then set again from tDateFIN.
                        oServContract.GetByKey(CInt(NewContractDocEntry))
                        oServContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                        ' Each line's end date is clamped to the contract's end date. A line
                        ' ending after the contract end is pulled back to it, and earlier line
                        ' ends are left as they are.
                        For index As Integer = 0 To CInt(oServContract.Lines.Count - 1)
                            oServContract.Lines.SetCurrentLine(index)
                            If oServContract.Lines.EndDate > oServContract.EndDate Then
                                oServContract.Lines.EndDate = oServContract.EndDate
                            End If
                        Next

                        ' Update returns 0 on success. A failure here rolls back the contract add
                        ' as well, since it is still inside the transaction.
                        If Not oServContract.Update = 0 Then
                            SBOcomp.GetLastError(lngErrNum, sErrMsg)
                            SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & lngErrNum.ToString & ":" & sErrMsg)

                            ''Rollback de la transaction
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                            SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                            oWaiter.Close()
                            Exit Sub
                        Else
                            SBOTools.AddLog("MiseEnService_ValidationBL : Modification du contrat effectuée", 5)

                            ''on modifie les BL
                            SBOTools.AddLog("MiseEnService_ValidationBL : Mise à jour des ZU du/des BL", 4)
                            ' Every selected delivery note is reloaded by DocEntry and its
                            ' U_IXVINOR_MES flag set. The first failed update rolls back the whole
                            ' commissioning.
                            For index As Integer = 0 To CInt(oGrid.Rows.SelectedRows.Count - 1)
                                ' A fresh delivery note object is used for each selected row.
                                ' Setting U_IXVINOR_MES to "O" is done inside the transaction, so
                                ' a failure leaves every note unmarked.
                                oServDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                                ' Despite its name, longueurDurée holds the selected delivery
                                ' note's DocEntry, read from column 0 of the grid's data table.
                                Dim longueurDurée As String = oGrid _
                                                   .DataTable.GetValue(0, _
                                                   oGrid _
                                                   .Rows.SelectedRows.Item(index, _
                                                   BoOrderType.ot_SelectionOrder)).ToString

                                oServDoc.GetByKey(longueurDurée)
                                oServDoc.UserFields.Fields.Item("U_IXVINOR_MES").Value = "O"
                                If Not oServDoc.Update = 0 Then
                                    SBOcomp.GetLastError(lngErrNum, sErrMsg)
                                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour le BL! Annulation de la mise en service Err#" & lngErrNum.ToString & ":" & sErrMsg)

                                    ''Rollback de la transaction
                                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                                    oWaiter.Close()
                                    Exit Sub
                                Else
                                    SBOTools.AddLog("MiseEnService_ValidationBL : Modification du BL effectuée (DocEntry=" & longueurDurée & ")", 5)
                                End If
                            Next

                            SBOTools.AddLog("MiseEnService_ValidationBL : Modification du/des BL effectuée", 5)
                            SBOTools.AddLog("MiseEnService_ValidationBL : Modification du contrat effectuée", 5)

                            SBOTools.AddLog("MiseEnService_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService", 4)
                            ' The extension row uses the new contract key as both Code and Name,
                            ' which gives one row per contract. Add fails if a row with that Code
                            ' already exists.
                            oUserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                            oUserTable.Code = NewContractDocEntry
                            oUserTable.Name = NewContractDocEntry
                            ' With strLongueDurée False, the else branch fills the alert,
                            ' frequency, generation day, document type and series fields from the
                            ' form, along with the model quote's DocNum.
                            If strLongueDurée = True Then
                                oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                                oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = ""
                                oUserTable.UserFields.Fields.Item("U_FrequQte").Value = ""
                                oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                                oUserTable.UserFields.Fields.Item("U_JourGen").Value = ""
                                oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                                oUserTable.UserFields.Fields.Item("U_NumDevis").Value = ""
                                oUserTable.UserFields.Fields.Item("U_Souche").Value = ""
                            Else
                                oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                                ' The alert date goes through DStr2Date like the contract dates;
                                ' the other values are stored as the form returns them.
                                oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                                oUserTable.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                                oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                                oUserTable.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                                oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                                oUserTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                                oUserTable.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                            End If

                            ' UserTable.Add returns 0 on success; anything else rolls back
                            ' everything done since StartTransaction.
                            If oUserTable.Add <> 0 Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_Validation : " & SBOcomp.GetLastErrorDescription)

                                ''Rollback de la transaction
                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                                SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("MiseEnService_ValidationBL : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", 5)
                            End If

                            ' Save runs before the commit, so cLPM_BL's records are part of the
                            ' same transaction. Its result is stored in the module-level
                            ' frmAssistantMiseEnService_NumOp.
                            frmAssistantMiseEnService_NumOp = cLPM_BL.Save()

                            UpdateActivity(pFormUID, frmAssistantMiseEnService_NumOp)
                            ' Commit comes after UpdateActivity. UpdateDevisModeleContractID runs
                            ' after the commit, so its effect is not undone by any rollback in
                            ' this method.
                            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit)
                            UpdateDevisModeleContractID(CInt(NewContractDocEntry))

                            ' From here on the commissioning is committed. Declining the print
                            ' prompts or a failed key correction does not undo it.
                            oWaiter.Close()

                            SBOTools.AddLog("MiseEnService_ValidationBL : Proposition d'impression de document", 5)
                            ' Print parameters are reset before being set, so values left from an
                            ' earlier use of frmSelectionModeleContrat do not carry over.
                            frmSelectionModeleContrat.ResetParam()
                            ' Reloading the contract provides its CustomerCode and ContractID for
                            ' the print form.
                            oServContract.GetByKey(CInt(NewContractDocEntry))

                            frmSelectionModeleContrat.Operation = cLPM_BL.NumOperation

                            If strLongueDurée = True Then
                                ' MessageBox returns the 1-based index of the chosen button, so 1
                                ' means "Oui".
                                If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", , "Oui", "Non") = 1 Then
                                    SBOTools.AddLog("MiseEnService_ValidationBL : Impression de document (Contrat de loc Ponctuelle)", 4)

                                    frmSelectionModeleContrat.insID = DocEntries
                                    frmSelectionModeleContrat.CardCode = oServContract.CustomerCode
                                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                                    frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                                    frmSelectionModeleContrat.ContractID = oServContract.ContractID
                                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                                End If
                            Else
                                ' Accepting the amendment leads to a second question whose answer
                                ' picks Load(True), which also covers the direct debit
                                ' authorisation, or Load(False).
                                If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de mise en Service""?", , "Oui", "Non") = 1 Then
                                    frmSelectionModeleContrat.insID = DocEntries
                                    frmSelectionModeleContrat.CardCode = oServContract.CustomerCode
                                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                                    frmSelectionModeleContrat.PrefixDoc = "Av_MiseEnServ"
                                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                                    frmSelectionModeleContrat.ContractID = oServContract.ContractID
                                    If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                        SBOTools.AddLog("MiseEnService_ValidationBL : Impression de document (Avenant de mise en Service & Autorisation de prélevement)", 4)
                                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                                    Else
                                        SBOTools.AddLog("MiseEnService_ValidationBL : Impression de document (Avenant de mise en Service)", 4)
                                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                                    End If
                                ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                                    SBOTools.AddLog("MiseEnService_ValidationBL : Impression de document (Autorisation de prélevement)", 4)
                                    frmSelectionModeleContrat.insID = DocEntries
                                    frmSelectionModeleContrat.CardCode = oServContract.CustomerCode
                                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                                    frmSelectionModeleContrat.ContractID = oServContract.ContractID
                                    frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                                End If
                            End If

                            SBOTools.AddLog("MiseEnService_ValidationBL : Corrige le prochain numéro de contrat de service", 5)
                            ' Runs after the commit and outside the transaction. A failure only
                            ' shows a message and does not change the committed commissioning.
                            If SBOTools.CorrectServiceContractNextKey() = False Then
                                SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString)
                                SBOapp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                            Else
                                SBOTools.SetStatusBarMessage("NorneFen : Mise en service effectuée.", , False)
                                SBOapp.MessageBox("Mise en service effectuée.")
                            End If

                            ''On ouvre le contrat
                            If SBOTools.GetValCheckBox(pFormUID, "chOuvrCnt") Then
                                SBOapp.OpenForm(190, "", NewContractDocEntry) '' frmSBO_ContratS 
                            End If

                            ' The assistant closes only on this success path. Every failure path
                            ' returns with the form still open.
                            SBOTools.AddLog("MiseEnService_ValidationBL : Fermeture de la fenêtre de l'assistant", 5)
                            ''On ferme la fenêtre de l'assistant
                            oForm.Close()
                        End If
                    End If
                Else
                    ' For a selection type other than "L", no contract is created.
                    ''Rollback de la transaction
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                    ' The transaction was started but nothing was written for this selection type,
                    ' so the rollback only ends it.
                    SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)
                    SBOapp.MessageBox("Désolé, la mise en service depuis une Fiche d'Equipement n'est actuellement pas gérée.")
                End If

            Catch ex As Exception
                ' Any exception inside the transaction lands here. The message includes the stack
                ' trace, shown as a long status bar message.
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationBL : " & ex.Message & ControlChars.CrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long)

                ' Rollback is attempted only while a transaction is still open, for example when
                ' the exception follows the commit. The log line below is written in both cases.
                If SBOTools.InTransaction Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack)
                End If
                SBOTools.AddLog("frmAssistantMiseEnService_ValidationBL : RollBack effectué", 3)

                oWaiter.Close()
            End Try

        ElseIf strVal.Contains("(Err)") Then
            ' A return containing the "(Err)" marker names a field with an invalid value. The
            ' marker is stripped before display, so "Date(Err)" is shown as "Date".
            SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & strVal.Replace("(Err)", ""))

            SBOTools.AddLog("MiseEnService_ValidationBL : Erreur : les champs ne sont pas correctement renseigné", 4)
        Else
            ' Any other non-empty return names a required field left blank.
            SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & strVal)

            SBOTools.AddLog("MiseEnService_ValidationBL : Erreur : la saisie est incomplète", 4)
        End If

        ' Closes the waiter on the input-error branches, which do not close it themselves, and
        ' after the paths that already closed it.
        oWaiter.Close()

    End Sub

End Module
