' Validates the service-activation assistant form and, inside one DI API transaction, stamps the
' model quotation, updates each selected customer equipment card, creates or amends a service
' contract, writes event rows into user tables and adds or updates a row in
' IXVINOR_ContratService. The form type picks the concrete event object. That object gathers the
' keys of everything created along the way, and its Save result is passed to UpdateActivity. The
' order is fixed: input check, transaction start, quotation, cards, contract Add or Update, event
' inserts, event Save, end-date clamp, extension row, commit, and only then the document prompts.
' Every failure before the commit rolls back, closes the waiter and leaves the method.
Imports NorneFen.modNorneFen
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets
Partial Module frmAssistantMiseEnService
    ''' <summary>
    ''' pFormUID must name an open assistant form; only the three TypeEx values below create an
    ''' event object, and later late-bound calls on oEvent depend on it.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ValidationFE(ByVal pFormUID As String)
        ' Declared as Object so DevisModele, Chantier, Demande, SaveInfoCS, addElements,
        ' AddLastEvtFE and AddLastEvtCS resolve at run time on whichever of the three classes was
        ' created.
        Dim oEvent As Object
        Dim _SqlStr As String = ""
        Dim oCS As SAPbobsCOM.ServiceContracts
        Dim _lRetCode As Integer
        Dim _lErrCode As Integer
        Dim _sErrMsg As String = ""
        Dim oDoc As SAPbobsCOM.Documents
        Dim oTable As SAPbobsCOM.UserTable
        Dim _agence As String
        Dim _DocComplete As String
        Dim _LigneTemps As Integer
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRs As SAPbobsCOM.Recordset
        ' Receives the InsID of every card written into the contract lines and is later handed to
        ' frmSelectionModeleContrat.insID for the contract or amendment documents.
        Dim ocEvent(-1) As Integer
        ' Becomes True only when a pre-registered request already has a row in
        ' IXVINOR_ContratService, which switches that table write from Add to Update.
        Dim _oneUpdate = False
        ' Shown before the transaction starts and closed on every exit path inside the Try,
        ' including the Catch.
        Dim oWait As New IXVINOR_Waiter.clsWaiter

        ' Column 0 of this grid's DataTable holds the InsID of each row, and the selected rows
        ' drive every query and insert below.
        oForm = SBOforms.Item(pFormUID)
        oItems = oForm.Items
        oGrid = oItems.Item("gSelection").Specific
        Select Case oForm.TypeEx
            Case "MG2S_FAssMES" 'LD
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Longue durée)", 3)
                oEvent = New clsAnnulMiseEnServiceLD_FE
            Case "MG2S_FAssMESE" 'Entretien
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Entretien)", 3)
                oEvent = New clsAnnulMiseEnServiceCE_FE
            Case "MG2S_FAssMESP" 'CD
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Debut (Ponctuelle)", 3)
                oEvent = New clsAnnulMiseEnServiceCD_FE
        End Select
        ' Checked before the transaction starts, so this exit has nothing to roll back.
        If frmAssistantMiseEnService_Key Is Nothing Then
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If
        IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Verification de la saisie", 4)
        ' An empty result means the input is complete; otherwise it carries a field name, possibly
        ' tagged "(Err)", which the Else branch at the end turns into a message.
        Dim _check = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If _check = String.Empty Then
            Try
                oWait.Show("Traitement en cours..." & ControlChars.NewLine & "Merci de bien vouloir patienter...", "CC")
                ' From here to the commit, all DI API writes and DoQuery inserts share one
                ' transaction; every early exit must call EndTransaction with wf_RollBack first.
                IXVINOR_SBOClass.SBOTools.StartTransaction("")
                oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim oRs2 As SAPbobsCOM.Recordset
                oRs2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                Dim oCEquipment As SAPbobsCOM.CustomerEquipmentCards
                oCEquipment = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                Dim oDoc2 As SAPbobsCOM.ServiceContracts
                oDoc2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ' Only the long-duration and maintenance forms work on a model quotation; the
                ' one-off form skips straight to setting _agence to an empty string.
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssMES" _
                Or SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssMESE" Then
                    ' A False result aborts before anything else has been written, so the rollback
                    ' only undoes what GenereDevisModele itself did.
                    If Not frmAssistantMiseEnService_GenereDevisModele(pFormUID) Then
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        oWait.Close()
                        Exit Sub
                    End If
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour du devis modèle", 4)
                    ' The quotation key comes from the module variable
                    ' frmAssistantMiseEnService_DevisModele_DocEntry, and its ship-to code is read
                    ' as agence for the card updates.
                    oRs.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)
                    If Not oRs.EoF Then
                        oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                        If oDoc.GetByKey(oRs.Fields.Item("DocEntry").Value.ToString()) = True Then
                            ' The current U_IXVINOR_Chantier value is read into the event object
                            ' before it is overwritten with tNom, so the previous value stays
                            ' recorded.
                            oEvent.DevisModele = oRs.Fields.Item("DocEntry").Value.ToString()
                            oEvent.Chantier = oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                            ' The site field is replaced by the name typed in tNom, and both
                            ' document dates are reset to the current moment before Update.
                            oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                            oDoc.DocDate = Now()
                            oDoc.DocDueDate = Now()

                            ' A non-zero return aborts the whole activation, and the last DI error
                            ' description goes to the status bar.
                            If oDoc.Update <> 0 Then
                                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationFE : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Short, True)
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", 3)
                                oWait.Close()
                                Exit Sub
                            End If
                            IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour du devis modèle effectuée", 5)
                        Else
                            ' An unreadable quotation only produces a status message; processing
                            ' continues, and _agence is still taken from the recordset row.
                            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationFE : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        End If
                        ' _agence ends in one of three states passed to ModifFEetGarantie: the
                        ' ship-to code, Nothing when that code is blank or no quotation row came
                        ' back, or an empty string on the one-off form.
                        If oRs.Fields.Item("agence").Value.ToString() <> "" Then
                            _agence = oRs.Fields.Item("agence").Value.ToString()
                        Else
                            _agence = Nothing
                        End If
                    Else
                        _agence = Nothing
                    End If
                Else
                    _agence = "" 'pour ne pas avoir a faire de remplacement
                End If

                ' Builds an IN list from the selected InsIDs, for example rows holding 12 and 15
                ' give "in(12,15,", and the Substring below drops the trailing comma to give
                ' "in(12,15)".
                _SqlStr = "SELECT insID, internalSN FROM OINS WHERE InsID in("
                For i = 0 To oGrid.DataTable.Rows.SelectedRows.Count - 1
                    ' SelectedRows.Item with ot_RowOrder returns the grid row index, so the
                    ' selection is read in row order rather than in click order.
                    _SqlStr += CStr(oGrid.DataTable.GetValue(0, oGrid.DataTable.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & ","
                Next
                oRs.DoQuery(_SqlStr.Substring(0, _SqlStr.Length - 1) & ")")
                'liaison CS / FE
                While Not oRs.EoF
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour de la FE et du contrat de garantie ", 4)
                    If Not ModifFEetGarantie(pFormUID, CInt(oRs.Fields.Item("insID").Value), _agence, oEvent) Then
                        ' The error text comes from SBOTools.LastErrorString and LastErrorSource,
                        ' so failures are reported through those properties and not through the DI
                        ' company error.
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationFE : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", 3)
                        oWait.Close()
                        Exit Sub
                    End If
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Mise à jour de la FE et du contrat de garantie effectuée", 5)
                    oRs.MoveNext()
                End While
                'creation du CS
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Création du contrat de location", 4)
                oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                ' A non-empty NumDemande points at an existing service contract; it is loaded here
                ' and later saved with Update instead of Add.
                If oForm.DataSources.UserDataSources.Item("NumDemande").ValueEx <> "" Then
                    If Not oCS.GetByKey(oForm.DataSources.UserDataSources.Item("NumDemande").ValueEx) Then
                        IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible d'acceder au contrat de service préenregistré ! Err#" & _lErrCode.ToString & ":" & _sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        oWait.Close()
                        Exit Sub
                    End If
                End If
                ' A new contract takes its template, customer, dates and term flag from the form
                ' and is forced to regular, approved and serial-number based; FININIT and FINCTR
                ' both get the same end date as EndDate.
                If oForm.DataSources.UserDataSources.Item("NumDemande").ValueEx = "" Then
                    oCS.ContractTemplate = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                    oCS.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular
                    oCS.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                    oCS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                    ' DStr2Date converts the edit-text strings to dates, and the same tDateFIN
                    ' value is read again at the clamp step after the contract is saved.
                    oCS.StartDate = IXVINOR_SBOClass.SBOTools.DStr2Date(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    oCS.EndDate = IXVINOR_SBOClass.SBOTools.DStr2Date(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oCS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = IXVINOR_SBOClass.SBOTools.DStr2Date(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = IXVINOR_SBOClass.SBOTools.DStr2Date(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                    oCS.CustomerCode = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "Client", True)
                    oCS.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                    oCS.UserFields.Fields.Item("U_MG2S_TermEchu").Value = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                Else
                    'avenant au contrat LD annul LD
                    oEvent.Demande = True
                    oEvent.ancienneDateFin = oCS.EndDate
                    oEvent.ancienneDateDebut = oCS.StartDate
                    ' The request as it was (remarks, history) is kept for the undo.
                    oEvent.SaveInfoCS(oCS)
                    oCS.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                    oCS.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber
                    oCS.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                    oCS.UserFields.Fields.Item("U_MG2S_TermEchu").Value = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                End If
                ' Rental type and the bank data from the RIB and RUM data sources apply to both
                ' new and amended contracts.
                oCS.UserFields.Fields.Item("U_TypeLoc").Value = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)
                SaveRIBData(oCS, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))
                ' Owner is written only when the combo has a selection and its value is not 0;
                ' otherwise the contract keeps the owner it already has.
                If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing Then
                    If CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                        oCS.Owner = CInt(CType(oItems.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value)
                    End If
                End If
                If oForm.TypeEx = "MG2S_FAssMESE" Then
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Ajout des FE au contrat d'entretien", 4)
                Else
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Ajout des FE au contrat de location", 4)
                End If
                ' Same IN list as above, now also fetching the columns needed to fill the contract
                ' lines.
                _SqlStr = "SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID in("
                For i = 0 To oGrid.DataTable.Rows.SelectedRows.Count - 1
                    _SqlStr += CStr(oGrid.DataTable.GetValue(0, oGrid.DataTable.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & ","
                Next
                oRs.DoQuery(_SqlStr.Substring(0, _SqlStr.Length - 1) & ")")
                ' The array is sized from RecordCount, so for 3 cards it gets indices 0 to 3 while
                ' the loop fills 0 to 2 in query order.
                ReDim ocEvent(oRs.RecordCount) ' pour savoir quel CS a été créer pour quelle FE pur faire l'insert
                Dim ic As Integer
                ic = 0
                oCS.Lines.SetCurrentLine(0)
                While Not oRs.EoF
                    ocEvent(ic) = oRs.Fields.Item("InsID").Value
                    ic += 1
                    oCS.Lines.InternalSerialNum = oRs.Fields.Item("InternalSN").Value
                    oCS.Lines.ItemCode = oRs.Fields.Item("ItemCode").Value
                    oCS.Lines.ItemName = oRs.Fields.Item("ItemName").Value
                    oCS.Lines.ItemGroup = oRs.Fields.Item("ItemGroup").Value
                    oCS.Lines.ManufacturerSerialNum = oRs.Fields.Item("manufSN").Value
                    oRs.MoveNext()
                    If Not oRs.EoF Then
                        oCS.Lines.Add()
                    End If
                End While
                ' A model quotation with payment method "PRE ENC" sets U_AUTO_PRELVT to "0" on the
                ' contract.
                If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                    oCS.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                End If

                ' Called after the header and lines are filled and just before Add or Update, so
                ' it sees the complete contract object.
                Call frmAssistantMiseEnService_SetCSUserFields(pFormUID, oCS)
                ' For an amendment the key is the loaded ContractID; for a new contract it exists
                ' only after Add, read through GetNewObjectKey.
                If oForm.DataSources.UserDataSources.Item("NumDemande").ValueEx <> "" Then
                    _DocComplete = oCS.ContractID.ToString
                    _lRetCode = oCS.Update()
                Else
                    _lRetCode = oCS.Add()
                    _DocComplete = SBOcomp.GetNewObjectKey()
                End If
                ' The key is registered on the event before the return code is checked; on failure
                ' the rollback follows, and the event's Save is never reached.
                oEvent.addElements(_DocComplete, clsAnnulation.enTypeElement.ContratDeService)
                If _lRetCode <> 0 Then
                    SBOcomp.GetLastError(_lErrCode, _sErrMsg)
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible de créer le contrat de service ! Err#" & _lErrCode.ToString & ":" & _sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    oWait.Close()
                    Exit Sub
                    'Ajout de l'évènement de création du Contrat de Service
                Else
                    ' The contract history entry is written only after a successful Add or Update.
                    AddHistoCtr(_DocComplete)
                End If

                ' ColNewCS is reached through a cast to the concrete class matching the form type,
                ' the same mapping used when the event object was created.
                Select Case oForm.TypeEx
                    Case "MG2S_FAssMES" 'LD
                        CType(oEvent, clsAnnulMiseEnServiceLD_FE).ColNewCS.Add(_DocComplete)
                    Case "MG2S_FAssMESP" 'CD
                        CType(oEvent, clsAnnulMiseEnServiceCD_FE).ColNewCS.Add(_DocComplete)
                    Case "MG2S_FAssMESE" 'Entretien
                        CType(oEvent, clsAnnulMiseEnServiceCE_FE).ColNewCS.Add(_DocComplete)
                End Select


                ' One row is inserted into @IXVINOR_NORNEFEN_EVTFE for each selected card, each
                ' linked to the contract key in U_ContractID.
                For i = 0 To oGrid.DataTable.Rows.SelectedRows.Count - 1
                    _SqlStr += CStr(oGrid.DataTable.GetValue(0, oGrid.DataTable.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & ","
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE pour " & oGrid.DataTable.GetValue(0, oGrid.DataTable.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString, 4)
                    ' Code and name are both computed inside the INSERT...SELECT as the largest
                    ' numeric code plus one, for example 41 becomes "42"; on an empty table
                    ' coalesce yields "0".
                    _SqlStr = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID)" & _
          " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), "
                    _SqlStr &= CStr(oGrid.DataTable.GetValue(0, oGrid.DataTable.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString) & " ,"
                    _SqlStr += "'" & StrClean(frmAssistantMiseEnService_CardCode, False) & "', "
                    ' The date is stored as yyyyMMdd and the time as HHmm, so 14:05 becomes
                    ' "1405"; nature is 1, and the four labels and the second date are empty
                    ' strings.
                    _SqlStr += "'" & Format$(DateTime.Now, "yyyyMMdd") & "',"
                    _SqlStr += "'" & Format$(DateTime.Now, "HHmm") & "',"
                    _SqlStr += "1,"
                    _SqlStr += "'',"
                    _SqlStr += "'',"
                    _SqlStr += "'',"
                    _SqlStr += "'',"
                    _SqlStr += "'',"
                    ' Customer code, SAP user name and machine name pass through StrClean before
                    ' being put inside quotes in the SQL text.
                    _SqlStr += "'" & StrClean(SBOcomp.UserName, False) & "',"
                    _SqlStr += "'" & StrClean(My.Computer.Name, False) & "',"
                    ' The contract key is appended without quotes as a number, and it closes the
                    ' value list before the FROM clause.
                    _SqlStr += "" & _DocComplete.ToString()
                    _SqlStr += " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                    IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : " & _SqlStr, 6)
                    oRs.DoQuery(_SqlStr)
                    ' Called once after each insert, keeping the event in step with the rows just
                    ' written.
                    oEvent.AddLastEvtFE()

                Next


                'ajout de l'événement du contrat de Service
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                ' A single event row for the contract itself, built with the same max-plus-one
                ' code and the same value layout as the card events.
                _SqlStr = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer)" & _
                      " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _DocComplete.ToString() & ", "
                _SqlStr += "'" & StrClean(frmAssistantMiseEnService_CardCode, False) & "', "
                _SqlStr += "'" & Format$(DateTime.Now, "yyyyMMdd") & "',"
                _SqlStr += "'" & Format$(DateTime.Now, "HHmm") & "',"
                _SqlStr += "1,"
                _SqlStr += "'',"
                _SqlStr += "'',"
                _SqlStr += "'',"
                _SqlStr += "'',"
                _SqlStr += "'',"
                _SqlStr += "'" & StrClean(SBOcomp.UserName, False) & "',"
                _SqlStr += "'" & StrClean(My.Computer.Name, False) & "'"
                _SqlStr += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : " & _SqlStr, 6)
                oRs.DoQuery(_SqlStr)
                oEvent.AddLastEvtCS()
                ' CType requires each of the three event classes to convert to
                ' clsAnnulMiseEnService_generic; otherwise it throws and the Catch rolls back. The
                ' integer returned is passed on to UpdateActivity.
                _LigneTemps = CType(oEvent, clsAnnulMiseEnService_generic).Save()
                UpdateActivity(pFormUID, _LigneTemps)
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Création du contrat effectuée", 5)

                'modification de la date du contrat selon les lignes de contrat et sans reconduction
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Modification de la date du contrat", 4)

                ' The contract is reloaded as saved, its end date is set again from tDateFIN, and
                ' every line ending later is clamped, for example a line ending 15/01 under a
                ' header ending 31/12 becomes 31/12.
                oCS.GetByKey(_DocComplete)
                oCS.EndDate = IXVINOR_SBOClass.SBOTools.DStr2Date(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                For i = 0 To oCS.Lines.Count - 1
                    oCS.Lines.SetCurrentLine(i)
                    If oCS.Lines.EndDate > oCS.EndDate Then
                        oCS.Lines.EndDate = oCS.EndDate
                    End If
                Next
                ' A failure here still rolls back all prior work of this transaction, including
                ' the contract, the event rows and the saved event.
                _lRetCode = oCS.Update()
                If _lRetCode <> 0 Then
                    SBOcomp.GetLastError(_lErrCode, _sErrMsg)
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Impossible de modifier la date de fin du contrat de service ! annulation de la mise en service. Err#" & _lErrCode.ToString & ":" & _sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    oWait.Close()
                    Exit Sub
                End If
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Modification de la date du contrat effectuée", 5)

                ' On tente le coup de créer un Contract dans la table @IXVINOR_ContratService
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService", 4)
                ' IXVINOR_ContratService rows use the contract key as both Code and Name; for a
                ' request with an existing row, that row is loaded and updated in place.
                oTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                If IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "NumDemande", True) <> "" Then
                    If oTable.GetByKey(_DocComplete) Then
                        _oneUpdate = True
                    Else
                        oTable.Code = _DocComplete
                        oTable.Name = _DocComplete
                    End If
                Else
                    oTable.Code = _DocComplete
                    oTable.Name = _DocComplete
                End If
                ' One-off contracts get fixed values, unit "A" and document type "F" with the
                ' other fields empty; the other forms take alert, frequency, generation day,
                ' document type and series from the form, plus the model quotation number.
                If oForm.TypeEx = "MG2S_FAssMESP" Then
                    oTable.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                    oTable.UserFields.Fields.Item("U_AlerteDate").Value = ""
                    oTable.UserFields.Fields.Item("U_FrequQte").Value = ""
                    oTable.UserFields.Fields.Item("U_FrequUnite").Value = "A"
                    oTable.UserFields.Fields.Item("U_JourGen").Value = ""
                    oTable.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                    oTable.UserFields.Fields.Item("U_NumDevis").Value = ""
                    oTable.UserFields.Fields.Item("U_Souche").Value = ""
                Else
                    oTable.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                    oTable.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                    oTable.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                    oTable.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                    oTable.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                    oTable.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                    oTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                    oTable.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                End If

                If _oneUpdate Then
                    _lRetCode = oTable.Update()
                Else
                    _lRetCode = oTable.Add()
                End If

                If _lRetCode <> 0 Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationFE : " & SBOcomp.GetLastErrorDescription(), SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", 3)
                    oWait.Close()
                    Exit Sub
                End If

                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Ajout d'une extention du contrat dans IXVINOR_ContratService effectuée", 5)

                ' After the commit, later failures no longer undo anything;
                ' UpdateDevisModeleContractID and the printing steps run outside the transaction.
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
                UpdateDevisModeleContractID(_DocComplete)
                oWait.Close()

                'impression documentaire
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Proposition d'impression de document", 5)
                ' Parameters are reset before each use, then set according to the form type and
                ' the user's answers.
                frmSelectionModeleContrat.ResetParam()
                ' Reloaded so that CustomerCode and ContractID come from the committed contract.
                oCS.GetByKey(_DocComplete)
                frmSelectionModeleContrat.Operation = oEvent.NumOperation
                ' The one-off form asks a single question. The other two ask for the main document
                ' first, then for the direct-debit authorization, which is either loaded together
                ' (Load True) or offered alone with insID cleared when the first answer is no.
                Select Case oForm.TypeEx
                    Case "MG2S_FAssMESP"
                        If SBOapp.MessageBox("Voulez-vous générer le document ""Contrat de location ponctuelle""?", 1, "Oui", "Non") = 1 Then
                            IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Contrat de location ponctuelle)", 4)
                            frmSelectionModeleContrat.insID = ocEvent
                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "ContratLP"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = oCS.ContractID
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                    Case "MG2S_FAssMES"
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de mise en Service""?", 1, "Oui", "Non") = 1 Then
                            frmSelectionModeleContrat.insID = ocEvent
                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "Av_MiseEnServ"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                            frmSelectionModeleContrat.ContractID = oCS.ContractID
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de mise en Service & Autorisation de prélèvement)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                            Else
                                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Avenant de mise en Service)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                            IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", 4)
                            frmSelectionModeleContrat.insID = Nothing
                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                            frmSelectionModeleContrat.ContractID = oCS.ContractID
                            frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                    Case "MG2S_FAssMESE"
                        If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Contrat d'entretien""?", 1, "Oui", "Non") = 1 Then
                            frmSelectionModeleContrat.insID = ocEvent
                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                            frmSelectionModeleContrat.PrefixDoc = "ContratEnt"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                            frmSelectionModeleContrat.ContractID = oCS.ContractID
                            If SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien & Autorisation de prélèvement)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                            Else
                                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien)", 4)
                                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                            End If
                        ElseIf SBOapp.MessageBox("Voulez-vous générer le document ""Autorisation de prélèvement""?", 1, "Oui", "Non") = 1 Then
                            IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", 4)
                            frmSelectionModeleContrat.insID = Nothing
                            frmSelectionModeleContrat.CardCode = oCS.CustomerCode
                            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                            frmSelectionModeleContrat.ContractID = oCS.ContractID
                            frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                        End If
                End Select
                ' Runs after the commit, so a failure here only informs the user; the activation
                ' itself stays in place.
                If Not SBOTools.CorrectServiceContractNextKey() Then
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " & IXVINOR_SBOClass.SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    SBOapp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : Mise en service effectuée.", SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    SBOapp.MessageBox("Mise en service effectuée.")
                End If
                ' When the chOuvrCnt box is checked, the new or amended contract opens in the
                ' standard service contract form.
                If IXVINOR_SBOClass.SBOTools.GetValCheckBox(pFormUID, "chOuvrCnt") Then
                    SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_ServiceContract, "", _DocComplete)
                End If
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Fermeture de la fenêtre de l'assistant", 5)
                ' The assistant closes only after the whole flow, prompts included, has finished.
                oForm.Close()
            Catch ex As Exception
                ' The InTransaction guard stops a rollback attempt for exceptions raised after the
                ' commit, such as during the printing steps, though the rollback log line is
                ' written in every case.
                If IXVINOR_SBOClass.SBOTools.InTransaction Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                End If
                IXVINOR_SBOClass.SBOTools.AddLog("frmAssistantMiseEnService_ValidationFE : RollBack effectué", 3)
                IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationFE : " & ex.Message & ControlChars.NewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                oWait.Close()

            End Try

        Else
            ' The "(Err)" tag means the field holds an invalid value rather than no value, and it
            ' is stripped from the field name shown to the user.
            If _check.Contains("(Err)") Then
                IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Erreur : les champs ne sont pas correctement renseigné", 4)
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & _check.Replace("(Err)", ""))
                Exit Sub
            End If
            IXVINOR_SBOClass.SBOTools.AddLog("MiseEnService_ValidationFE : Erreur : la saisie est incomplète", 4)
            SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & _check)
        End If
    End Sub

End Module
