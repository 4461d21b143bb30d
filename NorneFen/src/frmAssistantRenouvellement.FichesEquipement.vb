' Supports a renewal assistant form. It fills the form's contract-template and owner combos, turns
' the rows selected in its grid into a list of equipment card IDs, and rewrites those cards and
' their service contracts for a new customer and site. FindFE stores the card IDs it finds in
' frmAssistantRenouvellement_colListeFE and shows a summary in tInfos. ModifFEetGarantie then
' edits one card at a time through frmAssistantRenouvellement_Maj_FE. Each edited card or contract
' is first registered and snapshotted in pSvg, which must be a clsAnnulMiseEnService_generic, and
' the new customer comes from the module-level frmAssistantRenouvellement_CardCode.
Imports System.Windows.Forms
Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Fills cModeleCon with the names of non-deleted contract templates, filtered on U_TypeLoc by
    ''' the form's TypeEx: 'L' for the two base forms, 'C' or 'P' for the P form, and NULL or any
    ''' other value for the E form. Errors only reach the status bar.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadModeles(pFormUID As String)

        Try

            Dim strSQL As String
            Dim oRS As SAPbobsCOM.Recordset
            Dim oCbModeleCon As SAPbouiCOM.ComboBox

            Select Case SBOforms.Item(pFormUID).TypeEx
                Case "MG2S_FAssREN", "MG2S_FAssREND"
                    strSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and U_TypeLoc='L'"
                Case "MG2S_FAssRENP"
                    strSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"
                Case "MG2S_FAssRENE"
                    strSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc IS NULL OR (U_TypeLoc<>'C' and U_TypeLoc<>'L' and U_TypeLoc<>'P'))"
                Case Else
                    strSQL = "SELECT 'Type de form invalide'"
            End Select

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery(strSQL)

            oCbModeleCon = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            ' Removing index 0 until the count reaches zero empties the list whatever its size,
            ' because each removal shifts the remaining entries down.
            While oCbModeleCon.ValidValues.Count > 0
                oCbModeleCon.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While

            While Not oRS.EoF
                ' The template name serves as both value and description, so the selected value is
                ' the name itself.
                oCbModeleCon.ValidValues.Add(oRS.Fields.Item("TmpltName").Value.ToString, oRS.Fields.Item("TmpltName").Value.ToString)
                oRS.MoveNext()
            End While

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Fills cOwner with every user in OUSR, keyed by INTERNAL_K and shown by U_NAME, after
    ''' emptying the combo with the same index-0 loop.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadUsers(pFormUID As String)

        Try

            Dim strSQL As String
            Dim oRS As SAPbobsCOM.Recordset
            Dim oCbOwner As SAPbouiCOM.ComboBox

            'chargement de la combo liste des utilisateurs 
            strSQL = "SELECT INTERNAL_K, U_NAME FROM OUSR"

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery(strSQL)

            oCbOwner = SBOforms.Item(pFormUID).Items.Item("cOwner").Specific
            'vider la combo
            While oCbOwner.ValidValues.Count > 0
                oCbOwner.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            ' Key 0 comes first and stands for the logged-in user. Real users follow with their
            ' internal keys as values.
            oCbOwner.ValidValues.Add(0, "(utilisateur connecté)")

            While Not oRS.EoF
                oCbOwner.ValidValues.Add(oRS.Fields.Item("INTERNAL_K").Value.ToString, oRS.Fields.Item("U_NAME").Value.ToString)
                oRS.MoveNext()
            End While

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_LoadUsers : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds frmAssistantRenouvellement_colListeFE from the rows selected in gSelection. It
    ''' reads column 0 of each row through GetDataTableRowIndex, so sorting the grid does not change
    ''' which data row is read. frmAssistantRenouvellement_TypeDocSource decides what column 0
    ''' holds: card IDs for E, document entries for L, contract IDs for C. Returns True after
    ''' writing one GetInfosFE line per card into tInfos and showing tInfosItem. Returns False when
    ''' nothing matched or on error.
    ''' </summary>
    Public Function frmAssistantRenouvellement_FindFE(pFormUID As String)

        Dim oRS As SAPbobsCOM.Recordset
        Dim strInfos As String = ""
        Dim strSQL As String = ""
        Dim strInsID As String

        Try

            oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim oMatrix As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

            ' Cleared first, so a False return never leaves cards from an earlier search in the
            ' list.
            frmAssistantRenouvellement_colListeFE.Clear()

            Select Case frmAssistantRenouvellement_TypeDocSource
                Case "E"
                    For i As Integer = 0 To oMatrix.Rows.SelectedRows.Count() - 1
                        strInsID = oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oMatrix.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                        strInfos = strInfos & GetInfosFE(strInsID) & vbCrLf
                        frmAssistantRenouvellement_colListeFE.Add(strInsID)
                    Next

                Case "L"
                    ' Cards are matched on the pair of item code and internal serial, joined with
                    ' '@*@' into one string so that IN can compare pairs. The serial rows come
                    ' from SRI1 lines with BaseType 15 whose BaseEntry is one of the selected
                    ' keys.
                    strSQL = "SELECT insID, internalSN FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial WHERE (SRI1.BaseType = 15) AND SRI1.BaseEntry in ( "
                    For i As Integer = 0 To oMatrix.Rows.SelectedRows.Count() - 1
                        ' Each key is forced through CInt before it is concatenated, and a comma
                        ' follows every key.
                        strSQL = strSQL & CInt(oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oMatrix.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))).ToString & ","
                    Next
                    ' Substring drops the last comma before both parentheses are closed. With keys
                    ' 12 and 15, the tail becomes "IN ( 12,15))".
                    oRS.DoQuery(strSQL.Substring(0, strSQL.Length - 1) & "))")

                    If oRS.EoF Then
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de trouver une fiche équipement associée au BL selectionné.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Return False
                    End If

                    While Not oRS.EoF
                        strInsID = oRS.Fields.Item("insId").Value.ToString
                        strInfos = strInfos & GetInfosFE(strInsID) & vbCrLf
                        frmAssistantRenouvellement_colListeFE.Add(strInsID)
                        oRS.MoveNext()
                    End While

                Case "C"
                    ' Cards are found through the CTR1 lines of the selected contracts, so a card
                    ' listed on several selected contracts is added once per contract.
                    strSQL = "SELECT OINS.insID, OINS.internalSN FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE OCTR.ContractID IN ( "
                    For i As Integer = 0 To oMatrix.Rows.SelectedRows.Count() - 1
                        strSQL = strSQL & CInt(oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oMatrix.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))).ToString & ","
                    Next
                    ' Same trailing-comma trim as the L branch, but only one parenthesis is closed
                    ' because there is no subquery.
                    strSQL = strSQL.Substring(0, strSQL.Length - 1) & ")"
                    oRS.DoQuery(strSQL)

                    If oRS.EoF Then
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de trouver une fiche équipement associée au contrat selectionné.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        Return False
                    End If

                    While Not oRS.EoF
                        strInsID = oRS.Fields.Item("insId").Value
                        strInfos = strInfos & GetInfosFE(strInsID) & vbCrLf
                        frmAssistantRenouvellement_colListeFE.Add(strInsID)
                        oRS.MoveNext()
                    End While
            End Select

            tInfos.Value = strInfos
            tInfosItem.Visible = True
            Return True

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_FindFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Prepares pFE for the renewal but does not save it; the caller must call Update. Returns 0 on
    ''' success. Returns -1 when the replaced card cannot be loaded or updated, and pFE may by then
    ''' already hold its new values.
    ''' </summary>
    Public Function frmAssistantRenouvellement_Maj_FE(pFormUID As String, ByRef pFE As SAPbobsCOM.CustomerEquipmentCards, strAgence As String, pSvg As Object, pInsID As Integer, pOldInsId As Integer) As Integer

        Dim mtClass = CType(pSvg, clsAnnulMiseEnService_generic)
        ' The card is registered and snapshotted before any field changes, so the undo object
        ' keeps its previous state.
        mtClass.AddElements(pInsID, NorneFen.clsAnnulation.enTypeElement.FicheEquipement)
        mtClass.SaveInfoFE(pInsID, pFE)

        If frmAssistantRenouvellement_CardCode.Trim <> "" Then
            pFE.CustomerCode = frmAssistantRenouvellement_CardCode
        End If

        ' Keeps a site history by prepending the current install location, separated by a carriage
        ' return, unless the history already starts with it. Example: location "Site A" with
        ' history "Site B" gives "Site A" CR "Site B", and a second run leaves it unchanged.
        If Not pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value.ToString.StartsWith(pFE.InstallLocation) Then
            pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = pFE.InstallLocation + vbCr + pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
        End If

        ' The new site name and address come from the form's edit texts. They overwrite the card
        ' only after the old location has been saved into the history.
        pFE.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
        pFE.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
        pFE.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
        pFE.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
        pFE.City = SBOTools.GetValEditText(pFormUID, "tVille")
        pFE.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")

        ' -1 is the default value passed by ModifFEetGarantie and means there is no replaced card.
        If pOldInsId <> -1 Then
            Dim pOldFE As SAPbobsCOM.CustomerEquipmentCards
            pOldFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            If pOldFE.GetByKey(pOldInsId) Then
                mtClass.AddElements(pOldInsId, NorneFen.clsAnnulation.enTypeElement.FicheEquipement)
                mtClass.SaveInfoFE(pOldInsId, pOldFE)
                ' Links the two cards both ways: the new card points to the replaced one, and the
                ' replaced one to the new card. Only the replaced card is saved here.
                pFE.ReplaceSN = pOldInsId
                pFE.UserFields.Fields.Item("U_IXVINOR_Deal").Value = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx
                pOldFE.ReplacedBySN = pInsID
                If pOldFE.Update <> 0 Then
                    Return -1
                End If
            Else
                Return -1
            End If
        End If

        pFE.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
        ' A combo value that differs from the stored market is copied over. When the two are equal
        ' and both empty, the field is set to null instead of an empty string.
        If pFE.UserFields.Fields.Item("U_MARCHE").Value.ToString <> SBOTools.GetValComboBox(pFormUID, "cMarche") Then
            pFE.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
        ElseIf SBOTools.GetValComboBox(pFormUID, "cMarche") = "" Then
            pFE.UserFields.Fields.Item("U_MARCHE").SetNullValue()
        End If
        ' Nothing leaves the agency untouched, whereas an empty string would still overwrite it.
        If strAgence IsNot Nothing Then
            pFE.UserFields.Fields.Item("U_IXVINOR_Agence").Value = strAgence
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Moves card pinsID, and every card sharing its service contracts, to
    ''' frmAssistantRenouvellement_CardCode. Returns False if unlinking, loading, preparing,
    ''' updating or relinking the main card fails. Failures on the other contracts and cards only
    ''' show a status bar message and do not change the result.
    ''' </summary>
    Function ModifFEetGarantie(pFormUID As String, pinsID As Integer, strAgence As String, pSvg As Object, Optional pOldInsId As Integer = -1) As Boolean
        Dim listeContrats As Collection
        Dim ListeFE As Collection

        listeContrats = New Collection
        ListeFE = New Collection
        Dim oCardEq As SAPbobsCOM.CustomerEquipmentCards
        Dim oContrat As SAPbobsCOM.ServiceContracts
        oCardEq = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        oContrat = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        Dim oRS As SAPbobsCOM.Recordset
        Dim oRS_FE As SAPbobsCOM.Recordset

        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRS_FE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim mtClass = CType(pSvg, clsAnnulMiseEnService_generic)

        'récupérer les contrats (ainsi que les FE associées) à modifier
        oRS.DoQuery("SELECT OCTR.ContractID AS NumContrat FROM OCTR LEFT JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE insID=" & pinsID.ToString)
        ' For each contract on the card, all of its cards are collected. ListeFE therefore also
        ' contains pinsID, which is loaded and saved again in the last loop, and a card on two
        ' contracts is listed twice.
        While Not oRS.EoF
            listeContrats.Add(oRS.Fields.Item(0).Value)
            mtClass.AddElements(oRS.Fields.Item(0).Value, NorneFen.clsAnnulation.enTypeElement.ContratDeService)
            oRS_FE.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & oRS.Fields.Item(0).Value.ToString)
            While Not oRS_FE.EoF
                ListeFE.Add(oRS_FE.Fields.Item(0).Value)
                mtClass.AddElements(oRS_FE.Fields.Item(0).Value, NorneFen.clsAnnulation.enTypeElement.FicheEquipement)
                oRS_FE.MoveNext()
            End While
            oRS.MoveNext()
        End While

        ' The card is unlinked from its contracts before it is edited, and relinked when its update fails.
        If Not SBOTools.UnLinkCustomerEquipmentCard(pinsID) Then
            Return False
        End If

        ' The card is relinked before returning, so a missing card does not stay unlinked. The
        ' error is reported through the LastError fields of SBOTools.
        If Not oCardEq.GetByKey(pinsID) Then
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            Return False
        End If

        ' OrElse skips Update when Maj_FE returns -1. Either failure copies the company's last
        ' error into SBOTools before the card is relinked.
        If frmAssistantRenouvellement_Maj_FE(pFormUID, oCardEq, strAgence, pSvg, pinsID, pOldInsId) <> 0 OrElse oCardEq.Update() <> 0 Then
            SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            Return False
        Else
            'modification du partenaire d'affaire du contrat associé

            For Each i As Integer In listeContrats
                oContrat.GetByKey(i)
                ' Each contract is snapshotted before its customer code changes.
                mtClass.SaveInfoCS(oContrat)
                oContrat.CustomerCode = frmAssistantRenouvellement_CardCode
                If oContrat.Update <> 0 Then
                    SBOTools.SetStatusBarMessage("NorneFen : ModifFEetGarantie : Impossible de modifier le contrat " & i.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                End If
            Next

            ' oCardEq is reused for each card in the list. Only cards that load are snapshotted
            ' and updated.
            For Each i As Integer In ListeFE
                If oCardEq.GetByKey(i) Then
                    mtClass.SaveInfoFE(i, oCardEq)
                    oCardEq.CustomerCode = frmAssistantRenouvellement_CardCode
                    If oCardEq.Update <> 0 Then
                        SBOTools.SetStatusBarMessage("NorneFen : ModifFEetGarantie : Impossible de modifier le partenaire de la fiche équipement " & i.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
                    End If
                End If
            Next

            ' Relinking runs after all updates, so a False result here arrives after the card and
            ' its contracts have already been saved.
            If Not SBOTools.ReLinkCustomerEquipmentCard(pinsID) Then
                Return False
            End If

            Return True
        End If

    End Function

End Module
