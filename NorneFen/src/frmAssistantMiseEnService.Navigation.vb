' Handles the navigation events of a multi-pane assistant form: clicks on the selection grid, the
' Suivant and Precedent buttons, the create button and the souche combo. A grid click either
' re-sorts the list from a column header or changes the row selection. It then takes the first
' selected row and sets the module-level key, source type and customer from it. It also reloads
' the RIB combo, the CFL conditions and the FE lookup, and enables Suivant. Suivant moves
' PaneLevel forward one step at a time, loading each pane as it is reached and checking panes 2
' and 3 before leaving them; on the last pane it asks for confirmation and runs validation, while
' Precedent steps back.
Option Explicit On
Imports MG2S_ClassLib
Imports MG2S_SBOClass
Imports System.Collections.Generic
Imports SAPbobsCOM

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' A press on a column header (Row -1) changes the sort and reloads the grid, and a press on a
    ''' data row toggles that row's selection. Either way, the shared state is then rebuilt from the
    ''' row selected first, so with several rows selected only the earliest one sets Key and
    ''' CardCode.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim oGrid As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)

            Dim iIndexDataTable As Integer

            ' A click on the row header column changes neither the sort nor the selection and goes
            ' straight to the selection check below.
            If pEvent.ColUID <> "RowsHeader" Then
                If pEvent.Row = -1 Then
                    ' The ">" column clears the sort. Any other column UID is used as a bracketed
                    ' column name, so clicking a column whose UID is Client gives " ORDER BY
                    ' [Client]".
                    If pEvent.ColUID.ToString.Trim = ">" Then
                        frmAssistantMiseEnService_ReqSql_OrderBy = ""
                    Else
                        frmAssistantMiseEnService_ReqSql_OrderBy = " ORDER BY [" & pEvent.ColUID & "]"
                    End If

                    Call frmAssistantMiseEnService_LoadSelect(pFormUID, False)

                Else
                    ' Without CTRL the selection is cleared first, so the toggle below always
                    ' leaves exactly the clicked row selected; with CTRL the clicked row is added
                    ' to or removed from the existing selection.
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL Then
                        ' Permet de désélectionner les lignes sauf pour le clic avec la touche CTRL
                        oGrid.Rows.SelectedRows.Clear()
                    End If

                    If oGrid.Rows.IsSelected(pEvent.Row) Then
                        oGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        oGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If

            If oGrid.Rows.SelectedRows.Count > 0 Then
                ' ot_SelectionOrder picks the row the user selected first, and
                ' GetDataTableRowIndex maps that grid row to its DataTable row before any column
                ' is read.
                iIndexDataTable = oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))

                ' Column 0 is the key; for type "L" the same value is used as sri1.baseentry in
                ' the query below.
                frmAssistantMiseEnService_Key = CStr(oGrid.DataTable.GetValue(0, iIndexDataTable))

                ' The cTypeSelec value decides which column holds the customer: column 3 for "L",
                ' column 2 for "G", and column 5 only on the MG2S_FAssMESE form for the other
                ' types.
                frmAssistantMiseEnService_TypeDocSource = CType(CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value
                Select Case frmAssistantMiseEnService_TypeDocSource
                    Case "L"
                        frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(3, iIndexDataTable))

                        Dim oRecordSet As SAPbobsCOM.Recordset

                        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                        ' Finds serial lines whose base entry is the selected key and that belong
                        ' to an active ('A') contract of type 'S' whose service type is not 'W'. A
                        ' single row found is enough to block the selection.
                        oRecordSet.DoQuery("select sri1.itemcode, osri.intrserial, octr.contractid, octr.CstmrCode, octr.CstmrName, octr.Descriptio from sri1 INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial left join ctr1 on ctr1.itemcode=sri1.itemcode and ctr1.internalsn=osri.intrserial left join octr on octr.contractid=ctr1.contractid where octr.srvctype<>'W' and octr.status='A' AND OCTR.CntrcType='S' " & " and sri1.baseentry=" & oGrid.DataTable.GetValue(0, iIndexDataTable).ToString)

                        If Not oRecordSet.EoF Then
                            ' Each row found adds one line to the message: item code - serial :
                            ' contract, customer code, name and description in brackets.
                            Dim sMess As String = "Ce BL contient une ou plusieurs FE déjà associées à un contrat actif (autre que de garantie) et ne peut donc faire l'objet d'une mise en service." & vbCrLf & vbCrLf

                            While Not oRecordSet.EoF
                                sMess &= oRecordSet.Fields.Item(0).Value.ToString & " - " & oRecordSet.Fields.Item(1).Value.ToString & " : " & "Contrat " & oRecordSet.Fields.Item(2).Value.ToString & ", Client " & oRecordSet.Fields.Item(3).Value.ToString & " " & oRecordSet.Fields.Item(4).Value.ToString & " (" & oRecordSet.Fields.Item(5).Value.ToString & ")" & vbCrLf
                                oRecordSet.MoveNext()
                            End While
                            SBOapp.MessageBox(sMess & vbCrLf)

                            ' Returns before the RIB, serial lookup and prefill flags are
                            ' refreshed, with Suivant disabled. Key, TypeDocSource and CardCode
                            ' keep the values just set.
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                            Exit Sub

                        End If

                    Case "G"
                        frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(2, iIndexDataTable))
                    Case Else
                        ' For the other types CardCode is cleared only when NumDemande is empty,
                        ' so a customer already set through a demande is kept unless the form
                        ' branch below overwrites it.
                        If SBOTools.GetValDataSource(pFormUID, "NumDemande", True) = "" Then
                            frmAssistantMiseEnService_CardCode = ""
                        End If

                        ' Only the MG2S_FAssMESE form reads the customer (column 5) and name
                        ' (column 6) from the grid and applies the group filter.
                        If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssMESE" Then
                            ' Concernera les appels depuis la mise en service
                            frmAssistantMiseEnService_CardCode = CStr(oGrid.DataTable.GetValue(5, iIndexDataTable))
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = CStr(oGrid.DataTable.GetValue(6, iIndexDataTable))

                            Dim sGroup, sGroupName As String
                            Dim oRecordSet2 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

                            ' Reads the group code and group name of the selected customer; the
                            ' customer code goes through Objets.StrClean before it is quoted in
                            ' the SQL.
                            oRecordSet2.DoQuery("SELECT GroupCode, GroupName FROM OCRG WHERE GroupCode IN (SELECT GroupCode FROM OCRD WHERE CardCode='" & Objets.StrClean(frmAssistantMiseEnService_CardCode, False) & "')")

                            sGroup = CStr(oRecordSet2.Fields.Item("GroupCode").Value)
                            sGroupName = CStr(oRecordSet2.Fields.Item("GroupName").Value)

                            Dim oCon As SAPbouiCOM.Conditions
                            Dim oCon1 As SAPbouiCOM.Condition
                            oCon = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)
                            ' Applying the newly created, empty Conditions removes any earlier
                            ' filter from CFLClient. Two slots are then filled: CardType = 'C',
                            ' joined by AND to a second condition chosen from the group name.
                            SBOforms.Item(pFormUID).ChooseFromLists.Item("CFLClient").SetConditions(oCon)
                            If oCon.Count = 0 Then oCon1 = oCon.Add Else oCon1 = oCon.Item(0)


                            oCon1.Alias = "CardType"
                            oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                            oCon1.CondVal = "C"
                            oCon1.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

                            If oCon.Count = 1 Then oCon1 = oCon.Add Else oCon1 = oCon.Item(1)

                            ' A group name starting with "0 " limits the CFL to the customer
                            ' itself and locks tCardCode below. Names starting with "8 ", and all
                            ' other names, filter on the group code and leave tCardCode editable.
                            If sGroupName.StartsWith("0 ") Then

                                'Puisqu'un SG0 ne peut pas avoir de filiale, positionnement sur la société elle même

                                oCon1.Alias = "CardCode"
                                oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                oCon1.CondVal = frmAssistantMiseEnService_CardCode

                            ElseIf sGroupName.StartsWith("8 ") Then

                                'On est sur le SG8 et le client sélectionné est le SG8 : positionnement sur les sociétés du groupe 
                                'Puisqu'un SG8 peut avoir des filiales, positionnement sur ces filiales

                                oCon1.Alias = "groupCode"
                                oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                oCon1.CondVal = sGroup

                            Else
                                'On est sur le SG8 et l'O.F choisie possède un client qui n'est pas le SG8 
                                'Puisqu'un SG8 peut avoir des filiales, positionnement sur ces filiales

                                oCon1.Alias = "groupCode"
                                oCon1.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
                                oCon1.CondVal = sGroup

                            End If

                            ' The conditions are applied again only once both slots are filled, so
                            ' the CFL sees CardType and the second condition together.
                            SBOforms.Item(pFormUID).ChooseFromLists.Item("CFLClient").SetConditions(oCon)

                            If sGroupName.StartsWith("0 ") Then
                                SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = False
                            Else
                                SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = True
                            End If

                        End If
                End Select

                ' This runs for every source type once a row is selected: the RIB combo is
                ' reloaded for CardCode, then the RIB combo-select handler runs as if the user had
                ' picked a value.
                Call LoadCustomerRIB(pFormUID, "cRIB", frmAssistantMiseEnService_CardCode)
                frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)

                'LE GRID PAR DEFAUT DU CFL DEVIENT LE CLIENT SELECTIONNE
                ModifConditionOnCFL(SBOforms.Item(pFormUID), frmAssistantMiseEnService_CardCode)

                ' The FE lookup runs after CardCode and the CFL are updated, so it works on the
                ' newly selected row.
                frmAssistantMiseEnService_FindFE(pFormUID)

                ' Both prefill flags are cleared on every successful selection. The blocked "L"
                ' case returns before this point and does not clear them.
                frmAssistantMiseEnService_DevisPreRempli = False
                frmAssistantMiseEnService_Tab3PreRempli = False

                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                ' With no row left selected, for example after a CTRL-click on the only selected
                ' row, Suivant is disabled, but the module fields keep the values of the previous
                ' selection.
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

        Catch ex As Exception
            ' Any error is only shown in the status bar with its stack trace. Suivant keeps
            ' whatever state it had when the error occurred.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the current pane, then either moves to the next pane or, on the last pane, asks for
    ''' confirmation and runs validation.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_bSuivant_Click(ByVal pFormUID As String)

        If SBOforms.Item(pFormUID).PaneLevel = 2 Then
            ' On pane 2 a RIB without a mandate number (RUM) blocks the step. An empty RIB lets
            ' the user move on without a RUM.
            If SBOTools.GetValDataSource(pFormUID, "RIB", True) <> "" AndAlso SBOTools.GetValDataSource(pFormUID, "RUM", True) = "" Then
                SBOapp.MessageBox("Veuillez saisir le numéro de mandat.")
                Exit Sub
            End If
        End If

        If SBOforms.Item(pFormUID).PaneLevel = 3 Then
            ' If VerifTab3 returns False, the user stays on pane 3.
            If Not frmAssistantMiseEnService_VerifTab3(pFormUID) Then Exit Sub
        End If

        Dim sMess As String
        Dim oGrid As SAPbouiCOM.Grid
        Dim oSelectedRows As SAPbouiCOM.SelectedRows
        Dim i As Integer

        ' NbEcran is the number of the last pane. With NbEcran = 4, a click on pane 3 moves to
        ' pane 4, runs LoadTab4 and changes the caption to "Terminer", and the next click takes
        ' the Else branch.
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantMiseEnService_NbEcran Then
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
            ' PaneLevel is incremented before the Select, so the loader that runs matches the pane
            ' now shown. Going back and then forward again reloads that pane.
            SBOforms.Item(pFormUID).PaneLevel += 1

            Select Case SBOforms.Item(pFormUID).PaneLevel
                Case 2
                    frmAssistantMiseEnService_LoadTab2(pFormUID)
                Case 3
                    frmAssistantMiseEnService_LoadTab3(pFormUID)
                Case 4
                    frmAssistantMiseEnService_LoadTab4(pFormUID)
                Case Else
                    ' Rien pour l'instant
            End Select

            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantMiseEnService_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If

        Else

            ' The confirmation prefix depends on the source type: BL for "L", contract for "G",
            ' serial number for "E", and a generic wording otherwise.
            Select Case CType(CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value
                Case "L"
                    sMess = "Confirmez-vous la mise en service du(des) BL numéro "
                Case "G"
                    sMess = "Confirmez-vous la mise en service du(des) contrat(s) numéro "
                Case "E"
                    sMess = "Confirmez-vous la mise en service du(des) numero(s) de serie "
                Case Else
                    sMess = "Confirmez-vous la mise en service du(des) numéro(s) "
            End Select

            oGrid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            oSelectedRows = oGrid.Rows.SelectedRows
            ' Adds column 1 of each selected row in grid row order, which differs from the
            ' selection order used in the grid handler. Rows holding 101 and 102 give "... numéro
            ' 101, 102 ?" once the trailing ", " is removed.
            For i = 0 To oGrid.Rows.SelectedRows.Count - 1
                sMess &= oGrid.DataTable.GetValue(1, oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
            Next

            If sMess.EndsWith(", ") Then
                sMess = sMess.Substring(0, sMess.Length - 2)
            End If

            ' Button 1 ("Oui") runs validation. "Non" leaves the form on the last pane with
            ' nothing changed.
            If SBOapp.MessageBox(sMess & " ?", 1, "Oui", "Non") = 1 Then
                frmAssistantMiseEnService_Validation(pFormUID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the site form for the client held in the Client data source, passing this form's UID
    ''' as the first argument.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_bCreer_Click(ByVal pFormUID As String)
        Try
            '-----------------------------------------------------------------------------------------
            ' Création d'un nouveau client
            '-----------------------------------------------------------------------------------------
            Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The site form is opened only for a Client value that is not empty.
            If Not String.IsNullOrEmpty(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx) Then
                frmChantiers.frmChantiers_Load(pFormUID, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx)
            Else
                SBOapp.MessageBox("Veuillez d'abord sélectionner un client")
            End If

        Catch ex As Exception
            ' Errors are shown as a short error message in the status bar.
            SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Goes back one pane without reloading it, always puts the caption back to "Suivant" and
    ''' disables Precedent once pane 1 is reached. On pane 1 it only disables Precedent.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_bPrecedent_Click(ByVal pFormUID As String)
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
    ''' While EnCoursSelectModele is set, the handler returns at once, so no comparison or prompt
    ''' happens.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_cSouche_ComboSelect(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If frmAssistantMiseEnService_EnCoursSelectModele Then Exit Sub

        Dim oModele As SAPbobsCOM.ContractTemplates
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim oComboSouche As SAPbouiCOM.ComboBox
        Dim sSouche As String
        Dim sSoucheSaisie As String

        oModele = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)
        oComboSouche = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
        oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
        ' The chosen souche is trimmed so that it compares equal to the template's trimmed
        ' U_IXVINOR_Souche when only spaces differ.
        sSoucheSaisie = CType(oComboSouche.Selected, SAPbouiCOM.ValidValue).Value.Trim()
        ' The selected contract model's value is the template key. Its U_IXVINOR_Souche is
        ' compared, trimmed, to the souche chosen.
        If oModele.GetByKey(CType(oCombo.Selected, SAPbouiCOM.ValidValue).Value) Then
            sSouche = oModele.UserFields.Fields.Item("U_IXVINOR_Souche").Value.ToString().Trim()
            If sSouche.Equals(sSoucheSaisie) = False Then
                ' Answering "Non" (button 2) puts the template's souche back into the Souche data
                ' source, which undoes the user's choice. Answering "Oui" keeps the different
                ' souche.
                If SBOapp.MessageBox("Vous avez sélectionné une souche différente de celle du modèle de contrat. Confirmer?", 0, "Oui", "Non") = 2 Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = sSouche
                    Exit Sub
                End If
            End If
        Else
            ' When no template is found for the selected model value, the user is told and the
            ' Souche data source is cleared.
            SBOapp.MessageBox("Vous n'avez pas sélectionné de modèle de contrat.")
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = ""
        End If
    End Sub

End Module
