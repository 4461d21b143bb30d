' Drives a transfer wizard form in SAP Business One: Load builds the form from an XML definition
' and lists candidates, and the item-event handler sends each UI event to a per-item routine.
' Choosing a row in gSelection fills the lower grid gSelFe with equipment cards, narrows the
' customer lookup and pre-fills the customer data before Next is enabled. Which module-level query
' lists the candidates depends on the form's TypeEx (rental, warranty or maintenance) and on
' cTypeSelec (equipment card E or contract C). The routines share state only through the form's
' items, so selection must happen before LoadFE or the Next handler run, since both read the first
' selected row of gSelection.
Imports IXVINOR_Waiter
Imports MG2S_SBOClass

Partial Module frmAssistantTransfert

#Region "Variables Globales"
    ''' <summary>
    ''' Appended to "MG2S_FAsTRC" to build each new form's UID and incremented after use, so the
    ''' first wizard opened is MG2S_FAsTRC0 and the next MG2S_FAsTRC1; being a module field it
    ''' restarts at zero with the add-on.
    ''' </summary>
    Public MG2S_FAssMES_Count As Integer
    Const frmAssistantTransfert_NbEcran As Integer = 3
    Public frmAssistantTransfert_NumDoc As String
    Public frmAssistantTransfert_CardCode As String
    Public frmAssistantTransfert_TypeDocSource As String
    Public frmAssistantTransfert_NumOp As Integer
#End Region

#Region "Variables statique pour un meilleur interface utilisateur"
    Dim frmAssistantTransfert_NumeroFicheEquipementSource As String = ""
    ''' <summary>
    ''' Active cards (Status 'A') linked through CTR1 to a contract with SrvcType 'R' and U_TypeLoc
    ''' 'L', minus cards whose U_IXVINOR_DmdRestitu is 'Y'; ISNULL makes an unset flag count as not
    ''' 'Y'. DISTINCT keeps a card on several matching contracts to one row. The aliases are the
    ''' grid column UIDs, which RefreshList sorts on, and 'Groupe du client' lands at index 8, which
    ''' gSelection_ItemPressed reads by position.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlFE As String = "select distinct " &
        "OINS.insID as 'FE'" &
        ", OINS.itemCode as 'Code Article'" &
        ", OINS.itemName as 'Description article'" &
        ", OINS.internalSN as 'Numero de série'" &
        ", OINS.manufSN as 'Num. série fabric.'" &
        ",instLction as 'Lieu d''installation'" &
        ", customer as 'Code Client'" &
        ", custmrName as 'Intitulé Client'" &
        ", GroupName as 'Groupe du client'" &
        " FROM OINS LEFT JOIN OCRD ON CardCode=customer" &
        " LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode" &
        " INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID" &
        " INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID" &
        " WHERE 1=1 AND OINS.Status='A' And OCTR.SrvcType='R' and OCTR.U_TypeLoc='L' " &
        "AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"
    ''' <summary>
    ''' Active rental contracts (SrvcType 'R', U_TypeLoc 'L', CntrcType 'S', Status 'A'), dropping
    ''' any contract that has even one card flagged U_IXVINOR_DmdRestitu 'Y'. Column 0 is the
    ''' contract number that LoadFE reads as an integer, and 'Groupe du client' is index 1. No ORDER
    ''' BY is built in, so RefreshList can append one.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlCS As String = "SELECT " &
        "ContractID AS 'Contrat'" &
        ", GroupName as 'Groupe du client'" &
        ", CstmrCode as 'Code Client'" &
        ", CstmrName as 'Nom Client'" &
        ", CntctCode as 'Contact'" &
        ", Descriptio as 'Description'" &
        ", StartDate as 'Du'" &
        ", EndDate as 'Au'" &
        " FROM OCTR LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode" &
        " LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode" &
        " WHERE " &
        "SrvcType='R' and OCTR.U_TypeLoc='L'" &
        " and OCTR.CntrcType='S'" &
        " and OCTR.Status='A'" &
        " and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ''' Requete spécifique pour le Demarrage sans les contrats Location (Sous location de type Maintenance//Entretient//Garantie)
    ''' 
    Public frmAssistantTransfert_ReqSqlCS_Entretien As String = "SELECT " &
        "ContractID AS 'Contrat'" &
        ", GroupName as 'Groupe du client'" &
        ", CstmrCode as 'Code Client'" &
        ", CstmrName as 'Nom Client'" &
        ", CntctCode as 'Contact'" &
        ", Descriptio as 'Description'" &
        ", StartDate as 'Du'" &
        ", EndDate as 'Au'" &
        " FROM OCTR LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode" &
        " LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode" &
        " WHERE " &
        "SrvcType='R' and (OCTR.U_TypeLoc='A' OR OCTR.U_TypeLoc='E')" &
        " and OCTR.CntrcType='S'" &
        " and OCTR.Status='A'" &
        " and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')"

    ''' <summary>
    ''' Active cards on SrvcType 'W', CntrcType 'S' contracts, excluding every such warranty
    ''' contract that shares at least one card with an 'R'/'S' contract, as well as flagged cards.
    ''' Without DISTINCT, a card on two qualifying warranty contracts shows twice. Column order
    ''' matches the rental card query, so 'Groupe du client' is again index 8.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlFE_Garantie As String = "select OINS.insID as 'FE', OINS.itemCode as 'Code Article', OINS.itemName as 'Description article', OINS.internalSN as 'Numero de série', OINS.manufSN as 'Num. série fabric.',instLction as 'Lieu d''installation', customer as 'Code Client', custmrName as 'Intitulé Client', GroupName as 'Groupe du client' FROM OINS LEFT JOIN OCRD ON CardCode=customer LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode INNER JOIN CTR1 ON CTR1.InsID = OINS.InsID INNER JOIN OCTR ON CTR1.ContractID=OCTR.ContractID WHERE OINS.Status='A' And OCTR.SrvcType='W' AND OCTR.CntrcType='S' and CTR1.CONTRACTID not in(select OCTR.ContractID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='W' and OCTR.CntrcType='S' and CTR1.InsId in(select INSID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S')) AND ISNULL(OINS.U_IXVINOR_DmdRestitu,'')<>'Y'"

    ''' <summary>
    ''' Warranty contracts (SrvcType 'W', CntrcType 'S') not sharing a card with an 'R'/'S'
    ''' contract. Here the U_IXVINOR_DmdRestitu test sits inside the 'R' subquery, so an 'R'
    ''' contract with a flagged card no longer causes exclusion. DISTINCT is needed because the CTR1
    ''' join yields one row per contract line.
    ''' </summary>
    Public frmAssistantTransfert_ReqSqlCS_Garantie As String = "SELECT DISTINCT " &
        "OCTR.ContractID AS 'Contrat'" &
        ", GroupName as 'Groupe du client'" &
        ", OCTR.CstmrCode as 'Code Client'" &
        ", OCTR.CstmrName as 'Nom Client'" &
        ", OCTR.CntctCode as 'Contact'" &
        ", OCTR.Descriptio as 'Description'" &
        ", OCTR.StartDate as 'Du'" &
        ", OCTR.EndDate as 'Au'" &
        " FROM OCTR inner join CTR1 ON CTR1.ContractID=OCTR.ContractID LEFT JOIN OCRD ON OCRD.CardCode=OCTR.CstmrCode" &
        " LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode" &
        " WHERE " &
        "SrvcType='W' and OCTR.CntrcType='S'" &
        " and CTR1.CONTRACTID not in(select OCTR.ContractID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='W' and OCTR.CntrcType='S' and CTR1.InsId in(select INSID from CTR1 inner join OCTR on CTR1.ContractID=OCTR.ContractID WHERE SrvcType='R' and OCTR.CntrcType='S' and OCTR.ContractID NOT IN (SELECT ContractID FROM CTR1 INNER JOIN OINS ON OINS.InsID=CTR1.InsID WHERE ISNULL(OINS.U_IXVINOR_DmdRestitu,'')='Y')))"
