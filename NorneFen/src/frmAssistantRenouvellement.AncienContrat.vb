' Fills the renewal assistant form from an existing service contract, and handles choose-from-list
' picks on its fields and grid. LoadOldContrat reads the contract number bound to NumContrat and
' runs up to three queries: billed months, the contract header, and its service-contract record.
' It pushes the results into user data sources, then calls the form's combo handlers so dependent
' fields follow the loaded values. ChooseFromList writes a picked customer, contract or article
' into the bound data source and refreshes the customer's RIB list, tab 2 or the line price. Both
' routines share the module-level customer code and report any exception on the status bar instead
' of rethrowing it.
Option Strict Off
Option Explicit On
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Xml
Imports Microsoft.VisualBasic.FileIO
Imports NorneFen.modPlanTarifaire
Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Copies the old contract's billed months, header fields, customer RIB, address and service
    ''' settings into the form. Nothing happens when no contract number is bound.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadOldContrat(ByVal pFormUID As String)
        Try
            Dim cContrat As String
            Dim oRSTmp As Recordset

            cContrat = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)

            If cContrat.Length > 0 Then
                oRSTmp = CType(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)

                ' Billed months are computed only for the MG2S_FAssREND form type; every other
                ' type gets DureeFact set to "0".
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" Then
                    ' Nets billed quantities per contract line. Invoice lines (INV1) and
                    ' credit-note lines (RIN1) are matched to the line's serial number through
                    ' U_IXVINOR_SERIAL, and credit-note quantities are negated. Example: invoices
                    ' of 12 and 12 with a credit note of 6 give 18. TOP 1 with no ORDER BY keeps a
                    ' single grouped line. Single quotes in the contract number are doubled before
                    ' the number is inserted into the SQL.
                    oRSTmp.DoQuery("SELECT TOP 1 CTR1.insID 'FE No', CTR1.internalSN 'No Série', CTR1.ItemName as 'Nom article', coalesce(CONVERT(VARCHAR(10),CAST(SUM(V.Quantity) AS FLOAT)), 0) as 'Mois facturés', ISNULL([@MG2S_DealFE].Name,'') as 'Engagement' " + vbCrLf _
                   + "FROM CTR1  " + vbCrLf _
                   + "LEFT JOIN " + vbCrLf _
                   + " ( SELECT CTR1.InsID , INV1.Quantity FROM CTR1 INNER JOIN INV1 ON INV1.U_IXVINOR_SERIAL = CTR1.InternalSN  " + vbCrLf _
                   + "  WHERE INV1.ItemCode like('" & IIf(SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRUPTE", "FE", "FA") & "%') and CTR1.contractid ='" & Replace(cContrat, "'", "''") & "'" & vbCrLf _
                   + "  UNION ALL " + vbCrLf _
                   + "  SELECT CTR1.InsID , -RIN1.Quantity FROM CTR1 INNER JOIN RIN1 ON RIN1.U_IXVINOR_SERIAL = CTR1.InternalSN  " + vbCrLf _
                   + "  WHERE RIN1.ItemCode like('" & IIf(SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRUPTE", "FE", "FA") & "%') AND  CTR1.contractid = '" & Replace(cContrat, "'", "''") & "'" & vbCrLf _
                   + "  ) V ON V.InsID = CTR1.insID  " + vbCrLf _
                   + "LEFT JOIN OINS ON OINS.InsID=CTR1.insID " + vbCrLf _
                   + "LEFT JOIN [@MG2S_DealFE] ON [@MG2S_DealFE].Code=OINS.U_IXVINOR_Deal " + vbCrLf _
                   + "WHERE CTR1.contractid ='" & Replace(cContrat, "'", "''") & "'" & vbCrLf _
                   + "GROUP BY CTR1.InsID, CTR1.internalSN, CTR1.ItemName, ISNULL([@MG2S_DealFE].Name,'') ")

                    ' With no contract line found, DureeFact keeps whatever value it already had.
                    If oRSTmp.EoF = False Then
                        ' Field 3 is the billed-months total returned as text, for example "18",
                        ' which is converted to an Integer for DureeFact.
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").ValueEx = CType(oRSTmp.Fields.Item(3).Value, Integer).ToString
                    End If
                Else
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").ValueEx = "0"
                End If

                ' When the selection type is "C", the contract comes from the selected grid row
                ' and the new contract keeps the old start date.
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" And CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "C" Then
                    Dim oGrid As Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                    ' Takes the first selected row in display order and maps it to its data-table
                    ' index before reading column 0. This replaces cContrat, so the
                    ' service-contract query below also uses the grid's contract.
                    cContrat = oGrid.DataTable.GetValue(0, oGrid.GetDataTableRowIndex(oGrid.Rows.SelectedRows.Item(0, BoOrderType.ot_RowOrder)))
                    oRSTmp.DoQuery("Select OCTR.*, OCTR.StartDate as NewStartDate, T2.U_NumDevis from OCTR Inner Join [@IXVINOR_ContratService] T2 on OCTR.ContractId=T2.Code where OCTR.contractID='" + Replace(cContrat, "'", "''") + "'")
                Else
                    ' The new contract starts the day after the old one ends; an end on the last
                    ' day of a month gives a start on the first of the next month.
                    oRSTmp.DoQuery("Select OCTR.*, DateAdd(dd, 1, OCTR.EndDate) as NewStartDate, T2.U_NumDevis from OCTR Inner Join [@IXVINOR_ContratService] T2 on OCTR.ContractId=T2.Code where OCTR.contractID='" + Replace(cContrat, "'", "''") + "'")
                End If

                ' The inner join means a contract with no [@IXVINOR_ContratService] row loads none of
                ' these fields.
                If oRSTmp.EoF = False Then
                    With oRSTmp.Fields
                        ' Stored at module level so later steps can reuse the contract's customer.
                        frmAssistantRenouvellement_CardCode = .Item("CstMrCode").Value
                        SBOTools.SetValDataSource(pFormUID, "Remarques", .Item("Remarks2").Value, True)
                        ' The start date is handed over as yyyyMMdd text, the form SAP user data
                        ' sources take for dates.
                        SBOTools.SetValDataSource(pFormUID, "DateMES", Format(.Item("NewStartDate").Value, "yyyyMMdd"), True)
                        SBOTools.SetValDataSource(pFormUID, "ModeleCon", .Item("Cntrctmplt").Value, True)
                        ' The template handler runs only after ModeleCon is set, so it acts on the
                        ' loaded template.
                        frmAssistantRenouvellement_cModeleCon_ComboSelect(pFormUID)
                        SBOTools.SetValDataSource(pFormUID, "TermEchu", .Item("U_MG2S_TermEchu").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "Owner", .Item("Owner").Value, True)
                        ' The old follow-up value is kept in a module field as text rather than
                        ' shown on the form.
                        frmAssistantRenouvellement_AncienSuiviRen = .Item("U_IXVINOR_SUIVIREN").Value.ToString

                        ' The customer's RIB list is rebuilt before its combo handler runs, so the
                        ' handler sees the right choices.
                        LoadCustomerRIB(pFormUID, "cRIB", .Item("CstMrCode").Value)
                        frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)

                        ' The address is filled from the contract's quote number; the form object
                        ' argument is passed as Nothing.
                        frmAssistantRenouvellement_RenseigneAdresse(.Item("U_NumDevis").Value.ToString, pFormUID, Nothing)
                    End With
                End If

                ' Reads the service-contract record for the same code. This lookup is separate
                ' from the joined query above, so it can still fill these fields when the header
                ' query returned nothing.
                oRSTmp.DoQuery("Select * from [@IXVINOR_CONTRATSERVICE] where code='" + Replace(cContrat, "'", "''") + "'")
                If oRSTmp.EoF = False Then
                    With oRSTmp.Fields
                        SBOTools.SetValDataSource(pFormUID, "FrequQte", .Item("U_FrequQte").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "FrequUnit", .Item("U_FrequUnite").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "TypeDoc", .Item("U_TypeDoc").Value, True)
                        SBOTools.SetValDataSource(pFormUID, "JourGen", .Item("U_JourGen").Value, True)

                        ' Runs the document-type handler after TypeDoc is set, passing the stored
                        ' series (U_Souche).
                        frmAssistantRenouvellement_cTypeDoc_Select(pFormUID, True, .Item("U_Souche").Value)
                    End With

                End If
            End If

        Catch ex As Exception
            ' Any failure ends the load at that step; values already written stay on the form.
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_LoadOldContrat : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, BoMessageTime), BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the result of a choose-from-list on either an edit field or a grid cell. Only edit
    ''' and matrix items are handled.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleevent As Boolean)
        Try
            Dim oEditText As EditText
            Dim oCFLEvent As IChooseFromListEvent
            Dim olItem As Double

            ' Events with no item are ignored.
            If pEvent.ItemUID <> "" Then
                If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_EDIT Then
                    oCFLEvent = pEvent
                    oEditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific
                    ' The create button is re-enabled and the bound value cleared before reading
                    ' the result, so a cancelled pick leaves the field empty.
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = ""

                    If Not oCFLEvent.SelectedObjects Is Nothing Then
                        If pEvent.ItemUID = "tCardCode" Then
                            ' Column 0 of the first selected row is the customer code and column 1
                            ' its name.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = oCFLEvent.SelectedObjects.GetValue(1, 0).ToString

                            ' Updates the shared customer code and reloads that customer's RIB
                            ' choices.
                            frmAssistantRenouvellement_CardCode = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            LoadCustomerRIB(pFormUID, "cRIB", frmAssistantRenouvellement_CardCode)
                            frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)
                        Else
                            ' Other edit fields take the column named by the field's
                            ' choose-from-list alias.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEditText.DataBind.Alias).Value = oCFLEvent.SelectedObjects.GetValue(oEditText.ChooseFromListAlias, 0).ToString
                            ' Picking a contract reloads tab 2, with False as its second argument.
                            If pEvent.ItemUID = "tContrat" Then frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                        End If
                    Else
                        ' A cancelled pick leaves the field empty and disables the create button.
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                    End If

                ElseIf SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = BoFormItemTypes.it_MATRIX Then
                    oCFLEvent = pEvent

                    If Not oCFLEvent.SelectedObjects Is Nothing Then
                        ' Each article column (Loc, Ent, Rac) has a matching price column
                        ' (PrixLoc, PrixEnt, PrixRac) written on the same row.
                        If CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).UniqueID, String) = "ArticleLoc" Then
                            oEditText = CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).Cells.Item(pEvent.Row), Cell).Specific

                            ' The chosen code goes into the user data source named after the
                            ' column; the price lookup reads it back from there.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").ValueEx = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            ' The price is looked up for the customer currently in tCardCode, with
                            ' 0 and Date.MinValue as the remaining arguments.
                            olItem = SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0, Date.MinValue)
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixLoc", pEvent.Row, SBOTools.SBOStr(olItem), True, 0)

                            ' Setting the cell itself can fail without stopping the event, because
                            ' the error is swallowed here after the price is already written.
                            Try
                                oEditText.Value = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception

                            End Try
                        End If

                        ' Same steps for the ArticleEnt column, with its price written to PrixEnt.
                        If CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).UniqueID, String) = "ArticleEnt" Then
                            oEditText = CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).Cells.Item(pEvent.Row), Cell).Specific

                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").ValueEx = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            olItem = SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0, Date.MinValue)
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixEnt", pEvent.Row, SBOTools.SBOStr(olItem), True, 0)

                            Try
                                oEditText.Value = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception

                            End Try
                        End If

                        ' Same steps for the ArticleRac column, with its price written to PrixRac.
                        If CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).UniqueID, String) = "ArticleRac" Then
                            oEditText = CType(CType(CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, Matrix).Columns.Item(pEvent.ColUID), Column).Cells.Item(pEvent.Row), Cell).Specific

                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").ValueEx = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            olItem = SBOTools.GetItemPrice(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").Value, SBOTools.GetValEditText(pFormUID, "tCardCode"), 0, Date.MinValue)
                            SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixRac", pEvent.Row, SBOTools.SBOStr(olItem), True, 0)
                            Try
                                oEditText.Value = oCFLEvent.SelectedObjects.GetValue(0, 0).ToString
                            Catch ex As Exception

                            End Try
                        End If

                    End If

                End If
            End If

        Catch ex As Exception
            ' Errors are shown on the status bar instead of being raised, and pbubbleevent is
            ' never changed.
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, BoMessageTime), BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Module
