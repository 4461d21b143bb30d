' Drives the renewal wizard's panes on an SAP Business One form, looked up by its UID in SBOforms.
' The Next handler checks the current pane, raises PaneLevel and loads the new pane. On the last
' pane it asks for confirmation from the selected grid rows and then calls Validation. The
' Previous handler mirrors Next's skip over pane 3, which only MG2S_FAssREND forms use. The other
' handlers open the site form for the chosen client and, while
' frmAssistantRenouvellement_EnCoursSelectModele is False, compare the chosen series with the one
' stored on the selected contract template.
Imports System.IO.Ports
Imports System.Windows
Imports MG2S_WordLibrary
Imports MG2S_SBOClass
Imports SAPbouiCOM

Partial Module frmAssistantRenouvellement




    ''' <summary>
    ''' Below frmAssistantRenouvellement_NbEcran this checks and advances the pane. On the last pane
    ''' it only builds the confirmation and may run Validation.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bSuivant_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantRenouvellement_NbEcran Then
            If SBOforms.Item(pFormUID).PaneLevel = 1 Then
                ' The contract number comes from column 0 of the first selected gSelCTR row, in
                ' row order. With no selection it is cleared, so the check just below keeps the
                ' user on pane 1.
                If CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count >= 1 Then
                    SBOTools.SetValDataSource(pFormUID, "NumContrat", CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)).ToString, True)
                Else
                    SBOTools.SetValDataSource(pFormUID, "NumContrat", "", True)
                End If

            End If
            If SBOforms.Item(pFormUID).PaneLevel = 1 AndAlso SBOTools.GetValDataSource(pFormUID, "NumContrat", True) = "" Then
                SBOapp.MessageBox("Veuillez sélectionner un contrat à renouveller")
                Exit Sub
            End If
            ' On pane 4, a filled RIB needs a RUM. An empty RIB skips this test. After that,
            ' VerifTab4 can still stop the move by returning False.
            If SBOforms.Item(pFormUID).PaneLevel = 4 Then
                If SBOTools.GetValDataSource(pFormUID, "RIB", True) <> "" Then
                    If SBOTools.GetValDataSource(pFormUID, "RUM", True) = "" Then
                        SBOapp.MessageBox("Veuillez saisir le numéro de mandat.")
                        Exit Sub
                    End If
                End If
            End If
            If SBOforms.Item(pFormUID).PaneLevel = 4 Then
                If frmAssistantRenouvellement_VerifTab4(pFormUID) = False Then
                    Exit Sub
                End If
            End If

            ' Forms other than MG2S_FAssREND skip pane 3 and go from 2 straight to 4. The
            ' Previous button mirrors this by going back from 4 to 2.
            If SBOforms.Item(pFormUID).PaneLevel = 2 Then
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssREND" Then
                    SBOforms.Item(pFormUID).PaneLevel += 2
                Else
                    ' On pane 2 of MG2S_FAssREND, this handler does not change PaneLevel itself;
                    ' it only calls LoadTab3.
                    frmAssistantRenouvellement_LoadTab3(pFormUID)
                End If
            Else
                ' Because OrElse short-circuits, VerifTab3 runs only on pane 3 of
                ' MG2S_FAssREND. There the pane advances only if it returns True.
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssREND" OrElse SBOforms.Item(pFormUID).PaneLevel <> 3 OrElse frmAssistantRenouvellement_VerifTab3(pFormUID) Then
                    SBOforms.Item(pFormUID).PaneLevel += 1
                End If
            End If


            ' Each pane is loaded after PaneLevel changes. Pane 4 loads the old contract before
            ' its own tab. Pane 3 has no case here, because its loading happens on the pane 2
            ' branch above.
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True
            Select Case SBOforms.Item(pFormUID).PaneLevel
                Case 2
                    frmAssistantRenouvellement_LoadTab2(pFormUID, True)
                Case 4
                    frmAssistantRenouvellement_LoadOldContrat(pFormUID)
                    frmAssistantRenouvellement_LoadTab4(pFormUID)
                Case 5
                    frmAssistantRenouvellement_LoadTab5(pFormUID)
            End Select

            ' The caption becomes Terminer only on the last pane. The Previous handler sets it
            ' back to Suivant.
            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantRenouvellement_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
            End If
        Else
            Call ShowContratsConditionsSpecifics(SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific.Value())

            Dim message As String
            ' The text before the numbers depends on cTypeSelec: L for BL, E for serial numbers, C
            ' for a contract. Any other value asks about the numbers alone.
            Select Case CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Case "L"
                    message = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du(des) BL "
                Case "E"
                    message = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du(des) numéro de série "
                Case "C"
                    message = "Confirmez-vous le renouvellement du contrat numéro " & SBOTools.GetValDataSource(pFormUID, "NumContrat", True) & " a partir du contrat n°"
                Case Else
                    message = "Confirmez-vous le renouvellement du(des) numéro(s) "
            End Select

            Dim grid As SAPbouiCOM.Grid = CType(SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid)
            Dim nb As SelectedRows = CType(grid.Rows.SelectedRows, SelectedRows)
            ' Each selected row is taken in row order and mapped through GetDataTableRowIndex
            ' before column 1 is read. Every value gets a trailing ", ". For example, values 12
            ' and 15 give "... 12, 15 ?" once the last separator is cut off.
            For i As Integer = 0 To grid.Rows.SelectedRows.Count - 1
                message = message & grid.DataTable.GetValue(1, grid.GetDataTableRowIndex(nb.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString & ", "
            Next
            If message.EndsWith(", ") = True Then
                message = message.Substring(0, message.Length - 2)
            End If
            ' With no rows selected, the prefix is followed directly by " ?".
            message = message & " ?"

            ' MessageBox returns 1 for the first button, Oui. Validation runs only on that answer.
            Dim UserChoice As Integer = SBOapp.MessageBox(message, , "Oui", "Non")
            If UserChoice = 1 Then

                frmAssistantRenouvellement_Validation(pFormUID)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Opens frmChantiers for the customer held in the Client user data source. Without a customer
    ''' it shows a message instead. Any exception is reported on the status bar rather than raised.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bCreer_Click(ByVal pFormUID As String)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx <> "" Then

                frmChantiers.frmChantiers_Load(pFormUID, SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").ValueEx)
            Else
                SBOapp.MessageBox("Veuillez d'abord sélectionner un client")
                Exit Sub
            End If
        Catch ex As System.Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_bCreer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Steps back one pane, or two from pane 4 on forms other than MG2S_FAssREND. Reaching pane 1
    ''' disables Previous.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bPrecedent_Click(ByVal pFormUID As String)
        If SBOforms.Item(pFormUID).PaneLevel > 1 Then

            ' Only MG2S_FAssREND uses pane 3, so other forms step back over it.
            If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssREND" Then
                If SBOforms.Item(pFormUID).PaneLevel = 4 Then
                    ' For example, pane 4 goes back to pane 2, matching Next's jump from 2 to 4.
                    SBOforms.Item(pFormUID).PaneLevel -= 2

                Else
                    SBOforms.Item(pFormUID).PaneLevel -= 1
                End If
            Else

                SBOforms.Item(pFormUID).PaneLevel -= 1
            End If

            CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Suivant"

            ' The button is disabled once the user is back on pane 1, since there is nowhere
            ' further to go.
            If SBOforms.Item(pFormUID).PaneLevel <= 1 Then
                SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
            End If
        Else
            SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Runs only while frmAssistantRenouvellement_EnCoursSelectModele is False. It checks the
    ''' series picked in cSouche against the U_IXVINOR_Souche field of the contract template
    ''' selected in cModeleCon.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_cSouche_ComboSelect(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        If frmAssistantRenouvellement_EnCoursSelectModele = False Then
            Dim oContractTemplate As SAPbobsCOM.ContractTemplates = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)
            Dim cTrans As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
            Dim cModeleCon As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            Dim valTransaction As String = CType(cTrans.Selected, SAPbouiCOM.ValidValue).Value.Trim
            ' Both values are trimmed before comparing. If no template is selected or GetByKey
            ' finds none, the user is told and the Souche data source is cleared.
            If cModeleCon.Selected IsNot Nothing AndAlso oContractTemplate.GetByKey(CType(cModeleCon.Selected, SAPbouiCOM.ValidValue).Value) = True Then
                Dim valModele As String = oContractTemplate.UserFields.Fields.Item("U_IXVINOR_Souche").Value.ToString.Trim
                If valModele.Equals(valTransaction) = False Then
                    ' Answering Non (button 2) puts the template's series back into Souche. Oui
                    ' keeps the differing series.
                    If SBOapp.MessageBox("Vous avez sélectionné une souche différente de celle du modèle de contrat. Confirmer?", 0, "Oui", "Non") = 2 Then
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = valModele
                        Exit Sub
                    End If
                End If
            Else
                SBOapp.MessageBox("Vous n'avez pas sélectionné de modèle de contrat.")
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Souche").Value = ""
            End If
        End If
    End Sub
End Module
