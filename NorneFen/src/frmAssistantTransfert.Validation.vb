' Validates the transfer assistant form and then runs the transfer, and fills the form's site
' address fields from the database. Validation checks that the site and customer are filled. It
' compares the market of the quote linked to the selected service contract with the market chosen
' on the form, asking the user to confirm. It then requires an operation date and a delivery
' department, and runs the FE or CS validation depending on whether the selection type combo is
' "E". The address routine fills the "Nom" and "depliv" user data sources that validation later
' checks.
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM

Imports NorneFen.modNorneFen
Imports MG2S_SBOClass

Partial Module frmAssistantTransfert


    ''' <summary>
    ''' Each failed check shows a message box and returns before any transfer runs. There is no Try
    ''' here, so errors from the form, the grid or the recordsets propagate to the caller.
    ''' </summary>
    Sub frmAssistantTransfert_Validation(ByVal pFormUID As String)
        SBOTools.AddLog("frmAssistantTransfert_Validation", 3)

        ' Forms of type MG2S_FAssTRFW skip the site, customer and market checks; the date and
        ' department checks below still apply.
        If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
            ' VB's Or evaluates both sides, so both data sources are read even when the first is
            ' already empty.
            If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = "" _
          Or SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = "" Then
                SBOapp.MessageBox("Le chantier et/ou le client n'est pas renseigné. Validation Impossible")
                Exit Sub
            End If

            ' The recordset serves only the contract lookup. The grid is read at the first
            ' selected row in row order.
            Dim otempRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim oMatrix As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

            '*** --- Si c'est un transfert sous contrat de service

            If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
                ' In "E" mode, column 0 of the selected row is converted to Integer and passed to
                ' GetCSLocFromFE to get the contract code. GetDataTableRowIndex maps the visible
                ' grid row to its DataTable row, so sorting the grid does not pick the wrong
                ' record.
                otempRs.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & GetCSLocFromFE(CInt(oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oMatrix.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))))).ToString & "'")
            Else
                ' Otherwise column 0 already holds the contract code and is cleaned with StrClean
                ' before being put into the SQL text.
                otempRs.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & StrClean(oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oMatrix.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString, False) & "'")
            End If

            ' If no contract row matches, the market check is skipped and validation carries on to
            ' the date and department checks.
            If Not otempRs.EoF Then
                ' U_NumDevis is read as a quote DocNum, and GetSelect returns that quote's
                ' U_Marche.
                Dim oldMarche As String = GetSelect("Select U_Marche from OQUT where DocNum = '" & StrClean(otempRs.Fields.Item(0).Value.ToString, False) & "'")
                Dim newMarche As String = GetValComboBox(pFormUID, "cMarche")

                ' For example, quote market "A" with combo "B" gives the price-conditions warning.
                ' "A" with "A" asks to confirm the unchanged market. Empty with empty shows no
                ' prompt. MessageBox returns 1 for the first button, "Confirmer", and any other
                ' answer aborts.
                If oldMarche <> newMarche Then
                    If SBOapp.MessageBox("ATTENTION. Vous avez modifié le marché du contrat." & vbCrLf _
                                         & "Vous devrez vérifier les conditions tarifaires liées sur le devis modèle.", 2, "Confirmer", "Annuler", "") <> 1 Then
                        Exit Sub
                    End If
                ElseIf oldMarche <> "" Then
                    If SBOapp.MessageBox("ATTENTION. Le marché du contrat n'a pas été modifié." & vbCrLf _
                                         & "Merci de confirmer que le marché est correct.", 2, "Confirmer", "Annuler", "") <> 1 Then
                        Exit Sub
                    End If
                End If


            End If
        End If

        ' ResetParam runs before the date and department checks, so it happens even if one of
        ' those checks then aborts.
        frmSelectionModeleContrat.ResetParam()

        If GetValEditText(pFormUID, "DateTrf") = "" Then
            SBOapp.MessageBox("Veuillez renseigner la date de l'opération")
            Exit Sub
        End If
        ' A department of "0" is rejected just like an empty one.
        If SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("depliv").ValueEx = "" _
            Or SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("depliv").ValueEx = "0" Then
            SBOapp.MessageBox("Le département de livraison n'est pas renseigné. Validation Impossible")
            Exit Sub
        End If

        '*** --- Si c'est un transfert sous contrat de service
        If CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "E" Then
            ' The same "E" test as above chooses the FE routine; any other selected value goes to
            ' the CS routine.
            frmAssistantTransfert_DoValidationFE(pFormUID)
        Else
            frmAssistantTransfert_DoValidationCS(pFormUID)

        End If
        ' This is called after either routine. A False result only shows LastErrorString in the
        ' status bar and undoes nothing.
        If Not CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("NorneFen : " & LastErrorString, 5, True)
        End If
    End Sub

    ''' <summary>
    ''' The mode is chosen by argument: NumDevis wins over codeChantier, and when both are Nothing
    ''' the lookup uses the customer and site name typed on the form. Every exception is caught and
    ''' shown in the status bar, so callers never see a failure.
    ''' </summary>
    Public Sub frmAssistantTransfert_RenseigneAdresse(ByVal NumDevis As String, pformUID As String, Optional codeChantier As String = Nothing)
        Try
            Dim oTempRs As Recordset
            Dim sql As String
            Dim chantier As String = ""
            Dim cardcode As String = ""

            oTempRs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            ' An empty NumDevis is not Nothing, so it still takes this branch and finds no quote.
            If NumDevis IsNot Nothing Then
                sql = "select cardCode, U_IXVINOR_Chantier, U_DEP_LIV from OQUT where Docnum='" & StrClean(NumDevis, False) & "'"
                oTempRs.DoQuery(sql)

                ' depliv is overwritten only when the quote exists. When it is not found, chantier
                ' stays empty and the six address fields are cleared below.
                If Not oTempRs.EoF Then
                    chantier = CStr(oTempRs.Fields.Item("U_IXVINOR_Chantier").Value)
                    cardcode = CStr(oTempRs.Fields.Item("cardcode").Value)

                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("depliv").ValueEx = CStr(oTempRs.Fields.Item("U_DEP_LIV").Value)
                End If

                ' The site is looked up by the quote's customer code and site name. If that lookup
                ' finds nothing, the address fields keep their previous values.
                If chantier.Trim <> "" Then
                    oTempRs.DoQuery("select * from [@IXVINOR_Chantiers] where U_codecli='" & StrClean(cardcode, False) & "' and U_Nom = '" & StrClean(chantier, False) & "'")

                    If Not oTempRs.EoF Then
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = CStr(oTempRs.Fields.Item("U_Nom").Value)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CStr(oTempRs.Fields.Item("U_Adr1").Value)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CStr(oTempRs.Fields.Item("U_Adr2").Value)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CStr(oTempRs.Fields.Item("U_Adr3").Value)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CP").ValueEx = CStr(oTempRs.Fields.Item("U_CP").Value)
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ville").ValueEx = CStr(oTempRs.Fields.Item("U_Ville").Value)
                    End If
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                End If

            ElseIf codeChantier IsNot Nothing Then
                ' Looks up by the site table's code. A miss leaves the fields untouched and only
                ' reports an invalid site name.
                oTempRs.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & StrClean(codeChantier, False) & "'")

                If Not oTempRs.EoF Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = CStr(oTempRs.Fields.Item("U_Nom").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CStr(oTempRs.Fields.Item("U_Adr1").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CStr(oTempRs.Fields.Item("U_Adr2").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CStr(oTempRs.Fields.Item("U_Adr3").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CP").ValueEx = CStr(oTempRs.Fields.Item("U_CP").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ville").ValueEx = CStr(oTempRs.Fields.Item("U_Ville").Value)
                Else
                    SetStatusBarMessage("NorneFen : frmAssistantTransfert_RenseigneAdresse : Nom de chantier non valide", 20, True)
                End If
            Else
                ' Reads the current "cardCode" and "Nom" edit texts, with the name trimmed. On a
                ' match, the stored name replaces the typed one.
                oTempRs.DoQuery("Select * from [@IXVINOR_Chantiers] where U_codecli='" & StrClean(CType(SBOforms.Item(pFormUID).Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value.ToString, False) & "' and U_Nom = '" & StrClean(CType(SBOforms.Item(pFormUID).Items.Item("Nom").Specific, SAPbouiCOM.EditText).Value.ToString.Trim, False) & "'")
                If Not oTempRs.EoF Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = CStr(oTempRs.Fields.Item("U_Nom").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = CStr(oTempRs.Fields.Item("U_Adr1").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = CStr(oTempRs.Fields.Item("U_Adr2").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = CStr(oTempRs.Fields.Item("U_Adr3").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CP").ValueEx = CStr(oTempRs.Fields.Item("U_CP").Value)
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ville").ValueEx = CStr(oTempRs.Fields.Item("U_Ville").Value)
                Else
                    ' Clearing "Nom" here makes the later validation stop at the empty site check.
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                End If
            End If

        Catch ex As Exception
            ' The message includes the stack trace, and execution continues with whatever fields
            ' were already set.
            SetStatusBarMessage("NorneFen : frmAssistantTransfert_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try
    End Sub

End Module
