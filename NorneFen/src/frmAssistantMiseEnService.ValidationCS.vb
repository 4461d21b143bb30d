' Commissions a maintenance service contract from the assistant form, built from the contracts
' selected in its grid. The form type and the entered values are checked first. Then, in one DI
' API transaction, the model quotation is updated, every equipment card of the selected contracts
' goes through ModifFEetGarantie, and a new service contract is added and its end dates rewritten.
' An extension row is added to a user table and an operation record is saved, which fills
' frmAssistantMiseEnService_NumOp. Module-level fields such as frmAssistantMiseEnService_CardCode
' and the model quotation values carry state between these steps. After the commit come printing,
' the next-key correction and closing the form.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib

Partial Module frmAssistantMiseEnService

#Region "Validation"
    ''' <summary>
    ''' Precondition: the form pFormUID is open, and column 0 of its grid gSelection holds service
    ''' contract IDs, which are matched against OCTR.ContractID. The sub returns nothing. Every
    ''' failure shows a message, rolls back when a transaction is open, and exits without closing
    ''' the form, so the user can correct the input and validate again.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ValidationCS(ByVal pFormUID As String)
        Dim sErrMsg As String = ""
        Dim iErr As Integer
        Dim TypeFE As String
        Dim oSC As SAPbobsCOM.ServiceContracts
        Dim oDoc As SAPbobsCOM.Documents
        Dim oForm As SAPbouiCOM.Form
        Dim oItems As SAPbouiCOM.Items
        Dim oGrid As SAPbouiCOM.Grid
        Dim oRS As SAPbobsCOM.Recordset
        Dim sQuery As String = ""
        Dim ErrSource As String = ""
        Dim NewCode As String
        Dim Agence As String
        ' Starts empty and is resized once the lines of the new contract are known. It holds their
        ' equipment IDs and is later handed to the printing form.
        Dim insIDs() As Integer = {}
        ' Gathers what this commissioning touches: the model quotation, its previous site value,
        ' the new contract code and the event rows. At the end, Save turns it into the operation
        ' number.
        Dim oClsCE_CS As New clsAnnulMiseEnServiceCE_CS

        'Controle la saisie
        oForm = SBOforms.Item(pFormUID)
        oItems = oForm.Items
        oGrid = oItems.Item("gSelection").Specific

        'Controle le type de mise en service
        Select Case oForm.TypeEx
            ' Rental assistant types stop here. MG2S_FAssMESE only adds a log line. Any other
            ' TypeEx matches no Case and carries on to the checks below.
            Case "MG2S_FAssMES", "MG2S_FAssMESP"
                SBOTools.SetStatusBarMessage("Une mise en service d'une location ne peut pas être réalisée depuis un CS", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Exit Sub
            Case "MG2S_FAssMESE"
                AddLog("MiseEnService_ValidationCS : Debut (Entretien)", 3)
        End Select
        'Controle le remplacement ou du changement d'une FE
        If frmAssistantMiseEnService_Key Is Nothing Then
            ' Without the module-level key the assistant state cannot be relied on, so nothing is
            ' written and the user must restart the assistant.
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If
        AddLog("MiseEnService_ValidationCS : Vérification de la saisie", 4)
        ' An empty result means all checks passed. Otherwise it is a field label, suffixed with
        ' "(Err)" when the value is wrong rather than missing. The final Else branch turns it into
        ' a message.
        TypeFE = frmAssistantMiseEnService_CheckSaisie(pFormUID)
        If TypeFE = String.Empty Then
            'Vérifications validées
            Try
                'Démarre la transaction SBO
                StartTransaction()

                'Set les RecordSet
                oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' From here every DI API write belongs to the transaction just started. Each
                ' failure path calls EndTransaction with wf_RollBack before Exit Sub, so earlier
                ' writes of this run are undone with it.
                oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                'Set les FE lors du changement de la FE
                Dim oCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
                oCustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
                oSC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                'Mise a jour du devis modèle 
                AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour du devis modèle", 4)
                ' The model quotation step must succeed before anything else is written. A False
                ' result rolls back at once.
                If Not (frmAssistantMiseEnService_GenereDevisModele(pFormUID) = True) Then
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Exit Sub
                End If

                'Mise à jour du document de ventes
                oRS.DoQuery("select OQUT.DocEntry as 'docEntry', OQUT.shipToCode as 'agence' from OQUT where DocEntry=" & frmAssistantMiseEnService_DevisModele_DocEntry.ToString)
                ' When no quotation row matches, the update is skipped, Agence becomes Nothing and
                ' commissioning continues.
                If oRS.EoF = False Then
                    oDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                    ' The key is the DocEntry read back from the same row. Failing to load the
                    ' quotation is treated as fatal and rolls back.
                    If oDoc.GetByKey(oRS.Fields.Item("DocEntry").Value.ToString) Then
                        ' The current U_IXVINOR_Chantier value is captured before the next line
                        ' overwrites it with the form name. The operation record therefore keeps
                        ' the value it had before commissioning.
                        oClsCE_CS.DevisModele = oDoc.DocEntry
                        oClsCE_CS.Chantier = oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
                        oDoc.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                        ' The document and due dates are moved to the moment of commissioning.
                        oDoc.DocDate = Now()
                        oDoc.DocDueDate = Now()
                        If oDoc.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationCS (Entretien) : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                            Exit Sub
                        Else
                            AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour du devis modèle effectuée", 4)
                        End If
                    Else
                        'Impossible d'acceder au doc, call du service
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationCS (Entretien) : Impossible de modifier le devis modèles : Devis inaccessible", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        AddLog("frmAssistantMiseEnService_ValidationCS (Entretien) : RollBack effectué", 3)
                        Exit Sub
                    End If

                    ' Set du code de l'agence au niveau de l'entete du contrat de service
                    If oRS.Fields.Item("agence").Value.ToString <> "" Then
                        Agence = oRS.Fields.Item("agence").Value.ToString
                    Else
                        Agence = Nothing
                    End If
                Else
                    Agence = Nothing
                End If

                'Mise à jour de la (des) FE et du contrat de garantie
                AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour de la (des) FE et du contrat de garantie ", 4)

                ' Lists every equipment card attached through CTR1 to any selected contract. With
                ' contracts 12 and 15 selected, the loop appends "12," and "15,". The Substring
                ' then drops the trailing comma, giving "in (12,15)". With no row selected, the
                ' character removed is the opening parenthesis itself, so the IN list is no longer
                ' valid SQL.
                sQuery = "SELECT OINS.insID, OINS.internalSN " & _
                         "FROM OCTR " & _
                         "INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID " & _
                         "INNER JOIN OINS ON OINS.InsID=CTR1.InsID " & _
                         "WHERE OCTR.ContractID in ("
                ' GetDataTableRowIndex maps a selected visual row to its data table row, so
                ' sorting the grid does not change which contract ID is read.
                For cpt2 As Integer = 0 To oGrid.Rows.SelectedRows.Count - 1
                    sQuery = sQuery & oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(cpt2, BoOrderType.ot_RowOrder))).ToString & ","
                Next
                sQuery = sQuery.Substring(0, sQuery.Length - 1) & ")"
                AddLog(sQuery, 6)

                oRS.DoQuery(sQuery)
                While oRS.EoF = False
                    ' Runs once per equipment card with the agency and the operation container. A
                    ' False result rolls back the whole commissioning, with a message built from
                    ' SBOTools.LastErrorString and LastErrorSource.
                    If Not ModifFEetGarantie(pFormUID, oRS.Fields.Item("insID").Value, Agence, oClsCE_CS) Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationCS (Entretien) : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        AddLog("frmAssistantMiseEnService_ValidationCS (Entretien) : RollBack effectué", 3)
                        Exit Sub
                    Else
                        AddLog("MiseEnService_ValidationCS (Entretien) : Mise à jour de la FE et du contrat de garantie pour " & oRS.Fields.Item("insID").Value.ToString, 5)
                    End If
                    oRS.MoveNext()
                End While

                'Création du contrat de service 
                AddLog("MiseEnService_ValidationCS : Creation du contrat de service (Entretien)", 4)

                ' A fresh ServiceContracts object holds the new contract. It replaces the one
                ' obtained before the transaction work began.
                oSC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

                ' The header comes from the form's data sources and edit texts. tDateFIN is read
                ' three times, so EndDate, U_IXVINOR_FININIT and U_IXVINOR_FINCTR start out equal.
                oSC.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                oSC.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular
                oSC.Status = SAPbobsCOM.BoSvcContractStatus.scs_Approved
                oSC.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                oSC.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                'Ajout u_IXVINOR_FINCTR
                oSC.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                oSC.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                oSC.CustomerCode = frmAssistantMiseEnService_CardCode
                oSC.Remarks = CType(oItems.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString
                oSC.UserFields.Fields.Item("U_MG2S_TermEchu").Value = SBOTools.GetValDataSource(pFormUID, "TermEchu", True)
                ' The RIB and RUM values from the form are handed to SaveRIBData, together with
                ' the contract object being built.
                SaveRIBData(oSC, SBOTools.GetValDataSource(pFormUID, "RIB", True), SBOTools.GetValDataSource(pFormUID, "RUM", True))
                oSC.UserFields.Fields.Item("U_TypeLoc").Value = SBOTools.GetValDataSource(pFormUID, "TypeLoc", True)
                ' An owner is set only when a value other than 0 is selected. Otherwise the
                ' contract keeps its default owner.
                If CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected IsNot Nothing AndAlso CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value <> 0 Then
                    oSC.Owner = CType(oForm.Items.Item("cOwner").Specific, SAPbouiCOM.ComboBox).Selected.Value
                End If

                'Ajout des fiches équipements 
                AddLog("MiseEnService_ValidationCS : Ajout des fiches équipements", 4)
                ' Uses the same join as the first query, plus item and item group. It is narrowed
                ' below to some item groups, so the new contract may get fewer lines than the
                ' number of cards updated above.
                sQuery = "SELECT OINS.insID, OINS.internalSN, OINS.ItemCode, OINS.ItemName, OINS.ItemGroup, OINS.manufSN   " & _
                         "FROM OCTR " & _
                         "INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID " & _
                         "INNER JOIN OINS ON OINS.InsID=CTR1.InsID " & _
                         "INNER JOIN OITM ON OITM.ItemCode=OINS.ItemCode " & _
                         "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod " & _
                         "WHERE OCTR.ContractID in ("
                For cpt2 As Integer = 0 To CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count - 1
                    sQuery = sQuery & CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(cpt2, BoOrderType.ot_RowOrder)).ToString & ","
                Next
                sQuery = sQuery.Substring(0, sQuery.Length - 1) & ")"
                ' This filter is appended after the closing parenthesis, so it is ANDed with the
                ' contract list. Only equipment whose group name starts with A, IMO or OCC becomes
                ' a contract line.
                sQuery &= " AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')"
                AddLog(sQuery, 6)

                oRS.DoQuery(sQuery)

                ' ReDim takes an upper bound, not a size. With 3 rows, insIDs gets indices 0 to 3,
                ' and cpt ends at 3. cpt, not the array length, limits the event loop below.
                ReDim insIDs(oRS.RecordCount)
                Dim cpt As Integer = 0
                ' The lines collection starts with one current line. Each record is written into
                ' it, and Add is called only when another record follows, so no blank line is
                ' added after the last one. If the query returns no rows, the contract gets no
                ' lines.
                While oRS.EoF = False
                    oSC.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                    oSC.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                    oSC.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                    oSC.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                    oSC.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value
                    insIDs(cpt) = oRS.Fields.Item("InsID").Value
                    cpt += 1
                    oRS.MoveNext()
                    If oRS.EoF = False Then
                        oSC.Lines.Add()
                    End If
                End While

                'Mofifie le mode de paiement
                If frmAssistantMiseEnService_DevisModele_PeyMethod = "PRE ENC" Then
                    oSC.UserFields.Fields.Item("U_AUTO_PRELVT").Value = "0"
                End If


                'Set les données UDF spéciales CS (venant d'un CE)
                Call frmAssistantMiseEnService_SetCSUserFields(pFormUID, oSC)

                If oSC.Add <> 0 Then
                    ' GetLastError fills iErr and sErrMsg for the message. The whole commissioning
                    ' is then rolled back.
                    SBOCOmp.GetLastError(iErr, sErrMsg)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de créer le contrat de service d'entretien ! Err#" & iErr.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", 3)
                    Exit Sub
                Else
                    ' GetNewObjectKey returns the key of the contract just added. That key is used
                    ' for the history, the event rows, the extension row, the reload and opening
                    ' the form.
                    NewCode = SBOCOmp.GetNewObjectKey
                    'Mise à jour du code du contract de service dans la table de Historique Contrat Service 
                    AddHistoCtr(NewCode)
                    oClsCE_CS.ColNewCS.Add(NewCode, Nothing, Nothing, Nothing)
                    ' Writes one FE event per equipment ID placed on the new contract (cpt rows).
                    ' Cards updated above but filtered out of the lines get no event here.
                    For i As Integer = 0 To cpt - 1
                        AddLog("MiseEnService_ValidationCS : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE", 4)

                        ' Code and Name are computed inside the INSERT…SELECT as the largest
                        ' numeric code plus one. With codes "7" and "12", both become "13". On an
                        ' empty table, max is NULL, so coalesce yields '0'. U_Nature is 1, U_Date
                        ' is yyyyMMdd, and U_Heure is HHmm (14:05 gives "1405"). The four labels
                        ' and U_Date1 are empty strings, and U_ContractID is the new key unquoted.
                        sQuery = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] " &
                        "([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " &
                         "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & insIDs(i).ToString & ", "
                        ' Text values go through Objets.StrClean before being placed between
                        ' quotes. The numeric insID and contract key are concatenated without
                        ' quotes.
                        sQuery = sQuery & "'" & Objets.StrClean(frmAssistantMiseEnService_CardCode) & "', "
                        sQuery = sQuery & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                        sQuery = sQuery & "'" & Format(Date.Now, "HHmm") & "',"
                        sQuery = sQuery & "1,"
                        sQuery = sQuery & "'',"
                        sQuery = sQuery & "'',"
                        sQuery = sQuery & "'',"
                        sQuery = sQuery & "'',"
                        sQuery = sQuery & "'',"
                        sQuery = sQuery & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                        sQuery = sQuery & "'" & Objets.StrClean(My.Computer.Name) & "',"
                        sQuery = sQuery & NewCode.ToString
                        sQuery = sQuery & " FROM [@IXVINOR_NORNEFEN_EVTFE]"

                        AddLog("MiseEnService_ValidationCS : " & sQuery, 6)
                        oRS.DoQuery(sQuery)
                        'Ajout de l'Evenement FE dans la clsCE_CS
                        oClsCE_CS.AddLastEvtFE()
                    Next

                    AddLog("MiseEnService_ValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                    ' Writes one CS event for the new contract with the same code scheme and the
                    ' same fixed values. Here the contract key fills U_ContractID, the third
                    ' column, and no ID ends the list.
                    sQuery = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] " &
                    "([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) " &
                     "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NewCode.ToString & ", "
                    sQuery = sQuery & "'" & Objets.StrClean(frmAssistantMiseEnService_CardCode) & "', "
                    sQuery = sQuery & "'" & Format(Date.Now, "yyyyMMdd") & "',"
                    sQuery = sQuery & "'" & Format(Date.Now, "HHmm") & "',"
                    sQuery = sQuery & "1,"
                    sQuery = sQuery & "'',"
                    sQuery = sQuery & "'',"
                    sQuery = sQuery & "'',"
                    sQuery = sQuery & "'',"
                    sQuery = sQuery & "'',"
                    sQuery = sQuery & "'" & Objets.StrClean(SBOcomp.UserName) & "',"
                    sQuery = sQuery & "'" & Objets.StrClean(My.Computer.Name) & "'"
                    sQuery = sQuery & " FROM [@IXVINOR_NORNEFEN_EVTCS]"

                    AddLog("MiseEnService_ValidationCS : " & sQuery, 6)
                    oRS.DoQuery(sQuery)
                    'Ajout de l'Evenement CS dans la clsCE_CS
                    oClsCE_CS.AddLastEvtCS()
                End If
                AddLog("MiseEnService_ValidationCS : Création du contrat effectuée", 5)
                'Mise à jour de la date de fin du contrat
                ' Bug DI Api
                AddLog("MiseEnService_ValidationCS : Modification de la date du contrat (Bug DI API)", 4)

                ' The contract is reloaded from the database and its end date rewritten. Any line
                ' ending after the header end date is clipped to it. For example, a line ending a
                ' year past the header is set back to the header date, and a line ending earlier
                ' is left unchanged.
                oSC.GetByKey(NewCode)
                oSC.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                For i As Integer = 0 To oSC.Lines.Count - 1
                    oSC.Lines.SetCurrentLine(i)
                    If oSC.Lines.EndDate > oSC.EndDate Then
                        oSC.Lines.EndDate = oSC.EndDate
                    End If
                Next

                ' A failed second save undoes the contract creation and everything before it.
                ' Nothing written in this run remains.
                If oSC.Update <> 0 Then
                    SBOCOmp.GetLastError(iErr, sErrMsg)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de mettre à jour la date de fin du contrat, annulation de la mise en service ! Err#" & iErr.ToString & ":" & sErrMsg, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", 3)
                    Exit Sub
                End If
                AddLog("MiseEnService_ValidationCS : Modification du contrat effectuée", 5)

                'Création de l'extension SBO / ContractService 
                AddLog("MiseEnService_ValidationCS : Ajout d'une extention de contrat dans IXVINOR_ContratService", 4)
                ' Adds one row per new contract, with Code and Name both set to the contract key.
                ' The row holds the alert, the frequency, the generation day, the document type,
                ' the numbering series and the model quotation DocNum. If Add fails, for example
                ' because a row with this code already exists, everything rolls back.
                Dim oUserTable As SAPbobsCOM.UserTable
                oUserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                oUserTable.Code = NewCode
                oUserTable.Name = NewCode
                oUserTable.UserFields.Fields.Item("U_AlerteTxt").Value = SBOTools.GetValEditText(pFormUID, "tAlerteTex")
                ' The alert date is read as text and converted by DStr2Date, like the contract
                ' dates.
                oUserTable.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tAlerteDat"))
                oUserTable.UserFields.Fields.Item("U_FrequQte").Value = SBOTools.GetValEditText(pFormUID, "tFrequQte")
                oUserTable.UserFields.Fields.Item("U_FrequUnite").Value = SBOTools.GetValComboBox(pFormUID, "cFrequUnit")
                oUserTable.UserFields.Fields.Item("U_JourGen").Value = SBOTools.GetValEditText(pFormUID, "tJourGen")
                oUserTable.UserFields.Fields.Item("U_TypeDoc").Value = SBOTools.GetValComboBox(pFormUID, "cTypeDoc")
                oUserTable.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantMiseEnService_DevisModele_DocNum.ToString
                oUserTable.UserFields.Fields.Item("U_Souche").Value = SBOTools.GetValComboBox(pFormUID, "cSouche")
                If oUserTable.Add <> 0 Then
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationCS : " & SBOCOmp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", 3)
                    Exit Sub
                End If
                AddLog("MiseEnService_ValidationCS : Ajout d'une extention de contrat dans IXVINOR_ContratService effectuée", 5)

                'Create a last CE_CES object container
                frmAssistantMiseEnService_NumOp = oClsCE_CS.Save()

                'MAJ Activités
                UpdateActivity(pFormUID, frmAssistantMiseEnService_NumOp)

                ' Save and UpdateActivity run inside the transaction. Everything after this commit
                ' is not undone by a later failure: the quotation's contract field, printing and
                ' the next-key correction.
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

                'Maj champ UDF Contrat de servise dans document devis modele 
                UpdateDevisModeleContractID(NewCode)
                'Propositions d'impression
                AddLog("MiseEnService_ValidationCS : Proposition d'impression de document", 5)
                ' Clears the printing form's previous parameters before this run sets its own.
                frmSelectionModeleContrat.ResetParam()
                'Charge contractService
                oSC.GetByKey(NewCode)
                'Charge CE_CES clsCE_CS
                frmSelectionModeleContrat.Operation = oClsCE_CS.NumOperation

                'Vérifie si c'est un entretien ou une location
                If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) " & """" & "Contrat d'entretien" & """" & "?", 1, "Oui", "Non") = 1 Then
                    'Cas du contrat d'entretien
                    frmSelectionModeleContrat.insID = insIDs
                    ' Maintenance contract path: all equipment IDs, the Avenant model type and the
                    ' ContratEnt prefix. A second question decides whether the direct debit
                    ' authorisation is produced in the same load (True).
                    frmSelectionModeleContrat.CardCode = oSC.CustomerCode
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "ContratEnt"
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                    frmSelectionModeleContrat.ContractID = oSC.ContractID

                    'Edition autorisation de prélèvement 
                    If SBOapp.MessageBox("Voulez-vous générer le document " & """" & "Autorisation de prélèvement" & """" & "?", 1, "Oui", "Non") = 1 Then
                        AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien & Autorisation de prélèvement)", 4)
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
                    Else
                        AddLog("MiseEnService_ValidationFE :  Impression de document (Contrat d'entretien)", 4)
                        frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                    End If
                ElseIf SBOapp.MessageBox("Voulez-vous générer le document " & """" & "Autorisation de prélèvement" & """" & "?", 1, "Oui", "Non") = 1 Then
                    'Cas de l'autorisation de prélèvement
                    AddLog("MiseEnService_ValidationFE : Impression de document (Autorisation de prélèvement)", 4)
                    ' Authorisation-only path, reached when the contract question is declined. No
                    ' equipment IDs are passed, and the load gets False.
                    frmSelectionModeleContrat.insID = Nothing
                    frmSelectionModeleContrat.CardCode = oSC.CustomerCode
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.AutorisationDePrelevement
                    frmSelectionModeleContrat.ContractID = oSC.ContractID
                    frmSelectionModeleContrat.PrefixDoc = "AutorisPrelev"
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'autorisation de prélèvement"
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                End If

                AddLog("MiseEnService_ValidationCS : Corrige le prochain numéro de contrat de service", 5)
                ' Runs after the commit, so a failure here is only reported. The new contract and
                ' its records stay in place.
                If SBOTools.CorrectServiceContractNextKey() = False Then
                    SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                    SBOApp.MessageBox("La mise en service a été effectuée, mais la correction des appels de service a échouée. Merci de contacter votre support.")
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : Mise en service effectuée.")
                    SBOApp.MessageBox("Mise en service effectuée.")
                End If

                ' When chOuvrCnt is checked, the standard service contract form opens on the new
                ' key.
                If SBOTools.GetValCheckBox(pFormUID, "chOuvrCnt") Then
                    SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_ServiceContract, "", NewCode)
                End If

                AddLog("MiseEnService_ValidationCS : Fermeture de la fenêtre de l'assistant", 5)
                ' The assistant closes only on this success path. Validation errors and rollbacks
                ' leave it open.
                oForm.Close()
            Catch ex As Exception
                'Si erreur 
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_ValidationCS : " & ex.Message & vbCrLf & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                ' An exception may arise before StartTransaction or after the commit. Rolling back
                ' only when a transaction is open avoids ending one that does not exist.
                If SBOTools.InTransaction = True Then
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                End If
                AddLog("frmAssistantMiseEnService_ValidationCS : RollBack effectué", 3)
            End Try
        Else
            'Verification non validee

            If TypeFE.Contains("(Err)") Then
                Dim sMessage As String
                ' Removing "(Err)" leaves the field label returned by CheckSaisie. The message
                ' then names the field whose value is incorrect.
                sMessage = "Veuillez renseigner une information correcte dans le champ " & TypeFE.Replace("(Err)", "")
                SBOapp.MessageBox(sMessage)
                AddLog("MiseEnService_ValidationCS : Erreur : les champs ne sont pas correctement renseigné", 4)
            Else
                ' Here the label names a field that is still empty, so the user is asked to fill
                ' it in.
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & TypeFE)
                AddLog("MiseEnService_ValidationCS : Erreur : la saisie est incomplète", 4)
            End If

        End If

    End Sub
#End Region

End Module
