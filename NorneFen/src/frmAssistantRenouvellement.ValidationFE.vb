' Validates the renewal wizard's input and, inside one database transaction, carries out the
' renewal. It updates the template quote and each selected equipment card with its warranty
' contract, creates the new serial-number service contract and links the old contract to it. It
' also writes history events, aligns end dates and adds the contract's extension row. The objects
' and events it creates are recorded on a clsAnnulRenouvellementLD_FE instance, whose Save yields
' the operation number used afterwards. Any failing step rolls the transaction back, closes the
' waiter and leaves the sub. After the commit it stamps the quote with the new contract key,
' offers document generation through frmSelectionModeleContrat, corrects the service contract key
' counter and closes the wizard.
Imports SAPbobsCOM
Imports SAPbouiCOM


Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets
Imports MG2S_WordLibrary
Imports NorneFen.modDeal
Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Runs the whole renewal for the wizard form pFormUID. The form's TypeEx selects the variant:
    ''' MG2S_FAssREND takes old/new equipment pairs from the gSelFE grid and also closes the old
    ''' deal contract, while the other types work only from the rows selected in gSelection. Nothing
    ''' is written before the input check passes, and the sub returns early on each error.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ValidationFE(ByVal pFormUID As String)

        Dim rst As SAPbobsCOM.Recordset

        Dim oContract As SAPbobsCOM.ServiceContracts
        Dim orderDoc As SAPbobsCOM.Documents
        Dim SBOformPreferences As SAPbouiCOM.Form
        Dim oItms As SAPbouiCOM.Items
        ' Shared buffer reused for every SQL statement built below, so each use starts by
        ' reassigning it.
        Dim condLOW As String = ""
        Dim GridHW As SAPbouiCOM.Grid
        Dim GridSel As SAPbouiCOM.Grid

        Dim ErrCode As Integer
        Dim ErrMessage As String = ""

        Dim clsAnnul As clsAnnulRenouvellementLD_FE

        Dim ContractID As String
        Dim j, i As Integer
        Dim tmpCode As Integer
        Dim tmpInsid As Integer

        ' Starts empty, and is sized again once the selected equipment cards are read, so the
        ' document step gets one InsID per contract line.
        Dim ArrInsid(-1) As Integer

        ' Wait dialog shown for the whole transaction, and closed on every exit path below,
        ' including the error handler.
        Dim oWaiter As IXVINOR_Waiter.clsWaiter = New IXVINOR_Waiter.clsWaiter

        SBOformPreferences = SBOforms.Item(pFormUID)
        oItms = SBOformPreferences.Items
        GridHW = oItms.Item("gSelection").Specific
        GridSel = oItms.Item("gSelFE").Specific

        ' For MG2S_FAssREND the cancellation object is flagged as a deal renewal. Other checks
        ' below also compare TypeEx against MG2S_FAssREND.
        Select Case SBOformPreferences.TypeEx
            ' Only these two TypeEx values create the cancellation tracker, and both use the
            ' long-term (LD) variant.
            Case "MG2S_FAssREN"

                SBOTools.AddLog("Renouvellement_ValidationFE : Debut (Longue durée)", enuLogType.logInfo)

                clsAnnul = New clsAnnulRenouvellementLD_FE

            Case "MG2S_FAssREND"

                SBOTools.AddLog("Renouvellement_ValidationFE : Debut (Longue durée)", enuLogType.logInfo)

                clsAnnul = New clsAnnulRenouvellementLD_FE
                clsAnnul.IsDealRenew = True

        End Select

        ' Without the wizard key the renewal cannot go on, so the sub stops before any transaction
        ' is opened.
        If frmAssistantRenouvellement_Key Is Nothing Then
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If

        SBOTools.AddLog("Renouvellement_ValidationFE : Verification de la saisie", enuLogType.logDebug)

        '-- verification de la saisie
        Dim retChk = frmAssistantRenouvellement_CheckSaisie(pFormUID)
        ' CheckSaisie returns an empty string when the input is complete and valid. Otherwise it
        ' returns the name of the faulty field, with an "(Err)" marker when the value is present
        ' but incorrect (see the Else branch at the end).
        If retChk = String.Empty Then

            Try
                oWaiter.Show("Traitement en cours..." & vbNewLine & "Merci de bien vouloir patienter...", "CC")


                ' From here every business object change and every DoQuery runs in one
                ' transaction, committed only once the extension row has been added.
                SBOTools.StartTransaction("")
                rst = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

                Dim rstAvoir As SAPbobsCOM.Recordset
                rstAvoir = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                '-- recupération de la fabrication

                Dim oFE As CustomerEquipmentCards
                oFE = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)

                Dim ServiceContracts As SAPbobsCOM.ServiceContracts
                ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

                ' These three wizard types build a new template quote first. For any other type,
                ' ContractID is left as an empty string, which is what ModifFEetGarantie then
                ' receives.
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" Or SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREN" Or SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRENE" Then
                    '-- creation du nouvel élément 
                    If frmAssistantRenouvellement_GenereDevisModele(pFormUID) = False Then
                        ' A failed quote generation aborts the renewal before the original
                        ' contract or any equipment card is touched.
                        SBOTools.AddLog("Renouvellement_ValidationFE : Abandon du renouvellement suite à un échec de la génération du devis", enuLogType.logWarning)

                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        oWaiter.Close()
                        Exit Sub

                    End If

                    SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du devis modèle", enuLogType.logDebug)

                    '-- mise à jour du devis modèle
                    rst.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantRenouvellement_DevisModele_DocEntry.ToString())
                    ' Reads back the quote just generated, using the DocEntry kept by
                    ' GenereDevisModele, to update it and to get its ship-to code.
                    If rst.EoF = False Then
                        orderDoc = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)

                        If orderDoc.GetByKey(rst.Fields.Item("DocEntry").Value.ToString()) Then
                            ' The previous U_IXVINOR_Chantier value is stored in clsAnnul before
                            ' it is overwritten with the wizard's name field, so these two steps
                            ' must keep this order.
                            clsAnnul.DevisModele = rst.Fields.Item("DocEntry").Value.ToString()
                            clsAnnul.Chantier = orderDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                            orderDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItms.Item("tNom").Specific, EditText).Value.ToString()
                            orderDoc.DocDate = Now()
                            orderDoc.DocDueDate = Now()
                            ' Update returns an integer code that is zero on success, so any
                            ' nonzero code counts as True here and takes the rollback branch.
                            If orderDoc.Update() Then
                                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)

                                oWaiter.Close()
                                Exit Sub
                            Else
                                SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du devis modèle effectuée", enuLogType.logSuccess)
                            End If
                        Else
                            ' When the quote cannot be loaded, only a status message is shown and
                            ' the renewal carries on without a rollback.
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        End If

                        ' The quote's ship-to code ("agence") is passed to ModifFEetGarantie
                        ' through ContractID. An empty code, or a missing quote, is passed as
                        ' Nothing instead of an empty string.
                        If rst.Fields.Item("agence").Value.ToString() = "" Then
                            ContractID = Nothing
                        Else
                            ContractID = rst.Fields.Item("agence").Value.ToString()
                        End If

                    Else
                        ContractID = Nothing
                    End If

                Else
                    ContractID = ""
                End If


                '--------------------------------------------------------------------------------
                'MISE A JOUR DU CONTRAT D'ORIGINE
                '--------------------------------------------------------------------------------

                Dim l As Integer

                ' The deal variant walks every row of gSelFE, which pairs each new equipment card
                ' with the one it replaces. The other variants use only the rows the user selected
                ' in gSelection and pass -1 as the old equipment code.
                If SBOformPreferences.TypeEx = "MG2S_FAssREND" Then

                    For l = 0 To GridSel.Rows.Count - 1


                        ' "Ancien équipement" holds the code of the replaced equipment card and
                        ' column 0 the new card's InsID, both converted to Integer for
                        ' ModifFEetGarantie.
                        tmpCode = CInt(GridSel.DataTable.GetValue("Ancien équipement", l))
                        tmpInsid = CInt(GridSel.DataTable.GetValue(0, l))

                        '-- mise à jour du nouvel élément 

                        If ModifFEetGarantie(pFormUID, tmpInsid, ContractID, clsAnnul, tmpCode) = False Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)

                            oWaiter.Close()
                            Exit Sub

                        Else
                            SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", enuLogType.logSuccess)
                        End If

                    Next l

                Else

                    ' Builds an IN list from the selected grid rows. GetDataTableRowIndex maps
                    ' each visible row to its DataTable row, so sorting or filtering the grid does
                    ' not change which InsID is taken.
                    condLOW = "SELECT insID, internalSN FROM OINS WHERE InsID in("

                    For j = 0 To GridHW.Rows.SelectedRows.Count - 1
                        condLOW = condLOW & GridHW.DataTable.GetValue(0, GridHW.GetDataTableRowIndex(GridHW.Rows.SelectedRows.Item(j, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() + ","

                    Next j

                    ' Drops the trailing comma before closing the list, for example "in(12,15,"
                    ' becomes "in(12,15)".
                    rst.DoQuery(condLOW.Substring(0, condLOW.Length - 1) + ")")

                    ' The loop runs once per equipment card returned by the query, in the query's
                    ' order rather than the selection order.
                    While rst.EoF = False

                        SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie ", enuLogType.logDebug)

                        '-- mise à jour du nouvel élément 

                        If ModifFEetGarantie(pFormUID, rst.Fields.Item("insID").Value, ContractID, clsAnnul, -1) = False Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)

                            oWaiter.Close()
                            Exit Sub

                        Else
                            SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", enuLogType.logSuccess)
                        End If

                        rst.MoveNext()

                    End While

                End If

                '--------------------------------------------------------------------------------
                'CREATION DU CONTRAT DE LOCATION
                '--------------------------------------------------------------------------------

                SBOTools.AddLog("Renouvellement_ValidationFE : Création du contrat de location", enuLogType.logDebug)

                ' From here the new service contract is built from the wizard's data sources and
                ' edit texts.
                oContract = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

                oContract.ContractTemplate = GetValDataSource(pFormUID, "ModeleCon", True)
                oContract.ServiceType = BoServiceTypes.bst_Regular

                ' The tracker keeps the renewed contract number and the earlier follow-up value,
                ' so the cancellation record can refer back to the original contract.
                clsAnnul.BaseContractID = GetValDataSource(pFormUID, "NumContrat", True)
                clsAnnul.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen

                ' The remark puts the original contract number on the first line, then a carriage
                ' return, then the user's free-text remarks.
                oContract.Remarks = "Renouvellement du contrat n°" & GetValDataSource(pFormUID, "NumContrat", True) & vbCr & GetValDataSource(pFormUID, "Remarques", True)
                oContract.Status = BoSvcContractStatus.scs_Approved

                ' The contract type is serial number, so each line below must carry an equipment
                ' card's internal serial number.
                oContract.ContractType = BoContractTypes.ct_SerialNumber

                oContract.StartDate = DStr2Date(GetValEditText(pFormUID, "tDateDeb"))
                oContract.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                ' The initial end date and the current end date user fields both start at the
                ' wizard's end date.
                oContract.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))
                oContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                oContract.CustomerCode = GetValDataSource(pFormUID, "Client", True)

                oContract.UserFields.Fields.Item("U_MG2S_TermEchu").Value = GetValDataSource(pFormUID, "TermEchu", True)

                SaveRIBData(oContract, GetValDataSource(pFormUID, "RIB", True), GetValDataSource(pFormUID, "RUM", True))

                oContract.UserFields.Fields.Item("U_TypeLoc").Value = GetValDataSource(pFormUID, "TypeLoc", True)
                ' Owner is set only when an entry is selected and its value is not 0, so 0 means
                ' no owner and the contract keeps its default.
                If DirectCast(oItms.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    If DirectCast(oItms.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                        oContract.Owner = CInt(DirectCast(oItms.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value)
                    End If
                End If
                If SBOformPreferences.TypeEx = "MG2S_FAssRENE" Then
                    SBOTools.AddLog("Renouvellement_ValidationFE : Ajout des FE au contrat d'entretien", enuLogType.logDebug)
                Else
                    SBOTools.AddLog("Renouvellement_ValidationFE : Ajout des FE au contrat de location", enuLogType.logDebug)
                End If

                ' Runs the selection query again with more columns, to fill one contract line per
                ' selected equipment card.
                condLOW = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID " & _
                    "FROM OINS WHERE InsID in("

                Dim k As Integer
                For k = 0 To GridHW.Rows.SelectedRows.Count - 1
                    condLOW = condLOW & GridHW.DataTable.GetValue(0, GridHW.GetDataTableRowIndex(GridHW.Rows.SelectedRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() + ","

                Next k

                rst.DoQuery(condLOW.Substring(0, condLOW.Length - 1) + ")")
                ' The InsIDs are kept in query order, matching the contract lines, for the
                ' document prompts after the commit.
                ReDim ArrInsid(rst.RecordCount)
                i = 0
                oContract.Lines.SetCurrentLine(0)

                '-- boucles sur les FormEq
                While rst.EoF = False

                    ArrInsid(i) = rst.Fields.Item("InsID").Value
                    i = i + 1

                    oContract.Lines.InternalSerialNum = rst.Fields.Item("InternalSN").Value
                    oContract.Lines.ItemCode = rst.Fields.Item("ItemCode").Value
                    oContract.Lines.ItemName = rst.Fields.Item("ItemName").Value
                    oContract.Lines.ItemGroup = rst.Fields.Item("ItemGroup").Value
                    oContract.Lines.ManufacturerSerialNum = rst.Fields.Item("manufSN").Value

                    rst.MoveNext()

                    If Not rst.EoF Then
                        oContract.Lines.Add()
                    End If

                End While
                '-- enregistrement du nouveau contrat
                SBOTools.AddLog("Renouvellement_ValidationFE : Enregistrement du nouveau contrat", enuLogType.logDebug)

                ' Add returns 0 on success. Its result is checked below, after the new key is
                ' read.
                Dim retVal = oContract.Add()

                SBOTools.AddLog("Renouvellement_ValidationFE : Récupération du numéro du nouveau contrat", enuLogType.logSuccess)

                ' GetNewObjectKey returns the key of the contract just added. From here ContractID
                ' holds that key instead of the quote's ship-to code.
                ContractID = SBOcomp.GetNewObjectKey
                ' Registers the new contract on the tracker as a service contract element, so the
                ' operation can reference it.
                clsAnnul.AddElements(ContractID, clsAnnulation.enTypeElement.ContratDeService)

                If retVal <> 0 Then
                    '-- si erreur on rollback
                    SBOcomp.GetLastError(ErrCode, ErrMessage)
                    ' GetLastError fills ErrCode and ErrMessage by reference, and both are shown
                    ' in the status bar before the rollback.
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de créer le contrat de service ! Err#" & ErrCode.ToString & ":" & ErrMessage, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    oWaiter.Close()
                    Exit Sub

                Else

                    SBOTools.AddLog("Renouvellement_ValidationFE : Enregistrement du nouveau contrat réussie", enuLogType.logSuccess)

                    '-- préparation de l'historique 
                    SBOTools.AddLog("Renouvellement_ValidationFE : Mise à jour du contrat renouvellé", enuLogType.logDebug)

                    ' The old contract gets a link to the new one in U_IXVINOR_CTRREN, and its
                    ' U_IXVINOR_SUIVIREN is set to '-'. The new key is numeric and goes in
                    ' unquoted. The old number comes from the form and is passed through StrClean.
                    condLOW = "UPDATE OCTR SET U_IXVINOR_CTRREN=" + ContractID.ToString + ", U_IXVINOR_SUIVIREN='-' WHERE ContractID='" & StrClean(GetValDataSource(pFormUID, "NumContrat", True).ToString, False) & "'"

                    ' Logs the full statement at verbose level before it runs.
                    SBOTools.AddLog("Renouvellement_ValidationFE : " & condLOW, enuLogType.logVerbose)

                    rst.DoQuery(condLOW)
                    ' ColNewCS collects the new contract keys on the tracker.
                    clsAnnul.ColNewCS.Add(ContractID)

                    If SBOformPreferences.TypeEx = "MG2S_FAssREND" Then
                        ' Only the deal variant breaks the old contract here. This runs after the
                        ' link update above, inside the same transaction, so a failure also undoes
                        ' that link.
                        If frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, ContractID, clsAnnul) = False Then

                            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)


                            oWaiter.Close()
                            Exit Sub
                        Else
                            SBOTools.AddLog("Renouvellement_ValidationFE : Rupture de l'ancien contrat effectuée", enuLogType.logSuccess)
                        End If

                    End If

                    ' Save returns the operation number, stored in
                    ' frmAssistantRenouvellement_NumOp and passed to UpdateActivity. It is also
                    ' read back as NumOperation for the document selection form.
                    frmAssistantRenouvellement_NumOp = clsAnnul.Save()
                    UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)

                    ' One EVTFE history row is written per selected equipment card, each with
                    ' nature 11 and the new contract key.
                    For k = 0 To GridHW.Rows.SelectedRows.Count - 1

                        condLOW = condLOW & GridHW.DataTable.GetValue(0, GridHW.GetDataTableRowIndex(GridHW.Rows.SelectedRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() + ","

                        SBOTools.AddLog("Renouvellement_ValidationFE : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE pour " + GridHW.DataTable.GetValue(0, GridHW.GetDataTableRowIndex(GridHW.Rows.SelectedRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString(), enuLogType.logDebug)

                        ' Code and name take the highest numeric code in the table plus one,
                        ' computed inside the INSERT itself. For example, a highest code of 41
                        ' gives "42", and an empty table gives "0".
                        condLOW = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " &
                                "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "

                        ' The InsID and the new contract key are numeric and go in unquoted. Text
                        ' values are passed through StrClean and quoted.
                        condLOW = condLOW + GridHW.DataTable.GetValue(0, GridHW.GetDataTableRowIndex(GridHW.Rows.SelectedRows.Item(k, SAPbouiCOM.BoOrderType.ot_SelectionOrder))).ToString() + " ,"

                        condLOW = condLOW + "'" & StrClean(frmAssistantRenouvellement_CardCode, False) & "', "

                        ' Date and time go in as text, in yyyyMMdd and HHmm formats, for example
                        ' "20240131" and "0915".
                        condLOW = condLOW & "'" + Format(Date.Now, "yyyyMMdd") & "',"
                        condLOW = condLOW & "'" + Format(Date.Now, "HHmm") & "',"
                        condLOW = condLOW + "11,"
                        condLOW = condLOW + "'',"
                        condLOW = condLOW + "'',"
                        condLOW = condLOW + "'',"
                        condLOW = condLOW + "'',"
                        condLOW = condLOW + "'',"
                        condLOW = condLOW & "'" & StrClean(SBOcomp.UserName, False) & "',"
                        condLOW = condLOW & "'" & StrClean(My.Computer.Name, False) & "',"
                        condLOW = condLOW & ContractID.ToString

                        condLOW = condLOW + " FROM [@IXVINOR_NORNEFEN_EVTFE]"

                        SBOTools.AddLog("Renouvellement_ValidationFE : " & condLOW, enuLogType.logVerbose)

                        rst.DoQuery(condLOW)

                        ' Called once per inserted EVTFE row, directly after its INSERT.
                        clsAnnul.AddLastEvtFE()

                    Next k

                    SBOTools.AddLog("Renouvellement_ValidationFE : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", enuLogType.logDebug)

                    ' A single EVTCS event is written for the new contract. It uses the same
                    ' max(code)+1 numbering as the equipment events and nature 11, and puts the
                    ' old contract number in U_Libelle1.
                    condLOW = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " & _
                               "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " + ContractID.ToString + ", "

                    condLOW = condLOW + "'" & StrClean(frmAssistantRenouvellement_CardCode, False) & "', "

                    condLOW = condLOW & "'" + Format(Date.Now, "yyyyMMdd") & "',"
                    condLOW = condLOW & "'" + Format(Date.Now, "HHmm") & "',"
                    condLOW = condLOW + "11,"
                    condLOW = condLOW + "'',"
                    condLOW = condLOW & "'" & StrClean(GetValDataSource(pFormUID, "NumContrat", True), False) & "',"
                    condLOW = condLOW + "'',"
                    condLOW = condLOW + "'',"
                    condLOW = condLOW + "'',"
                    condLOW = condLOW & "'" & StrClean(SBOcomp.UserName, False) & "',"
                    condLOW = condLOW & "'" & StrClean(My.Computer.Name, False) & "'"

                    condLOW = condLOW + " FROM [@IXVINOR_NORNEFEN_EVTCS]"

                    SBOTools.AddLog("Renouvellement_ValidationFE : " & condLOW, enuLogType.logVerbose)

                    rst.DoQuery(condLOW)
                    ' Called directly after the EVTCS INSERT, mirroring AddLastEvtFE for the
                    ' equipment events.
                    clsAnnul.AddLastEvtCS()

                    SBOTools.AddLog("Renouvellement_ValidationFE : Création du contrat effectuée", enuLogType.logSuccess)


                    '--------------------------------------------------------------------------------
                    'Changer la date
                    '--------------------------------------------------------------------------------

                    SBOTools.AddLog("Renouvellement_ValidationFE : Modification de la date du contrat", enuLogType.logDebug)

                    ' Reloads the saved contract so its lines, with the dates set when it was
                    ' added, can be adjusted and written back with Update.
                    oContract.GetByKey(ContractID)

                    Dim DureeTotale As Integer
                    Dim DureeInitiale As Integer
                    Dim DureeFact As Integer
                    Dim DureeNonFact As Integer

                    ' Only the deal variant gets a description. The total and initial durations
                    ' come from the @MG2S_DEALFE row whose Code is the selected commitment type
                    ' (TypeEng), and GetSelect returns 0 when the column is null.
                    If SBOformPreferences.TypeEx = "MG2S_FAssREND" Then

                        DureeTotale = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'")
                        DureeInitiale = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'")

                        DureeFact = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value
                        DureeNonFact = DureeFact
                        ' If the already billed months (DureeFact data source) plus the new
                        ' duration go past the total, only the remainder counts as firm. For
                        ' example, a total of 60, with 48 billed and a new duration of 24, gives
                        ' 72 > 60, so the description reads "24 mois dont 12 mois fermes".
                        If xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) + DureeFact > DureeTotale Then
                            DureeNonFact = CInt(DureeTotale - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
                            oContract.Description = "Location full service " & DureeFact.ToString & " mois dont " & DureeNonFact.ToString & " mois fermes (Renouvellement)"

                        Else
                            oContract.Description = "Location full service " & DureeFact.ToString & " mois fermes (Renouvellement)"
                        End If

                    End If

                    ' The header end date is set again from the wizard before the lines are
                    ' compared with it.
                    oContract.EndDate = DStr2Date(GetValEditText(pFormUID, "tDateFIN"))

                    'modif date de fin pour tout les formeqs

                    For i = 0 To oContract.Lines.Count - 1
                        oContract.Lines.SetCurrentLine(i)
                        ' Any line ending after the contract is brought back to the contract end
                        ' date. For example, a line ending in March under a contract ending in
                        ' January is set to January, and lines ending earlier are left unchanged.
                        If oContract.Lines.EndDate > oContract.EndDate Then
                            oContract.Lines.EndDate = oContract.EndDate
                        End If
                    Next i

                    ' Update returns 0 on success. A failure here rolls back the whole renewal,
                    ' including the contract created above.
                    retVal = oContract.Update()

                    If retVal <> 0 Then
                        '-- si erreur on rollback
                        SBOcomp.GetLastError(ErrCode, ErrMessage)
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de modifier la date de fin du contrat de service ! annulation du renouvellement. Err#" & ErrCode.ToString & ":" & ErrMessage, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")

                        oWaiter.Close()
                        Exit Sub
                    Else
                        SBOTools.AddLog("Renouvellement_ValidationFE : Modification de la date du contrat effectuée", enuLogType.logSuccess)
                    End If

                    SBOTools.AddLog("Renouvellement_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService", enuLogType.logDebug)

                    Dim oUserTable1 As SAPbobsCOM.UserTable
                    ' The extension row is keyed by the new contract key, used as both Code and
                    ' Name. It stores the alert, the frequency, the generation day, the document
                    ' type, the series and the template quote number.
                    oUserTable1 = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                    oUserTable1.Code = ContractID
                    oUserTable1.Name = ContractID
                    oUserTable1.UserFields.Fields.Item("U_AlerteTxt").Value = GetValEditText(pFormUID, "tAlerteTex")
                    oUserTable1.UserFields.Fields.Item("U_AlerteDate").Value = DStr2Date(GetValEditText(pFormUID, "tAlerteDat"))
                    oUserTable1.UserFields.Fields.Item("U_FrequQte").Value = GetValEditText(pFormUID, "tFrequQte")
                    oUserTable1.UserFields.Fields.Item("U_FrequUnite").Value = GetValComboBox(pFormUID, "cFrequUnit")
                    oUserTable1.UserFields.Fields.Item("U_JourGen").Value = GetValEditText(pFormUID, "tJourGen")
                    oUserTable1.UserFields.Fields.Item("U_TypeDoc").Value = GetValComboBox(pFormUID, "cTypeDoc")
                    oUserTable1.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString()
                    oUserTable1.UserFields.Fields.Item("U_Souche").Value = GetValComboBox(pFormUID, "cSouche")

                    ' Add returns 0 on success. Any other value rolls back everything, so a
                    ' contract is never committed without its extension row.
                    If oUserTable1.Add() <> 0 Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)

                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)


                        oWaiter.Close()
                        Exit Sub
                    Else
                        SBOTools.AddLog("Renouvellement_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService effectuée", enuLogType.logSuccess)
                    End If

                End If

                ' The single commit point. Everything after this runs outside the transaction and
                ' is not undone by the rollback in the Catch block.
                SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

                '-- mise à jour du devis modele
                UpdateDevisModeleContractID(CInt(ContractID))

                oWaiter.Close()
                SBOTools.AddLog("Renouvellement_ValidationFE : Proposition d'impression de document", enuLogType.logSuccess)

                ' Prepares the document selection form from the reloaded contract and the
                ' tracker's operation number before asking which documents to generate.
                frmSelectionModeleContrat.ResetParam()
                oContract.GetByKey(ContractID)
                frmSelectionModeleContrat.Operation = clsAnnul.NumOperation

                Select Case SBOformPreferences.TypeEx
                    Case "MG2S_FAssREN", "MG2S_FAssREND"
                        ' MessageBox returns 1 for the first button, "Oui". The direct-debit
                        ' question is asked in both branches: with the amendment it only chooses
                        ' the Load flag, and without it, it opens the form for the authorisation
                        ' alone.
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de renouvellement""?", , "Oui", "Non") = 1 Then
                            ' The amendment form receives the InsIDs collected while the contract
                            ' lines were filled, in the same order.
                            frmSelectionModeleContrat.insID = ArrInsid
                            frmSelectionModeleContrat.CardCode = oContract.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_Renouv"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = oContract.ContractID

                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then

                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement & Autorisation de prélèvement)", enuLogType.logDebug)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                            Else
                                SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de renouvellement)", enuLogType.logDebug)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If

                        ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", , "Oui", "Non") = 1 Then
                            SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", enuLogType.logDebug)

                            ' The authorisation document covers the contract as a whole, so no
                            ' equipment list is passed.
                            frmSelectionModeleContrat.insID = Nothing
                            frmSelectionModeleContrat.CardCode = oContract.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                            frmSelectionModeleContrat.ContractID = oContract.ContractID
                            frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"

                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                End Select

                ' Runs after the commit. A failure is only reported to the user, and the renewal
                ' stays in place.
                If SBOTools.CorrectServiceContractNextKey() = False Then
                    SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    SBOapp.MessageBox("Le renouvellement a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : Renouvellement effectuée.", SAPbouiCOM.BoMessageTime.bmt_Medium, False)
                    SBOapp.MessageBox("Renouvellement effectuée.")

                End If

                SBOTools.AddLog("Renouvellement_ValidationFE : Fermeture de la fenêtre de l'assistant", enuLogType.logSuccess)

                ' The wizard is closed only on this success path. Every earlier exit leaves it
                ' open so the user can correct the input and try again.
                SBOformPreferences.Close()


            Catch ex As Exception
                ' Rolls back only while a transaction is still open. An exception raised after the
                ' commit, for example during the document prompts, leaves the committed renewal in
                ' place.
                If SBOTools.InTransaction Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                SBOTools.AddLog("frmAssistantRenouvellement_ValidationFE : RollBack effectué", enuLogType.logInfo)

                ' Shows the message and the stack trace in the status bar, for the long display
                ' time, before closing the waiter.
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationFE : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                oWaiter.Close()
                Exit Sub
            End Try
        Else
            ' The "(Err)" marker separates an incorrect value from a missing one. The marker is
            ' stripped so that only the field name is shown to the user.
            If retChk.Contains("(Err)") = True Then
                SBOTools.AddLog("Renouvellement_ValidationFE : Erreur : les champs ne sont pas correctement renseigné", enuLogType.logDebug)
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & retChk.Replace("(Err)", ""))
            Else
                SBOTools.AddLog("Renouvellement_ValidationFE : Erreur : la saisie est incomplète", enuLogType.logDebug)
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & retChk)
            End If
            Exit Sub
        End If


    End Sub



End Module
