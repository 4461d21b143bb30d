' Runs a wizard that moves SAP Business One customer equipment cards to another internal agency.
' Load builds a form from an .srf file under a fresh UID, fills the two agency combos and the
' date, and lists cards through RefreshList. ItemEvent sends grid presses, the filter button and
' the Next button to their handlers, and saves the form settings when the form closes. Next asks
' the user to confirm, then Validation does all the work in one DI transaction: it updates each
' card's agency, writes events for the card and its contracts, and collects them in a
' clsAnnulTransfertDepot. After the commit, it can open frmSelectionModeleContrat through that
' module's shared fields.
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets

Module frmAssistantTransfertDepot

    Const frmAssistantTransfertDepot_NbEcran As Integer = 1

    ''' <summary>
    ''' Base grid query for active cards (Status 'A'). It ends with "WHERE 1=1 AND ..." and a
    ''' trailing space so RefreshList can append "AND ..." and "ORDER BY" directly. Column order
    ''' matters: index 0 (insID) is read by Validation and Renseigne_tInfos, and index 3
    ''' (internalSN) by bSuivant_Click. The aliases are the grid column UIDs used for sorting.
    ''' </summary>
    Public frmAssistantTransfertDepot_ReqSql As String = "select distinct " & _
                                             "OINS.insID as 'FE', " & _
                                             "OINS.itemCode as 'Code Article', " & _
                                             "OINS.itemName as 'Description article', " & _
                                             "OINS.internalSN as 'Numero de série', " & _
                                             "OINS.manufSN as 'Num. série fabric.'," & _
                                             "instLction as 'Lieu d''installation', " & _
                                             "U_MG2S_AgenceInt as 'Agence Actuelle' " & _
                                             "FROM OINS " & _
                                             "WHERE 1=1 " & _
                                             "AND OINS.Status='A' "
    ''' <summary>
    ''' Counter that only increases, appended to the form UID so each load gets a distinct UID.
    ''' </summary>
    Dim FormCount As Integer = 0
    Public Sub frmAssistantTransfertDepot_Load()
        Dim oXmlDoc As New Xml.XmlDocument

        Try
            ' The first load gives MG2S_FAsTRF0, the second MG2S_FAsTRF1, and so on. Incrementing
            ' right away means a failed load still uses up its number.
            Dim strNewUniqueId As String = "MG2S_FAsTRF" & FormCount.ToString
            FormCount += 1


            Dim UserTable As SAPbobsCOM.IUserTable

            UserTable = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params")
            UserTable.GetByKey("1")
            oXmlDoc.Load(AppPath & "frmAssTRFDep.srf")

            ' Rewrites the image folder written into the form XML so image references point at
            ' AppPath.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The uid attribute is set before the batch load, so the created form carries
            ' strNewUniqueId and the lookup below finds it.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            ' Applies the settings stored under "NorneFen" to the XML before loading. The
            ' ItemEvent form-close branch saves them again.
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True)

            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(strNewUniqueId)

            'Remplissage des champs "Agence actuelle" et "Nouvelle agence"
            SBOTools.UI.ComboBox.LoadValidValuesByXML(strNewUniqueId, "cAgenceAct", "Select Code, Name from [@MG2S_AgencesInt]")
            ' Both combos list the same Code/Name pairs from the agency table.
            SBOTools.UI.ComboBox.LoadValidValuesByXML(strNewUniqueId, "cAgenceNew", "Select Code, Name from [@MG2S_AgencesInt]")
            'Date du jour
            SBOTools.SetValDataSource(strNewUniqueId, "DateTrf", SBOTools.Date2Str(Now))

            ' Runs only after the combos and date are set, so the grid and the disabled Next
            ' button start from the form's initial values.
            frmAssistantTransfertDepot_RefreshList(strNewUniqueId)

            oForm.PaneLevel = 1
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfertDepot_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub


    ''' <summary>
    ''' Handles a press on the grid. A header press (Row -1) reloads the list sorted on that column,
    ''' a data-row press goes to SelectGridRow, and presses on the row-header column skip both.
    ''' Afterwards it always resyncs the Next button and the tInfos box with the current selection.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = oItems.Item("gSelection").Specific
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    ' ColUID is the column alias, so pressing 'Code Article' yields ORDER BY [Code
                    ' Article].
                    frmAssistantTransfertDepot_RefreshList(pFormUID, pEvent.ColUID)
                Else
                    SBOTools.SelectGridRow(oGrid, pEvent)
                End If
            End If

            ' Next is enabled only while at least one row is selected, which is what
            ' bSuivant_Click and Validation read.
            If oGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            'Affichage du champ seulement si le champ est rempli

            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            ' The box is hidden whenever Renseigne_tInfos returns an empty string, for example
            ' with no selection.
            SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = Not (CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = "")


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

    ''' <summary>
    ''' Central event dispatcher for this form. pBubbleEvent is left unchanged, so SBO continues its
    ''' own processing of every event.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection"
                        frmAssistantTransfertDepot_gSelection_ItemPressed(pFormUID, pEvent)

                    Case "bSuivant"
                        frmAssistantTransfertDepot_bSuivant_Click(pFormUID)

                    Case "bfiltrer"
                        frmAssistantTransfertDepot_RefreshList(pFormUID)

                End Select
            ' Stores the form's settings so the next Load restores them through
            ' FormXMLLoadSettings.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True)
        End Select
    End Sub


    ''' <summary>
    ''' Enables bPrecedent, then builds a confirmation listing the serial number (column 3) of each
    ''' selected row. Only the first button ("Oui", value 1) leads to Validation.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_bSuivant_Click(ByVal pFormUID As String)

        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        Dim message As String = "Confirmez-vous le transfert du numéro de série "
        Dim oGrid As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim oSelRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows
        Dim TotLigne As Integer = oSelRows.Count
        Dim p As Integer = 0

        While p < TotLigne
            ' GetDataTableRowIndex converts the displayed grid row to its DataTable row before
            ' column 3 is read.
            message += oGrid.DataTable.GetValue(3, oGrid.GetDataTableRowIndex(oSelRows.Item(p, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString + ", "
            p += 1
        End While
        ' Drops the last ", ", so two rows with serials A and B give "...série A, B ?".
        message = message.Substring(0, message.Length - 2)
        message += " ?"
        ' p is reused to hold the pressed button's index.
        p = SBOapp.MessageBox(message, 1, "Oui", "Non")
        If p = 1 Then
            frmAssistantTransfertDepot_Validation(pFormUID)
        End If

    End Sub

    ''' <summary>
    ''' Checks for a transfer date and a new agency before any transaction starts. It then processes
    ''' each selected card, rolling everything back on the first failure. Finally it saves the
    ''' collected operation, commits, optionally launches the amendment document, corrects the
    ''' contract numbering and closes the wizard.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_Validation(ByVal pFormUID As String)
        Dim AnnulTransfert As New clsAnnulTransfertDepot
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oItems As SAPbouiCOM.Items = oForm.Items
            Dim oGrid As SAPbouiCOM.Grid
            oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
            Dim oSelRows As SAPbouiCOM.SelectedRows = oGrid.Rows.SelectedRows


            Dim tRecordset As SAPbobsCOM.Recordset
            Dim tRecordset_InitEvt As SAPbobsCOM.Recordset

            Dim oCEC As SAPbobsCOM.CustomerEquipmentCards
            Dim Sql As String = ""
            Dim oServiceContracts As SAPbobsCOM.ServiceContracts

            Dim insID As String

            Dim ErrorCode As Integer
            Dim ErrorMsg As String = ""

            'Récupération des valeurs de l'écran
            Dim AgenceNew As String

            Dim i As Integer


            Dim StatutDuMateriel As String


            AddLog("frmAssistantTransfertDepot_Validation : Début", 3)

            If SBOTools.GetValEditText(pFormUID, "tDateTrf") = "" Then
                AddLog("frmAssistantTransfertDepot_Validation : Date non valide", 3)
                SBOapp.MessageBox("Veuillez renseigner la date du transfert")
                Return
            End If

            AgenceNew = SBOTools.GetValDataSource(pFormUID, "AgenceNew")
            If AgenceNew = "" Then
                AddLog("frmAssistantTransfertDepot_Validation : Nouvelle agence non définis", 3)
                SBOapp.MessageBox("Veuillez renseigner la nouvelle agence")
                Return
            End If


            tRecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            tRecordset_InitEvt = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oCEC = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            oServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

            ' Everything up to the commit after AnnulTransfert.Save is a single transaction, and
            ' each early exit inside the loop rolls it back.
            SBOTools.StartTransaction()

            ' Clears frmSelectionModeleContrat's shared state before this run refills its insID
            ' array.
            frmSelectionModeleContrat.ResetParam()




            ' VB ReDim takes an upper bound, so the array has Count+1 slots while the loop fills
            ' 0..Count-1.
            ReDim frmSelectionModeleContrat.insID(oSelRows.Count)
            For i = 0 To oSelRows.Count - 1
                ' Column 0 is OINS.insID. Integer.Parse below throws on a non-numeric value, and
                ' the Catch then rolls back.
                insID = CStr(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                'on ajoute l'FE dans la liste des FEs conernées pour le docuemnt du GED
                AnnulTransfert.AddElements(insID, clsAnnulation.enTypeElement.FicheEquipement)

                frmSelectionModeleContrat.insID(i) = (Integer.Parse(insID))

                'vérif si il a un appel de services
                If checkServicesCallsOnFE(insID.ToString) Then
                    If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantTransfertDepot_Validation : Validation impossible, un appel de service existe sur ce contrat", 3)
                    SBOapp.MessageBox("Validation impossible, un appel de service existe sur cette la FE n°" + insID)
                    Exit Sub
                End If

                AddLog("frmAssistantTransfertDepot_Validation : Traitement de la FE ", 4)

                oCEC.GetByKey(insID)

                'Sauvegarde de l'historique de la FE
                Dim tAgenceAct As String 'U_MG2S_AgenceInt

                ' Read before the overwrite below so the previous agency can be written into
                ' U_Libelle1 of both event tables.
                tAgenceAct = CStr(oCEC.UserFields.Fields.Item("U_MG2S_AgenceInt").Value)

                ' Called before the agency change, so it receives the card in its pre-transfer
                ' state.
                AnnulTransfert.SaveInfoFE(insID, oCEC)


                'Modification de l'agence de la FE
                oCEC.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = AgenceNew

                ' A nonzero Update result means failure: GetLastError supplies the code and text,
                ' and the rollback undoes every card handled so far.
                If oCEC.Update() <> 0 Then
                    SBOcomp.GetLastError(ErrorCode, ErrorMsg)
                    SBOTools.SetStatusBarMessage("NorneFen : Impossible de transferer la fiche equipement n°" & insID & " : Err#" & ErrorCode.ToString & ":" & ErrorMsg, CType(5, SAPbouiCOM.BoMessageTime), True)

                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    AddLog("frmAssistantTransfertDepot_Validation : RollBack effectué", 3)
                    Exit Sub

                Else
                    AddLog("frmAssistantTransfertDepot_Validation : Traitement de la FE " + insID.ToString() + " : Transfert vers le dépot " + AgenceNew + " réussi", 5)

                End If

                'récupération du statut du matériel
                tRecordset.DoQuery("Select 1 From CTR1 INNER JOIN OCTR on OCTR.ContractID=CTR1.ContractID where CTR1.InsID = '" & insID.ToString & "' and OCTR.SrvcType ='R' and OCTR.Status ='F'")
                StatutDuMateriel = IIf(tRecordset.EoF, "Matériel en parc", "Matériel gelé")

                ' Code and Name are computed within the INSERT as max(code)+1 cast to text, so
                ' existing codes 1 and 7 give '8'. An empty table makes max NULL, and coalesce
                ' turns it into '0'. Every existing code must cast to integer or the insert fails.
                Sql = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID)" & _
                      " SELECT " & _
                      "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                      "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                      insID.ToString & ", "

                Sql += "'" & StrClean(oCEC.CustomerCode) & "', "

                ' U_Date and U_Heure take the current date and time, so 14:05 is stored as '1405'.
                Sql += "'" & Format(Now(), "yyyyMMdd") & "',"
                Sql += "'" & Format(Now(), "HHmm") & "',"
                Sql += "14,"
                ' U_Date1 takes the edit text as typed, with quotes doubled, while the contract
                ' events below use the DateTRF data source formatted as yyyyMMdd.
                Sql += "'" & SBOTools.GetValEditText(pFormUID, "tDateTrf").Replace("'", "''") & "',"
                Sql += "'" & StrClean(tAgenceAct) & "',"
                Sql += "'" & StrClean(AgenceNew) & "',"
                Sql += "'" & StatutDuMateriel & "',"
                Sql += "'',"
                Sql += "'" & StrClean(SBOcomp.UserName) & "',"
                Sql += "'" & StrClean(My.Computer.Name) & "',"
                ' U_ContractID comes from the card's contract with service type 'R', through
                ' GetSelect.
                Sql += "'" & SBOTools.GetSelect("SELECT CTR1.ContractID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.InsID = " & insID.ToString & " AND OCTR.SrvcType ='R'") & "' "
                Sql += " FROM [@IXVINOR_NORNEFEN_EVTFE]"
                AddLog("frmAssistantTransfertDepot_Validation : " & Sql, 6)

                tRecordset_InitEvt.DoQuery(Sql)

                'Récupération de la clé de l'événement créé
                AnnulTransfert.AddLastEvtFE()


                'Ajout d'un événement sur chaque contrat lié à la fiche equipement
                tRecordset.DoQuery("Select ContractId From CTR1 where InsID = '" & insID.ToString & "' ")
                ' Walks every CTR1 line of the card, whatever the service type, and writes one
                ' EVTCS event per line.
                While (tRecordset.EoF = False)

                    AddLog("frmAssistantTransfert_DoValidationCS : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                    Sql = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer)" & _
                                  " SELECT " & _
                                  "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                                  "cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & _
                                  tRecordset.Fields.Item(0).Value.ToString & ", "

                    Sql += "'" & StrClean(oCEC.CustomerCode) & "', "

                    Sql += "'" & Format(Now(), "yyyyMMdd") & "',"
                    Sql += "'" & Format(Now(), "HHmm") & "',"
                    Sql += "14,"
                    Sql += "'" & Format(CDate(oForm.DataSources.UserDataSources.Item("DateTRF").Value), "yyyyMMdd") & "',"
                    Sql += "'" & StrClean(tAgenceAct) & "',"
                    Sql += "'" & StrClean(AgenceNew) & "',"
                    Sql += "'" & StatutDuMateriel & "',"
                    Sql += "'',"
                    Sql += "'" & StrClean(SBOcomp.UserName) & "',"
                    Sql += "'" & StrClean(My.Computer.Name) & "'"

                    Sql += " FROM [@IXVINOR_NORNEFEN_EVTCS]"
                    AddLog("frmAssistantTransfertDepot_Validation : " & Sql, 6)

                    tRecordset_InitEvt.DoQuery(Sql)

                    'Récupération de la clé de l'événement créé
                    AnnulTransfert.AddLastEvtCS()
                    ' Without MoveNext the loop would never reach EoF.
                    tRecordset.MoveNext()
                End While

            Next

            AddLog("frmAssistantTransfertDepot_Validation : Proposition d'edition du document ", 5)
            ' Runs while the transaction is still open, before the commit.
            Dim reponseSave As String = AnnulTransfert.Save


            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit)

            ' This question comes after the commit, so answering "Non" keeps the transfer. "Oui"
            ' fills frmSelectionModeleContrat's shared fields, alongside the insID array filled in
            ' the loop, before calling its Load.
            If SBOapp.MessageBox("Voulez-vous générer le document ""Transfert de dépôt""?", 1, "Oui", "Non") = 1 Then
                AddLog("frmAssistantTransfertDepot_Validation : Edition du document ", 4)
                frmSelectionModeleContrat.Operation = AnnulTransfert.NumOperation
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                frmSelectionModeleContrat.PrefixDoc = "Av_TrfDepot"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle d'avenant"
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load()
            Else
                AddLog("frmAssistantTransfertDepot_Validation : Pas d'édition du document", 5)
            End If


            AddLog("frmAssistantTransfertDepot_Validation : Corrige le prochain numéro de contrat de service", 5)
            ' This runs after the commit, so a failure here only warns the user and does not undo
            ' the transfer.
            If (SBOTools.CorrectServiceContractNextKey() = False) Then
                SBOTools.SetStatusBarMessage("NorneFen : " + SBOTools.LastErrorString, CType(5, SAPbouiCOM.BoMessageTime), True)
                SBOapp.MessageBox("Le transfert de dépot a été effectué, mais la correction des appels de service a échouée. Merci de contacter votre support.")
            Else
                SBOTools.SetStatusBarMessage("NorneFen : " & "Transfert effectué.", CType(5, SAPbouiCOM.BoMessageTime), False)
                SBOapp.MessageBox("Transfert effectué.")
            End If
            AddLog("frmAssistantTransfertDepot_Validation : Fermeture de la fenêtre de l'assistant", 5)
            ' The wizard is closed only on this path. Validation failures and rollbacks return
            ' earlier and leave it open.
            oForm.Close()

        Catch ex As Exception
            ' Rolls back only when a transaction is still open. An exception after the commit
            ' therefore leaves the transfer in place.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfertDepot_Validation : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            AddLog("frmAssistantTransfertDepot_Validation : RollBack effectué", 3)

        End Try
    End Sub

    ''' <summary>
    ''' Joins GetInfosFE's text for each selected card id (column 0) with line breaks and no leading
    ''' break, so two selections give "infoA" + newline + "infoB". On error it returns whatever was
    ''' built so far.
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String
        Dim oSelRows As SAPbouiCOM.SelectedRows
        Dim TotLigne As Integer
        Dim p As Integer = 0
        Dim txt As String = String.Empty
        Dim oGrid As SAPbouiCOM.Grid

        ' These lookups sit outside the Try, so a missing form or grid raises to the caller.
        oGrid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

        oSelRows = oGrid.Rows.SelectedRows
        TotLigne = oSelRows.Count

        Try


            While p < TotLigne
                If txt <> String.Empty Then txt &= vbNewLine

                txt &= GetInfosFE(oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelRows.Item(p, SAPbouiCOM.BoOrderType.ot_RowOrder))))

                p += 1

            End While
            Return txt
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
            Return txt

        End Try

    End Function



    ''' <summary>
    ''' Lists the active cards, those of the agency chosen in cAgenceAct when one is, sorted on the
    ''' pressed column.
    ''' </summary>
    Public Sub frmAssistantTransfertDepot_RefreshList(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            Dim Qry As String = frmAssistantTransfertDepot_ReqSql
            Dim AgenceAct As String = SBOTools.GetValComboBox(pFormUID, "cAgenceAct")
            ' The agency value goes through StrClean(…, False) and is quoted. It follows the base
            ' query's trailing space, giving "... Status='A' AND U_MG2S_AgenceInt='X' ".
            If AgenceAct <> "" Then Qry &= "AND U_MG2S_AgenceInt='" & StrClean(AgenceAct, False) & "' "
            ' The column name is bracketed with any ']' doubled, so a name containing ']' stays
            ' inside the identifier.
            If pOrderBy IsNot Nothing AndAlso pOrderBy <> "" Then Qry &= "ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(Qry)
            ' The reloaded DataTable has no selection, so Next is disabled until a grid press
            ' selects a row again.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfertDepot_RefreshList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub
End Module
