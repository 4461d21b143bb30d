' Creates one instance of the renewal assistant form from the frmAssREN.srf XML template and
' handles clicks on its selection grid. The load routine gives each instance a UID built from a
' counter and fills the combo boxes according to the contract type and the DEAL flag. It also
' stores item references in module-level fields and reshapes the panes for short-term rental. The
' grid handler either re-sorts the grid through frmAssistantRenouvellement_LoadTab2 or records the
' selected key, source type and customer in module variables, which
' frmAssistantRenouvellement_FindFE and later steps then read. It only enables the Next button
' once the selection passes its checks.
Imports System.Xml
Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement
    'Declarations

#Region "Declarations composants frmAssistantRenouvellement"

#End Region

    Private d As String

    'Chargement de la feuille de frmAssistantRenouvellement
    Public Sub frmAssistantRenouvellement_Load(Optional ByVal pTypeContrat As enTypeContrat = enTypeContrat.LocationLongueDuree, Optional ByVal pRenewDEAL As Boolean = False)
        Dim lXML As New XmlDocument, lCptLocal As String
        Try
            Dim lMGNorneFen As SAPbobsCOM.UserTable
            ' Reads row "1" of the parameter table. A delink group of 0 means the setting is
            ' missing, so the routine stops before any form is created.
            lMGNorneFen = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params")
            lMGNorneFen.GetByKey("1")
            If lMGNorneFen.UserFields.Fields.Item("U_GrpDelnk").Value = 0 Then
                SBOapp.MessageBox("Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", 1, "Ok", "", "")
                Exit Sub
            End If
            SBOTools.oItemGroupsDeLink = lMGNorneFen.UserFields.Fields.Item("U_GrpDelnk").Value

            Dim frmNewAssistantRenouvellement As SAPbouiCOM.Form

            ' Builds the form UID from the counter, then increments it. With the counter at 3 this
            ' form gets "IXVINOR_FAsREN3" and the next one gets "IXVINOR_FAsREN4", so several
            ' assistants can be open at once without UID clashes.
            lCptLocal = "IXVINOR_FAsREN" & MG2S_FAssREN_Count.ToString
            MG2S_FAssREN_Count += 1
            lXML.Load(AppPath + "frmAssREN.srf")
            ' Swaps a fixed image folder path inside the form definition for AppPath, so image
            ' references resolve from the application folder.
            lXML.InnerXml = lXML.InnerXml.Replace("F:\Valdanor\IXVINOR\ZalteRen\Dev_VB.NET\Common Library\Images\", AppPath)
            lXML.SelectSingleNode("/Application/forms/action/form/@uid").Value = lCptLocal
            Dim lcTypeSelec As SAPbouiCOM.ComboBox

            frmAssistantRenouvellement_NbEcran = 5
            If pRenewDEAL Then
                ' For a DEAL renewal the template's form type and title are overwritten before the
                ' form is loaded.
                lXML.SelectSingleNode("/Application/forms/action/form/@FormType").Value = "MG2S_FAssREND"
                lXML.SelectSingleNode("/Application/forms/action/form/@title").Value = "Renouvellement matériel engagé"
                frmAssistantRenouvellement_NbEcran = 5
            End If

            frmNewAssistantRenouvellement = SBOTools.LoadFormWithSettings("NorneFen", lXML, "")
            lcTypeSelec = frmNewAssistantRenouvellement.Items.Item("cTypeSelec").Specific
            ' Selection sources depend on the contract type. Long-term rental adds "L", and
            ' maintenance or DEAL adds "C", while "E" is always added. Short-term rental without
            ' DEAL therefore offers only "E", which the Select Case further down then forces.
            If pTypeContrat = enTypeContrat.LocationLongueDuree Then
                lcTypeSelec.ValidValues.Add("L", "Bon de Livraison")
            End If
            If pTypeContrat = enTypeContrat.Entretien _
                    OrElse pRenewDEAL Then
                lcTypeSelec.ValidValues.Add("C", "Contrat de Service")
            End If
            lcTypeSelec.ValidValues.Add("E", "Fiche Equipement")


            lcTypeSelec = frmNewAssistantRenouvellement.Items.Item("cFrequUnit").Specific
            lcTypeSelec.ValidValues.Add("J", "Jour(s)")
            lcTypeSelec.ValidValues.Add("S", "Semaine(s)")
            lcTypeSelec.ValidValues.Add("M", "Mois(s)")
            lcTypeSelec.ValidValues.Add("A", "An(s)")

            lcTypeSelec = frmNewAssistantRenouvellement.Items.Item("cTypeDoc").Specific
            lcTypeSelec.ValidValues.Add("C", "Commande")
            lcTypeSelec.ValidValues.Add("L", "Livraison")
            lcTypeSelec.ValidValues.Add("F", "Facture")

            lcTypeSelec = frmNewAssistantRenouvellement.Items.Item("cTermEchu").Specific
            lcTypeSelec.ValidValues.Add("Y", "Oui")
            lcTypeSelec.ValidValues.Add("N", "Non")
            ' "Term due" defaults to No.
            lcTypeSelec.SelectExclusive("N", SAPbouiCOM.BoSearchKey.psk_ByValue)

            If pRenewDEAL Then
                lcTypeSelec = frmNewAssistantRenouvellement.Items.Item("cTypeEng").Specific
                Call SBOTools.UI.ComboBox.LoadValidValuesByInLine(lcTypeSelec, "Select Code, Name from [@MG2S_DEALFE]", False)
                lcTypeSelec.ExpandType = SAPbouiCOM.BoExpandType.et_ValueDescription
                ' The first engagement type becomes the default. If [@MG2S_DEALFE] returns no
                ' rows, Item(0) throws and the rest of the setup is skipped.
                frmNewAssistantRenouvellement.DataSources.UserDataSources.Item("TypeEng").ValueEx = lcTypeSelec.ValidValues.Item(0).Value
                frmNewAssistantRenouvellement.Items.Item("cTypeEng").Visible = True
                frmNewAssistantRenouvellement.Items.Item("90").Visible = True
            End If


            frmAssistantRenouvellement_LoadTab1(lCptLocal, "Contrat")

            ' The commissioning date starts at today, written as day, month and four-digit year
            ' with no separators.
            frmNewAssistantRenouvellement.DataSources.UserDataSources.Item("DateMES").Value = Format(Now(), "ddMMyyyy")

            frmAssistantRenouvellement_LoadModeles(lCptLocal)
            frmAssistantRenouvellement_LoadUsers(lCptLocal)

            ' Navigation stays disabled until the grid handler accepts a selected row.
            frmNewAssistantRenouvellement.Items.Item("bSuivant").Enabled = False
            frmNewAssistantRenouvellement.Items.Item("bPrecedent").Enabled = False

            frmNewAssistantRenouvellement.Items.Item("tAdr1").Enabled = False
            frmNewAssistantRenouvellement.Items.Item("tAdr2").Enabled = False
            frmNewAssistantRenouvellement.Items.Item("tAdr3").Enabled = False
            frmNewAssistantRenouvellement.Items.Item("tCP").Enabled = False
            frmNewAssistantRenouvellement.Items.Item("tVille").Enabled = False

            ' These module-level fields hold items of the form being loaded, so opening another
            ' instance repoints them at the newer form.
            lNomFiltreItem = frmNewAssistantRenouvellement.Items.Item("lNomFiltre")
            lNomFiltre = lNomFiltreItem.Specific
            tFiltreItem = frmNewAssistantRenouvellement.Items.Item("tFiltre")
            tFiltre = tFiltreItem.Specific

            ZeGrid = frmNewAssistantRenouvellement.Items.Item("gSelection").Specific
            ZeGrid.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Single
            tInfosItem = frmNewAssistantRenouvellement.Items.Item("tInfos")
            tInfos = tInfosItem.Specific

            bActualise = frmNewAssistantRenouvellement.Items.Item("bActualise")


            ' The UNION adds an empty code labelled "Aucun" so the user can choose no market.
            Call SBOTools.UI.ComboBox.LoadValidValuesByInLine(frmNewAssistantRenouvellement.Items.Item("cMarche").Specific, "Select Code, Name from [@MARCHE] union SELECT '' , 'Aucun' ", False)

            ' Only short-term rental changes the layout. Other contract types keep the pane
            ' settings from the template.
            Select Case pTypeContrat
                Case enTypeContrat.LocationCourteDuree
                    ' In short-term rental the end date is editable. The scheduling, document-type
                    ' and alert items move to pane 3 and later, and the request fields are limited
                    ' to pane 1.
                    frmNewAssistantRenouvellement.Items.Item("tDateFIN").Enabled = True
                    frmNewAssistantRenouvellement.Items.Item("30").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("37").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("39").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("51").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("55").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("33").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("53").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("60").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("tFrequQte").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("cFrequUnit").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("cTypeDoc").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("tJourGen").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("cSouche").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("cTermEchu").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("tAlerteTex").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("tAlerteDat").FromPane = 3
                    frmNewAssistantRenouvellement.Items.Item("bPrevisu").FromPane = 3

                    frmNewAssistantRenouvellement.Items.Item("tDemande").FromPane = 1
                    frmNewAssistantRenouvellement.Items.Item("cDemande").FromPane = 1

                    frmNewAssistantRenouvellement.Items.Item("tDemande").ToPane = 1
                    frmNewAssistantRenouvellement.Items.Item("cDemande").ToPane = 1
                    Call frmNewAssistantRenouvellement.Items.Item("cDemande")

                    ' Forces the equipment-card source, puts focus in the filter box and locks the
                    ' source combo so the user cannot switch.
                    CType(frmNewAssistantRenouvellement.Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Select("E", SAPbouiCOM.BoSearchKey.psk_ByValue)
                    frmNewAssistantRenouvellement.Items.Item("tFiltre").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
                    frmNewAssistantRenouvellement.Items.Item("cTypeSelec").Enabled = False
            End Select


        Catch ex As Exception
            ' Any failure goes to the status bar with its stack trace. A form already loaded stays
            ' open with whatever setup ran before the error.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub


#Region "Traitements des événements frmAssistantRenouvellement"

    'Gestion des evenements de la grille
    Public Sub frmAssistantRenouvellement_gSelection_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim lGD As SAPbouiCOM.Grid
        Dim lNewOrderBy As String
        Try
            lGD = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            ' Clicks on the row-header column neither sort nor change the selection, but still
            ' pass through the enable/disable logic below.
            If pEvent.ColUID <> "RowsHeader" Then
                ' Row -1 is a column title click, which requests a sort.
                If pEvent.Row = -1 Then
                    'Tri par colonne demandé
                    If pEvent.ColUID.ToString.Trim = ">" Then
                        'Si sur reperage, supprimer le tri
                        frmAssistantRenouvellement_ReqSql_OrderBy = ""
                    Else
                        lNewOrderBy = pEvent.ColUID
                        ' The column UID is bracket-quoted with "]" doubled, so a column named
                        ' "Ab]c" yields " ORDER BY [Ab]]c]". LoadTab2 then reloads the grid with
                        ' this ordering.
                        frmAssistantRenouvellement_ReqSql_OrderBy = " ORDER BY [" & lNewOrderBy.Replace("]", "]]") & "]"
                    End If
                    frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                Else
                    ' A plain click, or any click in auto selection mode, clears the selection
                    ' first, so the toggle below always adds that row. Only Ctrl-click in the
                    ' other modes toggles a row in or out.
                    If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL OrElse lGD.SelectionMode = SAPbouiCOM.BoMatrixSelect.ms_Auto Then lGD.Rows.SelectedRows.Clear()
                    If lGD.Rows.IsSelected(pEvent.Row) Then
                        lGD.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        lGD.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If
            If lGD.Rows.SelectedRows.Count > 0 Then
                ' Takes the first row in selection order and maps the grid row to its DataTable
                ' row, since sorting can make the two differ. Column 0 holds the document key.
                Dim DataTableIndex As Integer = lGD.GetDataTableRowIndex(lGD.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_SelectionOrder))
                frmAssistantRenouvellement_Key = lGD.DataTable.GetValue(0, DataTableIndex)
                frmAssistantRenouvellement_TypeDocSource = CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value
                Select Case frmAssistantRenouvellement_TypeDocSource
                    Case "L"
                        'Controle activité FE
                        Dim lrecordset As SAPbobsCOM.Recordset
                        lrecordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                        ' For a delivery note, the key is used as the base entry of serial-number
                        ' lines. The query lists equipment cards on that delivery that belong to
                        ' an active contract whose service type is not "W".
                        lrecordset.DoQuery("select sri1.itemcode, osri.intrserial, octr.contractid, octr.CstmrCode, octr.CstmrName, octr.Descriptio " & _
                                            "from sri1 " & _
                                            "INNER JOIN OSRI ON OSRI.ItemCode=SRI1.ItemCode AND OSRI.SysSerial=SRI1.SysSerial " & _
                                            "left join ctr1 on ctr1.itemcode=sri1.itemcode and ctr1.internalsn=osri.intrserial left join octr on octr.contractid=ctr1.contractid " & _
                                            "where octr.srvctype<>'W' and octr.status='A' and sri1.baseentry=" & CLng(lGD.DataTable.GetValue(0, DataTableIndex)).ToString)
                        ' Any row found blocks the selection. All conflicts are listed in one
                        ' message, Next is disabled, and the routine exits before the key's
                        ' customer filter and card search run. The key and source type stay as
                        ' just assigned.
                        If Not lrecordset.EoF Then
                            Dim lStrMsg As String = "Ce BL contient une ou plusieurs FE déjà associées à un contrat actif (autre que de garantie) et ne peut donc faire l'objet d'une mise en service." & vbCrLf & vbCrLf
                            Do While Not lrecordset.EoF
                                lStrMsg = lStrMsg & lrecordset.Fields.Item(0).Value.ToString & " - " & _
                                            lrecordset.Fields.Item(1).Value.ToString & " : Contrat " & _
                                            lrecordset.Fields.Item(2).Value.ToString & ", Client " & _
                                            lrecordset.Fields.Item(3).Value.ToString & " " & _
                                            lrecordset.Fields.Item(4).Value.ToString & " (" & _
                                            lrecordset.Fields.Item(5).Value.ToString & ")" & vbCrLf
                                lrecordset.MoveNext()
                            Loop
                            SBOapp.MessageBox(lStrMsg & vbCrLf, 1, "Ok", "", "")
                            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                            Exit Sub
                        End If
                    Case "C"
                        ' For a service contract, column 2 of the grid supplies the customer code.
                        ' For the other sources the customer code keeps its previous value.
                        frmAssistantRenouvellement_CardCode = lGD.DataTable.GetValue(2, DataTableIndex)
                End Select

                ' Restricts the choose-from-list to the current customer, then looks up the
                ' equipment cards for the selection.
                ModifConditionOnCFL(SBOforms.Item(pFormUID), frmAssistantRenouvellement_CardCode)
                frmAssistantRenouvellement_FindFE(pFormUID)
                ' A new selection clears the pre-filled quote flag before Next is enabled.
                frmAssistantRenouvellement_DevisPreRempli = False
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                ' With nothing selected, for example after Ctrl-clicking the only selected row,
                ' Next is disabled again.
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

#End Region
End Module
