' Runs a two-pane wizard that picks service contracts tied to a quotation and then rewrites the
' unit prices, the tax codes, or both, on the lines of those quotations. Load builds the form from
' an XML definition and sets the combo boxes and defaults, and the item-event handler routes the
' Next and Previous buttons, choose-from-list picks and the characteristic selector. Every filter
' lives in the form's user data sources. BuilSelectQuery turns those filters into one SQL string,
' which fills the pane-2 grid and also drives Validation, so the preview and the update run use
' the same filters. Validation walks that result, updates each quotation through the DI API, logs
' each outcome and can wrap the whole run in one transaction.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets

Module frmAssistantActuTarifs
    ''' <summary>
    ''' Appended to each form UID so that every opened wizard gets a distinct UID; it is incremented
    ''' once per load and never reset.
    ''' </summary>
    Public MG2S_FAssATR_Count As Integer
    Private Const frmAssistantActuTarifs_NbEcran As Integer = 2

#Region "Evénements"
    ''' <summary>
    ''' Shared by every open instance of this form, which is told apart by pFormUID; pBubbleEvent is
    ''' never changed here, so the default processing always continues.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bSuivant" : frmAssistantActuTarifs_bSuivant_Click(pFormUID)
                    Case "bPrecedent" : frmAssistantActuTarifs_bPrecedent_Click(pFormUID)
                    Case "bSelCaract"
                        ' A new selector is created on each click and stored in the module-level
                        ' WithEvents field, so SelectCompleted writes back into the form whose UID
                        ' is passed here.
                        FrmSelectATR = New MG2S_SBOClass.frmSelect(pFormUID, False, "")
                        FrmSelectATR.KeyColumn = "Caractéristique No"
                        FrmSelectATR.title = "Selection de caractéristique(s)"
                        ' The first column's alias matches KeyColumn, so the selected keys are
                        ' group codes, which the completion handler converts to integers.
                        FrmSelectATR.SQL_Select(True, Nothing) = "select GroupCode 'Caractéristique No',GroupName 'Nom'  from OCQG "
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ChooseFromList(pFormUID, pEvent)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the layout on close, matching FormXMLLoadSettings at load time.
                FormSaveSettings("NorneFen", pFormUID, True, False, "")
        End Select
    End Sub

    Public Sub frmAssistantActuTarifs_Load()
        Dim ParsedXml As New Xml.XmlDocument
        Try

            Dim pForm As SAPbouiCOM.Form
            ' The UID is built before the increment, so the first wizard gets suffix 0 and the
            ' next one gets suffix 1.
            Dim pFormUID As String = "MG2S_FAsATR" & MG2S_FAssATR_Count.ToString : MG2S_FAssATR_Count += 1

            ParsedXml.Load(AppPath & "frmAssATR.srf")
            ' Replaces the image folder path embedded in the form definition with the application
            ' folder, so images resolve when the XML is loaded below.
            ParsedXml.InnerXml = ParsedXml.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The UID has to be written into the XML before LoadBatchActions, because
            ' SBOForms.Item(pFormUID) below finds the new form by this UID.
            ParsedXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = pFormUID

            ' Saved settings are merged into the XML before the form exists, so they apply at
            ' creation.
            FormXMLLoadSettings("NorneFen", ParsedXml, True, False, "")
            SBOApp.LoadBatchActions(ParsedXml.InnerXml)

            pForm = SBOForms.Item(pFormUID)

            With pForm
                ' "(tous)" is added by hand because the template query returns only names;
                ' BuilSelectQuery treats "(tous)" or an empty value as no template filter.
                CType(.Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("(tous)", "(tous)")

                UI.ComboBox.LoadValidValuesByXML(pFormUID, "cModeleCon", "SELECT TmpltName FROM OCTT", True)
                ' The UNION puts "(tous)" in the list so that BuilSelectQuery can skip the group
                ' filter; group codes are cast to text so they share a column with it.
                UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSelGrpCli", "SELECT '(tous)','(tous)' UNION ALL SELECT CAST(GroupCode AS VARCHAR(10)) 'Groupe No', GroupName  'Nom' from OCRG where GROUPtype='C'", False)

                ' Validation uses only the code: OQUT keeps the line's current unit price as the
                ' base, and any other value takes the partner price from GetItemPrice.
                UI.ComboBox.LoadValidValuesByXML(pFormUID, "cTarifBase", "SELECT 'OQUT', 'Prix actuel du devis modèle' UNION ALL SELECT 'OCRD', 'Tarif du partenaire'", False)
                .DataSources.UserDataSources.Item("TarifBase").ValueEx = "OQUT"
                ' With the default factor of 1.0, a price recalculation only re-rounds the base
                ' price.
                .Items.Item("tFacteur").Specific.Value = "1.0"

                ' These six codes are the cases of the rounding Select Case in Validation; CP is
                ' preselected below.
                UI.ComboBox.LoadValidValuesByXML(pFormUID, "cMetArrond", "SELECT 'CS','au centime supérieur' " & _
                                                 " UNION ALL SELECT 'ES','à l''euro supérieur'" & _
                                                 " UNION ALL SELECT 'CP','au centime le plus proche'" & _
                                                 " UNION ALL SELECT 'EP','à l''euro le plus proche'" & _
                                                 " UNION ALL SELECT 'CI','au centime inférieur'" & _
                                                 " UNION ALL SELECT 'EI','à l''euro inférieur'", False)
                .DataSources.UserDataSources.Item("MetArrond").ValueEx = "CP"

                ' This text stays until characteristics are chosen; CarClients stays empty, which
                ' means no characteristic filter.
                .DataSources.UserDataSources.Item("CarNames").ValueEx = "(Toutes)"

                ' Defaults: a single transaction is on, processing continues on errors, and the
                ' tax swap C6 to C7 is preset but applies only when ModifTVA is ticked.
                SetValDataSource(pFormUID, "Transact", "Y", True)
                SetValDataSource(pFormUID, "FailOnErr", "N", True)
                SetValDataSource(pFormUID, "AncienTVA", "C6", True)
                SetValDataSource(pFormUID, "NouvTVA", "C7", True)

                ' The wizard opens on pane 1, so there is nothing to go back to yet.
                .Items.Item("bPrecedent").Enabled = False

                SBOForms.Item(pFormUID).PaneLevel = 1
            End With

        Catch ex As Exception
            ' Load errors go to the status bar and are not rethrown, so a failed load may leave no
            ' form or a half-built one.
            SetStatusBarMessage("NorneFen : frmAssistantActuTarifs_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try

    End Sub

    ''' <summary>
    ''' Starts from contracts whose status is not 'T' and whose quotation number in the linked user
    ''' table is not zero, then appends one AND clause per filter that is filled in. Numeric inputs
    ''' pass through CInt(Val()), so group and characteristic numbers reach SQL as integers, and
    ''' text inputs pass through StrClean. The result is declared without a type, so it is returned
    ''' as Object and holds the query string.
    ''' </summary>
    Public Function frmAssistantActuTarifs_BuilSelectQuery(ByVal pFormUID As String)
        Dim oUserDataSources As SAPbouiCOM.UserDataSources = SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources

        Dim Qry As String = "SELECT T0.contractid as 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', CntrcTmplt AS 'Type contrat', StartDate as 'Date début', T1.U_NumDevis AS 'Devis'" & _
                            " FROM OCTR T0 LEFT JOIN [@IXVINOR_CONTRATSERVICE] T1 ON T1.Code=T0.ContractID" & _
                            " WHERE T0.[Status] <>'T' AND ISNULL(U_NumDevis,0)<>0 "

        ' The group filter runs whenever the choice is not "(tous)"; a non-numeric value turns
        ' into 0 through Val.
        If GetValDataSource(pFormUID, "GrpClients", True) <> "(tous)" Then Qry &= " And CstmrCode in (Select CardCode from OCRD where GroupCode in (" & CInt(Val(GetValDataSource(pFormUID, "GrpClients", True))).ToString & "))"
        ' ClientDu and ClientAu form an inclusive text range on the customer code; either bound
        ' may be left empty.
        If GetValDataSource(pFormUID, "ClientDu", True).Trim <> "" Then Qry &= " AND CstmrCode>='" & StrClean(GetValDataSource(pFormUID, "ClientDu", True), False) & "' "
        If GetValDataSource(pFormUID, "ClientAu", True).Trim <> "" Then Qry &= " AND CstmrCode<='" & StrClean(GetValDataSource(pFormUID, "ClientAu", True), False) & "' "

        If GetValDataSource(pFormUID, "CarClients", True) <> "" Then
            ' "Where 1=0" seeds the OR chain so that every characteristic can be added with "or".
            ' For example, CarClients "3, 7" gives "Where 1=0 or QryGroup3='Y' or QryGroup7='Y'",
            ' which matches customers that have any one of them.
            Qry &= " And CstmrCode in (Select CardCode from OCRD Where 1=0 "

            For Each Car As String In GetValDataSource(pFormUID, "CarClients", True).Split(","c)
                Qry &= " or QryGroup" & CInt(Val(Car.Trim)).ToString & "='Y' "
            Next

            Qry &= ")"
        End If

        ' The template is read straight from the combo, not from a data source; Selected can be
        ' Nothing when no entry has been chosen.
        Dim vModeleCon As SAPbouiCOM.ComboBox = SBOForms.Item(pFormUID).Items.Item("cModeleCon").Specific
        If vModeleCon.Selected IsNot Nothing AndAlso (vModeleCon.Selected.Value <> "" And vModeleCon.Selected.Value <> "(tous)") Then Qry &= " AND CntrcTmplt='" & StrClean(vModeleCon.Selected.Value, False) & "'"

        If GetValDataSource(pFormUID, "ContractID", True).Trim <> "" Then Qry &= " AND ContractID='" & StrClean(GetValDataSource(pFormUID, "ContractID", True), False) & "' "
        ' Start dates are compared as quoted literals, in whatever format the data source holds.
        If GetValDataSource(pFormUID, "DateDebDu", True).Trim <> "" Then Qry &= " AND StartDate>='" & StrClean(GetValDataSource(pFormUID, "DateDebDu", True), False) & "' "
        If GetValDataSource(pFormUID, "DateDebAu", True).Trim <> "" Then Qry &= " AND StartDate<='" & StrClean(GetValDataSource(pFormUID, "DateDebAu", True), False) & "' "


        Return Qry
    End Function

    Public Sub frmAssistantActuTarifs_LoadEcran2(ByVal pFormUID As String)
        ' The query runs again each time pane 2 is entered, so after going back and changing
        ' filters the grid shows the new selection.
        CType(SBOApp.Forms.Item(pFormUID).Items.Item("ZeGrid").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantActuTarifs_BuilSelectQuery(pFormUID))
    End Sub

    ''' <summary>
    ''' A group choice is required: an empty value stops here, while "(tous)" passes. The pane
    ''' advances up to 2, the caption becomes "Terminer", and a click on pane 2 runs Validation.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_bSuivant_Click(ByVal pFormUID As String)

        If GetValDataSource(pFormUID, "GrpClients", True) = "" Then
            SBOApp.MessageBox("Vous devez sélectionner un groupe client.")
            Exit Sub
        End If

        SBOForms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        If SBOForms.Item(pFormUID).PaneLevel < 2 Then
            SBOForms.Item(pFormUID).PaneLevel += 1

            If SBOForms.Item(pFormUID).PaneLevel = 2 Then CType(SBOForms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"

            If SBOForms.Item(pFormUID).PaneLevel = 2 Then
                frmAssistantActuTarifs_LoadEcran2(pFormUID)
            End If

        Else
            frmAssistantActuTarifs_Validation(pFormUID)
        End If

    End Sub

    ''' <summary>
    ''' Goes back one pane, restores the "Suivant" caption and disables itself once pane 1 is
    ''' reached.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_bPrecedent_Click(ByVal pFormUID As String)
        If SBOForms.Item(pFormUID).PaneLevel > 1 Then
            SBOForms.Item(pFormUID).PaneLevel -= 1
            CType(SBOForms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"
            If SBOForms.Item(pFormUID).PaneLevel <= 1 Then SBOForms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False

        Else
            SBOForms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

#End Region

#Region "Fonctions"
    ''' <summary>
    ''' Copies column 0 of the first selected row into the user data source bound to the edit text
    ''' that raised the event; any other selected rows are ignored.
    ''' </summary>
    Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oFormChooseFromListEvent As SAPbouiCOM.IChooseFromListEvent = pEvent
            Dim oEditText As SAPbouiCOM.EditText = CType(SBOForms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.EditText)

            ' SelectedObjects is Nothing when the list is closed without a choice, so the field
            ' keeps its value.
            If Not oFormChooseFromListEvent.SelectedObjects Is Nothing Then
                CType(SBOForms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias), SAPbouiCOM.UserDataSource).Value = oFormChooseFromListEvent.SelectedObjects.GetValue(0, 0).ToString
            End If

        Catch ex As Exception
            StatusBarSetText("NorneFen : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads every option, asks for confirmation, then loads each quotation returned by
    ''' BuilSelectQuery, changes the lines in the item range and updates it. Failures are collected
    ''' in Erreurs, and at the end the transaction is committed or rolled back, the form is closed
    ''' and the COM objects are released.
    ''' </summary>
    Public Sub frmAssistantActuTarifs_Validation(ByVal pFormUID As String)
        Dim Qry As String = frmAssistantActuTarifs_BuilSelectQuery(pFormUID)
        Dim RS As SAPbobsCOM.Recordset = SBOCOMP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim RSTmp As SAPbobsCOM.Recordset = SBOCOMP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim Erreurs As String = ""

        Dim Facteur As Double = xVal(GetValEditText(pFormUID, "tFacteur"))
        Dim Base As String = GetValDataSource(pFormUID, "TarifBase", True)
        Dim MetArrond As String = GetValDataSource(pFormUID, "MetArrond", True)
        Dim [Transact] As Boolean = (GetValDataSource(pFormUID, "Transact", True) = "Y")
        Dim FailOnErr As Boolean = (GetValDataSource(pFormUID, "FailOnErr", True) = "Y")
        Dim Recalc As Boolean = (GetValDataSource(pFormUID, "Recalc", True) = "Y")
        Dim ModifTVA As Boolean = (GetValDataSource(pFormUID, "ModifTVA", True) = "Y")
        Dim AncienTVA As String = GetValDataSource(pFormUID, "AncienTVA", True)
        Dim NouvTVA As String = GetValDataSource(pFormUID, "NouvTVA", True)
        Dim ArticleDu As String = GetValDataSource(pFormUID, "ArticleDu", True)
        Dim ArticleAu As String = GetValDataSource(pFormUID, "ArticleAu", True)

        ' Both recordsets were already created, so they are released before the early exit.
        If Recalc = False And ModifTVA = False Then
            SBOApp.MessageBox("Rien à effectuer.", 1, "Ok")
            If System.Runtime.InteropServices.Marshal.IsComObject(RS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RS)
            If System.Runtime.InteropServices.Marshal.IsComObject(RSTmp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RSTmp)
            Exit Sub
        End If

        ' With both options ticked, the prompt reads "Confirmez-vous l'actualisation des tarifs et
        ' la modification du code de TVA pour ces devis modèles ?".
        Dim vMsg As String = "Confirmez-vous "
        If Recalc Then vMsg &= "l'actualisation des tarifs"
        If ModifTVA Then
            If Recalc Then vMsg &= " et "
            vMsg &= "la modification du code de TVA"
        End If
        vMsg &= " pour ces devis modèles ?"

        ' Only button 1 ("Oui") goes on; any other answer releases the recordsets and exits.
        If SBOApp.MessageBox(vMsg, 1, "Oui", "Non") <> 1 Then
            If System.Runtime.InteropServices.Marshal.IsComObject(RS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RS)
            If System.Runtime.InteropServices.Marshal.IsComObject(RSTmp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RSTmp)
            Exit Sub
        End If

        RS.DoQuery(Qry)
        ' The progress bar's maximum is the number of contracts returned, with one step per row.
        Dim gProgressBar As SAPbouiCOM.ProgressBar = SBOApp.StatusBar.CreateProgressBar("Mise à jour des devis modèles...", RS.RecordCount, False)
        gProgressBar.Value = 0
        Dim gProgessBarStoppedByUser As Boolean = False

        If [Transact] Then
            ' A single transaction covers every quotation update and every event insert, so a
            ' rollback undoes the whole run.
            StartTransaction("")
        End If

        While Not RS.EoF
            Dim pDoc As SAPbobsCOM.Documents = SBOCOMP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            Dim NumDevis As String = RS.Fields.Item("Devis").Value.ToString
            Dim NumContrat As String = RS.Fields.Item("Contrat").Value.ToString
            ' The Devis column holds the DocNum; the lookup turns it into the DocEntry that
            ' GetByKey needs. A miss goes to the "inaccessible" branch.
            If pDoc.GetByKey(GetSelect("SELECT DocEntry FROM OQUT WHERE DocNum=" & NumDevis)) Then
                If Recalc Then AddLog("Mise à jour des tarifs du devis " & NumDevis & " du contrat " & NumContrat & " suivant un facteur de " & Facteur.ToString & " par rapport à " & Base & " avec un arrondi " & MetArrond & " : Début du traitement", 5)
                If ModifTVA Then AddLog("Mise à jour des code TVA du devis " & NumDevis & " du contrat " & NumContrat & " : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Début du traitement", 5)

                Dim CardCode As String = pDoc.CardCode
                ' All three document dates are reset to the earliest reference date of the posting
                ' periods whose indicator matches the one recorded in NNM1 for the quotation's
                ' series.
                pDoc.DocDate = GetSelect("select min(F_RefDate) from ofpr where Indicator = (select Indicator from nnm1 where ObjectCode=23 and Series=" & pDoc.Series.ToString & ")")
                pDoc.DocDueDate = pDoc.DocDate
                pDoc.TaxDate = pDoc.DocDate
                ' Only lines whose item code is inside the inclusive ArticleDu to ArticleAu range
                ' are changed; an empty bound leaves that side open, and the comparison is on
                ' text.
                For i As Integer = 0 To pDoc.Lines.Count - 1
                    pDoc.Lines.SetCurrentLine(i)
                    If (ArticleDu = "" OrElse pDoc.Lines.ItemCode >= ArticleDu) AndAlso (ArticleAu = "" OrElse pDoc.Lines.ItemCode <= ArticleAu) Then
                        If Recalc Then
                            Dim ValBase As Double
                            If Base = "OQUT" Then
                                ValBase = pDoc.Lines.UnitPrice
                            Else
                                ValBase = GetItemPrice(pDoc.Lines.ItemCode, pDoc.CardCode, pDoc.Lines.Quantity, DateTime.MinValue)
                            End If

                            ' For example, a base of 12.345 with factor 1.1 gives 13.5795, which
                            ' rounds to 13.58 (CS), 14 (ES), 13.58 (CP), 14 (EP), 13.57 (CI) or 13
                            ' (EI). Any other code keeps the raw product.
                            Dim NouvVal As Double = ValBase * Facteur
                            Select Case MetArrond
                                Case "CS" : NouvVal = Math.Ceiling((NouvVal * 100)) / 100                         'Au centime supérieur
                                Case "ES" : NouvVal = Math.Ceiling(NouvVal)                                       'A l'euro supérieur
                                Case "CP" : NouvVal = Math.Round(NouvVal, 2, MidpointRounding.AwayFromZero)       'Au centime le plus proche
                                Case "EP" : NouvVal = Math.Round(NouvVal, 0, MidpointRounding.AwayFromZero)       'A l'euro le plus proche
                                Case "CI" : NouvVal = Math.Floor((NouvVal * 100)) / 100                           'Au centime inférieur
                                Case "EI" : NouvVal = Math.Floor((NouvVal))                                       'A l'euro inférieur
                            End Select
                            pDoc.Lines.UnitPrice = NouvVal
                        End If

                        ' The tax code changes only on lines in range whose current code equals
                        ' AncienTVA.
                        If ModifTVA AndAlso pDoc.Lines.VatGroup = AncienTVA Then
                            pDoc.Lines.VatGroup = NouvTVA
                        End If
                    End If
                Next

                ' Update returns 0 on success; any other value goes to the failure branch, which
                ' reads GetLastErrorDescription.
                If pDoc.Update = 0 Then
                    If Recalc Then
                        AddLog("Mise à jour des tarifs du devis " & NumDevis & " du contrat " & NumContrat & " suivant un facteur de " & Facteur.ToString & " par rapport à " & Base & " avec un arrondi " & MetArrond & " : Ok", 3)

                        'Création de l'evt client
                        AddLog("frmAssistantActuTarifs_Validation : Création d'un événement dans IXVINOR_NORNEFEN_EVTCS", 4)
                        ' Code and name are both the highest numeric code plus 1, or '0' when the
                        ' table is empty. The row records the contract, the customer, the date
                        ' (yyyyMMdd), the time (HHmm), nature 15, the parameters in Libelle2, the
                        ' user and the computer. It is written only for price updates, inside the
                        ' transaction when one is open.
                        Qry = "INSERT INTO [@IXVINOR_NORNEFEN_EVTCS] ([code],name,U_ContractID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer)" & _
                                    " SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & NumContrat & ", "
                        Qry &= "'" & StrClean(CardCode, False) & "', "
                        Qry &= "'" & Format(DateTime.Now, "yyyyMMdd") & "',"
                        Qry &= "'" & Format(DateTime.Now, "HHmm") & "',"
                        Qry &= "15,"
                        Qry &= "'',"
                        Qry &= "'" & "Facteur=" & Facteur.ToString & ", Base=" & StrClean(Base, False) & ", Arrondi=" & StrClean(MetArrond, False) & "',"
                        Qry &= "'',"
                        Qry &= "'',"
                        Qry &= "'',"
                        Qry &= "'" & StrClean(SBOCOMP.UserName, False) & "',"
                        Qry &= "'" & StrClean(My.Computer.Name, False) & "'"
                        Qry &= " FROM [@IXVINOR_NORNEFEN_EVTCS]"

                        AddLog("frmAssistantActuTarifs_Validation : " & Qry, 6)
                        RSTmp.DoQuery(Qry)
                    End If
                    If ModifTVA Then
                        AddLog("Mise à jour des code TVA du devis " & NumDevis & " du contrat " & NumContrat & "  : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Ok", 3)
                    End If
                Else
                    If Recalc Then AddLog("Mise à jour des tarifs du devis " & NumDevis & " du contrat " & NumContrat & " suivant un facteur de " & Facteur.ToString & " par rapport à " & Base & " avec un arrondi " & MetArrond & " : Echec : " & SBOCOMP.GetLastErrorDescription, 1)
                    If ModifTVA Then AddLog("Mise à jour des code TVA du devis " & NumDevis & " du contrat " & NumContrat & "  : Ancien Code=" & AncienTVA & ", Nouveau Code=" & NouvTVA & " : Echec : " & SBOCOMP.GetLastErrorDescription, 1)
                    SetStatusBarMessage("Echec de la mise à jour du devis " & NumDevis & " du contrat " & NumContrat & " : " & SBOCOMP.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    ' Any entry here makes the final step roll back when Transact is on, even if
                    ' FailOnErr is off.
                    Erreurs &= "Contrat " & NumContrat & ", Devis " & NumDevis & " : " & SBOCOMP.GetLastErrorDescription & vbNewLine
                    ' FailOnErr stops the loop at the first failure. With a transaction it rolls
                    ' back at once; without one, the quotations already updated stay changed.
                    If [FailOnErr] Then
                        If [Transact] Then
                            If InTransaction Then
                                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            End If
                        End If
                        Exit While
                    End If
                End If
            Else
                SetStatusBarMessage("Le devis " & NumDevis & " du contrat " & NumContrat & " est inaccessible : " & SBOCOMP.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Erreurs &= "Contrat " & NumContrat & ", Devis " & NumDevis & " : Devis inaccessible : " & SBOCOMP.GetLastErrorDescription & vbNewLine
                ' This follows the same stop rule as a failed update; the quotation could not be
                ' loaded, so nothing was changed for it.
                If [FailOnErr] Then
                    If [Transact] AndAlso InTransaction Then
                        EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    End If
                    Exit While
                End If
            End If

            ' Errors while advancing the progress bar are swallowed. An error whose message holds
            ' that specific code sets the flag, after which no more increments are tried, but the
            ' loop goes on.
            Try
                If gProgessBarStoppedByUser = False Then gProgressBar.Value += 1
            Catch ex As Exception
                If ex.Message.Contains("[66000-88]") Then gProgessBarStoppedByUser = True
            End Try

            ' The quotation object is released on every pass so that COM objects do not build up
            ' across many contracts.
            If System.Runtime.InteropServices.Marshal.IsComObject(pDoc) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pDoc) : pDoc = Nothing
            RS.MoveNext()
        End While

        Try : gProgressBar.Stop() : Catch ex As Exception : End Try

        AddLog("Fin de la mise à jour des tarifs des devis modèles", 3)

        ' Commit happens only when no error was collected. If FailOnErr has already rolled back,
        ' InTransaction is false, so no second rollback is tried, but the cancel note is still
        ' added to the message.
        If Erreurs = "" Then
            If [Transact] AndAlso InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            SBOApp.MessageBox("Traitement terminé sans erreur.", 1, "Ok")
        Else
            If [Transact] AndAlso InTransaction Then EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            If [Transact] Then Erreurs &= vbNewLine & "Les modifications ont été annulées."
            SetMessageBox(Erreurs, "Erreurs de mises à jour")
        End If

        ' The wizard closes after every run, whether it succeeded or not; the recordsets and the
        ' progress bar are then released and a collection is forced.
        SBOForms.Item(pFormUID).Close()
        If System.Runtime.InteropServices.Marshal.IsComObject(RS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RS) : RS = Nothing
        If System.Runtime.InteropServices.Marshal.IsComObject(RSTmp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RSTmp) : RSTmp = Nothing
        If System.Runtime.InteropServices.Marshal.IsComObject(gProgressBar) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(gProgressBar) : gProgressBar = Nothing
        GC.Collect()

    End Sub


#End Region

#Region "frmselect"
    ''' <summary>
    ''' Module-level, so all wizard instances share it; it holds the most recently opened selector,
    ''' and its event reports the parent form's UID.
    ''' </summary>
    Private WithEvents FrmSelectATR As MG2S_SBOClass.frmSelect

    ''' <summary>
    ''' Turns the selected characteristic codes into CarClients, a list of integers joined by ", ",
    ''' and into CarNames, the group names joined by new lines. For example, selections "2" and "5"
    ''' give "2, 5", which BuilSelectQuery splits on commas and trims. A Nothing or empty selection
    ''' leaves CarClients empty and shows "(Toutes)".
    ''' </summary>
    Private Sub FrmSelectATR_SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Microsoft.VisualBasic.Collection) Handles FrmSelectATR.SelectCompleted
        Dim SQLAvecWhere As String
        Dim vNames As String = ""
        Dim vGuids As String = ""

        If Colselected Is Nothing = False Then
            SQLAvecWhere = "Select GroupName, GroupCode from OCQG where GroupCode in "

            For Each s As String In Colselected
                If vGuids <> "" Then vGuids &= ", "
                vGuids &= CInt(Val(s)).ToString
            Next

            If vGuids <> "" Then
                Dim RS As SAPbobsCOM.Recordset = SBOCOMP.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                RS.DoQuery(SQLAvecWhere & "(" & vGuids & " )")

                While RS.EoF = False
                    If vNames <> "" Then vNames &= vbNewLine
                    vNames &= RS.Fields.Item(0).Value.ToString
                    RS.MoveNext()
                End While
                If System.Runtime.InteropServices.Marshal.IsComObject(RS) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RS) : RS = Nothing
            End If
        End If

        If vNames = "" Then vNames = "(Toutes)"

        ' Names longer than 250 characters are cut to 247 and followed by "...", so the stored
        ' text is never more than 250 characters.
        SBOForms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarNames").ValueEx = IIf(Len(vNames) > 250, Left(vNames, 247) & "...", vNames)
        ' Always overwritten, so a new selection replaces the earlier characteristic filter
        ' instead of adding to it.
        SBOForms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarClients").ValueEx = vGuids

    End Sub
#End Region

End Module
