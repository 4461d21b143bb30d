' Drives an SAP Business One form that maintains site (chantier) records, which are rows of the
' user table @IXVINOR_Chantiers holding a name, a client code, three address lines, a postcode, a
' town and a country. Item and menu events are routed here. The main button saves, creates or
' searches depending on the form mode, menu UIDs drive navigation, new record and search, and a
' delete button removes a site unless other documents reference it. Each record is shown through
' the data table "IXVINOR_Chan", after which SearchClient fills in the client name. When the form
' is opened from another assistant form with a client code, the module-level parent fields let
' frmChantiers_Creer hand the new site code back to that form and close itself.
Option Strict Off
Option Explicit On
Imports SAPbouiCOM
Imports System.Xml
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools

Module frmChantiers

    Public IXVINOR_FParm_Count As Integer

    ''' <summary>
    ''' Set by frmChantiers_Load when the form is opened with a client code from another form.
    ''' frmChantiers_Creer uses its first 11 characters to choose which assistant receives the new
    ''' site code, then resets it to Nothing. It is shared by every site form open in the session.
    ''' </summary>
    Dim Parent_FormUID As String
    ''' <summary>
    ''' Unique ID of the child site form opened for Parent_FormUID. frmChantiers_Creer reports back
    ''' to the parent only when the form saving is this one, so other open site forms create records
    ''' normally.
    ''' </summary>
    Dim Parent_ChildFormUID As String

    ''' <summary>
    ''' Runs before the platform processes an item event. Setting pBubbleEvent to False on the main
    ''' button stops the platform's own add, update or find, so the module's SQL-based handlers do
    ''' the work instead.
    ''' </summary>
    Public Sub frmChantiers_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean)

        If pEvent.ItemUID = "1" Then
            ' Mode is read once before any handler runs, so at most one of the three branches
            ' below fires even when a handler changes the form mode.
            Dim formMode As Integer = SBOforms.Item(pFormUID).Mode
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso formMode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Then
                frmChantiers_Modifier(pFormUID)

                pBubbleEvent = False
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso formMode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
                frmChantiers_Rechercher(pFormUID)

                pBubbleEvent = False
            End If
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso formMode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                frmChantiers_Creer(pFormUID)

                pBubbleEvent = False
            End If
        End If

        ' Delete proceeds only when the site is referenced in none of five tables. Each query runs
        ' only while the previous one found nothing, so rst ends on the first table that
        ' references the site.
        If pEvent.ItemUID = "bDelete" AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED Then
            ' The usage check is by site name (U_Nom), while the deletion itself targets the row's
            ' Code.
            Dim codeChantier As String = SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("U_Nom", 0)
            Dim rst As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' OINS holds the equipment cards (see UpdateFEs), whose install location stores the
            ' site name.
            rst.DoQuery("Select 1 from OINS where OINS.instLction='" & StrClean(codeChantier, False) & "'")
            If rst.EoF Then
                rst.DoQuery("Select 1 from OQUT where U_IXVINOR_Chantier='" & StrClean(codeChantier, False) & "'")
            End If
            If rst.EoF Then
                rst.DoQuery("Select 1 from ORDR where U_IXVINOR_Chantier='" & StrClean(codeChantier, False) & "'")
            End If
            If rst.EoF Then
                rst.DoQuery("Select 1 from ODLN where U_IXVINOR_Chantier='" & StrClean(codeChantier, False) & "'")
            End If
            If rst.EoF Then
                rst.DoQuery("Select 1 from OINV where U_IXVINOR_Chantier='" & StrClean(codeChantier, False) & "'")
            End If
            If Not rst.EoF Then
                SBOapp.MessageBox("Impossible de supprimer ce chantier car il est utilisé.", 1, "Ok", "", "")
            Else
                ' MessageBox returns the 1-based index of the clicked button, so 1 means the first
                ' button, "Oui".
                If SBOapp.MessageBox("Confirmez-vous la suppression du chantier?", 1, "Oui", "Non", "") = 1 Then
                    rst.DoQuery("Delete from [@IXVINOR_Chantiers] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("Code", 0).ToString, False) & "'")
                    ' Menu 1281 is the UID frmChantiers_MenuEvent routes to Recherche, which
                    ' empties the data table and puts the form back in find mode after the
                    ' deletion.
                    SBOapp.Menus.Item("1281").Activate()
                    SBOapp.MessageBox("Le chantier " & codeChantier & " a été supprimé.", 1, "Ok", "", "")
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Handles form activation, closing and choose-from-list events for the site form.
    ''' </summary>
    Public Sub frmChantiers_ItemEvent(ByVal pFormUID As String, ByRef pEvent As ItemEvent, ByRef pBubbleEvent As Boolean)

        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_ACTIVATE
                ' Pane level doubles as a flag. frmChantiers_Rechercher switches to pane 2 before
                ' opening the code picker, so when the form regains focus the chosen code is
                ' loaded. At pane 1, activation does nothing.
                If SBOforms.Item(pFormUID).PaneLevel = 1 Then Exit Select
                Call frmChantiers_renseigne_chantier(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form settings under the "NorneFen" key, the same key passed to
                ' FormXMLLoadSettings in frmChantiers_Load.
                FormSaveSettings("NorneFen", pFormUID, True, False, "")

            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                Dim oCFLEvent As SAPbouiCOM.ChooseFromListEvent
                oCFLEvent = pEvent
                ' Only the client picker is handled; other choose-from-list events pass through
                ' untouched.
                Select Case oCFLEvent.ChooseFromListUID
                    Case "CFL_Client"
                        frmChantiers_CFL_Client_event(pFormUID, oCFLEvent)
                End Select

        End Select

    End Sub

    ''' <summary>
    ''' Maps menu UIDs onto the navigation, Nouveau and Recherche handlers. Each acts on the active
    ''' form, so the active form is assumed to be a site form.
    ''' </summary>
    Public Sub frmChantiers_MenuEvent(ByRef pEvent As MenuEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.MenuUID
            Case "1290"
                Call MoveFirst(SBOforms.ActiveForm.UniqueID)
            Case "1289"
                Call MovePrevious(SBOforms.ActiveForm.UniqueID)
            Case "1288"
                Call MoveNext(SBOforms.ActiveForm.UniqueID)
            Case "1291"
                Call MoveLast(SBOforms.ActiveForm.UniqueID)
            Case "1282"
                Call Nouveau(SBOforms.ActiveForm.UniqueID)
            Case "1281"
                Call Recherche(SBOforms.ActiveForm.UniqueID)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a new form instance from frmChantiers.srf. With no parent UID it opens in find mode.
    ''' With a parent UID and a client code it opens in add mode, pre-filled and locked to that
    ''' client, so that frmChantiers_Creer can return the new site to the parent.
    ''' </summary>
    Public Sub frmChantiers_Load(Optional ByVal pFormUID As String = Nothing, Optional ByVal cardCode As String = Nothing)
        Dim xmlDoc As XmlDocument = New XmlDocument()
        Try
            Dim tmp As String
            ' Appending the counter and then incrementing it gives each instance a distinct UID,
            ' e.g. MG2S_Chant0 and then MG2S_Chant1, so several site forms can be open at once.
            tmp = "MG2S_Chant" & IXVINOR_FAssGEL_Count.ToString()

            IXVINOR_FAssGEL_Count += 1
            xmlDoc.Load(AppPath & "frmChantiers.srf")
            ' The UID is written into the XML before LoadBatchActions, so SBOforms.Item(tmp) finds
            ' the form just created.
            xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = tmp

            FormXMLLoadSettings("NorneFen", xmlDoc, True, False, "")
            SBOapp.LoadBatchActions(xmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form
            oForm = SBOforms.Item(tmp)
            oForm.EnableMenu("1290", True)
            oForm.EnableMenu("1289", True)
            oForm.EnableMenu("1288", True)
            oForm.EnableMenu("1291", True)
            oForm.EnableMenu("1282", True)
            ' Menu 1281, routed to Recherche, starts disabled to match find mode. The navigation
            ' handlers re-enable it once a record is loaded.
            oForm.EnableMenu("1281", False)

            ' LoadPays fills the country combo and sets the default U_Pays before the mode is
            ' chosen.
            LoadPays(tmp)
            oForm.PaneLevel = 1
            ' A parent UID given without a client code leaves the mode as defined in the .srf
            ' file.
            If pFormUID Is Nothing Then
                SBOforms.Item(tmp).Mode = BoFormMode.fm_FIND_MODE
            Else
                If Not cardCode Is Nothing Then
                    SBOforms.Item(tmp).Mode = BoFormMode.fm_ADD_MODE
                    Parent_FormUID = pFormUID
                    Parent_ChildFormUID = tmp
                    ' The navigation and new-record menus are disabled so this child form stays on
                    ' the single record being created for the parent.
                    SBOforms.Item(tmp).EnableMenu("1282", False)
                    SBOforms.Item(tmp).EnableMenu("1288", False)
                    SBOforms.Item(tmp).EnableMenu("1289", False)
                    SBOforms.Item(tmp).EnableMenu("1290", False)
                    SBOforms.Item(tmp).EnableMenu("1291", False)
                    Dim item As Item = oForm.Items.Item("tCodeCli")
                    ' The client code goes into the data table and SearchClient then shows the
                    ' client's name. The code is written again after focus moves to the site name
                    ' field, so the value still stands when the form is shown with the client
                    ' field locked.
                    oForm.DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cardCode)
                    SearchClient(oForm.UniqueID)
                    oForm.ActiveItem = "tNomChan"
                    oForm.DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cardCode)
                    item.Enabled = False
                    oForm.Items.Item("bDelete").Enabled = False
                End If
            End If

        Catch ex As Exception
            ' Any failure during loading, including a missing .srf file, is only reported on the
            ' status bar.
            SetStatusBarMessage("NorneFen : frmChantiers_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the client picked in the choose-from-list into U_CodeCli and refreshes the client
    ''' name. The form is unfrozen after the Try block, so it is unfrozen even when an error has
    ''' been caught.
    ''' </summary>
    Public Sub frmChantiers_CFL_Client_event(ByVal pFormUID As String, ByRef cflevent As SAPbouiCOM.ChooseFromListEvent)

        SBOforms.Item(pFormUID).Freeze(True)

        Try
            ' SelectedObjects is Nothing when the picker closes without a selection. That clears
            ' the client code and, through SearchClient, the displayed name.
            If Not cflevent.SelectedObjects Is Nothing Then
                Try
                    ' GetValue(0, 0) takes the first column of the first selected row. A failure
                    ' here is swallowed silently, and SearchClient still runs.
                    SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, cflevent.SelectedObjects.GetValue(0, 0))

                Catch ex As Exception : End Try
            Else
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_CodeCli", 0, "")
            End If
            SearchClient(pFormUID)


        Catch ex As Exception
            StatusBarSetText("NorneFen : frmChantiers_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

        SBOforms.Item(pFormUID).Freeze(False)

    End Sub

    ''' <summary>
    ''' Loads the record whose code is in field "tcode", and only when the form is in find mode; in
    ''' any other mode it does nothing.
    ''' </summary>
    Public Sub frmChantiers_renseigne_chantier(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE Then
            Try
                Dim oetCode As SAPbouiCOM.EditText
                oetCode = SBOforms.Item(pFormUID).Items.Item("tcode").Specific

                If oetCode.Value.Trim = "" Then
                    ' Code -1 matches no row, so this empties the data table and every bound field
                    ' shows blank.
                    SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code=-1")
                    SetStatusBarMessage("Pas de données trouvées", 5, False)
                Else
                    SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code='" & StrClean(oetCode.Value.Trim, False) & "'")
                    SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    SBOforms.Item(pFormUID).EnableMenu("1281", True)
                End If
                ' renseigner le nom client
                SearchClient(pFormUID)

                ' In both branches the form ends in OK mode with Delete enabled and back on pane
                ' 1, which also stops the activate handler from loading again.
                SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
                SBOforms.Item(pFormUID).PaneLevel = 1
            Catch ex As Exception
                SetStatusBarMessage("NorneFen : frmChantiers_renseigne_chantier(" & ex.Message & ")", 5, True)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Switches to pane 2, opens the picker of the code field, and loads the chosen code at once if
    ''' this form is still active. Otherwise the form-activate handler loads it when focus returns.
    ''' </summary>
    Public Sub frmChantiers_Rechercher(ByVal pFormUID As String)
        Try
            Dim oitems As SAPbouiCOM.Items
            oitems = SBOforms.Item(pFormUID).Items
            ' Pane 2 is the signal frmChantiers_ItemEvent checks on activation.
            SBOforms.Item(pFormUID).PaneLevel = 2
            Dim oetCode As SAPbouiCOM.EditText = oitems.Item("tcode").Specific
            oetCode.ClickPicker()
            If SBOforms.ActiveForm.UniqueID = pFormUID Then
                frmChantiers_renseigne_chantier(pFormUID)
            End If
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the address fields and country from the form onto the matching site row, then copies
    ''' the new address onto the client's equipment cards through UpdateFEs.
    ''' </summary>
    Public Sub frmChantiers_Modifier(ByVal pFormUID As String)
        Try
            Dim request As String
            Dim nomChantier As String
            Dim codeClient As String
            Dim existU As SAPbobsCOM.Recordset
            Dim oitems As SAPbouiCOM.Items
            oitems = SBOforms.Item(pFormUID).Items
            existU = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            nomChantier = CType(oitems.Item("tNomChan").Specific, SAPbouiCOM.EditText).Value
            codeClient = CType(oitems.Item("tCodeCli").Specific, SAPbouiCOM.EditText).Value
            request = "UPDATE [@IXVINOR_Chantiers] set "
            request = request & "U_Adr1='" & StrClean(GetValEditText(pFormUID, "tAdr1Chan"), False) & "', "
            request = request & "U_Adr2='" & StrClean(GetValEditText(pFormUID, "tAdr2Chan"), False) & "', "
            request = request & "U_Adr3='" & StrClean(GetValEditText(pFormUID, "tAdr3Chan"), False) & "', "
            request = request & "U_CP='" & StrClean(GetValEditText(pFormUID, "tCodePost"), False) & "', "
            request = request & "U_Ville='" & StrClean(GetValEditText(pFormUID, "tVille"), False) & "', "
            ' The country comes from the selected combo entry. With nothing selected, Selected is
            ' Nothing and the exception lands in the Catch block before any update runs.
            request = request & "U_Pays='" & StrClean(CType(CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected, ValidValue).Value.ToString().Trim(), False) & "' "

            ' The row is matched by the client code and site name currently shown in the form, not
            ' by Code. Editing either field makes the update target a different row, or none.
            request = request & "Where U_Codecli = '" & StrClean(codeClient, False) & "' "
            request = request & "and U_Nom = '" & StrClean(nomChantier.ToString, False) & "'"
            existU.DoQuery(request)
            ' UpdateFEs reads the saved row back from the table, so it has to run after the
            ' UPDATE.
            UpdateFEs(codeClient, nomChantier)

            StatusBarSetText("NorneFen : Chantier Modifié avec succés ", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Validates the form, refuses a duplicate client and name pair, and inserts the row with the
    ''' next numeric code. It then either hands the new code to the parent form and closes, or stays
    ''' on the new record in OK mode.
    ''' </summary>
    Public Sub frmChantiers_Creer(ByVal pFormUID As String)
        Try
            Dim request As String
            Dim nomChantier As String
            Dim codeClient As String
            Dim existU As SAPbobsCOM.Recordset
            Dim oitems As SAPbouiCOM.Items
            oitems = SBOforms.Item(pFormUID).Items
            existU = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            nomChantier = CType(oitems.Item("tNomChan").Specific, SAPbouiCOM.EditText).Value
            codeClient = CType(oitems.Item("tCodeCli").Specific, SAPbouiCOM.EditText).Value
            ' Both checks exit before touching the database, leaving the form in add mode so the
            ' user can correct it.
            If nomChantier = "" Or codeClient = "" Then
                SBOapp.MessageBox("Veuillez renseigner un client et un nom de Chantier", 1, "Ok", "", "")
                Exit Sub
            ElseIf CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                SBOapp.MessageBox("Veuillez renseigner le pays du chantier", 1, "Ok", "", "")
                Exit Sub
            End If
            ' Uniqueness is per client, so the same site name may exist for different clients.
            request = "SELECT * FROM [@IXVINOR_Chantiers] where U_Codecli='" & StrClean(codeClient, False) & "' AND U_Nom='" & StrClean(nomChantier, False) & "'"
            existU.DoQuery(request)
            If Not existU.EoF Then
                SBOapp.MessageBox("Ce Chantier existe déja", 1, "Ok", "", "")
            Else
                ' INSERT ... SELECT computes Code and Name as one more than the largest existing
                ' integer value, cast back to text. For example, codes 1, 2 and 7 give 8. On an
                ' empty table max is NULL and coalesce yields '0', so the first site gets code 0.
                ' Every existing code must be castable to integer for this query to run.
                request = "INSERT INTO [@IXVINOR_Chantiers] ([code],Name,U_Nom,U_Adr1,U_Adr2,U_Adr3,U_CP,U_Ville, U_Pays, U_CodeCli) SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(Name as integer)+1),'0') as varchar(10)), "

                request = request & "'" & StrClean(nomChantier.ToString, False) & "', "
                request = request & "'" & StrClean(GetValEditText(pFormUID, "tAdr1Chan"), False) & "', "
                request = request & "'" & StrClean(GetValEditText(pFormUID, "tAdr2Chan"), False) & "',"
                request = request & "'" & StrClean(GetValEditText(pFormUID, "tAdr3Chan"), False) & "',"
                request = request & "'" & StrClean(GetValEditText(pFormUID, "tCodePost"), False) & "',"
                request = request & "'" & StrClean(GetValEditText(pFormUID, "tVille"), False) & "',"
                request = request & "'" & StrClean(CType(SBOforms.Item(pFormUID).Items.Item("cPays").Specific, SAPbouiCOM.ComboBox).Selected.Value.ToString.Trim(), False) & "',"
                request = request & "'" & StrClean(codeClient, False) & "'"

                ' Selecting from the same table with only aggregates yields exactly one row, so
                ' one record is inserted even when the table is empty.
                request = request & " FROM [@IXVINOR_Chantiers]"
                existU.DoQuery(request)

                StatusBarSetText("NorneFen : Chantier créé avec succés ", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Success)

                ' Only the child form opened for a parent hands its result back, and only while
                ' that parent form still exists.
                If Parent_FormUID IsNot Nothing And FormExists(Parent_FormUID) And pFormUID = Parent_ChildFormUID Then
                    ' The new code is read back by client and name, a pair the duplicate check
                    ' keeps unique.
                    existU.DoQuery("SELECT [CODE] as code from [@IXVINOR_Chantiers] where U_Nom='" & StrClean(nomChantier.ToString, False) & "' AND U_CodeCli='" & StrClean(codeClient, False) & "'")
                    If Not existU.EoF Then
                        ' The first 11 characters of the parent UID select the assistant whose
                        ' RenseigneAdresse receives the new code. A parent with any other prefix
                        ' receives nothing, but this form still closes. A UID shorter than 11
                        ' characters raises an exception that is caught below.
                        Select Case Parent_FormUID.Substring(0, 11)
                            Case "MG2S_FAsTRC"
                                frmAssistantTransfert.frmAssistantTransfert_RenseigneAdresse(Nothing, Parent_FormUID, existU.Fields.Item("code").Value.ToString)
                            Case "MG2S_FAsMES"
                                frmAssistantMiseEnService.frmAssistantMiseEnService_RenseigneAdresse(Nothing, Parent_FormUID, existU.Fields.Item("code").Value.ToString)
                            Case "MG2S_FAsDLo"
                                frmAssistantDemandeLocPonc.frmAssistantDemandeLocPonc_RenseigneAdresse(Nothing, Parent_FormUID, existU.Fields.Item("code").Value.ToString)
                            Case "MG2S_FAsDGE"
                                frmAssistantDegelContrat.frmAssistantDegelContrat_RenseigneAdresse(Nothing, Parent_FormUID, existU.Fields.Item("code").Value.ToString)
                        End Select
                        ' Cleared so that later creations do not report to this parent again.
                        Parent_FormUID = Nothing
                        SBOforms.Item(pFormUID).Close()
                    End If
                Else
                    SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                    SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True

                End If

            End If
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmChantiers_Creer : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Optionally saves pending changes, then loads the record with the lowest numeric code in OK
    ''' mode, with Delete and the find and new-record menus enabled.
    ''' </summary>
    Public Sub MoveFirst(ByVal pFormUID As String)
        ' In update or add mode the user is asked to save first. Answering "Non" discards the
        ' edits, because the data table is reloaded below.
        If SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)
                    Case BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)
                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(BoCellClickType.ct_Regular)

        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(cast(code as integer)) from [@IXVINOR_Chantiers])")
        SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
        SearchClient(pFormUID)
        SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
        SBOforms.Item(pFormUID).EnableMenu("1281", True)
        SBOforms.Item(pFormUID).EnableMenu("1282", True)
    End Sub

    ''' <summary>
    ''' Loads the record with the next higher numeric code after the current one, after the same
    ''' optional save, and wraps to the lowest code past the last record.
    ''' </summary>
    Public Sub MoveNext(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)
                    Case BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)
                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(BoCellClickType.ct_Regular)

        Try
            ' GetValue(0, 0) reads the first column of the loaded row, used here as the current
            ' code. An empty value, meaning no record is shown, starts from the lowest code.
            If SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(cast(code as integer)) from [@IXVINOR_Chantiers])")
                SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
            End If
            ' déterminer l'élément ayant le code immédiatement supérieur
            Dim records As SAPbobsCOM.Recordset
            records = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Codes are compared as integers, so 10 follows 9 rather than 1. For example, with
            ' codes 1, 2 and 5 and current code 2, the lookup gives 5.
            records.DoQuery("select min(cast(code as integer)) as code from [@IXVINOR_CHANTIERS] where cast(code as integer)>'" & StrClean(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString, False) & "' and code <>''")
            If Not records.EoF Then SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = '" & records.Fields.Item("code").Value.ToString & "'")
            ' If the lookup returned no row or loaded an empty table, the lowest code is reloaded
            ' instead, so moving on from 5 in the example wraps to 1.
            If records.EoF Or SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select min(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If

            SBOforms.Item(pFormUID).Freeze(False)
            ' Mode is set to OK both before and after SearchClient, so the form ends in OK mode
            ' whatever writing the client name did.
            SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
            SearchClient(pFormUID)
            SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            SBOforms.Item(pFormUID).EnableMenu("1281", True)
            SBOforms.Item(pFormUID).EnableMenu("1282", True)
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : Move next (" & ex.Message & ")", 5, True)
        End Try
    End Sub

    ''' <summary>
    ''' Mirror of MoveNext. It loads the next lower numeric code, wraps to the highest code past the
    ''' first record, and an empty form starts from the highest code.
    ''' </summary>
    Public Sub MovePrevious(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)
                    Case BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)
                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(BoCellClickType.ct_Regular)

        Try
            If SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If
            ' déterminer l'élément ayant le code immédiatement inférieur
            Dim records As SAPbobsCOM.Recordset
            records = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' For example, with codes 1, 2 and 5 and current code 5, the lookup gives 2; from 1,
            ' the fallback below wraps to 5.
            records.DoQuery("select max(cast(code as integer)) as code from [@IXVINOR_CHANTIERS] where cast(code as integer)<'" & StrClean(SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString, False) & "' and code <>''")
            If Not records.EoF Then SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = '" & records.Fields.Item("code").Value.ToString & "'")
            If records.EoF Or SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue(0, 0).ToString = "" Then
                SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
            End If

            SBOforms.Item(pFormUID).Freeze(False)
            SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
            SearchClient(pFormUID)
            SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
            SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
            SBOforms.Item(pFormUID).EnableMenu("1281", True)
            SBOforms.Item(pFormUID).EnableMenu("1282", True)
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : Move previous (" & ex.Message & ")", 5, True)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the record with the highest numeric code in OK mode, after the same optional save as
    ''' the other navigation handlers.
    ''' </summary>
    Public Sub MoveLast(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).Mode = BoFormMode.fm_UPDATE_MODE Or SBOforms.Item(pFormUID).Mode = BoFormMode.fm_ADD_MODE Then
            If SBOapp.MessageBox("Voulez-vous sauvegarder les informations du chantier?", 1, "Oui", "Non", "") = 1 Then
                Select Case SBOforms.Item(pFormUID).Mode
                    Case BoFormMode.fm_UPDATE_MODE
                        frmChantiers_Modifier(pFormUID)
                    Case BoFormMode.fm_ADD_MODE
                        frmChantiers_Creer(pFormUID)
                End Select
            End If
        End If

        SBOforms.Item(pFormUID).Items.Item("tAdr1Chan").Click(BoCellClickType.ct_Regular)
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where cast(code as integer) = (select max(cast(code as integer)) from [@IXVINOR_Chantiers])")
        SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
        SearchClient(pFormUID)
        SBOforms.Item(pFormUID).Mode = BoFormMode.fm_OK_MODE
        SBOforms.Item(pFormUID).Items.Item("bDelete").Enabled = True
        SBOforms.Item(pFormUID).EnableMenu("1281", True)
        SBOforms.Item(pFormUID).EnableMenu("1282", True)
    End Sub

    ''' <summary>
    ''' Prepares an empty record in add mode with the default country "FR". Delete and the
    ''' new-record menu are disabled, while the find menu stays available.
    ''' </summary>
    Public Sub Nouveau(ByVal pFormUID As String)

        Dim oForm As SAPbouiCOM.Form
        oForm = SBOforms.Item(pFormUID)

        ' The same no-match query used in frmChantiers_renseigne_chantier clears the bound fields
        ' before add mode is set.
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code =-1")
        oForm.Mode = BoFormMode.fm_ADD_MODE
        SearchClient(pFormUID)

        oForm.Mode = BoFormMode.fm_ADD_MODE
        oForm.Items.Item("bDelete").Enabled = False
        oForm.EnableMenu("1281", True)
        oForm.EnableMenu("1282", False)
        ' The default country is written last, after SearchClient and the mode change, so the
        ' blank record shows it in the combo.
        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_Pays", 0, "FR")

    End Sub

    ''' <summary>
    ''' Clears the form into find mode, ready for a code to be entered and confirmed with the main
    ''' button. Delete and the find menu are disabled, and the new-record menu is enabled.
    ''' </summary>
    Public Sub Recherche(ByVal pFormUID As String)

        Dim oForm As SAPbouiCOM.Form
        oForm = SBOforms.Item(pFormUID)

        SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").ExecuteQuery("select * from [@IXVINOR_Chantiers] where code =-1")

        SBOforms.Item(pFormUID).Refresh()
        oForm.Mode = BoFormMode.fm_FIND_MODE
        SearchClient(pFormUID)

        oForm.Mode = BoFormMode.fm_FIND_MODE
        oForm.Items.Item("bDelete").Enabled = False
        oForm.EnableMenu("1281", False)
        oForm.EnableMenu("1282", True)

    End Sub

    ''' <summary>
    ''' Fills the country combo with code and name pairs from OCRY, so U_Pays stores the country
    ''' code, then preselects "FR".
    ''' </summary>
    Public Sub LoadPays(ByVal pFormUID As String)
        Try
            UI.ComboBox.LoadValidValuesByXML(pFormUID, "cPays", "select code, name from OCRY", False)
            SBOforms.Item(pFormUID).DataSources.DataTables.Item("IXVINOR_Chan").SetValue("U_Pays", 0, "FR")
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmChantiers loadPays : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the saved address of the site (client tClient, name tNom) onto each equipment card of
    ''' that client whose install location equals the site name.
    ''' </summary>
    Public Sub UpdateFEs(ByVal tClient As String, ByVal tNom As String)
        Try
            Dim cfe As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim requete As String
            Dim rstU As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim rstFE As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rstU.DoQuery("SELECT * FROM [@IXVINOR_Chantiers] where U_Nom='" & StrClean(tNom, False) & "' AND U_CodeCli='" & StrClean(tClient, False) & "'")
            ' If the site row is not found, no card is touched.
            If Not rstU.EoF Then
                requete = "SELECT InsID From OINS where customer='" & StrClean(tClient, False) & "' AND instLction ='" & StrClean(tNom, False) & "'"
                rstFE.DoQuery(requete)
                Do While Not rstFE.EoF
                    ' Cards that GetByKey cannot load are skipped. A failed Update is reported on
                    ' the status bar, and the loop continues with the next card.
                    If cfe.GetByKey(CInt(rstFE.Fields.Item("InsID").Value.ToString)) Then
                        cfe.Street = rstU.Fields.Item("U_ADR1").Value.ToString
                        cfe.Block = rstU.Fields.Item("U_ADR2").Value.ToString
                        cfe.County = rstU.Fields.Item("U_ADR3").Value.ToString
                        cfe.ZipCode = rstU.Fields.Item("U_CP").Value.ToString
                        cfe.City = rstU.Fields.Item("U_Ville").Value.ToString
                        cfe.CountryCode = rstU.Fields.Item("U_Pays").Value.ToString
                        If cfe.Update <> 0 Then SetStatusBarMessage("NorneFen : frmChantiers UpdateFEs : " & SBOcomp.GetLastErrorDescription, 20, True)
                    End If
                    rstFE.MoveNext()
                Loop
            End If
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmChantiers UpdateFEs : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the name of the client whose code is in U_CodeCli of the current record into the
    ''' "CardName" user data source, looked up in OCRD.
    ''' </summary>
    Public Sub SearchClient(ByVal pformUID As String)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim strcode As String = SBOforms.Item(pformUID).DataSources.DataTables.Item("IXVINOR_Chan").GetValue("U_CodeCli", 0)
            If strcode <> "" Then
                oRecordSet.DoQuery("select CardName from OCRD where CardCode='" & StrClean(strcode, False) & "'")
                ' An unknown client code leaves the previous name displayed; only an empty code
                ' clears it.
                If Not oRecordSet.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardName").ValueEx = oRecordSet.Fields.Item("CardName").Value
                End If
            Else
                SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CardName").ValueEx = ""
            End If
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : SearchClient() : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub

End Module