#End Region

    ''' <summary>
    ''' Dispatches SAP Business One item events by type and item UID; pBubbleEvent is never
    ''' assigned, so no event is blocked.
    ''' </summary>
    Public Sub frmAssistantTransfert_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    ' Switching between equipment cards and contracts reloads the list unsorted.
                    Case "cTypeSelec"
                        'Remplissage de la fiche client ou FE
                        frmAssistantTransfert_RefreshList(pFormUID, Nothing)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantTransfert_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelFe"
                        frmAssistantTransfert_gSelFE_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant"
                        frmAssistantTransfert_bSuivant_Click(pFormUID)
                    Case "bCreerCh"
                        frmAssistantTransfert_bCreer_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantTransfert_bPrecedent_Click(pFormUID)
                    Case "bfiltrer"
                        frmAssistantTransfert_bFiltre_Click(pFormUID, Nothing)
                    Case "bCreModDoc"
                        frmAssistantTransfert_bCreModDoc_Click(pFormUID)
                End Select
            ' Only CFL_Client is handled; the cast gives access to the chosen rows of the lookup.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oCFLE As SAPbouiCOM.ChooseFromListEvent
                oCFLE = CType(pEvent, SAPbouiCOM.ChooseFromListEvent)
                Select Case oCFLE.ChooseFromListUID
                    Case "CFL_Client"
                        frmAssistantTransfert_CFL_Client_event(pFormUID, oCFLE)
                End Select
            ' Leaving Nom fills the address fields, and leaving cardCode reloads the delivery
            ' addresses for the code typed.
            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "Nom"
                        frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "cardCode"
                        frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                End Select
            ' Double-clicking either grid acts as Next only when bSuivant is enabled, which
            ' gSelection_ItemPressed allows only while a gSelection row is selected; a
            ' double-click in gSelFe therefore also depends on the upper grid.
            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantTransfert_bSuivant_Click(pFormUID)
                    End If
                End If
                If pEvent.ItemUID = "gSelFe" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantTransfert_bSuivant_Click(pFormUID)
                    End If
                End If
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' The form layout settings are saved under NorneFen when the form closes.
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
            ' These event types are received but deliberately ignored.
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN
            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS
            Case SAPbouiCOM.BoEventTypes.et_CLICK
        End Select
    End Sub

    ''' <summary>
    ''' Handles clicks in the candidate grid: header clicks re-sort, row clicks select, and then the
    ''' customer lookup, the card grid, the customer fields, bSuivant and the tInfos text are
    ''' refreshed from the first selected row.
    ''' </summary>
    Public Sub frmAssistantTransfert_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim MatrixSelection As SAPbouiCOM.Grid
            MatrixSelection = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            Dim TypeSelec As String

            ' GetByKey positions the user table object on record "1", so the UserFields read next
            ' return that record's values.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")

            TypeSelec = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            ' Clicks on the row-header column change nothing in the selection but still refresh
            ' bSuivant and tInfos below.
            If pEvent.ColUID = "RowsHeader" Then
            Else
                ' Row -1 is a column-header click; the column UID is the SQL alias, so it is
                ' passed as the sort column.
                If pEvent.Row = -1 Then
                    frmAssistantTransfert_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    ' After Clear the count is zero and the clicked row is not selected, so the
                    ' click always leaves that row as the only selected one.
                    MatrixSelection.Rows.SelectedRows.Clear()
                    If MatrixSelection.Rows.SelectedRows.Count < 1 Then
                        If MatrixSelection.Rows.IsSelected(pEvent.Row) = True Then
                            MatrixSelection.Rows.SelectedRows.Remove((pEvent.Row))
                        Else
                            MatrixSelection.Rows.SelectedRows.Add((pEvent.Row))
                        End If
                    Else
                        If MatrixSelection.Rows.IsSelected(pEvent.Row) = True Then
                            MatrixSelection.Rows.SelectedRows.Remove((pEvent.Row))
                        Else
                            MatrixSelection.Rows.SelectedRows.Add((pEvent.Row))
                        End If
                    End If
                End If
            End If

            ' A selected row is required by LoadFE and the LoadData routines, which all read
            ' SelectedRows.Item(0).
            If MatrixSelection.Rows.SelectedRows.Count > 0 Then
                ' Forms of type MG2S_FAssTRFW keep the customer lookup unrestricted and leave
                ' the enabled state of cardCode untouched.
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
                    Dim oCons As SAPbouiCOM.Conditions
                    Dim oCon As SAPbouiCOM.Condition
                    ' Setting an empty collection first removes conditions left from an earlier
                    ' selection, so the two conditions below are built fresh as CardType = 'C' AND
                    ' groupCode = the row's group.
                    oCons = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
                    SBOforms.Item(pFormUID).ChooseFromLists.Item("CFL_Client").SetConditions(oCons)
                    If oCons.Count = 0 Then
                        oCon = oCons.Add
                    Else
                        oCon = oCons.Item(0)
                    End If
                    oCon.Alias = "CardType"
                    ' Operation 1 is the equality operation of the UI API condition enumeration.
                    oCon.Operation = 1
                    oCon.CondVal = "C"
                    oCon.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND


                    If oCons.Count = 1 Then
                        oCon = oCons.Add
                    Else
                        oCon = oCons.Item(1)
                    End If
                    oCon.Alias = "groupCode"
                    oCon.Operation = 1
                    Dim oRS As SAPbobsCOM.Recordset
                    oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    ' The group name shown in the grid is turned back into its code; StrClean is
                    ' applied because the text is placed inside the SQL literal.
                    oRS.DoQuery("SELECT GroupCode FROM OCRG WHERE GroupName='" & IXVINOR_ClassLib.Objets.StrClean(CStr(MatrixSelection.DataTable.GetValue("Groupe du client", MatrixSelection.GetDataTableRowIndex(MatrixSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))), False) & "'")
                    If Not oRS.EoF Then
                        oCon.CondVal = CStr(oRS.Fields.Item("GroupCode").Value)
                    Else
                        ' When no group matches, the condition value is reset rather than kept
                        ' from a previous row.
                        oCon.CondVal = ""
                    End If
                    SBOforms.Item(pFormUID).ChooseFromLists.Item("CFL_Client").SetConditions(oCons)
                End If

                frmAssistantTransfert_LoadFE(pFormUID)
                ' The group name is read by position: index 8 in the card queries, index 1 in the
                ' contract queries, so changing column order in those queries breaks this test.
                If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                    If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
                        ' A row whose group reads "0 - CLIENTS" in any letter case locks cardCode;
                        ' any other group lets the user edit it.
                        If MatrixSelection.DataTable.GetValue(8, MatrixSelection.GetDataTableRowIndex(MatrixSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString.ToUpper = "0 - CLIENTS" Then
                            SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = False
                        Else
                            SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = True
                        End If
                    End If
                    ' Passes the grid row number of the first selected row as displayed, not the
                    ' data table index.
                    frmAssistantTransfert_LoadDataFromFE(pFormUID, MatrixSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))
                Else
                    If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
                        If MatrixSelection.DataTable.GetValue(1, MatrixSelection.GetDataTableRowIndex(MatrixSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString.ToUpper = "0 - CLIENTS" Then
                            SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = False
                        Else
                            SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Enabled = True
                        End If
                    End If
                    frmAssistantTransfert_LoadDataFromCS(pFormUID, MatrixSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))


                End If

                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True

            Else


                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Renseigne Informations client
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            ' The tInfos box is hidden whenever Renseigne_tInfos returns no text.
            SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value <> ""

        Catch ex As Exception
            ' Errors are reported on the status bar with the stack trace and not rethrown, so the
            ' event carries on.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , True)
        End Try
    End Sub

    ''' <summary>
    ''' Maintains the selection in the card grid: a plain click keeps only the clicked row selected,
    ''' Ctrl-click toggles that row within the existing selection, and header clicks are ignored.
    ''' </summary>
    Public Sub frmAssistantTransfert_gSelFE_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim gSelFE As SAPbouiCOM.Grid
            gSelFE = SBOforms.Item(pFormUID).Items.Item("gSelFe").Specific
            If pEvent.ColUID = "RowsHeader" Then
            Else
                If pEvent.Row = -1 Then
                Else
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL Then
                        gSelFE.Rows.SelectedRows.Clear()
                    End If
                    If gSelFE.Rows.IsSelected(pEvent.Row) Then
                        gSelFE.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        gSelFE.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If

            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_gSelFE_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , True)
        End Try
    End Sub


    ''' <summary>
    ''' Opens the transfer wizard for a contract type: long-term rental (MG2S_FAssTRF), warranty
    ''' (MG2S_FAssTRFW, which also asks for the new start date) or maintenance (MG2S_FAssTRFE, by
    ''' contract only), and lists what can be transferred.
    ''' </summary>
    Public Sub frmAssistantTransfert_Load(ByVal pTypeContrat As enTypeContrat)
        ' Opens a new wizard instance from frmAssTRF.srf and leaves it on pane 1 with its list
        ' filled.
        Dim oXmlDoc As New Xml.XmlDocument
        Try
            Dim strNewUniqueId As String = "MG2S_FAsTRC" & MG2S_FAssMES_Count.ToString
            MG2S_FAssMES_Count += 1
            oXmlDoc.Load(AppPath & "frmAssTRF.srf")
            ' The image paths stored in the form definition point to a fixed folder; they are
            ' rewritten to AppPath so the images load from the install folder.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' A fresh UID per instance lets several wizards be open at once without an
            ' existing-form error.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' Only warranty and maintenance change the FormType; any other contract type keeps the
            ' one in the file, which RefreshList treats as rental, so this FormType is what later
            ' chooses the queries.
            Select Case pTypeContrat
                Case enTypeContrat.Garantie
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssTRFW"
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Transfert de matériel sous garantie"
                Case enTypeContrat.Entretien
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssTRFE"
                    oXmlDoc.SelectSingleNode("/Application/forms/action/form/@title").Value = "Transfert de contrat d'entretien"
            End Select
            ' Saved layout settings are merged into the XML before the form is created, pairing
            ' with the save done on form close.
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True)
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(strNewUniqueId)
            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cTypeSelec").Specific
            ' The maintenance wizard offers only contracts, since no card query exists for that
            ' type.
            If pTypeContrat <> enTypeContrat.Entretien Then oCombo.ValidValues.Add("E", "Fiche équipement")
            oCombo.ValidValues.Add("C", "Contrat")
            ' Adds a blank code labelled 'Aucun' to the market list through the UNION, so no
            ' market can be chosen.
            SBOTools.UI.ComboBox.LoadValidValuesByInLine(oForm.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)
            ' The transfer date defaults to today.
            SBOTools.SetValDataSource(strNewUniqueId, "DateTRF", SBOTools.Date2Str(Now))
            oForm.Items.Item("lDateDeb").Visible = (pTypeContrat = enTypeContrat.Garantie)
            oForm.Items.Item("tDateDeb").Visible = (pTypeContrat = enTypeContrat.Garantie)
            ' Navigation buttons start disabled; row selection enables Next.
            oForm.PaneLevel = 1
            oForm.Items.Item("bPrecedent").Enabled = False
            oForm.Items.Item("bSuivant").Enabled = False
            oForm.Items.Item("bCreerCh").Enabled = False
            ' Choosing the kind of selection lists it.
            oCombo.Select(IIf(pTypeContrat = enTypeContrat.Entretien, "C", "E"), SAPbouiCOM.BoSearchKey.psk_ByValue)
        Catch ex As Exception
            ' Load errors are reported on the status bar and the partly built form, if any, stays
            ' open.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the equipment cards (cTypeSelec E) or the contracts that the wizard's contract type can
    ''' transfer, sorted on the pressed column.
    ''' </summary>
    Public Sub frmAssistantTransfert_RefreshList(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        ' IIf and the Select Case pick the query from cTypeSelec and TypeEx; the maintenance form
        ' has no E option, so its card case never arises.
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim Qry As String
            If SBOTools.GetValComboBox(pFormUID, "cTypeSelec") = "E" Then
                Qry = IIf(oForm.TypeEx = "MG2S_FAssTRFW", frmAssistantTransfert_ReqSqlFE_Garantie, frmAssistantTransfert_ReqSqlFE)
            Else
                Select Case oForm.TypeEx
                    Case "MG2S_FAssTRFW"
                        Qry = frmAssistantTransfert_ReqSqlCS_Garantie
                    Case "MG2S_FAssTRFE"
                        Qry = frmAssistantTransfert_ReqSqlCS_Entretien
                    Case Else
                        Qry = frmAssistantTransfert_ReqSqlCS
                End Select
            End If
            ' A sort column is wrapped in brackets with any ']' doubled, so clicking the 'Code
            ' Client' header appends " ORDER BY [Code Client]"; this works because none of the
            ' queries ends with its own ORDER BY.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            ' Executing the query replaces the grid content, which leaves no row selected.
            CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' Next is disabled until a row of the new list is chosen.
            oForm.Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

    ''' <summary>
    ''' The cards that go with the selection, all selected: the chosen card, or the chosen
    ''' contract's cards, of which the user may leave some on a split contract.
    ''' </summary>
    Public Sub frmAssistantTransfert_LoadFE(ByVal pFormUID As String)
        Try
            Dim gSelection As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim gSelFE As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelFe").Specific
            ' Column 0 of the first selected row is the card number or contract number, depending
            ' on cTypeSelec; with nothing selected this throws and the catch reports it.
            Dim Key As Integer = CInt(gSelection.DataTable.GetValue(0, gSelection.GetDataTableRowIndex(gSelection.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))
            Dim Qry As String = "SELECT OINS.insID AS 'FE', OINS.internalSN AS 'Numero de serie', OINS.itemCode AS 'Code Article', OINS.itemName AS 'Description article' FROM OINS"
            If SBOTools.GetValComboBox(pFormUID, "cTypeSelec") = "E" Then
                ' Key is an Integer, so only digits reach the SQL text.
                Qry &= " WHERE OINS.insID=" & Key.ToString
            Else
                ' Ordering on CTR1.Line lists the contract's cards in the contract's line order.
                Qry &= " INNER JOIN CTR1 ON CTR1.InsID=OINS.insID WHERE CTR1.ContractID=" & Key.ToString & " ORDER BY CTR1.Line"
            End If
            ChargeFESelectionnees(gSelFE, Qry)
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_LoadFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
End Module
