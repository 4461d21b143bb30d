' Closes the old service contract during a renewal, checks the wizard's mandatory fields, filters
' the contract choose-from-list and fills the customer on tab 4. The closing function first
' records in pSvg every element it will touch, so the saved state comes before any change. Only
' then does it terminate the contract, close its quote, update its equipment cards and insert
' event rows. The order matters because pSvg is given the state of each element before it is
' modified. The check function and the list filter depend on the form's TypeEx, so one module
' serves several wizard variants.
Imports System.Windows.Forms
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Returns False and shows a status-bar message if the internal client is empty, the contract
    ''' cannot be loaded, the update fails or any exception occurs. It returns True only after both
    ''' kinds of event row are inserted. pNewContractId is written into the equipment cards and the
    ''' event labels.
    ''' </summary>
    Public Function frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(ByVal pformUID As String, pNewContractId As String, pSvg As Object) As Boolean
        ' Holds the insID of every equipment card on the old contract's lines, so the OINS update
        ' and one event row per card can follow after the contract is terminated.
        Dim FEtoUpdate As New Collection
        Dim strSQL As String = ""
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oRecordSetBis As SAPbobsCOM.Recordset
        Dim oForm As SAPbouiCOM.Form
        Dim ErrNum_EvtFE As Integer
        Dim Err_EvtFE As String = ""
        Dim oSvcCTr As SAPbobsCOM.ServiceContracts
        Dim numContrat As String
        Dim ClientInt As String
        Try
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSetBis = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oSvcCTr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            oForm = SBOforms.Item(pformUID)

            'verification si un client interne à été fixé
            'récupération du client interne à la société utilisateur
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey(1)
            ' Row key 1 of the parameter table holds the internal client. If it is blank, the
            ' function stops before pSvg records anything or any data changes.
            ClientInt = Trim(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString)
            If ClientInt.Equals("") Then
                SBOTools.SetStatusBarMessage("NorneFen : CloseOldContrat_ISS_DEAL : Rupture du contrat impossible : Vous n'avez pas défini de client interne ! (paramétrage)", SAPbouiCOM.BoMessageTime.bmt_Long, True)
                Return False
            Else
                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : ClientInt=" & ClientInt, 4)
            End If

            ' CInt then ToString turns the data-source value into a plain integer string, so "
            ' 0042" becomes "42". A non-numeric value throws and ends in the Catch, which returns
            ' False.
            numContrat = CInt(SBOTools.GetValDataSource(pformUID, "NumContrat", True).ToString).ToString
            'Recherche si le contrat en cours fait partie d'un contrat ISS donc recherche des contrats enfants
            pSvg.AddElements(numContrat, clsAnnulation.enTypeElement.ContratDeService)

            ' Each equipment card on the contract's lines is both registered with pSvg and kept in
            ' FEtoUpdate.
            strSQL = "SELECT insID FROM CTR1 WHERE ContractID=" & numContrat
            oRecordSet.DoQuery(strSQL)
            While Not oRecordSet.EoF
                pSvg.AddElements(oRecordSet.Fields.Item("insID").Value.ToString, clsAnnulation.enTypeElement.FicheEquipement)
                FEtoUpdate.Add(oRecordSet.Fields.Item("insID").Value)
                oRecordSet.MoveNext()
            End While

            ' Every contract that shares one of those cards is registered as a service contract.
            ' This includes the current contract itself, because its own lines match the subquery.
            strSQL = "SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & numContrat & ")"
            oRecordSet.DoQuery(strSQL)
            While Not oRecordSet.EoF
                pSvg.AddElements(oRecordSet.Fields.Item("ContractID").Value.ToString, clsAnnulation.enTypeElement.ContratDeService)
                oRecordSet.MoveNext()
            End While

            If oSvcCTr.GetByKey(numContrat) = False Then
                SBOTools.SetStatusBarMessage("NorneFen : CloseOldContrat_ISS_DEAL : Impossible d'accéder au contrat de service numéro " & numContrat.ToString, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                Return False
            End If


            ' The contract is saved into pSvg after it is loaded and before its status and dates
            ' change, so the snapshot holds the values from before the termination.
            pSvg.SaveInfoCS(oSvcCTr)

            oSvcCTr.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            ' Termination falls on the day before the new start date. For example, a tDateDeb of
            ' 01/03 gives 28/02, or 29/02 in a leap year. EndDate, U_IXVINOR_FINCTR and every
            ' line's EndDate then copy this date.
            oSvcCTr.TerminationDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1)
            oSvcCTr.EndDate = oSvcCTr.TerminationDate

            oSvcCTr.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oSvcCTr.TerminationDate
            oSvcCTr.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = "-"
            For i As Integer = 0 To oSvcCTr.Lines.Count - 1
                oSvcCTr.Lines.SetCurrentLine(i)
                oSvcCTr.Lines.EndDate = oSvcCTr.EndDate
            Next i

            ' A non-zero result means the DI API rejected the update. The error code and text are
            ' shown, and nothing after this point runs.
            If oSvcCTr.Update <> 0 Then
                SBOcomp.GetLastError(ErrNum_EvtFE, Err_EvtFE)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible de rompre le contrat de service de location ! Err#" & ErrNum_EvtFE.ToString & ":" & Err_EvtFE, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Return False
            Else
                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Mise à jour terminé du contrat effectuée", 5)
            End If

            ' The quote number is looked up in the user table by contract code. CloseDevis runs
            ' only if a row exists.
            oRecordSet.DoQuery("Select U_NumDevis from [@IXVINOR_CONTRATSERVICE] where Code='" & numContrat & "'")
            If oRecordSet.EoF = False Then
                frmDevis.CloseDevis(oRecordSet.Fields.Item(0).Value.ToString, numContrat, "", -1)
            End If

            ' Label stored in the event rows, for example TypeEng "X" gives "Renouvellement DEAL
            ' X".
            Dim usrId As String = "Renouvellement DEAL " & oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx

            ' The Collection items are converted to Integer for each loop pass. One OINS update
            ' and one event row are written per equipment card.
            For Each i As Integer In FEtoUpdate
                ' Clears the two fields and stores the new contract id in RemplPar, with single
                ' quotes doubled for the SQL literal.
                oRecordSetBis.DoQuery("Update OINS set  U_IXVINOR_MotifPrl = '', U_IXVINOR_Deal='' , U_IXVINOR_RemplPar='" & pNewContractId.ToString.Replace("'", "''") & "' where insid = " & i.ToString)
                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTFE pour la FE " & i.ToString, 4)
                strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID)"
                ' Code and Name are both computed inside the INSERT ... SELECT as the highest
                ' numeric code plus one. With codes 1 to 41 the new row gets "42", and an empty
                ' table gives '0' through coalesce. Every existing code must be numeric for the
                ' cast to work.
                strSQL &= " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & i.ToString & ", "
                strSQL &= "'" & StrClean(oSvcCTr.CustomerCode, False) & "', "
                strSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                strSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
                strSQL &= "5,"
                ' U_Date1 repeats the termination date computed above, formatted as yyyyMMdd.
                ' U_Date and U_Heure take the current date and time.
                strSQL &= "'" & Format(SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1), "yyyyMMdd") & "',"
                strSQL &= "'" & StrClean(numContrat.ToString, False) & "',"
                ' In card events, Libelle1 holds the old contract number and Libelle2 holds the
                ' renewal text. The contract event below places the text in Libelle1 instead.
                strSQL &= "'" & StrClean("Matériel renouvelé sur contrat " & pNewContractId.ToString, False) & "',"
                strSQL &= "'" & StrClean(usrId, False) & "',"
                strSQL &= "'',"
                strSQL &= "'" & StrClean(SBOcomp.UserName, False) & "',"
                strSQL &= "'" & StrClean(My.Computer.Name, False) & "',"
                strSQL &= numContrat.ToString
                strSQL &= " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                SBOTools.AddLog("CloseOldContrat_ISS_DEAL : " & strSQL, 6)
                oRecordSetBis.DoQuery(strSQL)
                ' Called once after each card event insert, so pSvg is told about every row added
                ' in this loop.
                pSvg.AddLastEvtFE()
            Next

            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : Création d'un enregistrement dans IXVINOR_NORNEFEN_EVTCS pour le CS " & numContrat.ToString, 4)
            ' Same numbering rule as the card events, applied to the contract event table, with
            ' U_ContractID placed third instead of last.
            strSQL = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer)"
            strSQL &= " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & numContrat & ", "
            strSQL &= "'" & StrClean(oSvcCTr.CustomerCode, False) & "', "
            strSQL &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
            strSQL &= "'" & Format(DateTime.Now, "HHmm") & "',"
            strSQL &= "5,"
            strSQL &= "'" & Format(SBOTools.DStr2Date(SBOTools.GetValEditText(pformUID, "tDateDeb")).AddDays(-1), "yyyyMMdd") & "',"
            strSQL &= "'" & StrClean("Matériel renouvelé sur contrat " & pNewContractId.ToString, False) & "',"
            strSQL &= "'',"
            strSQL &= "'" & StrClean(usrId, False) & "',"
            strSQL &= "'',"
            strSQL &= "'" & StrClean(SBOcomp.UserName, False) & "',"
            strSQL &= "'" & StrClean(My.Computer.Name, False) & "'"
            strSQL &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"
            SBOTools.AddLog("CloseOldContrat_ISS_DEAL : " & strSQL, 6)
            oRecordSetBis.DoQuery(strSQL)
            ' Registers the single contract event row with pSvg, mirroring AddLastEvtFE.
            pSvg.AddLastEvtCS()

            Return True

        Catch ex As Exception
            ' The message and stack trace go to the status bar. Steps already committed, such as
            ' the contract update, are left as they are.
            SBOTools.SetStatusBarMessage("NorneFen : CloseOldContrat_ISS_DEAL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Vérifie un certain nombre de champs obligatoires (retourne vide si tout va bien, retourne le libellé du titre si non saisie ou saisie mauvaises)
    ''' </summary>
    Public Function frmAssistantRenouvellement_CheckSaisie(pformUid As String) As String
        ' Each entry in the chosen array has the form "itemUid:label". The first entry that fails
        ' returns its label, and String.Empty means every entry passed.
        Dim nFor As Integer = 0
        Dim sNItem As String
        Dim oItem As SAPbouiCOM.Item
        Dim Controles() As String
        Dim nTmp As Integer

        ' The form type selects the list of mandatory fields. Unknown types fall back to the
        ' default list used by MG2S_FAssREN.
        Select Case SBOforms.Item(pformUid).TypeEx

            Case "MG2S_FAssRENP"
                Controles = frmAssistantRenouvellement_Champs_Obligatoires_Ponctuelles

            Case "MG2S_FAssREN"
                Controles = frmAssistantRenouvellement_Champs_Obligatoires


            Case "MG2S_FAssRENE"
                Controles = frmAssistantRenouvellement_Champs_Obligatoires_Entretien


            Case Else
                Controles = frmAssistantRenouvellement_Champs_Obligatoires

        End Select


        For nFor = 0 To Controles.Length - 1
            ' The item uid is the text before the first colon, so every entry must contain a colon
            ' or Substring throws. The function has no Try, so that exception reaches the caller.
            sNItem = Controles(nFor).Substring(0, Controles(nFor).IndexOf(":"))
            oItem = SBOforms.Item(pformUid).Items.Item(sNItem)


            ' The first letter of the uid selects the control kind: "t" means edit text and "c"
            ' means combo box. Any other prefix is not checked.
            Select Case sNItem.Substring(0, 1).ToLower
                Case "t"
                    If (CType(oItem.Specific, SAPbouiCOM.EditText).Value.Trim = "") Then
                        Return Controles(nFor).Substring(Controles(nFor).IndexOf(":") + 1)
                    Else
                        If sNItem.Equals("tJourGen") Then
                            ' The day of month is checked only when cTermEchu is "N", and it must
                            ' parse as an integer from 1 to 31.
                            If (SBOTools.GetValComboBox(pformUid, "cTermEchu") = "N") Then
                                If (Integer.TryParse(CType(oItem.Specific, SAPbouiCOM.EditText).Value, nTmp) = False) OrElse (nTmp > 31) OrElse (nTmp < 1) Then
                                    Return Controles(nFor).Substring(Controles(nFor).IndexOf(":") + 1) & "(Err)"
                                End If
                            End If
                        End If


                        ' tFrequQte rejects non-integers, 0 and values above 12. For example, "13"
                        ' returns the label followed by "(Err)".
                        If sNItem.Equals("tFrequQte") Then
                            If (Integer.TryParse(CType(oItem.Specific, SAPbouiCOM.EditText).Value, nTmp) = False) OrElse (nTmp > 12) OrElse (nTmp = 0) Then
                                Return Controles(nFor).Substring(Controles(nFor).IndexOf(":") + 1) & "(Err)"
                            End If
                        End If

                    End If

                Case "c"
                    If (CType(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing) Then
                        Return Controles(nFor).Substring(Controles(nFor).IndexOf(":") + 1)
                    Else
                        If sNItem.Equals("cSouche") Then
                            ' A selected cSouche value is parsed with CDbl. A value of 0 returns
                            ' the plain label without "(Err)", and a non-numeric value throws.
                            If (CType(oItem.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing) OrElse (CDbl(CType(oItem.Specific, SAPbouiCOM.ComboBox).Selected.Value) = 0) Then
                                Return Controles(nFor).Substring(Controles(nFor).IndexOf(":") + 1)
                            End If
                        End If
                    End If
            End Select

        Next
        Return String.Empty

    End Function

    ''' <summary>
    ''' Replaces the conditions of the form's CFL_CTR list. Any error is reported on the status bar
    ''' and not passed to the caller.
    ''' </summary>
    Public Sub ModifConditionOnCFL(ByRef pForm As SAPbouiCOM.Form, Optional ByVal Partenaire As String = Nothing)
        Try


            Dim oConds As SAPbouiCOM.Conditions
            Dim oCond As SAPbouiCOM.Condition
            Dim oCFL As SAPbouiCOM.ChooseFromList

            oConds = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCond = oConds.Add()
            ' The tree reads ((U_TypeLoc='L' AND Status op 'A' AND CntrcType='S') AND
            ' (U_IXVINOR_CTRREN empty OR null)); the counts of 2 and 1 must stay balanced.
            oCond.BracketOpenNum = 2
            '----------------------- CONDITONS BY DEFAULT --------------------
            oCond.Alias = "U_TypeLoc"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "L"
            ' The Relationship set on a condition links it to the next condition added, so the
            ' final condition needs none.
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
            oCond = oConds.Add()
            oCond.Alias = "Status"
            ' Only the MG2S_FAssREND form lists status 'A' contracts; every other form excludes
            ' them.
            If pForm.TypeEx = "MG2S_FAssREND" Then
                oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            Else
                oCond.Operation = SAPbouiCOM.BoConditionOperation.co_NOT_EQUAL
            End If

            '   pour la duplication de contrat on recherche les contrats annulés
            oCond.CondVal = "A"
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
            oCond = oConds.Add()
            oCond.Alias = "CntrcType"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = "S"
            oCond.BracketCloseNum = 1
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND
            oCond = oConds.Add()
            oCond.BracketOpenNum = 1
            oCond.Alias = "U_IXVINOR_CTRREN"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCond.CondVal = ""
            ' The OR accepts a blank or a null U_IXVINOR_CTRREN inside the inner bracket, which is
            ' closed by the BracketCloseNum of 2 below.
            oCond.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR
            oCond = oConds.Add()
            oCond.Alias = "U_IXVINOR_CTRREN"
            oCond.Operation = SAPbouiCOM.BoConditionOperation.co_IS_NULL
            oCond.BracketCloseNum = 2

            ' SetConditions replaces any conditions already set on CFL_CTR.
            oCFL = pForm.ChooseFromLists.Item("CFL_CTR")
            oCFL.SetConditions(oConds)

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : ModifConditionOnCFL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Copies frmAssistantRenouvellement_CardCode into tCardCode. The field is enabled first so its
    ''' value can be set.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab4(pFormUID As String)


        CType(SBOforms.Item(pFormUID).Items.Item("tCardCode"), SAPbouiCOM.Item).Enabled = True
        CType(SBOforms.Item(pFormUID).Items.Item("tCardCode"), SAPbouiCOM.Item).Specific.Value = frmAssistantRenouvellement_CardCode

        If frmAssistantRenouvellement_CardCode = "" Then
            CType(SBOforms.Item(pFormUID).Items.Item("lCardName"), SAPbouiCOM.Item).Specific.Value = ""
            CType(SBOforms.Item(pFormUID).Items.Item("tCardCode"), SAPbouiCOM.Item).Enabled = True
        Else
            ' When a code is present, the field is clicked and left with Tab as a user would. It
            ' is then disabled so the customer cannot be changed on this tab.
            CType(SBOforms.Item(pFormUID).Items.Item("tCardCode"), SAPbouiCOM.Item).Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            SBOapp.SendKeys("{TAB}")
            CType(SBOforms.Item(pFormUID).Items.Item("tCardCode"), SAPbouiCOM.Item).Enabled = False
        End If
    End Sub

End Module
