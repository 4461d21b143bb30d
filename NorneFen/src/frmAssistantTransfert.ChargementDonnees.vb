' Fills the transfer assistant form from the row picked in the gSelection grid, which holds either
' an equipment card or a service contract. It also builds a text summary of the selected rows and
' splits a contract using the rows chosen in the gSelFe grid. Both loaders follow the same path:
' they write the customer code and name, call frmAssistantTransfert_LoadAdresseLiv, set the
' cAgence and cMarche combos from the card's user fields, then pass a quote number to
' frmAssistantTransfert_RenseigneAdresse. Errors are reported on the status bar rather than
' raised.
Imports MG2S_SBOClass

Partial Module frmAssistantTransfert

    ''' <summary>
    ''' Loads the equipment card whose key is in column 0 of the given gSelection row. On forms of
    ''' type MG2S_FAssTRFW the card is still loaded, but nothing is written to the form.
    ''' </summary>
    Public Sub frmAssistantTransfert_LoadDataFromFE(pFormUID As String, rowNum As Integer)
        Dim cAgence As SAPbouiCOM.ComboBox
        Dim ecard As SAPbobsCOM.CustomerEquipmentCards

        ' This read sits outside the Try, so a bad row number or a missing grid raises to the
        ' caller and is not shown on the status bar.
        Dim itemId As String = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, rowNum)

        Try
            Dim oRec As SAPbobsCOM.Recordset
            Dim strAgence As String
            Dim query As String
            Dim ocbMarche As SAPbouiCOM.ComboBox
            Dim strMarche As String

            ecard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

            oRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            cAgence = SBOforms.Item(pFormUID).Items.Item("cAgence").Specific

            If ecard.GetByKey(itemId) Then
                ' On the MG2S_FAssTRFW form type, nothing is filled from the equipment card.
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ecard.CustomerCode
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = ecard.CustomerName


                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)


                    'recuperationAgence
                    strAgence = ecard.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString.Trim()

                    If strAgence <> "" Then
                        Try
                            ' Empty values are skipped. Any error from Select is swallowed, so an
                            ' agency code that is not among the combo's values leaves the combo
                            ' unchanged.
                            cAgence.Select(strAgence, SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Catch
                        End Try
                    End If

                    'recuperation marche
                    strMarche = ecard.UserFields.Fields.Item("U_MARCHE").Value.ToString.Trim()

                    If strMarche <> "" Then
                        Try
                            ' The item lookup is inside the inner Try, so a form without cMarche
                            ' simply skips the market.
                            ocbMarche = CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox)
                            ocbMarche.Select(strMarche, SAPbouiCOM.BoSearchKey.psk_ByValue)
                        Catch
                        End Try
                    End If

                    'renseignement adresse
                    query = "select t0.[U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] t0 left join OCTR T1 on T1.ContractId=t0.code left join CTR1 T2 on T2.ContractId=T1.ContractID where t2.internalSN='" & IXVINOR_ClassLib.Objets.StrClean(ecard.InternalSerialNum, False) & "'  And T1.SrvcType='R' AND T1.Status='A' "
                    oRec.DoQuery(query)

                    ' Only the first returned row is used. With no ORDER BY, the row chosen is
                    ' arbitrary when several contracts match.
                    If Not oRec.EoF Then
                        'renseignement adresse
                        frmAssistantTransfert_RenseigneAdresse(oRec.Fields.Item("devis").Value.ToString(), pFormUID, Nothing)
                    End If

                End If
            End If


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_LoadDataFromFE : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Same flow as the equipment-card loader, but starting from a service contract. The agency and
    ''' market come from the card found through the contract's serial number.
    ''' </summary>
    Public Sub frmAssistantTransfert_LoadDataFromCS(pFormUID As String, rowNum As Integer)
        Dim ecard As SAPbobsCOM.CustomerEquipmentCards
        Dim ocontract As SAPbobsCOM.ServiceContracts
        Dim cAgence As SAPbouiCOM.ComboBox

        Dim itemId As String = CType(SBOforms.Item(pFormUID).Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.GetValue(0, rowNum)

        Try

            Dim sernum As String
            Dim oRec As SAPbobsCOM.Recordset
            Dim strAgence As String
            Dim query As String
            Dim ocbMarche As SAPbouiCOM.ComboBox
            Dim strMarche As String

            ecard = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            ocontract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)


            oRec = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            cAgence = SBOforms.Item(pFormUID).Items.Item("cAgence").Specific

            If ocontract.GetByKey(itemId) Then
                If SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssTRFW" Then
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ocontract.CustomerCode
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("CardName").ValueEx = ocontract.CustomerName

                    frmAssistantTransfert_LoadAdresseLiv(pFormUID)

                    ' Reads the serial number from the line the Lines cursor is on, which is the
                    ' first line right after GetByKey, so later contract lines are ignored.
                    sernum = ocontract.Lines.InternalSerialNum


                    oRec.DoQuery("select InsID FROM OINS where internalSN='" & IXVINOR_ClassLib.Objets.StrClean(sernum, False) & "'")
                    If Not oRec.EoF Then
                        ' When no card matches the serial number, the agency and market are left
                        ' as they were, but the address step below still runs.
                        If ecard.GetByKey(oRec.Fields.Item("InsID").Value.ToString()) Then
                            'recuperation agence
                            strAgence = ecard.UserFields.Fields.Item("U_IXVINOR_Agence").Value.ToString.Trim()


                            If strAgence <> "" Then
                                Try
                                    cAgence.Select(strAgence, SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch
                                End Try
                            End If

                            'recuperation marche
                            strMarche = ecard.UserFields.Fields.Item("U_MARCHE").Value.ToString.Trim()

                            If strMarche <> "" Then
                                Try
                                    ocbMarche = CType(SBOforms.Item(pFormUID).Items.Item("cMarche").Specific, SAPbouiCOM.ComboBox)
                                    ocbMarche.Select(strMarche, SAPbouiCOM.BoSearchKey.psk_ByValue)
                                Catch
                                End Try
                            End If

                        End If

                    End If


                    'renseignement adresse de facturation
                    query = "select [U_NumDevis] as devis  from [@IXVINOR_CONTRATSERVICE] where code=" & CInt(itemId).ToString()

                    oRec.DoQuery(query)

                    If Not oRec.EoF Then


                        'renseignement adresse
                        frmAssistantTransfert_RenseigneAdresse(oRec.Fields.Item("devis").Value.ToString(), pFormUID, Nothing)
                    End If

                End If
            End If


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_LoadDataFromCS : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Joins one info text per selected gSelection row, walking the rows in display order. Each
    ''' row's column 0 is read through GetDataTableRowIndex, so sorting the grid does not misalign
    ''' the values.
    ''' </summary>
    Public Function Renseigne_tInfos(ByVal pFormUID As String) As String
        Dim oGridChoix As SAPbouiCOM.Grid
        Dim selectedRows As SAPbouiCOM.SelectedRows
        Dim selectedRowNum As Integer
        Dim selectedRowIndex As Integer
        Dim tInfos As String
        Dim oCombo As SAPbouiCOM.ComboBox

        oGridChoix = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific

        selectedRows = oGridChoix.Rows.SelectedRows

        selectedRowNum = selectedRows.Count
        selectedRowIndex = 0

        tInfos = ""
        Try
            oCombo = CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox)
            While selectedRowIndex < selectedRowNum
                If tInfos <> String.Empty Then
                    ' The CR LF goes only between entries: two rows A and B give "A" CR LF "B",
                    ' with no trailing break.
                    tInfos = tInfos & Chr(13) + Chr(10)
                End If

                ' The type combo is read on every pass. "E" uses GetInfosFE; any other value uses
                ' GetInfosContrat.
                If oCombo.Selected.Value = "E" Then
                    tInfos = tInfos & GetInfosFE(oGridChoix.DataTable.GetValue(0, oGridChoix.GetDataTableRowIndex(selectedRows.Item(selectedRowIndex, SAPbouiCOM.BoOrderType.ot_RowOrder))))
                Else
                    tInfos = tInfos & GetInfosContrat(oGridChoix.DataTable.GetValue(0, oGridChoix.GetDataTableRowIndex(selectedRows.Item(selectedRowIndex, SAPbouiCOM.BoOrderType.ot_RowOrder))))

                End If

                selectedRowIndex += 1
            End While

            Return tInfos
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : Renseigne_tInfos : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
            ' If the combo has no selection or a lookup fails, the text built so far is returned
            ' instead of an empty string.
            Return tInfos
        End Try
    End Function

    ''' <summary>
    ''' Takes the contract key from the first row selected in gSelection, in selection order. It
    ''' then sorts every gSelFe row's column-0 value into either the selected or the unselected
    ''' collection and passes both to ScindeContrat.
    ''' </summary>
    Public Function frmAssistantTransfert_ScindeContrat(pFormUID As String) As String
        Dim gridContrat As SAPbouiCOM.Grid
        Dim ContratId As String
        Dim cpt As Integer
        Dim gridFE As SAPbouiCOM.Grid
        Dim unSelectedLines As Collection
        Dim selectedLines As Collection

        unSelectedLines = New Collection
        selectedLines = New Collection

        Try

            With SBOforms.Item(pFormUID).Items

                gridContrat = .Item("gSelection").Specific
                gridFE = .Item("gSelFe").Specific

                With gridContrat
                    ' If no contract row is selected, Item(0) throws and the function returns "".
                    ContratId = .DataTable.GetValue(0, .GetDataTableRowIndex(.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder)))
                End With

                With gridFE

                    ' Goes over every visible row, so each gSelFe entry lands in exactly one of
                    ' the two collections.
                    For cpt = 0 To .Rows.Count - 1

                        If .Rows.IsSelected(cpt) Then
                            selectedLines.Add(.DataTable.GetValue(0, .GetDataTableRowIndex(cpt)))
                        Else
                            unSelectedLines.Add(.DataTable.GetValue(0, .GetDataTableRowIndex(cpt)))
                        End If


                    Next cpt


                End With


            End With

            ' Returns ScindeContrat's string unchanged. Errors give "", and the message, unlike
            ' the loaders' messages, has no stack trace.
            Return ScindeContrat(ContratId, unSelectedLines, selectedLines)


        Catch ex As Exception
            SBOTools.SetStatusBarMessage("frmAssistantTransfert_ScindeContrat :" & ex.Message)
            Return ""
        End Try
    End Function

End Module
