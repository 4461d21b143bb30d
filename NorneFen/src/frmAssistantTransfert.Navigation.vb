' Drives the multi-pane transfer wizard form through its button, combo and choose-from-list
' events. Next and Previous move the form's PaneLevel, skipping pane 2 when the equipment grid
' "gSelFe" is empty or has a single row. On pane 3, Next asks for confirmation and hands off to
' frmAssistantTransfert_Validation. The remaining handlers fill the end date from a contract
' template, rebuild the series combo for a document type, open related forms, and load the chosen
' client into the cardCode and cardName user data sources. Errors are shown in the status bar and
' not rethrown.
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module frmAssistantTransfert
    ''' <summary>
    ''' Example: on pane 1 with a one-row "gSelFe" grid, PaneLevel goes to 3 and the caption becomes
    ''' "Terminer". With three rows it goes to 2. On pane 2 with no equipment selected, it stops on
    ''' a message.
    ''' </summary>
    Public Sub frmAssistantTransfert_bSuivant_Click(pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
        'récupération de la grille des équipements sélectionnés
        Dim oGridEqpts As Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific
        ' Runs on every click made while on pane 3, before the confirmation branch below, so the
        ' conditions show even if the user then answers "Non".
        If SBOforms.Item(pFormUID).PaneLevel = 3 Then
            ShowContratsConditionsSpecifics(SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Specific.Value)
        End If

        ' Below 3 the click only moves forward. On pane 3 or beyond it confirms and validates
        ' instead of changing pane.
        If SBOforms.Item(pFormUID).PaneLevel < 3 Then
            'sauter la page de génération de contracts car seule une ligne d'équipement est remplie
            If oGridEqpts.DataTable.GetValue(0, 0).ToString = "" OrElse oGridEqpts.DataTable.Rows.Count = 1 Then
                ' A blank first cell or a single row means there is no equipment choice to make,
                ' so pane 2 is skipped.
                SBOforms.Item(pFormUID).PaneLevel += 2
            Else
                'test s'il y a un équipement de sélectionné dans le cas où l'utilisateur a choisi de NE PAS transférer la fiche équipement, et donc dans le cas où la grille d'équipements est VIDE
                If oGridEqpts.Rows.SelectedRows.Count = 0 And SBOforms.Item(pFormUID).PaneLevel = 2 Then
                    SBOapp.MessageBox("Veuillez sélectionner au moins une fiche équipement à transférer",, "Ok", "")
                    Exit Sub
                End If

                SBOforms.Item(pFormUID).PaneLevel += 1
            End If

            ' Reached by both the +2 and the +1 step, so the caption switch happens however pane 3
            ' is entered.
            If SBOforms.Item(pFormUID).PaneLevel = 3 Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, Button).Caption = "Terminer"
            End If
        Else
            'On fait apparaitre un message de confirmation de transfert
            frmSelectionModeleContrat.CardCode = SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Specific.Value
            'vérif que si une agence est renseignée, elle existe bien dans les adresses de livraison liées au client.
            Dim strAgence As String = SBOapp.Forms.Item(pFormUID).Items.Item("cAgence").Specific.Value
            ' An empty agency skips the check. Otherwise a ship-to ('S') row in CRD1 must exist
            ' for this client and address. An empty GetSelect result aborts before any
            ' confirmation.
            If strAgence <> "" Then
                '26/07/2023 : ajout de la vérification que l'agence soit liée au client
                If GetSelect("SELECT 1 FROM CRD1 WHERE CardCode='" & _
                             StrClean(frmSelectionModeleContrat.CardCode, False) & "' AND AdresType='S' AND Address='" & StrClean(strAgence, False) & "'") = "" Then
                    SBOapp.MessageBox("L'agence sélectionnée n'existe pas/plus dans les adresses de livraison du client.",, "Ok")
                    Exit Sub
                End If
            End If

            Dim strMsgInvite As String
            ' Type "E" lists the selected "gSelection" rows by column 3. Any other type lists them
            ' by column 0 and may add the selected equipment serial numbers.
            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, ComboBox).Selected.Value = "E" Then
                strMsgInvite = "Confirmez-vous le transfert du numero de série "
                Dim oGridE As Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
                Dim oSelectedRowsE As SelectedRows = oGridE.Rows.SelectedRows
                Dim iCountE As Integer = oSelectedRowsE.Count
                For i As Integer = 0 To iCountE - 1
                    ' GetDataTableRowIndex maps the displayed row to its data table row, so a
                    ' sorted grid still yields the value of the row the user picked.
                    strMsgInvite &= oGridE.DataTable.GetValue(3, oGridE.GetDataTableRowIndex(oSelectedRowsE.Item(i, BoOrderType.ot_RowOrder))).ToString() & ", "
                Next
                ' Removes the trailing ", " left by the loop before closing the question.
                strMsgInvite = strMsgInvite.Substring(0, strMsgInvite.Length - 2) & " ?"
            Else
                strMsgInvite = "Confirmez-vous le transfert du contrat de service n° "
                Dim oGrid As Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, Grid)
                Dim oSelectedRows As SelectedRows = oGrid.Rows.SelectedRows


                Dim oSelectedFe As SelectedRows = oGridEqpts.Rows.SelectedRows

                Dim iCount As Integer = oSelectedRows.Count
                For i As Integer = 0 To iCount - 1
                    strMsgInvite &= oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oSelectedRows.Item(i, BoOrderType.ot_RowOrder))).ToString() & ", "
                Next

                'Si il y a des fiches équipement à transférer, afficher le n° de série
                If oSelectedFe.Count <> oGridEqpts.Rows.Count Then
                    ' Only when some but not all equipment rows are selected. Example: 3 rows with
                    ' 2 selected gives "... (équipements S1, S2 uniquement) ?". With all rows
                    ' selected, the plain question is used.
                    strMsgInvite = strMsgInvite.Substring(0, strMsgInvite.Length - 2) & " (équipements "
                    iCount = oSelectedFe.Count
                    For i As Integer = 0 To iCount - 1
                        strMsgInvite &= oGridEqpts.DataTable.GetValue("Numero de serie", oGridEqpts.GetDataTableRowIndex(oSelectedFe.Item(i, BoOrderType.ot_RowOrder))).ToString() & ", "
                    Next
                    strMsgInvite = strMsgInvite.Substring(0, strMsgInvite.Length - 2) & " uniquement) ?"
                Else
                    strMsgInvite = strMsgInvite.Substring(0, strMsgInvite.Length - 2) & " ?"
                End If

            End If

            ' MessageBox returns the 1-based index of the pressed button, so 1 is "Oui". Any other
            ' answer leaves the form on pane 3 unchanged.
            Dim iResultRep As Integer = SBOapp.MessageBox(strMsgInvite,, "Oui", "Non")
            If iResultRep = 1 Then
                frmAssistantTransfert_Validation(pFormUID)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the skip rule of Next: with a blank or single-row equipment grid it goes back two
    ''' panes. Example: pane 3 becomes pane 1 and Previous is disabled.
    ''' </summary>
    Public Sub frmAssistantTransfert_bPrecedent_Click(pFormUID As String)
        'Aller à l'étape précédente
        Dim oGridEqpts As Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelFe").Specific
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then
            If oGridEqpts.DataTable.GetValue(0, 0).ToString = "" OrElse oGridEqpts.DataTable.Rows.Count = 1 Then
                SBOforms.Item(pFormUID).PaneLevel -= 2
            Else
                SBOforms.Item(pFormUID).PaneLevel -= 1
            End If

            ' Leaving pane 3 always restores the Next caption that Next changed to "Terminer".
            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, Button).Caption = "Suivant"

            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Passes the optional sort order straight to the list refresh.
    ''' </summary>
    Public Sub frmAssistantTransfert_bFiltre_Click(pFormUID As String, Optional pOrderBy As String = Nothing)
        frmAssistantTransfert_RefreshList(pFormUID, pOrderBy)
    End Sub

    Public Sub frmAssistantTransfert_bCreer_Click(pFormUID As String)
        Try
            Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            ' A client is required because its code is passed to the site form loaded next.
            If CType(SBOforms.Item(pFormUID).Items.Item("cardCode").Specific, EditText).Value = "" Then
                SBOapp.MessageBox("Veuillez d'abord renseigner un client",, "Ok")
                Exit Sub
            End If

            ' The wizard's form UID is passed along with the card code.
            frmChantiers.frmChantiers_Load(pFormUID, CType(SBOforms.Item(pFormUID).Items.Item("cardCode").Specific, EditText).Value.ToString)

        Catch ex As Exception
            StatusBarSetText("NorneFen : frmAssistantTransfert_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a form through a menu item and assumes the form that becomes active is the new one. It
    ''' then sets add mode, the series from the parameters table, and the module-level
    ''' frmAssistantTransfert_CardCode.
    ''' </summary>
    Public Sub frmAssistantTransfert_bCreModDoc_Click(pFormUID As String)
        Dim oActualForm As Form = Nothing
        Try
            SBOapp.ActivateMenuItem("2049")
            oActualForm = SBOforms.ActiveForm
            ' Freeze is released on success and again in the Catch path, so an error does not
            ' leave the form frozen.
            oActualForm.Freeze(True)
            oActualForm.Mode = BoFormMode.fm_ADD_MODE
            ' GetByKey loads row "1" into the user table object, so the U_Souche read next comes
            ' from that row.
            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            Dim sSouche As String = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_Souche").Value.ToString()
            ' The series is matched by its value, not its index.
            CType(oActualForm.Items.Item("88").Specific, ComboBox).Select(sSouche, BoSearchKey.psk_ByValue)
            CType(oActualForm.Items.Item("4").Specific, EditText).Value = frmAssistantTransfert_CardCode

            oActualForm.Freeze(False)
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmAssistantTransfert_bCreModDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
            If Not (oActualForm Is Nothing) Then
                oActualForm.Freeze(False)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Example: a 12-month template adds 12 months to DateMES. DateAdd clamps to month end, so 31
    ''' January plus 1 month gives the last day of February. The result is written back as ddMMyyyy.
    ''' If no template matches, DateFIN is left as it was.
    ''' </summary>
    Public Sub frmAssistantTransfert_cModeleCon_ComboSelect(pFormUID As String)
        Try
            'Affecter une date fin au contrat en fonction du modele/template choisi
            Dim oCTTemplate As ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(oCTTemplate.Selected.Value, False) & "'")
            If oRs.EoF = False Then
                Dim dDateDebut As Date = CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value, Date)
                dDateDebut = DateAdd(DateInterval.Month, CInt(oRs.Fields.Item("Duration").Value), dDateDebut)
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dDateDebut, "ddMMyyyy")
            End If
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmAssistantTransfert_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' "F", "L" and "C" select the invoice, delivery and order object types. Any other value leaves
    ''' iObjectCode at 0 for the NNM1 query.
    ''' </summary>
    Public Sub frmAssistantTransfert_cTypeDoc_Select(pFormUID As String, Optional pConserveSelect As Boolean = False)
        Try
            Dim [cType] As ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific
            Dim iObjectCode As Integer
            Select Case [cType].Selected.Value
                Case "F"
                    iObjectCode = BoObjectTypes.oInvoices
                Case "L"
                    iObjectCode = BoObjectTypes.oDeliveryNotes
                Case "C"
                    iObjectCode = BoObjectTypes.oOrders
            End Select

            Dim strSQLSeries As String = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & iObjectCode.ToString()
            Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            oRs.DoQuery(strSQLSeries)
            ' The same variable is reused for the "cSouche" combo once the document type has been
            ' read.
            [cType] = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
            ' Removing index 0 until the count reaches zero clears the list regardless of its
            ' length.
            While [cType].ValidValues.Count > 0
                [cType].ValidValues.Remove(0, BoSearchKey.psk_Index)
            End While
            ' The "0" entry is always first, so selecting index 0 picks the default series.
            [cType].ValidValues.Add("0", "(souche par défaut)")
            While Not oRs.EoF
                [cType].ValidValues.Add(oRs.Fields.Item("Series").Value.ToString(), oRs.Fields.Item("SeriesName").Value.ToString())
                oRs.MoveNext()
            End While
            ' When pConserveSelect is True, no selection is made after the rebuild.
            If pConserveSelect = False Then [cType].Select(0, BoSearchKey.psk_Index)

        Catch ex As Exception
            StatusBarSetText("NorneFen : frmAssistantTransfert_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    ''' <summary>
    ''' A missing event or no selected objects clears code and name, reloads the delivery addresses
    ''' and disables "bCreerCh". A real selection fills them and enables the button.
    ''' </summary>
    Public Sub frmAssistantTransfert_CFL_Client_event(pFormUID As String, ByVal pTmpCFLEvent As ChooseFromListEvent)
        Try
            If pTmpCFLEvent Is Nothing Then
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
            Else
                If pTmpCFLEvent.SelectedObjects Is Nothing Then
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                Else
                    Dim objcardCode As EditText = SBOapp.Forms.Item(pFormUID).Items.Item("cardCode").Specific
                    ' Columns 0 and 1 of the first selected row are taken as code and name.
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(0, 0)
                    SBOapp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = pTmpCFLEvent.SelectedObjects.GetValue(1, 0)
                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True

                    Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
                    oRs.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(objcardCode.Value, False) & "'")
                    If oRs.EoF = False Then
                        Dim dDateDebut As Date = CType(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value, Date)
                        dDateDebut = DateAdd(DateInterval.Month, CInt(oRs.Fields.Item("Duration").Value), dDateDebut)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dDateDebut, "ddMMyyyy")
                    End If
                End If
            End If
        Catch ex As Exception
            StatusBarSetText("NorneFen : frmAssistantTransfert_CFL_Client_event : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", BoMessageTime.bmt_Medium, BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Module
