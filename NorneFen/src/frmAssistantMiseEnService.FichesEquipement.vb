' Backs a service-activation assistant form in SAP Business One. It fills the owner combo with
' users and collects the equipment cards reached from the rows picked in the "gSelection" grid. It
' then moves a card and its linked service contracts to the chosen customer and site address.
' FindFE reads the module-level frmAssistantMiseEnService_TypeDocSource, fills the shared
' frmAssistantMiseEnService_colListeFE and writes card summaries to tInfos. ModifFEetGarantie
' unlinks the card and applies frmAssistantMiseEnService_Maj_FE twice around card updates. It then
' moves every contract and sibling card to frmAssistantMiseEnService_CardCode and relinks the card
' before returning.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Soap
Imports MG2S_SBOClass
Imports System.Xml

Partial Module frmAssistantMiseEnService

#Region "FE"
    ''' <summary>
    ''' Rebuilds the "cOwner" combo from the OUSR user table: it empties the combo, adds the value
    ''' "0" for the logged-in user, then adds one entry per user keyed by INTERNAL_K. Failures are
    ''' reported only on the status bar, so the combo may be left partly filled.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadUsers(ByVal pFormUID As String)

        Dim strSQL As String
        Dim oRs As SAPbobsCOM.Recordset
        Dim cbxOwner As SAPbouiCOM.ComboBox

        Try
            strSQL = "SELECT INTERNAL_K, U_NAME FROM OUSR"
            oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRs.DoQuery(strSQL)
            cbxOwner = SBOforms.Item(pFormUID).Items.Item("cOwner").Specific
            ' The first entry is removed until none remain, because indices shift after each
            ' removal. Reloading therefore never piles up or duplicates entries.
            While cbxOwner.ValidValues.Count > 0
                cbxOwner.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            cbxOwner.ValidValues.Add(CStr(0), "(utilisateur connecté)")
            While Not oRs.EoF
                cbxOwner.ValidValues.Add(CType(oRs.Fields.Item("INTERNAL_K").Value, Object).ToString, CType(oRs.Fields.Item("U_NAME").Value, Object).ToString)
                oRs.MoveNext()
            End While

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_LoadUsers : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Has no declared return type but only ever returns True or False. It returns False when a
    ''' delivery or contract yields no card, or on any exception. The list is cleared first, so
    ''' after a call it holds only cards from the current selection.
    ''' </summary>
    Public Function frmAssistantMiseEnService_FindFE(ByVal pFormUID As String)
        Dim strSQL As String = ""
        Dim strSQL_CTR As String = ""
        Dim strRes As String = ""

        Try
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim mtxList As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim DocNum As String
            Dim i As Integer

            frmAssistantMiseEnService_colListeFE.Clear()

            ' The source type decides what the first grid column holds. With "E" it holds card
            ' ids. With "L" it holds document entries that SRI1 rows point at with BaseType 15,
            ' mapped to cards through item and serial. With "G" it holds service contract ids,
            ' mapped to cards through CTR1.
            Select Case frmAssistantMiseEnService_TypeDocSource
                Case "E"
                    ' GetDataTableRowIndex turns a visible grid row into its DataTable row, so
                    ' sorting the grid does not pick the wrong id. With no selected rows this
                    ' branch returns True with an empty list.
                    For i = 0 To mtxList.Rows.SelectedRows.Count - 1
                        DocNum = mtxList.DataTable.GetValue(0, mtxList.GetDataTableRowIndex(mtxList.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))
                        strRes = strRes + GetInfosFE(CInt(DocNum)) + vbCrLf
                        frmAssistantMiseEnService_colListeFE.Add(DocNum)
                    Next
                Case "L"
                    ' Item and serial are joined with the separator '@*@' so the pair compares as
                    ' one string. Without it, item "A1" with serial "23" would match item "A12"
                    ' with serial "3".
                    strSQL = "SELECT insID, internalSN" & _
                             " FROM OINS WHERE (ItemCode+'@*@'+internalSN) IN (SELECT SRI1.ItemCode+'@*@'+OSRI.IntrSerial" & _
                                                                             " FROM SRI1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial" & _
                                                                             " WHERE (SRI1.BaseType = 15) AND SRI1.BaseEntry in ( "
                    ' Each selected id goes through CInt before it is put in the SQL, and is
                    ' followed by a comma. Selecting 12 and 15 gives "IN ( 12,15,". The next line
                    ' drops the last comma and adds "))" to close both the inner IN and the outer
                    ' subquery.
                    For i = 0 To mtxList.Rows.SelectedRows.Count - 1
                        strSQL = strSQL + CInt(mtxList.DataTable.GetValue(0, mtxList.GetDataTableRowIndex(mtxList.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))).ToString & ","
                    Next
                    oRs.DoQuery(strSQL.Substring(0, strSQL.Length - 1) & "))")
                    ' With no matching card, the user is told, False is returned, and tInfos is
                    ' left unchanged.
                    If oRs.EoF = True Then
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de trouver une fiche équipement associée au BL selectionné.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        frmAssistantMiseEnService_FindFE = False
                        Exit Function
                    Else
                        While oRs.EoF = False
                            DocNum = CType(oRs.Fields.Item("insId").Value, Object).ToString
                            strRes = strRes + GetInfosFE(CInt(DocNum)) + vbCrLf
                            frmAssistantMiseEnService_colListeFE.Add(DocNum)
                            oRs.MoveNext()
                        End While
                    End If

                Case "G"
                    strSQL_CTR = "SELECT OINS.insID, OINS.internalSN" & _
                                 " FROM OCTR INNER JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID" & _
                                            " INNER JOIN OINS ON OINS.InsID=CTR1.InsID" & _
                                 " WHERE OCTR.ContractID IN ( "
                    For i = 0 To mtxList.Rows.SelectedRows.Count - 1
                        strSQL_CTR = strSQL_CTR + CInt(mtxList.DataTable.GetValue(0, mtxList.GetDataTableRowIndex(mtxList.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)))).ToString & ","
                    Next
                    ' Only one parenthesis is closed here because this query has no subquery.
                    ' Contracts 7 and 9 give "IN ( 7,9)".
                    strSQL_CTR = strSQL_CTR.Substring(0, strSQL_CTR.Length - 1) & ")"
                    oRs.DoQuery(strSQL_CTR)
                    If oRs.EoF = True Then
                        SBOTools.SetStatusBarMessage("NorneFen : Impossible de trouver une fiche équipement associée au contrat selectionné.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
                        frmAssistantMiseEnService_FindFE = False
                        Exit Function
                    Else
                        While oRs.EoF = False
                            DocNum = CStr(oRs.Fields.Item("insId").Value)
                            strRes = strRes + GetInfosFE(DocNum) + vbCrLf
                            frmAssistantMiseEnService_colListeFE.Add(DocNum)
                            oRs.MoveNext()
                        End While
                    End If

            End Select

            ' The summary holds one GetInfosFE block per card, each ending in CRLF. It is shown
            ' only when the search succeeded.
            tInfos.Value = strRes
            tInfosItem.Visible = True

            frmAssistantMiseEnService_FindFE = True

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_FindFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            frmAssistantMiseEnService_FindFE = False
        End Try
    End Function

    ''' <summary>
    ''' Copies the form's customer, site name, address lines, agency and market onto the card. A
    ''' field is assigned only when it differs, and each such change sets bModif. Returns 1 when at
    ''' least one of those fields changed, otherwise 0. When pSvg is Nothing, the card is neither
    ''' recorded nor given a site-history line.
    ''' </summary>
    Public Function frmAssistantMiseEnService_Maj_FE(ByVal pFormUID As String, ByRef pFE As SAPbobsCOM.CustomerEquipmentCards, ByVal strAgence As String, ByVal pSvg As Object, ByVal pInsID As Integer) As Integer

        Dim bModif As Boolean = False

        Dim p_Svg As clsAnnulMiseEnService_generic = pSvg

        ' The card is handed to pSvg.SaveInfoFE before any field is touched, so pSvg sees the
        ' values as they were loaded.
        If pSvg IsNot Nothing Then
            p_Svg.AddElements(CStr(pInsID), clsAnnulation.enTypeElement.FicheEquipement)
            p_Svg.SaveInfoFE(pInsID, pFE)
        End If

        SBOTools.AddLog("frmAssistantMiseEnService_Maj_FE(" & pInsID.ToString & ") : Cardcode '" & pFE.CustomerCode & "' -> '" & frmAssistantMiseEnService_CardCode & "'", 5)

        ' A blank selected customer leaves the card's customer unchanged.
        If frmAssistantMiseEnService_CardCode.Trim() <> "" Then
            If pFE.CustomerCode <> frmAssistantMiseEnService_CardCode Then
                pFE.CustomerCode = frmAssistantMiseEnService_CardCode
                bModif = True
            End If
        End If

        If pFE.InstallLocation <> SBOTools.GetValEditText(pFormUID, "tNom") Then
            pFE.InstallLocation = SBOTools.GetValEditText(pFormUID, "tNom")
            bModif = True
        End If

        If pFE.Street <> SBOTools.GetValEditText(pFormUID, "tAdr1") Then
            pFE.Street = SBOTools.GetValEditText(pFormUID, "tAdr1")
            bModif = True
        End If

        If pFE.Block <> SBOTools.GetValEditText(pFormUID, "tAdr2") Then
            pFE.Block = SBOTools.GetValEditText(pFormUID, "tAdr2")
            bModif = True
        End If

        If pFE.County <> SBOTools.GetValEditText(pFormUID, "tAdr3") Then
            pFE.County = SBOTools.GetValEditText(pFormUID, "tAdr3")
            bModif = True
        End If

        If pFE.City <> SBOTools.GetValEditText(pFormUID, "tVille") Then
            pFE.City = SBOTools.GetValEditText(pFormUID, "tVille")
            bModif = True
        End If

        If pFE.ZipCode <> SBOTools.GetValEditText(pFormUID, "tCP") Then
            pFE.ZipCode = SBOTools.GetValEditText(pFormUID, "tCP")
            bModif = True
        End If

        ' U_MG2S_AgenceInt is always emptied when it holds anything.
        If pFE.UserFields.Fields.Item("U_MG2S_AgenceInt").Value <> "" Then
            pFE.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
            bModif = True
        End If

        ' Nothing leaves the agency untouched, while an empty string overwrites it with empty.
        If strAgence IsNot Nothing Then
            If pFE.UserFields.Fields.Item("U_IXVINOR_Agence").Value <> strAgence Then
                pFE.UserFields.Fields.Item("U_IXVINOR_Agence").Value = strAgence
                bModif = True
            End If
        End If

        ' An empty market selection stores NULL rather than an empty string.
        If CType(pFE.UserFields.Fields.Item("U_MARCHE").Value, Object).ToString <> SBOTools.GetValComboBox(pFormUID, "cMarche") Then
            If SBOTools.GetValComboBox(pFormUID, "cMarche") <> "" Then
                pFE.UserFields.Fields.Item("U_MARCHE").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            Else
                pFE.UserFields.Fields.Item("U_MARCHE").SetNullValue()
            End If
            bModif = True
        End If

        ' Takes the first "gDataFE" row whose item and serial match the card. Every grid column
        ' whose id starts with "U_" is copied into the user field of the same name. These copies
        ' do not set bModif, so they alone never make the function return 1.
        Dim mtxCL As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gDataFE").Specific
        For i As Integer = 0 To mtxCL.Rows.Count - 1
            If mtxCL.DataTable.GetValue("Article", i) = pFE.ItemCode AndAlso mtxCL.DataTable.GetValue("No Série", i) = pFE.InternalSerialNum Then
                For j As Integer = 0 To mtxCL.Columns.Count - 1
                    Dim strColUID As String = mtxCL.Columns.Item(j).UniqueID
                    If strColUID.StartsWith("U_") = True Then
                        pFE.UserFields.Fields.Item(strColUID).Value = mtxCL.DataTable.GetValue(strColUID, i)
                    End If
                Next
                Exit For
            End If
        Next

        SBOTools.AddLog("frmAssistantMiseEnService_Maj_FE(" & pInsID.ToString & ") : Modif=" & bModif.ToString, 5)

        ' The history field gets the new site name and a CR put in front of its old text. This
        ' happens only on a pass that has pSvg.
        If bModif = True Then
            If pSvg IsNot Nothing Then
                pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = (pFE.InstallLocation & vbCr) + pFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
            End If
            frmAssistantMiseEnService_Maj_FE = 1
        Else
            frmAssistantMiseEnService_Maj_FE = 0
        End If
    End Function

    ''' <summary>
    ''' Returns True once the card has been updated and relinked. A missing or failed card update
    ''' sets SBOTools.LastErrorNum, LastErrorString and LastErrorSource and returns False. A failed
    ''' update on a contract or sibling card is only shown on the status bar and does not change the
    ''' result.
    ''' </summary>
    Public Function ModifFEetGarantie(ByVal pFormUID As String, ByVal pinsID As Integer, ByVal strAgence As String, ByVal pSvg As Object) As Boolean

        Dim oFE As SAPbobsCOM.CustomerEquipmentCards
        Dim oCS As SAPbobsCOM.ServiceContracts

        Dim p_Svg As clsAnnulMiseEnService_generic

        Dim colCTR As New Collection
        Dim colFE As New Collection

        Dim oRsCTR As SAPbobsCOM.Recordset
        Dim oRsFE As SAPbobsCOM.Recordset

        Dim CTR_Num As Integer
        Dim CTR_cnt As Integer

        ' p_Svg is used below without a Nothing check, so callers must pass a non-Nothing pSvg.
        p_Svg = pSvg

        oFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards) 'même BO pour FE et INS
        oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        oRsCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRsFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' For each service contract (CntrcType 'S') holding the card, the contract id and every
        ' card on it, including pinsID itself, are registered in pSvg. A sibling card on two such
        ' contracts is listed twice and so handled twice.
        oRsCTR.DoQuery("SELECT OCTR.ContractID AS NumContrat FROM OCTR LEFT JOIN CTR1 ON CTR1.ContractID=OCTR.ContractID WHERE OCTR.CntrcType='S' AND insID=" & pinsID.ToString)
        While oRsCTR.EoF = False
            colCTR.Add(oRsCTR.Fields.Item(0).Value)
            p_Svg.AddElements(CStr(oRsCTR.Fields.Item(0).Value), clsAnnulation.enTypeElement.ContratDeService)

            oRsFE.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & CType(oRsCTR.Fields.Item(0).Value, Object).ToString)
            While oRsFE.EoF = False
                colFE.Add(oRsFE.Fields.Item(0).Value)
                p_Svg.AddElements(CStr(oRsFE.Fields.Item(0).Value), clsAnnulation.enTypeElement.FicheEquipement)
                oRsFE.MoveNext()
            End While

            oRsCTR.MoveNext()
        End While

        ' After this point every early exit calls ReLinkCustomerEquipmentCard, so the card is not
        ' left unlinked.
        If SBOTools.UnLinkCustomerEquipmentCard(pinsID) = False Then
            ModifFEetGarantie = False
            Exit Function
        End If

        ' FE de la selection
        If oFE.GetByKey(pinsID) = False Then
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            ModifFEetGarantie = False
            Exit Function
        End If
        ' First pass: it records the card and may add a history line. Update is called whatever
        ' the pass returns.
        frmAssistantMiseEnService_Maj_FE(pFormUID, oFE, strAgence, pSvg, pinsID)
        If oFE.Update() <> 0 Then
            SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            ModifFEetGarantie = False
            Exit Function
        End If
        ' The card is reloaded after saving and the form values are applied again without pSvg. A
        ' second Update is made only if a field still differs, and no second history line is
        ' added.
        If oFE.GetByKey(pinsID) = False Then
            SBOTools.ReLinkCustomerEquipmentCard(pinsID)
            SBOTools.LastErrorNum = -1
            SBOTools.LastErrorString = "Fiche équipement " & pinsID.ToString & " introuvable."
            SBOTools.LastErrorSource = "ModifFEetGarantie"
            ModifFEetGarantie = False
            Exit Function
        End If
        If frmAssistantMiseEnService_Maj_FE(pFormUID, oFE, strAgence, Nothing, pinsID) = 1 Then
            If oFE.Update() <> 0 Then
                SBOcomp.GetLastError(SBOTools.LastErrorNum, SBOTools.LastErrorString)
                SBOTools.ReLinkCustomerEquipmentCard(pinsID)
                SBOTools.LastErrorSource = "ModifFEetGarantie"
                ModifFEetGarantie = False
                Exit Function
            End If
        End If

        ' Contrats de l'élément selectionné
        For Each CTR_Num In colCTR
            ' Each contract is handed to pSvg.SaveInfoCS before its customer is replaced. An
            ' update failure shows a message and the loop goes on.
            oCS.GetByKey(CTR_Num)
            p_Svg.SaveInfoCS(oCS)
            oCS.CustomerCode = frmAssistantMiseEnService_CardCode
            CTR_cnt = oCS.Update
            If CTR_cnt <> 0 Then
                SBOTools.SetStatusBarMessage("NorneFen : ModifFEetGarantie : Impossible de modifier le contrat " & CTR_Num.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            End If
        Next

        ' FE des contrats
        For Each CTR_Num In colFE

            ' The selected card was already updated above, so it is skipped here.
            If CTR_Num <> pinsID Then

                If oFE.GetByKey(CTR_Num) Then

                    ' The sibling card goes to pSvg.SaveInfoFE even when its customer already
                    ' matches and no update follows.
                    p_Svg.SaveInfoFE(CTR_Num, oFE)

                    If oFE.CustomerCode <> frmAssistantMiseEnService_CardCode Then

                        oFE.CustomerCode = frmAssistantMiseEnService_CardCode
                        If oFE.Update() <> 0 Then
                            SBOTools.SetStatusBarMessage("NorneFen : ModifFEetGarantie : Impossible de modifier le partenaire de la fiche équipement " & CTR_Num.ToString & " : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                        End If

                    End If

                End If

            End If

        Next

        ' A relink failure returns False even though all the updates before it have already been
        ' saved.
        If SBOTools.ReLinkCustomerEquipmentCard(pinsID) = False Then
            ModifFEetGarantie = False
            Exit Function
        End If

        ModifFEetGarantie = True

    End Function

#End Region

End Module
