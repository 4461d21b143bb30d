' Drives a single-pane wizard form in the SAP Business One UI that creates, updates or terminates
' a one-off rental request, stored as a service contract. The item event handler sends button
' presses, focus changes, combo selections and choose-from-list picks to the routines below. All
' of them read and write the form's user data sources, looked up by the form UID. Load must run
' first: it checks the delink item group parameter, builds a uniquely named form from its XML
' definition and fills the contract model combo. Validation then creates or fetches the contract
' inside a transaction, records it through clsAnnulDemandeLP, rewrites its lines and commits, and
' the module-level fields are shared by every open instance of the form.
#Region "Option(s)"
Option Explicit On
#End Region 'Option(s)

Imports NorneFen.modNorneFen
Imports MG2S_SBOClass

Module frmAssistantDemandeLocPonc
#Region "Variable(s)"
    ''' <summary>
    ''' Number of panes in the wizard; with the value 1, pressing the Next button on pane 1 takes
    ''' the finish branch of bSuivant_Click.
    ''' </summary>
    Const frmAssistantDemandeLocPonc_NbEcran As Integer = 1
    ''' <summary>
    ''' Counter appended to the form UID in Load so that each opening gets a distinct UID; the code
    ''' only ever increments it.
    ''' </summary>
    Public MG2S_FAsDLoc_Count As Integer
    Public frmAssistantDemandeLocPonc_Key As String
    Public frmAssistantDemandeLocPonc_ReqSql_OrderBy As String = ""
    Public frmAssistantDemandeLocPonc_ReqSql As String
    ''' <summary>
    ''' Customer code of the current request. It is set from a customer pick or from a loaded
    ''' contract, cleared by bNew and passed to ShowContratsConditionsSpecifics.
    ''' </summary>
    Public frmAssistantDemandeLocPonc_CardCode As String
    Private frmAssistantDemandeLocPonc_EnCoursSelectModele As Boolean = False
    ''' <summary>
    ''' Each entry is "itemUID:label". CheckSaisie splits at the first colon, picks the kind of
    ''' check from the first letter of the UID (t for edit text, c for combo) and reports the label
    ''' of the first empty item in array order.
    ''' </summary>
    Private frmAssistantDemandeLocPonc_Champs_Obligatoires As String() = {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tNom:Nom de chantier", "tTypeMat:Type de matériel demandé"}
    ''' <summary>
    ''' Raised by bNew while it empties the form, so that RenseigneAdresse posts no "site name not
    ''' valid" message for the cleared values.
    ''' </summary>
    Private frmAssistantDemandeLocPonc_IgnoreErreurChantier As Boolean = False
#End Region 'Variable(s)

    ''' <summary>
    ''' Event dispatcher for every instance of this form; it only reacts to events and never changes
    ''' pBubbleEvent, so no event is blocked.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bCreerCh"
                        frmAssistantDemandeLocPonc_bCreer_Click(pFormUID)
                    Case "bSuivant"
                        frmAssistantDemandeLocPonc_bSuivant_Click(pFormUID)
                    Case "bDelete"
                        frmAssistantDemandeLocPonc_bDelete_Click(pFormUID)
                    Case "bNew"
                        frmAssistantDemandeLocPonc_bNew_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantDemandeLocPonc_bPrecedent_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        ' Leaving the site name field looks the site up by the selected client and
                        ' the typed name, then fills the disabled address fields or clears them.
                        frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)
                    Case "tDateDeb"
                        ' Leaving the start date recomputes the end date from the selected model,
                        ' exactly as picking a model does.
                        frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                ' Once a request number has been loaded, focus moves off that field and the field
                ' is locked, so the loaded number cannot be overwritten until bNew re-enables it.
                Dim ActiveItem As String = SBOforms.item(pFormUID).ActiveItem
                If ActiveItem = "tDemandNum" AndAlso SBOforms.item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx <> "" Then
                    SBOforms.item(pFormUID).ActiveItem = "tCardCode"
                    SBOforms.item(pFormUID).Items.Item("tDemandNum").Enabled = False
                End If
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cModeleCon"
                        frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form layout; Load reapplies it through FormXMLLoadSettings before the
                ' next form is created.
                SBOTools.FormSaveSettings("NorneFen", pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                frmAssistantDemandeLocPonc_ChooseFromList(pFormUID, pEvent)
        End Select
    End Sub

    ''' <summary>
    ''' Builds and opens a new instance of the wizard. It stops with a message box when U_GrpDelnk
    ''' in record 1 of the parameter table is 0. Otherwise it stores that group in
    ''' SBOTools.oItemGroupsDeLink, which Validation later puts on every contract line.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_Load()
        Dim xmlDoc As New Xml.XmlDocument
        Try
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            ' A group of 0 counts as unset, and the form is not created at all.
            If SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", 1, "Ok", "", "")
                Exit Sub
            End If

            SBOTools.oItemGroupsDeLink = CInt(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_GrpDelnk").Value)

            ' With MG2S_FAsDLoc_Count at 0 the UID is "MG2S_FAsDLo0", and the next opening gets
            ' "MG2S_FAsDLo1".
            Dim NomForm As String = "MG2S_FAsDLo" & MG2S_FAsDLoc_Count.ToString()
            MG2S_FAsDLoc_Count += 1

            xmlDoc.Load(AppPath & "frmAssDLoc.srf")
            ' Rewrites the image folder embedded in the XML definition to the add-on's own folder,
            ' so the form's pictures are read from AppPath.
            xmlDoc.InnerXml = xmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The UID is replaced in the XML before LoadBatchActions, so each instance is created
            ' under its own UID and SBOforms.Item(NomForm) finds this one.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = NomForm

            SBOTools.FormXMLLoadSettings("NorneFen", xmlDoc)
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            Dim Form As SAPbouiCOM.Form = SBOforms.Item(NomForm)
            Dim sboConditions As SAPbouiCOM.Conditions
            Dim oCondition As SAPbouiCOM.Condition

            ' The bracket counts build ((U_TypeLoc = 'C' OR U_TypeLoc = 'P') AND (Status = 'D')):
            ' the first condition opens two brackets, the second closes one, and the third opens
            ' one and closes two.
            sboConditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCondition = sboConditions.Add
            oCondition.BracketOpenNum = 2
            oCondition.Alias = "U_TypeLoc"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "C"
            oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR

            oCondition = sboConditions.Add
            oCondition.Alias = "U_TypeLoc"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "P"
            oCondition.BracketCloseNum = 1
            oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCondition = sboConditions.Add
            oCondition.BracketOpenNum = 1
            oCondition.Alias = "Status"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "D"
            oCondition.BracketCloseNum = 2

            ' Only contracts matching that filter are offered when the user picks a request
            ' number.
            Form.ChooseFromLists.Item("CFL_CTR").SetConditions(sboConditions)

            ' A fresh Conditions object is used so that the article list is limited to items
            ' managed by serial number, with none of the contract filter.
            sboConditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
            oCondition = sboConditions.Add

            oCondition.Alias = "ManSerNum"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "Y"
            Form.ChooseFromLists.Item("CFLArticle").SetConditions(sboConditions)

            ' The start date defaults to today, in the same ddMMyyyy form that ComboSelect writes
            ' back for the end date.
            Form.DataSources.UserDataSources.Item("DateMES").Value = Format(Now(), "ddMMyyyy")

            ' Models are loaded only after the form exists, because LoadModeles finds the combo
            ' through the form UID.
            frmAssistantDemandeLocPonc_LoadModeles(NomForm)

            Form.Items.Item("bPrecedent").Enabled = False

            ' Address fields are display only; RenseigneAdresse fills them from the site table.
            Form.Items.Item("tAdr1").Enabled = False
            Form.Items.Item("tAdr2").Enabled = False
            Form.Items.Item("tAdr3").Enabled = False
            Form.Items.Item("tCP").Enabled = False
            Form.Items.Item("tVille").Enabled = False

            ' With a single pane there is no next page, so the button starts out as the finish
            ' button.
            CType(Form.Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
        Catch ex As Exception
            ' Any failure here is only reported in the status bar.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Below the last pane it enables Previous, moves forward one pane and renames the button when
    ''' it reaches the last pane. On the last pane it asks for confirmation, worded as a creation
    ''' when no request number is loaded and as an update otherwise. It calls Validation only when
    ''' the user answers Oui (button 1).
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_bSuivant_Click(ByVal pFormUID As String)
        Dim msg As String

        ' On affiche l'onglet suivant
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantDemandeLocPonc_NbEcran Then
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
            SBOforms.Item(pFormUID).PaneLevel += 1
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantDemandeLocPonc_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
            ' Action Terminer
        Else
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx = "" Then
                msg = "Confirmez-vous la création demande de location ponctuelle ?"
            Else
                msg = "Confirmez-vous la mise à jour de la demande de location ponctuelle ?"
            End If
            If SBOapp.MessageBox(msg, 1, "Oui", "Non") = 1 Then
                frmAssistantDemandeLocPonc_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the site creation form with this form's UID and the selected customer code; when no
    ''' customer has been chosen it only shows a warning.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx <> "" Then
                frmChantiers.frmChantiers_Load(pFormUID, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx())
            Else
                SBOapp.MessageBox("Veuillez d'abord sélectionner un client", 1, "Ok", "", "")
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantDemandeLocPonc_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Steps back one pane, restores the "Suivant" caption and disables itself once it reaches pane
    ''' 1. When already at pane 1 or below, it only disables itself.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            SBOforms.Item(pFormUID).PaneLevel -= 1
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Terminates the loaded request rather than removing it. Inside a transaction it loads the
    ''' contract numbered in DemandeNum and records it in clsAnnulDemandeLP as an existing, deleted
    ''' contract. It then sets the status to terminated, with the termination date equal to the end
    ''' date. On success it saves the cancellation record, resets the form and commits.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_bDelete_Click(ByVal pFormUID As String)
        Dim ContractID As String
        Dim clsAnnulDoc As New clsAnnulDemandeLP

        Try
            ContractID = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx
            ' Answer 2 is "Non"; no transaction has started yet, so leaving here needs no
            ' rollback.
            If SBOapp.MessageBox("Confirmer vous la suppression de la demande de location n°" & ContractID & "?", 1, "Oui", "Non") = 2 Then
                Exit Sub
            End If

            SBOTools.StartTransaction()


            clsAnnulDoc.ContractID = ContractID

            Dim ContratMaster As SAPbobsCOM.ServiceContracts
            ContratMaster = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            ' CInt throws on a non-numeric number; the Catch block turns that into a rollback and
            ' a status message.
            If Not ContratMaster.GetByKey(CInt(ContractID)) Then
                ' Contrat non trouvé
                SBOTools.StatusBarSetText("NorneFen : frmAssistantDemandeLocPonc_bDelete_Click : Impossible d'accéder a la demande de location")
                ' Every early exit after StartTransaction ends the transaction with a rollback.
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                Exit Sub
            End If

            clsAnnulDoc.isNewContractID = False

            clsAnnulDoc.deleted = True

            clsAnnulDoc.AddElements(ContractID, clsAnnulation.enTypeElement.ContratDeService)
            ContratMaster.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
            ContratMaster.TerminationDate = ContratMaster.EndDate
            ' A non-zero return from Update is an API error; its text comes from
            ' GetLastErrorDescription.
            If ContratMaster.Update() <> 0 Then
                SBOTools.StatusBarSetText("NorneFen : frmAssistantDemandeLocPonc_bDelete_Click : " & SBOcomp.GetLastErrorDescription())
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                Exit Sub
            End If
            ' The cancellation record is saved only after the contract update has succeeded, and
            ' before the commit.
            clsAnnulDoc.Save()
            ' The form is cleared before the commit, so the user is left with an empty wizard
            ' ready for a new request.
            frmAssistantDemandeLocPonc_bNew_Click(pFormUID)

            SBOTools.EndTransaction()

        Catch ex As Exception
            ' Rolls back on any exception, including one raised by the cancellation record or by
            ' the form reset.
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            SBOTools.StatusBarSetText("NorneFen : frmAssistantDemandeLocPonc_bDelete_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub


    ''' <summary>
    ''' Resets the wizard to an empty new request. It clears every request data source, hides Delete
    ''' and New by moving them to pane 2, re-enables the request number and model fields, and
    ''' restores the finish caption.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_bNew_Click(ByVal pFormUID As String)
        ' The RenseigneAdresse call below runs with an empty client and site name; the flag keeps
        ' a failed lookup from being reported as an error.
        frmAssistantDemandeLocPonc_IgnoreErreurChantier = True
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeMat").Value = ""
        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Remarques").Value = ""


        ' An item shows only while the pane level lies between its FromPane and ToPane, so pane 2
        ' hides these buttons on this single-pane form; ChooseFromList moves them back to pane 1.
        SBOforms.Item(pFormUID).Items.Item("bDelete").ToPane = 2
        SBOforms.Item(pFormUID).Items.Item("bNew").ToPane = 2
        SBOforms.Item(pFormUID).Items.Item("bDelete").FromPane = 2
        SBOforms.Item(pFormUID).Items.Item("bNew").FromPane = 2

        frmAssistantDemandeLocPonc_CardCode = ""
        ' Called here to empty the site and address fields through its not-found branch.
        frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)

        SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific.caption = "Terminer"

        SBOforms.Item(pFormUID).Items.Item("tDemandNum").Enabled = True
        SBOforms.Item(pFormUID).ActiveItem = "tDemandNum"
        SBOforms.Item(pFormUID).Items.Item("cModeleCon").Enabled = True

        frmAssistantDemandeLocPonc_IgnoreErreurChantier = False
    End Sub

    ''' <summary>
    ''' Handles picks made from edit fields only. For tCardCode, the first two columns of the first
    ''' selected row give the customer code and name. For any other edit field, which is the request
    ''' number, the first column is taken as a ContractID, and the contract is read back from OCTR
    ''' to fill the whole form in update mode.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            If pEvent.ItemUID <> "" AndAlso SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                Dim CFLEvent As SAPbouiCOM.ChooseFromListEvent = pEvent
                Dim matrixItem As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific
                ' SelectedObjects is Nothing when the list closes without a choice.
                If Not CFLEvent.SelectedObjects Is Nothing Then
                    If pEvent.ItemUID = "tCardCode" Then
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                        ' The code goes into whatever data source the field is bound to, and the
                        ' name goes to NomClient.
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(matrixItem.DataBind.Alias).Value = CFLEvent.SelectedObjects.GetValue(0, 0).ToString
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = CFLEvent.SelectedObjects.GetValue(1, 0).ToString
                        frmAssistantDemandeLocPonc_CardCode = CFLEvent.SelectedObjects.GetValue(0, 0).ToString
                        ShowContratsConditionsSpecifics(frmAssistantDemandeLocPonc_CardCode)
                    Else
                        Dim rs As SAPbobsCOM.Recordset
                        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' Field positions follow this SELECT: 0 Remarks1, 1 cstmrCode, 2
                        ' CntrcTmplt, 3 StartDate, 4 EndDate, 5 cstmrName. The two user fields are
                        ' read by name.
                        rs.DoQuery("Select Remarks1, cstmrCode, CntrcTmplt, StartDate, EndDate,cstmrName, U_MG2S_DMDMAT, U_MG2S_DMDREM from OCTR where ContractID='" & MG2S_ClassLib.Objets.StrClean(CFLEvent.SelectedObjects.GetValue(0, 0).ToString) & "'")
                        If Not rs.EoF Then
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(matrixItem.DataBind.Alias).Value = CFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            Dim remarque As String = rs.Fields.Item(0).Value.ToString
                            Dim Chantier As String = ""
                            ' The site name is the text starting two characters after the first
                            ' colon, which matches the "Chantier : name" remark written by
                            ' Validation. For "Chantier : Quai Nord" the colon is at index 9, so
                            ' the name starts at index 11. A colon at index 0, or no colon at all,
                            ' leaves the name empty; Math.Min keeps the start inside the string.
                            If remarque.IndexOf(":") > 0 Then
                                Chantier = remarque.Substring(Math.Min(remarque.IndexOf(":") + 2, remarque.Length))
                            End If

                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = rs.Fields.Item(2).Value.ToString
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = CStr(rs.Fields.Item(3).Value)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = CStr(rs.Fields.Item(4).Value)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = CStr(rs.Fields.Item(1).Value)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = CStr(rs.Fields.Item(5).Value)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = Chantier
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeMat").Value = CStr(rs.Fields.Item("U_MG2S_DMDMAT").Value)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Remarques").Value = CStr(rs.Fields.Item("U_MG2S_DMDREM").Value)

                            ' Showing Delete and New on pane 1 makes them available only while an
                            ' existing request is loaded.
                            SBOforms.Item(pFormUID).Items.Item("bDelete").ToPane = 1
                            SBOforms.Item(pFormUID).Items.Item("bNew").ToPane = 1
                            SBOforms.Item(pFormUID).Items.Item("bDelete").FromPane = 1
                            SBOforms.Item(pFormUID).Items.Item("bNew").FromPane = 1

                            ' The model of an existing request is locked, but Validation still
                            ' writes the combo's value back to the contract.
                            SBOforms.Item(pFormUID).Items.Item("cModeleCon").Enabled = False

                            frmAssistantDemandeLocPonc_CardCode = CStr(rs.Fields.Item(1).Value)
                            ' Looks the site up again, using the restored client code and the site
                            ' name just set.
                            frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, pFormUID)

                            ' The finish button now reads as an update; bSuivant_Click words its
                            ' confirmation from DemandeNum in the same way.
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific.caption = "Mettre à jour"

                            SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True

                        End If

                    End If
                Else
                    ' When a customer or request pick is cancelled, the site creation button is
                    ' disabled again.
                    If pEvent.ItemUID = "tCardCode" OrElse pEvent.ItemUID = "tDemandNum" Then
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantDemandeLocPonc_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Computes the end date as the start date plus the model's Duration in months, minus one day,
    ''' and writes it to DateFIN in ddMMyyyy form. A start on the 15th with Duration 3 gives the
    ''' 14th of the third month after. Nothing changes when the model name is not found in OCTT.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_cModeleCon_ComboSelect(ByVal pFormUID As String)
        ' Without a start date it only shows a warning and leaves the end date as it is.
        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'", 1, "Ok", "", "")
            Exit Sub
        End If

        Try
            ' When no model is selected, Selected is Nothing; the resulting exception is caught
            ' and shown in the status bar.
            Dim cModeleCon As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)
            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & MG2S_ClassLib.Objets.StrClean(cModeleCon.Selected.Value) & "'")
            If Not rs.EoF Then ' Modele trouvé
                Dim dateDeb As Date = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value
                ' Adding months first and then subtracting the day makes the period end on the day
                ' before the same day of the month.
                dateDeb = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, CInt(rs.Fields.Item("Duration").Value), dateDeb))

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dateDeb, "ddMMyyyy")
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Refills the model combo with the names of non-deleted contract templates of rental type C or
    ''' P, the same type filter that CFL_CTR applies to contracts. Each name is both the value and
    ''' the description, so Validation and ComboSelect can use the selected value as the template
    ''' name.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_LoadModeles(ByVal pFormUID As String)
        Try
            Dim req As String
            Dim rs As SAPbobsCOM.Recordset
            req = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(req)
            Dim cModeleCon As SAPbouiCOM.ComboBox = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)
            ' Existing entries are removed one at a time at index 0, so reloading never duplicates
            ' names.
            While cModeleCon.ValidValues.Count > 0
                cModeleCon.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            While Not rs.EoF
                cModeleCon.ValidValues.Add(rs.Fields.Item("TmpltName").Value.ToString, rs.Fields.Item("TmpltName").Value.ToString)
                rs.MoveNext()
            End While
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the site name and address data sources from the site table. With codeChantier it looks
    ''' the site up by code; otherwise it uses the Client data source together with the current text
    ''' of tNom. A miss on the code path leaves the fields unchanged, while a miss on the name path
    ''' empties them all. Either miss posts a status message unless IgnoreErreurChantier is set.
    ''' </summary>
    Public Sub frmAssistantDemandeLocPonc_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Try
            Dim rs As SAPbobsCOM.Recordset
            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If codeChantier IsNot Nothing Then
                rs.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & MG2S_ClassLib.Objets.StrClean(codeChantier) & "'")
                If Not rs.EoF Then
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = rs.Fields.Item("U_Nom").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = rs.Fields.Item("U_Adr1").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = rs.Fields.Item("U_Adr2").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = rs.Fields.Item("U_Adr3").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = rs.Fields.Item("U_CP").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = rs.Fields.Item("U_Ville").Value
                Else
                    If Not frmAssistantDemandeLocPonc_IgnoreErreurChantier Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_RenseigneAdresse : Nom de chantier non valide")
                    End If
                End If
            Else
                ' The name comes from the edit control's current text rather than the data source,
                ' so text typed just before focus is lost is included.
                rs.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & MG2S_ClassLib.Objets.StrClean(SBOforms.item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx) & "' and U_Nom = '" & MG2S_ClassLib.Objets.StrClean(CType(SBOforms.item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString) & "'")
                If Not rs.EoF Then
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = rs.Fields.Item("U_Nom").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = rs.Fields.Item("U_Adr1").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = rs.Fields.Item("U_Adr2").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = rs.Fields.Item("U_Adr3").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = rs.Fields.Item("U_CP").Value
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = rs.Fields.Item("U_Ville").Value
                Else
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    If Not frmAssistantDemandeLocPonc_IgnoreErreurChantier Then
                        SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_RenseigneAdresse : Nom de chantier non valide")
                    End If
                End If
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Vérifie si les champs obligatoires (déclaré dans la constante du module) sont correctement renseignés
    ''' </summary>
    ''' <param name="pformUid">UID du formulaire a verifier</param>
    ''' <returns>Retourne le libellé du premier champ non remplis, sinon retourne une string vide</returns>
    ''' <remarks></remarks>
    Public Function frmAssistantDemandeLocPonc_CheckSaisie(ByVal pformUid As String) As String
        ' Walks the mandatory list in array order and returns at the first empty item.
        Dim cnt As Integer = 0
        Dim uid As String
        Dim item As SAPbouiCOM.Item
        For cnt = 0 To frmAssistantDemandeLocPonc_Champs_Obligatoires.Length - 1
            uid = frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).Substring(0, frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).IndexOf(":"))
            item = SBOforms.item(pformUid).Items.Item(uid)

            ' For "cModeleCon:Modèle de contrat" the UID is cModeleCon with prefix c, so the check
            ' fails when no entry is selected and returns "Modèle de contrat".
            Select Case uid.Substring(0, 1).ToLower
                Case "t"
                    If CType(item.Specific, SAPbouiCOM.EditText).Value.Trim = "" Then
                        Return frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).Substring(frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).IndexOf(":") + 1)
                    End If
                Case "c"
                    If CType(item.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                        Return frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).Substring(frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).IndexOf(":") + 1)
                    End If
                    If uid.Equals("cSouche") AndAlso (CType(item.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse CType(item.Specific, SAPbouiCOM.ComboBox).Selected.Value = 0) Then
                        Return frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).Substring(frmAssistantDemandeLocPonc_Champs_Obligatoires(cnt).IndexOf(":") + 1)
                    End If
            End Select
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Créer (ou modifie un contrat de service en demande de location
    ''' </summary>
    ''' <param name="pFormUID">UID du formulaire </param>
    ''' <remarks></remarks>
    Public Sub frmAssistantDemandeLocPonc_Validation(ByVal pFormUID As String)
        ' Creation and update share one path. The contract is first added or loaded and reloaded,
        ' then both branches set the same header fields, lines and user fields and update again.
        ' Raw SQL then trims the lines before the commit.
        Dim contratLocation As SAPbobsCOM.ServiceContracts
        Dim req, ErrMess As String
        Dim rs As SAPbobsCOM.Recordset
        Dim clsAnnulDoc As New clsAnnulDemandeLP
        Try
            SBOTools.AddLog("frmAssistantDemandeLocPonc_Validation : Début", 3)

            SBOTools.AddLog("frmAssistantDemandeLocPonc_Validation : Vérification de la saisie", 4)
            ' An empty mandatory field stops the process before any transaction starts; "(Err)" is
            ' stripped from the label shown to the user.
            ErrMess = frmAssistantDemandeLocPonc_CheckSaisie(pFormUID)
            If ErrMess <> "" Then
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & ErrMess.Replace("(Err)", ""), 1, "Ok", "", "")
                SBOTools.AddLog("frmAssistantDemandeLocPonc_Validation : Erreur : les champs ne sont pas correctement renseignés", 4)
                Exit Sub
            End If

            rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            contratLocation = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            SBOTools.AddLog("Demande de location ponctuelle : début ", 0)

            ' The serial number record is needed on both paths: its Customer column sets the first
            ' CustomerCode, and the same text is set as the line's internal serial number. Without
            ' that record nothing is written.
            rs.DoQuery("select * from OINS where InternalSN='NE PAS UTILISER'")

            If rs.EoF Then
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_Validation : Impossible de créer le nouveau contrat : Numéro de série 'NE PAS UTILISER' introuvable.", SAPbouiCOM.BoMessageTime.bmt_Short)
                Exit Sub
            End If

            SBOTools.StartTransaction()

            Dim RetCode As Integer = 0

            ' An empty DemandeNum means a new contract; otherwise that ContractID is updated.
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx = "" Then
                ' Création
                contratLocation.Lines.ItemCode = "ZTRFLOCA1"
                contratLocation.Lines.InternalSerialNum = "NE PAS UTILISER"
                contratLocation.CustomerCode = rs.Fields.Item("Customer").Value.ToString
                contratLocation.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)
                ' Juste pour le delink
                clsAnnulDoc.Client = contratLocation.CustomerCode
                RetCode = contratLocation.Add()
                ' Reloading by the new key leaves contratLocation holding the stored contract, so
                ' ContractID below is the new number. A failed Add also ends in this rollback.
                If RetCode = 0 AndAlso contratLocation.GetByKey(CInt(SBOcomp.GetNewObjectKey())) Then
                    clsAnnulDoc.isNewContractID = True
                    SBOTools.AddLog("Demande de location ponctuelle : Création du contrat Ok => mise à jour ", 0)
                    RetCode = 0
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_Validation : Impossible de retrouver le contrat que l'on vient de créer: " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Exit Sub
                End If
            Else
                ' Recup
                If contratLocation.GetByKey(CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx)) Then
                    clsAnnulDoc.isNewContractID = False
                    ' The previous start, template, end, customer and remarks are kept in the
                    ' cancellation record before any property is changed.
                    clsAnnulDoc.AncienneInfos = New Hashtable
                    clsAnnulDoc.AncienneInfos.Add("StartDate", contratLocation.StartDate)
                    clsAnnulDoc.AncienneInfos.Add("ContractTemplate", contratLocation.ContractTemplate)
                    clsAnnulDoc.AncienneInfos.Add("EndDate", contratLocation.EndDate)
                    clsAnnulDoc.AncienneInfos.Add("CustomerCode", contratLocation.CustomerCode)
                    clsAnnulDoc.AncienneInfos.Add("Remarks", contratLocation.Remarks)

                    contratLocation.ContractTemplate = SBOTools.GetValDataSource(pFormUID, "ModeleCon", True)

                    contratLocation.Lines.ItemCode = "ZTRFLOCA1"
                    contratLocation.Lines.InternalSerialNum = "NE PAS UTILISER"
                    contratLocation.CustomerCode = rs.Fields.Item("Customer").Value.ToString
                    contratLocation.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                    contratLocation.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                    ' Modification des dates pour toutes les lignes
                    Dim cnt As Integer = 0
                    ' Every existing line gets the new header dates before the first Update.
                    For cnt = 0 To contratLocation.Lines.Count - 1
                        contratLocation.Lines.SetCurrentLine(cnt)
                        contratLocation.Lines.EndDate = contratLocation.EndDate
                        contratLocation.Lines.StartDate = contratLocation.StartDate
                    Next
                    RetCode = contratLocation.Update()
                    ' Reloading after the update gives the second stage a fresh copy of the
                    ' contract.
                    If RetCode = 0 AndAlso contratLocation.GetByKey(CInt(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx)) Then
                        SBOTools.AddLog("Demande de location ponctuelle : Ouverture du contrat Ok => mise à jour ", 0)
                        RetCode = 0
                    Else
                        SBOTools.SetStatusBarMessage("NorneFen : Demande de location ponctuelle : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short)
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                        Exit Sub
                    End If
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantDemandeLocPonc_Validation : Impossible de retrouver le contrat " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DemandeNum").ValueEx & ": " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Exit Sub
                End If
            End If

            If RetCode = 0 Then

                ' From here on, both paths work on the same reloaded contract.
                clsAnnulDoc.ContractID = contratLocation.ContractID.ToString
                clsAnnulDoc.AddElements(contratLocation.ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService)

                contratLocation.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
                contratLocation.ServiceType = SAPbobsCOM.BoServiceTypes.bst_Regular

                ' Both paths reset the contract to draft status.
                contratLocation.Status = SAPbobsCOM.BoSvcContractStatus.scs_Draft

                contratLocation.StartDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb"))
                contratLocation.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))

                ' Both the initial end and the contract end user fields receive the entered end
                ' date.
                contratLocation.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                contratLocation.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
                ' CustomerCode is replaced here by the selected client, so the customer taken from
                ' the serial record lasts only until this update.
                contratLocation.CustomerCode = SBOTools.GetValDataSource(pFormUID, "Client", True)

                contratLocation.UserFields.Fields.Item("U_TypeLoc").Value = "C"

                For cnt As Integer = 0 To contratLocation.Lines.Count - 1
                    contratLocation.Lines.SetCurrentLine(cnt)
                    ' Each line is put into the delink item group read in Load.
                    contratLocation.Lines.ItemGroup = SBOTools.oItemGroupsDeLink

                    contratLocation.Lines.EndDate = contratLocation.EndDate
                    contratLocation.Lines.StartDate = contratLocation.StartDate

                Next

                contratLocation.UserFields.Fields.Item("U_MG2S_DMDMAT").Value = SBOTools.GetValEditText(pFormUID, "tTypeMat")
                contratLocation.UserFields.Fields.Item("U_MG2S_DMDREM").Value = SBOTools.GetValEditText(pFormUID, "tRemarques")
                ' The site name is stored in the remarks as "Chantier : name", which
                ' ChooseFromList parses back.
                contratLocation.Remarks = "Chantier : " & SBOTools.GetValDataSource(pFormUID, "Nom", True)

                ' The cancellation record is saved before the contract update; a failed update
                ' then rolls the transaction back.
                clsAnnulDoc.Save()

                If contratLocation.Update <> 0 Then ' Erreur de maj du contrat
                    SBOTools.SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : Impossible de modifier le contrat préenregistré. " & SBOcomp.GetLastErrorDescription)
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
                    Exit Sub
                End If


                req = "Update CTR1 set ManufSN=null, InternalSN=null, ItemCode=Null,ItemName=null,InsId=null WHERE ContractID=" & contratLocation.ContractID.ToString

                rs.DoQuery(req)

                req = "DELETE FROM CTR1 WHERE ContractID=" & contratLocation.ContractID.ToString & " and Line>1"

                rs.DoQuery(req)


                SBOTools.AddLog("Demande de location ponctuelle : Mise à jour du contrat effectuée", 0)
                ' The commit comes before the document prompt, so declining documents or a failure
                ' there does not undo the contract.
                SBOTools.EndTransaction()

                ' Parameters of the template selection form are reset. They are then filled with
                ' the client, site, contract number and operation number of the cancellation
                ' record only when the user asks for documents (answer 1).
                frmSelectionModeleContrat.ResetParam()
                If SBOapp.MessageBox("Voulez-vous générer le(s) document(s) ""Demande de location ponctuelle""?", 1, "Oui", "Non") = 1 Then
                    frmSelectionModeleContrat.CardCode = SBOTools.GetValDataSource(pFormUID, "Client", True)
                    frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
                    frmSelectionModeleContrat.PrefixDoc = "Av_Demande"
                    frmSelectionModeleContrat.Operation = clsAnnulDoc.NumOperation
                    frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de demande de location"
                    frmSelectionModeleContrat.chantier = SBOTools.GetValDataSource(pFormUID, "Nom", True)
                    frmSelectionModeleContrat.ContractID = CInt(contratLocation.ContractID.ToString)
                    frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
                End If

                ' The form closes whether or not documents were generated.
                SBOforms.Item(pFormUID).Close()
                SBOapp.MessageBox("Demande de location enregistrée", 1, "Ok", "", "")
            Else
                SBOTools.SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : Impossible de modifier le contrat que l'on vient de créer. " & SBOcomp.GetLastErrorDescription)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("frmAssistantDemandeLocPonc_Validation : " & ex.Message)
            ' Rolls back only when a transaction is open, since exceptions can occur before
            ' StartTransaction or after the commit.
            If SBOTools.InTransaction Then
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack)
            End If
        End Try
    End Sub

End Module
