' Validates the service-contract transfer wizard: it moves the selected equipment of a service
' contract to the customer chosen on the form, all inside one DI API transaction. When only some
' equipment rows are selected, the contract is first split, and every other contract sharing that
' equipment is unlinked, rebuilt so the equipment that stays behind goes into a newly added
' contract, then relinked. The cST tracking object, picked by form type, collects every touched
' contract, equipment and event and is saved just before commit to give the operation number.
' Model quotations are then duplicated or updated, or warranty dates are shifted for the warranty
' form. After commit, the quotation forms and the optional amendment-document wizard are opened.
Option Explicit On

Imports System.Windows.Forms
Imports MG2S_WordLibrary.Classes
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets
Imports System.Runtime.InteropServices.Marshal



Partial Module frmAssistantTransfert

    ''' <summary>
    ''' Runs the whole validation for the wizard form pFormUID. Every business failure after
    ''' StartTransaction shows a status-bar error, rolls the transaction back through EndTransaction
    ''' and exits. Unexpected exceptions go to the Catch block, which rolls back only when a
    ''' transaction is open.
    ''' </summary>
    Public Sub frmAssistantTransfert_DoValidationCS(ByVal pFormUID As String)

        ' Declared As Object and called late-bound, because the three tracking classes are used
        ' only through members they share. For any other form type cST stays Nothing, so the first
        ' member access at the ContractID assignment throws and lands in the Catch block before
        ' any transaction is started.
        Dim cST As Object
        Select Case SBOforms.Item(pFormUID).TypeEx
            Case "MG2S_FAssTRFW"
                cST = New clsAnnulTransfertCG_CS
            Case "MG2S_FAssTRF"
                cST = New clsAnnulTransfertLD_CS
            Case "MG2S_FAssTRFE"
                cST = New clsAnnulTransfertCE_CS
            Case Else
                'rien à faire
        End Select


        Dim objRecordset As SAPbobsCOM.Recordset
        Dim objRecordset1 As SAPbobsCOM.Recordset
        Dim sFE As String
        Dim sContract As String
        ' colContrat, colFE and dico are the shared working sets for the later phases. colContrat
        ' holds every contract touching the moved equipment, colFE holds the moved InsIDs, and
        ' dico maps a contract ID to the Collection of its InsIDs that are not being moved.
        Dim colContrat As New Collection
        Dim colFE As New Collection
        Dim colUnLinkServiceContract As New Collection
        Dim dico As New Hashtable
        Dim objDSCTR As SAPbobsCOM.ServiceContracts
        Dim objDSNewCTR As SAPbobsCOM.ServiceContracts
        Dim objForm As SAPbouiCOM.Form
        Dim objFormItems As SAPbouiCOM.Items
        Dim sSQL As String
        Dim sOldContractID As String
        Dim sNewContractID As String
        Dim sNumDevis As String = ""
        Dim sNumeroDevisNew As String = ""
        Dim sNumDevisNew As String = ""
        Dim sCardCode As String = ""
        Dim lDevis As Integer
        Dim colListeDevisAouvrir As New Collection

        Try
            ' Two recordsets are needed because the nested loops run an inner query
            ' (objRecordset1) while the outer one (objRecordset) is still being iterated.
            objRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objRecordset1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            objDSCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            objDSNewCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            objForm = SBOforms.Item(pFormUID)
            objFormItems = objForm.Items

            'gestion des numeros de serie de la Gride
            Dim grid As SAPbouiCOM.Grid = objFormItems.Item("gSelection").Specific
            Dim gridFE As SAPbouiCOM.Grid = objFormItems.Item("gSelFe").Specific

            ''Contrat de service actuel
            sOldContractID = CStr(grid.DataTable.GetValue(0, grid.GetDataTableRowIndex(grid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            cST.ContractID = sOldContractID

            'Vérification qu'il n'y a pas un appel de service existant, lié au contrat
            If checkServicesCallsOnCS(sOldContractID.ToString) = True Then
                SBOapp.MessageBox("Validation impossible, un appel de service existe sur ce contrat")
                Exit Sub
            End If

            'Traitement de l'export seulement après la validation de la saisie
            StartTransaction("")

            ''récupération du code client dans la table "OCTR"
            objRecordset.DoQuery("Select CstMrCode from OCTR where contractID=" & sOldContractID.ToString)
            ' With no OCTR row for the contract, cST.client is simply left unset.
            If objRecordset.EoF = False Then
                cST.client = (objRecordset.Fields.Item(0).Value).ToString
            End If

            '18/06/2009
            ''Ajout des elements dans la requete
            cST.AddElements(sOldContractID, clsAnnulation.enTypeElement.ContratDeService)


            ' The inner select returns every InsID on the old contract. The outer select then
            ' returns every contract line (any contract) carrying one of those InsIDs, so cST
            ' records all contracts that share equipment with the old one.
            objRecordset.DoQuery("select ContractID, InsID from CTR1 where INSID in(select Insid from CTR1 where ContractID=" & sOldContractID.ToString & ")")
            While Not objRecordset.EoF
                cST.AddElements((objRecordset.Fields.Item(0).Value).ToString, clsAnnulation.enTypeElement.ContratDeService)
                cST.AddElements((objRecordset.Fields.Item(1).Value).ToString, clsAnnulation.enTypeElement.FicheEquipement)
                objRecordset.MoveNext()
            End While

            ' A split is needed when only part of the equipment grid is selected. For example,
            ' with 5 rows and 3 selected, 5 <> 3, so a new contract is created for the selected
            ' part. With all 5 selected, the whole old contract is transferred as is.
            If gridFE.Rows.Count <> gridFE.Rows.SelectedRows.Count Then  ''MODIF il faut scindé le contract
                ' An empty string returned here is treated as a failed split and rolled back just
                ' below.
                sNewContractID = frmAssistantTransfert_ScindeContrat(pFormUID)
                ''affectation au CST
                cST.NewContractID = sNewContractID
            Else
                ' Without a split, old and new IDs are equal, and that equality is what later
                ' branches test to tell a plain transfer from a split.
                sNewContractID = sOldContractID
            End If

            'vérification que le contrat scindé est créé
            If sNewContractID = "" Then
                SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Une erreur s'est produite lors de la génération du nouveau contrat : " & _
                SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                AddLog("frmAssistantTransfert_DoValidationCS : Rollback effectué", 3)
                Exit Sub
            End If

            'reprise du contrat pour les numéros de contrat dans le cst
            cST.AddElements(sNewContractID, clsAnnulation.enTypeElement.ContratDeService)


            'si sOldContractID <> sNewContractService : il y a eu scission d'un contrat, sinon c'est une transfert pur et simple
            If Not sOldContractID = sNewContractID Then

                AddLog("frmAssistantTransfert_DoValidationCS : Transfert partiel du contrat " & sOldContractID.ToString & ". Nouveau Contrat : " & sNewContractID.ToString, 4)

                'Récupération des données du nouveau contrat
                AddLog("frmAssistantTransfert_DoValidationCS : Mise à jour des dates du nouveau contrat " & sNewContractID.ToString, 4)

                ' Or evaluates both GetByKey calls, so both objects are loaded whenever both
                ' succeed. Either failure aborts with a rollback.
                If Not objDSNewCTR.GetByKey(sNewContractID) _
                Or Not objDSCTR.GetByKey(sOldContractID) Then
                    'Erreur lors de la récupération du nouveau contrat ou de l'ancien contrat
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Impossible de retrouver le contrat que l'on vient de créer: " & _
                       SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If

                ''MAJ des infos du nouveau contrat : ajout de la date de fin
                If objDSCTR.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular Then
                    objDSNewCTR.EndDate = objDSCTR.EndDate
                End If
                ' Every line of the new contract is forced to the header's start and end dates, so
                ' no line extends outside the header period after the split.
                For i = 0 To objDSNewCTR.Lines.Count - 1
                    'Affectation des Lignes pour le contrat de service
                    objDSNewCTR.Lines.SetCurrentLine(i)
                    objDSNewCTR.Lines.StartDate = objDSNewCTR.StartDate
                    objDSNewCTR.Lines.EndDate = objDSNewCTR.EndDate
                Next i

                '' on update le nouveau contrat de service
                If objDSNewCTR.Update <> 0 Then
                    '' Erreur lors de la mise à jour du nouveau contrat
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Impossible de modifier les dates du nouveau contrat : " & _
                       SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If

                AddLog("NorneFen : frmAssistantTransfert_DoValidationCS : Mise à jour des dates du nouveau contrat effectuée", 4)

                ''Ajout d'un evènement pour le nouveau contrat
                sCardCode = objDSCTR.CustomerCode
                AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                ' The code and name of the new event row are computed in the same statement as
                ' MAX(code as integer)+1, or '0' when the table is empty. For example, with
                ' existing codes 0 to 41 the new row gets "42". U_Nature is written as 2, U_Date1
                ' is the transfer date from DateTRF formatted yyyyMMdd, and U_Heure is the current
                ' time as HHmm.
                sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & sOldContractID.ToString & ", "
                sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "', "
                sSQL = sSQL & "'" & Format(System.DateTime.Now, "yyyyMMdd") & "',"
                sSQL = sSQL & "'" & Format(System.DateTime.Now, "HHmm") & "',"
                sSQL = sSQL & "2,"
                sSQL = sSQL & "'" & Format(CDate(objForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'',"
                sSQL = sSQL & "'" & StrClean(sCardCode, False) & "',"
                sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "',"
                sSQL = sSQL & "'" & StrClean(SBOcomp.UserName, False) & "',"
                sSQL = sSQL & "'" & StrClean(My.Computer.Name, False) & "'"
                sSQL = sSQL & " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                AddLog("frmAssistantTransfert_DoValidationCS : " & sSQL, 6)
                objRecordset.DoQuery(sSQL)

                ' Called right after each INSERT into the event table, here and in the two other
                ' event blocks.
                cST.AddLastEvtCS()

            End If
            '' récupération de la liste des fiches équipements (des nouveaux/anciens contrats)
            objRecordset.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID=" & sNewContractID.ToString)

            While Not objRecordset.EoF
                'récupération des fiches équipements
                colFE.Add(objRecordset.Fields.Item("InsID").Value, objRecordset.Fields.Item("InsID").Value)

                cST.AddElements((objRecordset.Fields.Item("InsID").Value).ToString, clsAnnulation.enTypeElement.FicheEquipement)
                ''récupération de la liste des contracts actifs sur cette fiche
                objRecordset1.DoQuery("SELECT DISTINCT ContractID FROM CTR1 WHERE InsID=" & objRecordset.Fields.Item("InsID").Value.ToString)
                While Not objRecordset1.EoF
                    cST.AddElements(objRecordset1.Fields("ContractID").Value, clsAnnulation.enTypeElement.ContratDeService)
                    If Not colContrat.Contains(objRecordset1.Fields("ContractID").Value) Then
                        colContrat.Add(objRecordset1.Fields("ContractID").Value, objRecordset1.Fields("ContractID").Value)
                    End If
                    objRecordset1.MoveNext()
                End While
                objRecordset.MoveNext()
            End While

            ' For each collected contract, equipment not in colFE stays behind and is gathered
            ' into dico. For example, if a contract covers InsIDs 10, 11 and 12 and only 10 is
            ' moved, dico(contract) ends up holding 11 and 12.
            For Each sContract In colContrat
                objRecordset.DoQuery("SELECT DISTINCT InsID FROM CTR1 WHERE ContractID=" & sContract.ToString)
                While Not objRecordset.EoF
                    If Not colFE.Contains(CStr(objRecordset.Fields(0).Value)) Then
                        cST.AddElements((objRecordset.Fields.Item(0).Value).ToString, clsAnnulation.enTypeElement.FicheEquipement)
                        Dim sColRestantes As New Collection
                        ' Hashtable.Add throws on an existing key, so an existing entry is taken
                        ' out and re-added with the extra InsID. The Collection is the same
                        ' reference, so no earlier entries are lost.
                        If dico.Contains(sContract) Then
                            sColRestantes = dico(sContract)
                            dico.Remove(sContract)
                        End If

                        sColRestantes.Add(objRecordset.Fields(0).Value, CStr(objRecordset.Fields(0).Value))
                        dico.Add(sContract, sColRestantes)
                    End If


                    objRecordset.MoveNext()
                End While

            Next


            '' Délinkage des contrats
            For Each sContract In colContrat
                If UnLinkServiceContract(sContract) Then
                    colUnLinkServiceContract.Add(sContract)
                Else
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors du délinkage du contrat " & sOldContractID.ToString & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If
            Next
            '''une fois ces contrats délinkés,
            ''MAJ des contrats : suppression des lignes transférés et ajout des nouvelles lignes
            ''récupération de la liste des contrats contenant les fiches scindées
            ''modif 29/08/208
            cST.ContratsGarantiesScindés = New Hashtable
            ' Only contracts that keep some non-moved equipment (keys of dico) get a new contract
            ' for the part that stays.
            For Each contrat As String In dico.Keys

                If objDSCTR.GetByKey(contrat) = True Then
                    ' The previous COM object is released and a fresh one requested, so the Add
                    ' below creates a new contract instead of acting on the one loaded earlier.
                    If objDSNewCTR IsNot Nothing AndAlso IsComObject(objDSNewCTR) Then ReleaseComObject(objDSNewCTR)
                    objDSNewCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                    '' Récupération des lignes conservées
                    CopyInfosOfCS(objDSCTR, objDSNewCTR)

                    sCardCode = objDSCTR.CustomerCode
                    objDSNewCTR.CustomerCode = sCardCode

                    ' The new contract is a serial-number contract, so each line is identified by
                    ' the equipment's internal serial number read from OINS.
                    objDSNewCTR.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    For Each ficheEquipement As String In dico(contrat)

                        ' Reads the equipment card row to copy its item and serial data into the
                        ' current contract line. An InsID with no OINS row is skipped silently.
                        objRecordset.DoQuery("select * from OINS where insId=" & ficheEquipement.ToString)
                        If objRecordset.EoF = False Then

                            objDSNewCTR.Lines.InternalSerialNum = CStr(objRecordset.Fields("InternalSN").Value)
                            objDSNewCTR.Lines.ItemCode = objRecordset.Fields("ItemCode").Value
                            objDSNewCTR.Lines.ItemName = objRecordset.Fields("ItemName").Value
                            objDSNewCTR.Lines.ItemGroup = objRecordset.Fields("ItemGroup").Value
                            objDSNewCTR.Lines.ManufacturerSerialNum = objRecordset.Fields("manufSN").Value

                            If objDSNewCTR.Lines.Count < dico(contrat).count Then
                                objDSNewCTR.Lines.Add()
                            End If
                        End If

                    Next

                    ''ajout d'un nouveau contrat pour la partie qui doit être conservée
                    If objDSNewCTR.Add <> 0 Then
                        ''Erreur lors de la création du nouveau contrat
                        SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors de la création du nouveau contrat de garantie : " & _
                           SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                    'modif 29/08/2008
                    cST.ContratsGarantiesScindés.add(SBOcomp.GetNewObjectKey, contrat)

                    ''Ajout d'un evènement dans la table pour le contrat désigné
                    cST.AddElements(SBOcomp.GetNewObjectKey, clsAnnulation.enTypeElement.ContratDeService)
                    AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)

                    ' Same event row as in the split case, but U_ContractID is the contract that
                    ' was split, and U_Libelle3 is that contract's own customer.
                    sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & contrat & ", "
                    sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "', "
                    sSQL = sSQL & "'" & Format(System.DateTime.Now, "yyyyMMdd") & "',"
                    sSQL = sSQL & "'" & Format(System.DateTime.Now, "HHmm") & "',"
                    sSQL = sSQL & "2,"
                    sSQL = sSQL & "'" & Format(CDate(objForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'" & StrClean(sCardCode, False) & "',"
                    sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "',"
                    sSQL = sSQL & "'" & StrClean(SBOcomp.UserName, False) & "',"
                    sSQL = sSQL & "'" & StrClean(My.Computer.Name, False) & "'"
                    sSQL = sSQL & " FROM [@IXVINOR_NORNEFEN_EVTCS]"

                    objRecordset.DoQuery(sSQL)
                    AddLog("frmAssistantTransfert_DoValidationCS : " & sSQL, 6)

                    cST.AddLastEvtCS()
                Else
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Erreur lors de la modification du contrat : contrat " & contrat & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If

            Next
            '''fin de la MAJ des contrats

            '' Mise à jour des Fiches Equipement concernés
            For Each sFE In colFE
                If Not frmAssistantTransfert_majFE(pFormUID, CInt(sFE), sNewContractID, cST) Then
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors de la mise à jour de la FE " & sFE.ToString & " : " & _
                                            SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If
            Next

            '' creation des evènements pour les ancien contrats
            For Each sContract In colContrat
                ' Every contract in colContrat, including the new one after a split, is handed to
                ' the new customer here.
                If objDSCTR.GetByKey(sContract) Then
                    sCardCode = objDSCTR.CustomerCode


                    ' SaveInfoCS is called while objDSCTR still holds the stored customer and
                    ' remarks, because the next statements overwrite them. The cast must match the
                    ' class chosen for the same TypeEx at the top.
                    Select Case objForm.TypeEx
                        Case "MG2S_FAssTRF"
                            CType(cST, clsAnnulTransfertLD_CS).SaveInfoCS(objDSCTR)
                        Case "MG2S_FAssTRFW"
                            CType(cST, clsAnnulTransfertCG_CS).SaveInfoCS(objDSCTR)
                        Case "MG2S_FAssTRFE"
                            CType(cST, clsAnnulTransfertCE_CS).SaveInfoCS(objDSCTR)
                        Case Else
                            'rien à sauvegarder
                    End Select


                    ' The contract's customer becomes the form's CardCode, and its remarks take
                    ' the text of the Nom field.
                    objDSCTR.CustomerCode = objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim
                    objDSCTR.Remarks = CType(objFormItems.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString

                    If objDSCTR.Update <> 0 Then
                        SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors de la mise à jour du contrat " & sOldContractID.ToString & " : " & _
                                               SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        AddLog("frmAssistantTransfert_ValidationCS : Rollback effectué", 3)
                        Exit Sub
                    End If

                    ' Ajout de l'historique sur le contrat designé
                    AddHistoCtr(sContract)


                    AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                    sSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & sContract.ToString & ", "
                    sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "', "
                    sSQL = sSQL & "'" & Format(System.DateTime.Now, "yyyyMMdd") & "',"
                    sSQL = sSQL & "'" & Format(System.DateTime.Now, "HHmm") & "',"
                    sSQL = sSQL & "2,"
                    sSQL = sSQL & "'" & Format(CDate(objForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'',"
                    sSQL = sSQL & "'" & StrClean(sCardCode, False) & "',"
                    sSQL = sSQL & "'" & StrClean(objForm.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim, False) & "',"
                    sSQL = sSQL & "'" & StrClean(SBOcomp.UserName, False) & "',"
                    sSQL = sSQL & "'" & StrClean(My.Computer.Name, False) & "'"
                    sSQL = sSQL & " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                    AddLog("frmAssistantTransfert_DoValidationCS : " & sSQL, 6)
                    objRecordset.DoQuery(sSQL)

                    cST.AddLastEvtCS()

                Else
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Erreur lors de la modification du contrat : contrat " & sOldContractID.ToString & " inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If
            Next

            ' Relinkage des contrats
            For Each sContract In colContrat

                ' The alert text and date typed on the form are copied into the custom contract
                ' record whose Code equals the contract ID, for every touched contract.
                objRecordset.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='" & StrClean(GetValEditText(pFormUID, "tAlerteTex"), False) & "' , " & _
                "U_AlerteDate='" & StrClean(GetValEditText(pFormUID, "tAlerteDat"), False) & "' " & _
                "where Code='" & sContract.ToString & "'")

                'si le contrat fait l'objet d'un scindage et que l'on doit le relinker manuellement :
                ''_dictionnaire qui a comme clé le contrat et qui a comme valeur la liste des fiches equip devant être tracté par le contrat
                If dico.ContainsKey(sContract.ToString) Then
                    If objDSCTR.GetByKey(sContract) Then
                        '' Récupération des infos originales du contrat à partir de la backup
                        Dim ContractToReLink As structBackupLinkServiceContract = colBackupLinkServiceContract(sContract.ToString)
                        objDSCTR.ContractType = ContractToReLink.ContractType
                        ''' Récupération des lignes conservées
                        For Each myLines In ContractToReLink.ContractLines

                            Dim LinesOfContractToReLink As structBackupLinkServiceContract_Line = myLines
                            ' The backup line is matched to its equipment card by ItemCode and
                            ' InternalSN to recover the InsID.
                            objRecordset.DoQuery("select InsID from OINS where ItemCode='" & StrClean(LinesOfContractToReLink.ItemCode, False) & "' And InternalSN='" & StrClean(LinesOfContractToReLink.InternalSerialNum, False) & "'")
                            If objRecordset.EoF = False Then
                                ' Lines whose InsID is in dico were already placed in the contract
                                ' added earlier, so only the other lines are put back on this
                                ' contract.
                                If Not CType(dico(sContract.ToString), Collection).Contains(CStr(objRecordset.Fields("InsId").Value)) Then
                                    ' A new line is appended only when the current one already has
                                    ' a serial number, so an empty first line is reused instead of
                                    ' leaving a blank line.
                                    If Not objDSCTR.Lines.InternalSerialNum = "" Then
                                        objDSCTR.Lines.Add()
                                    End If
                                    If Not LinesOfContractToReLink.InternalSerialNum = "" Then
                                        objDSCTR.Lines.InternalSerialNum = LinesOfContractToReLink.InternalSerialNum
                                        objDSCTR.Lines.ItemCode = LinesOfContractToReLink.ItemCode
                                        objDSCTR.Lines.StartDate = LinesOfContractToReLink.StartDate

                                        '' Date de terminaison
                                        If (LinesOfContractToReLink.TerminationDate <= objDSCTR.TerminationDate) Then
                                            objDSCTR.Lines.TerminationDate = LinesOfContractToReLink.TerminationDate
                                        Else
                                            objDSCTR.Lines.TerminationDate = objDSCTR.TerminationDate
                                        End If

                                        '' Date de fin
                                        If (LinesOfContractToReLink.EndDate <= objDSCTR.EndDate) Then
                                            objDSCTR.Lines.EndDate = LinesOfContractToReLink.EndDate
                                        Else
                                            objDSCTR.Lines.EndDate = objDSCTR.EndDate
                                        End If

                                    End If

                                End If

                            End If
                        Next
                        ''MAJ du contrat : suppression des lignes transférés et ajout des nouvelles lignes
                        objDSCTR.Update()
                        ' Success is judged from GetLastErrorCode rather than from the return
                        ' value of Update.
                        If SBOcomp.GetLastErrorCode = 0 Then
                            colBackupLinkServiceContract.Remove(sContract)
                            AddLog("SBOTools:ReLinkManuelServiceContract(" & sContract.ToString & ") Ok", 5)
                        Else
                            SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors du relinkage manuel du contrat " & sContract.ToString _
                            & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                    Else
                        SetStatusBarMessage("NorneFen : frmAssistantTransfert_DoValidationCS : Erreur lors du relinkage manuel du contrat " & sContract.ToString _
                        & " : contrat inaccessible.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If
                ElseIf Not ReLinkServiceContract(sContract) Then 'relinkage automatque sinon
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors du relinkage du contrat " & sContract.ToString _
                    & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If


                ' Ajout de l'historique sur les contrats délinkés
                AddHistoCtr(sContract)
            Next


            ' gestion des devis
            Dim bMrcModif = False
            Dim colDevisACloturer As New Hashtable
            ' Quotations are handled for every form type except MG2S_FAssTRFW. That warranty form
            ' instead gets its dates shifted in the Else branch.
            If Not SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssTRFW" Then
                objRecordset.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & sOldContractID)
                While Not objRecordset.EoF
                    sNumDevis = objRecordset.Fields("U_NUMDEVIS").Value

                    ' sCardCode at this point holds the customer read before the last CustomerCode
                    ' change in the update loop above, so it is the previous customer and not the
                    ' form's CardCode.
                    lDevis = GetDocEntryDevisModele(sNumDevis, CInt((objRecordset.Fields("Code").Value).ToString), sCardCode)

                    'cas ou il y a eu un scindage : duplication du devis si fermé, mise à jour si ouvert
                    If Not sOldContractID = sNewContractID Then
                        ' On a split, the model quotation is duplicated, and an empty DocEntry is
                        ' treated as failure. The duplicate's number is then written on the old
                        ' contract's record, so the old contract points to the copy while the
                        ' original quotation is updated for the new contract below.
                        Dim docEntryNew As String = DuplicateClosedQuotations_ByDocEntry(lDevis, GetSoucheDevisModele("U_Souche"), True)
                        sNumeroDevisNew = If(docEntryNew = "", "", GetDocNumDevisModele(CInt(docEntryNew)))
                        If sNumeroDevisNew = "" Then
                            SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                        If Not sNumeroDevisNew = sNumDevis Then
                            colDevisACloturer.add(docEntryNew, "ancien contrat n°" & sOldContractID)
                            objRecordset1.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(sNumeroDevisNew, False) & " WHERE Code=" & sOldContractID)
                        End If


                        ' The original quotation (lDevis) is updated with the new customer,
                        ' agency, site name, series and delivery field from the form. The returned
                        ' value is a DocEntry as a string, with an empty string meaning failure,
                        ' and its DocNum is what gets stored in U_NUMDEVIS.
                        sNumDevisNew = QuotationSuperUpdate_ByDocEntry(CStr(lDevis), objForm.DataSources.UserDataSources.Item("CardCode").Value, True, True, GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", GetValEditText(pFormUID, "Nom"), GetSoucheDevisModele("U_Souche"), True, True, "U_DEP_LIV", GetValEditText(pFormUID, "DepLiv"))
                        If Not sNumDevisNew = "" Then sNumeroDevisNew = GetDocNumDevisModele(CInt(sNumDevisNew))
                        If sNumDevisNew = "" OrElse Not UpdateQuotationLineChantierByDocEntry(CInt(sNumDevisNew)) Then
                            SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If


                        ' Hashtable.Add would throw if this DocEntry were already a key. The
                        ' market check below therefore tests ContainsKey before adding the same
                        ' key again.
                        colDevisACloturer.add(sNumDevisNew, "nouveau contrat n°" & sNewContractID)

                        objRecordset1.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(sNumeroDevisNew, False) & " WHERE Code=" & sNewContractID)
                        SBOapp.MessageBox(
                            "Le transfert du/des équipement(s) du contrat " & sOldContractID _
                            & " a généré un nouveau contrat (" & sNewContractID & "). Les devis modèles doivent être modifiés manuellement.")

                    Else 'cas où il n'y a pas eu de scindage
                        ' Without a split, only the original quotation is updated, and the
                        ' contract record (same ID as the old one) is pointed at its new number.
                        sNumDevisNew = QuotationSuperUpdate_ByDocEntry(CStr(lDevis), objForm.DataSources.UserDataSources.Item("CardCode").Value, True, True, GetValComboBox(pFormUID, "cAgence"), "U_IXVINOR_Chantier", GetValEditText(pFormUID, "Nom"), GetSoucheDevisModele("U_Souche"), True, True, "U_DEP_LIV", GetValEditText(pFormUID, "DepLiv"))
                        If sNumDevisNew = "" Then
                            SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                        sNumeroDevisNew = GetDocNumDevisModele(CInt(sNumDevisNew))
                        If sNumeroDevisNew = "" OrElse Not UpdateQuotationLineChantierByDocEntry(CInt(sNumDevisNew)) Then
                            SetStatusBarMessage("NorneFen : Erreur lors de la modification du devis associé : " & LastErrorSource & " : " & LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Exit Sub
                        End If
                        objRecordset1.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=" & StrClean(sNumeroDevisNew, False) & " WHERE Code=" & sNewContractID)
                    End If

                    Dim sMrc As String

                    ' The quotation's previous market is read before it is overwritten, so a
                    ' change can be detected. bMrcModif then triggers the price warning and the
                    ' reopening of the quotation after commit.
                    sMrc = GetSelect("Select U_Marche from OQUT where DocEntry = '" & StrClean((lDevis.ToString), False) & "'")

                    objRecordset1.DoQuery("UPDATE OQUT SET U_MARCHE='" & StrClean(GetValComboBox(pFormUID, "cMarche"), False) & "' WHERE DocEntry=" & StrClean(sNumDevisNew, False))

                    If Not GetValComboBox(pFormUID, "cMarche") = sMrc Then
                        bMrcModif = True
                        If Not colDevisACloturer.ContainsKey(sNumDevisNew) Then
                            colDevisACloturer.add(sNumDevisNew, "nouveau contrat n°" & sNewContractID)
                        End If

                    End If

                    cST.AncienDevis = sNumDevis
                    objRecordset.MoveNext()
                End While
            Else
                ''MG2S_ALRTE 20080725
                AddLog("Mise à jour du contrat de garantie : nouvelles dates", 3)
                ' Warranty form: the contract is reloaded from scratch so its dates can be moved
                ' while keeping its length. For example, a 365-day contract keeps a 365-day span
                ' counted from the new start date in tDateDeb.
                If objDSNewCTR IsNot Nothing AndAlso IsComObject(objDSNewCTR) Then ReleaseComObject(objDSNewCTR)
                objDSNewCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                If objDSNewCTR.GetByKey(CInt(sNewContractID)) Then

                    cST.ancienneDate = objDSNewCTR.StartDate

                    Dim iDiff As Integer = DateDiff(DateInterval.Day, objDSNewCTR.StartDate, objDSNewCTR.EndDate)

                    objDSNewCTR.StartDate = DStr2Date(objFormItems.Item("tDateDeb").Specific.Value)

                    objDSNewCTR.EndDate = DateAdd(DateInterval.Day, iDiff, objDSNewCTR.StartDate)


                    '' Statut : Terminated
                    If objDSNewCTR.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated Then
                        If (objDSNewCTR.TerminationDate < objDSNewCTR.StartDate) Then
                            objDSNewCTR.TerminationDate = objDSNewCTR.StartDate
                        End If
                        If (objDSNewCTR.TerminationDate > objDSNewCTR.EndDate) Then
                            objDSNewCTR.TerminationDate = objDSNewCTR.EndDate
                        End If
                    End If

                    For i = 0 To objDSNewCTR.Lines.Count - 1
                        'Affectation des Lignes pour le contrat de service
                        objDSNewCTR.Lines.SetCurrentLine(i)
                        objDSNewCTR.Lines.StartDate = objDSNewCTR.StartDate
                        objDSNewCTR.Lines.EndDate = objDSNewCTR.EndDate

                        ''---- ajout 17/03/2008
                        If (objDSNewCTR.Lines.TerminationDate > objDSNewCTR.TerminationDate) Then
                            objDSNewCTR.Lines.TerminationDate = objDSNewCTR.TerminationDate
                        End If
                        If (objDSNewCTR.Lines.EndDate > objDSNewCTR.EndDate) Then
                            objDSNewCTR.Lines.EndDate = objDSNewCTR.EndDate
                        End If
                        '' ------------- fin modif 17/03/2008
                    Next i


                    If objDSNewCTR.Update <> 0 Then
                        '' Erreur lors de la mise à jour du nouveau contrat

                        SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors de la modification du nouveau contrat de garantie : " & _
                                                SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Exit Sub
                    End If

                    AddLog("Mise à jour du contrat de garantie : effectuée", 4)
                Else
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : Erreur lors de la modification du nouveau contrat de garantie : Impossible d'accéder au contrat", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Exit Sub
                End If
            End If

            ' Save returns the operation number kept in frmAssistantTransfert_NumOp. It must run
            ' before the commit so the operation is recorded in the same transaction as the
            ' contract changes.
            frmAssistantTransfert_NumOp = cST.Save()
            UpdateActivity(pFormUID, frmAssistantTransfert_NumOp)
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")


            ''Mise à jour du numéro de contrat dans les devis modèle
            UpdateDevisModeleContractID(CInt(sNewContractID))

            ''Ouverture du devis modèle pré-rempli
            'modif cST 14/09/2009
            If Not (sNumeroDevisNew = "") AndAlso Not (sNumeroDevisNew = sNumDevis) Then
                AddLog("frmAssistantTransfert_ValidationCS : Devis " & sNumDevis & " devenu " & sNumeroDevisNew, 4)
                If bMrcModif Then
                    SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.")
                End If



                ' Finds the quotation that still has the old number and carries a contract ID, but
                ' that no contract record references by that number and contract ID any longer.
                ' Only that DocEntry is closed.
                objRecordset1.DoQuery("SELECT DocEntry, CNT.Code FROM OQUT LEFT JOIN [@IXVINOR_CONTRATSERVICE] CNT ON CNT.U_NumDevis=OQUT.DocNum AND CNT.Code=OQUT.U_IXVINOR_ContractID WHERE COALESCE(OQUT.U_IXVINOR_ContractID,'')<>'' AND CNT.Code IS NULL AND OQUT.DocNum='" & StrClean(sNumDevis, False) & "'")
                If Not objRecordset1.EoF Then
                    frmDevis.CloseDevis(sNumDevis, "", "", CInt(objRecordset1.Fields(0).Value))
                End If


                For Each Key As String In colDevisACloturer.Keys
                    ' The forms returned by OpenDevisUpdateByDocEntry are collected so the
                    ' amendment wizard can update them.
                    colListeDevisAouvrir.Add(frmDevis.OpenDevisUpdateByDocEntry(Key, colDevisACloturer(Key).ToString))
                Next

            Else
                ' Same number but a changed market: only the updated quotation is reopened so its
                ' prices can be checked.
                If Not sNumeroDevisNew = "" And bMrcModif Then
                    SBOapp.MessageBox("Le transfert de la fiche équipement a été effectué sur un marché différent. Veuillez vérifier les prix du nouveau devis modèle.")
                    colListeDevisAouvrir.Add(frmDevis.OpenDevisUpdateByDocEntry(sNumDevisNew, ""))
                Else
                    AddLog("frmAssistantTransfert_ValidationCS : Devis " & sNumDevis & " conservé", 4)
                End If

            End If

            ' Reset first so values from a previous run do not carry into the properties set
            ' below.
            frmSelectionModeleContrat.ResetParam()

            'génération des documents de type "Avenant de transfert de contrat"
            Dim iVal As Integer
            If Not SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssTRFW" Then
                ' MessageBox returns the 1-based index of the pressed button, so 1 means the first
                ' button, "Oui".
                iVal = SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Avenant de transfert de contrat""?", 1, "Oui", "Non")
                If iVal = 1 Then
                    frmSelectionModeleContrat.ListeOfFrmDevisToUpdate = colListeDevisAouvrir
                    frmSelectionModeleContrat.CardCode = CType(SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode"), SAPbouiCOM.UserDataSource).ValueEx
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_TransfertContrat"
                    frmSelectionModeleContrat.Operation = cST.NumOperation
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                    '' Recuperation de la liste des équipements

                    frmSelectionModeleContrat.insID = Nothing
                    ' The array is sized to the number of moved InsIDs and filled in colFE order.
                    ' With an empty colFE, ReDim to -1 yields a zero-length array.
                    ReDim frmSelectionModeleContrat.insID(colFE.Count - 1)
                    Dim i = 0
                    For Each sFE In colFE
                        frmSelectionModeleContrat.insID(i) = CInt(sFE)
                        i = i + 1
                    Next
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                End If

            End If

            ' The wizard form is closed only after everything succeeded, so any earlier Exit Sub
            ' leaves it open for the user.
            objForm.Close()

            SetStatusBarMessage("NorneFen : Transfert terminé.", SAPbouiCOM.BoMessageTime.bmt_Short, False)

            SBOapp.MessageBox("Transfert terminé.")

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantTransfert_ValidationCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            ' The exception may occur before StartTransaction (for example, no selected row) or
            ' after the commit, so rollback is attempted only when a transaction is still open.
            If InTransaction Then
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
        Finally
            ' The four DI API objects are released even when the Sub exits early. objDSNewCTR may
            ' have been replaced several times, and only the last instance is released here.
            If objRecordset IsNot Nothing AndAlso IsComObject(objRecordset) Then ReleaseComObject(objRecordset)
            If objRecordset1 IsNot Nothing AndAlso IsComObject(objRecordset1) Then ReleaseComObject(objRecordset1)
            If objDSCTR IsNot Nothing AndAlso IsComObject(objDSCTR) Then ReleaseComObject(objDSCTR)
            If objDSNewCTR IsNot Nothing AndAlso IsComObject(objDSNewCTR) Then ReleaseComObject(objDSNewCTR)
        End Try
    End Sub
End Module
