Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement
    Public MG2S_FAssREN_Count As Integer
    ''' <summary>
    ''' ValidationCS stops at once while this is Nothing and asks the user to restart the wizard,
    ''' before any check or write.
    ''' </summary>
    Public frmAssistantRenouvellement_Key As String
    ''' <summary>
    ''' Customer code that GenereDevisModele passes on for the model quotation and that AjouteEvt
    ''' stores in U_CardCode on every event row it adds.
    ''' </summary>
    Public frmAssistantRenouvellement_CardCode As String
    Public frmAssistantRenouvellement_TypeDocSource As String
    Public frmAssistantRenouvellement_NbEcran As Integer = 5

    ''' <summary>
    ''' LoadTab2 sets this label's caption directly, not through a form lookup, so it must be
    ''' assigned before LoadTab2 runs. If it is Nothing, the error is caught there and only shown in
    ''' the status bar.
    ''' </summary>
    Public lNomFiltre As SAPbouiCOM.StaticText
    Public lNomFiltreItem As SAPbouiCOM.Item
    Public tFiltre As SAPbouiCOM.EditText
    Public tFiltreItem As SAPbouiCOM.Item
    Public bActualise As SAPbouiCOM.Item
    Public tInfosItem As SAPbouiCOM.Item
    Public tInfos As SAPbouiCOM.EditText

    Public ZeGrid As SAPbouiCOM.Grid
    ''' <summary>
    ''' Base query of pane 2 as LoadTab2 last built it, without ordering; LoadTab2 rebuilds it on
    ''' every call from the selection type and filter.
    ''' </summary>
    Public frmAssistantRenouvellement_ReqSql As String
    ''' <summary>
    ''' Concatenated directly after the base query with no separator, so a non-empty value has to
    ''' bring its own leading space and ORDER BY keyword. An empty value runs the query unsorted.
    ''' </summary>
    Public frmAssistantRenouvellement_ReqSql_OrderBy As String = ""
    Dim frmAssistantRenouvellement_TypeContrat As enTypeContrat
    Private frmAssistantRenouvellement_EnCoursSelectModele As Boolean = False
    ''' <summary>
    ''' Each entry pairs a form item UID with its display label, separated by a colon. This list and
    ''' the Entretien list hold the same entries.
    ''' </summary>
    Private frmAssistantRenouvellement_Champs_Obligatoires() As String = {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", "cFrequUnit:Périodicité", "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}
    ''' <summary>
    ''' Compared with the other lists, this one adds cTermEchu and tCardCode and has no periodicity,
    ''' generation day or document type entries.
    ''' </summary>
    Private frmAssistantRenouvellement_Champs_Obligatoires_Ponctuelles() As String = {"cTermEchu:Term Echu", "tCardCode:Client", "tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}
    Private frmAssistantRenouvellement_Champs_Obligatoires_Entretien() As String = {"tDateDeb:Date de Début", "tDateFIN:Date de fin", "cModeleCon:Modèle de contrat", "tFrequQte:Périodicité", "cFrequUnit:Périodicité", "tJourGen:Jour de génération", "cTypeDoc:Type de document", "cSouche:Souche", "cOwner:Gestionnaire", "tNom:Nom de chantier"}

    ''' <summary>
    ''' GenereDevisModele fills DocEntry and then looks up DocNum from it. ValidationCS reloads the
    ''' quotation by DocEntry and writes DocNum into U_NumDevis of the chosen contract's extension
    ''' row.
    ''' </summary>
    Public frmAssistantRenouvellement_DevisModele_DocEntry As Integer
    Public frmAssistantRenouvellement_DevisModele_DocNum As Integer
    ''' <summary>
    ''' Scratch values for the net-price calculation in ItemEvent. They hold only the gross price
    ''' and discount of the last cell left, whatever the price group.
    ''' </summary>
    Public frmAssistantRenouvellement_DevisModel_wRemise As Double
    Public frmAssistantRenouvellement_DevisModel_wPrixBrut As Double
    Public frmAssistantRenouvellement_mDevis As SAPbouiCOM.Matrix
    Public frmAssistantRenouvellement_DevisModel_ColPrixLoc As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseLoc As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetLoc As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixEnt As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseEnt As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetEnt As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixRac As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColRemiseRac As SAPbouiCOM.Column
    Public frmAssistantRenouvellement_DevisModel_ColPrixNetRac As SAPbouiCOM.Column
    Private frmAssistantRenouvellement_DevisPreRempli As Boolean = False
    ''' <summary>
    ''' Copied into clsAnnul.AncienSuiviRen during ValidationCS.
    ''' </summary>
    Public frmAssistantRenouvellement_AncienSuiviRen As String
    ''' <summary>
    ''' Receives the number returned by clsAnnul.Save in ValidationCS, which is then passed to
    ''' UpdateActivity in the same transaction.
    ''' </summary>
    Public frmAssistantRenouvellement_NumOp As Integer

    ''' <summary>
    ''' Card IDs that LoadTab3 turns into its IN list. Each entry goes through CInt there, so a
    ''' non-numeric entry stops the pane from loading and shows the error in the status bar.
    ''' </summary>
    Public frmAssistantRenouvellement_colListeFE As New Collection

    ''' <summary>
    ''' Routes every item event of the renewal wizard to its handler. Only the choose-from-list
    ''' handler receives pBubbleEvent; every other branch leaves it unchanged, so those events
    ''' always continue to the platform.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cTypeSelec"
                        ' The stored ORDER BY is cleared before reloading, so a new selection type
                        ' never reuses the previous ordering.
                        frmAssistantRenouvellement_ReqSql_OrderBy = ""
                        frmAssistantRenouvellement_LoadTab2(pFormUID, True)
                    Case "cModeleCon"
                        frmAssistantRenouvellement_cModeleCon_ComboSelect(pFormUID)
                    Case "cTermEchu"
                        frmAssistantRenouvellement_cTermEchu_ComboSelect(pFormUID)
                    Case "cSouche"
                        frmAssistantRenouvellement_cSouche_ComboSelect(pFormUID, pEvent)
                    Case "cTypeDoc"
                        frmAssistantRenouvellement_cTypeDoc_Select(pFormUID, False, Nothing)
                    Case "cAdrLiv"
                        frmAssistantRenouvellement_cAdrLiv_ComboSelect(pFormUID)
                    Case "cRIB"
                        frmAssistantRenouvellement_cRIB_ComboSelect(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "bCreerCh"
                        frmAssistantRenouvellement_bCreer_Click(pFormUID)
                    Case "gSelection"
                        frmAssistantRenouvellement_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "gSelCTR"
                        ' Clicks on the row-header column are ignored. Row -1 means the column
                        ' header was pressed, and the clicked column UID is passed to LoadTab1.
                        If Not pEvent.ColUID = "RowsHeader" Then
                            If pEvent.Row = -1 Then
                                frmAssistantRenouvellement_LoadTab1(pFormUID, pEvent.ColUID)
                            Else
                                ' After the selection is applied, bSuivant is enabled only while
                                ' at least one grid row is selected.
                                MG2S_SBOClass.SBOTools.SelectGridRow(CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid), pEvent)
                                If CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).Rows.SelectedRows.Count > 0 Then
                                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
                                Else
                                    SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
                                End If
                            End If
                        End If
                    Case "bSuivant"
                        frmAssistantRenouvellement_bSuivant_Click(pFormUID)
                    Case "bPrecedent"
                        frmAssistantRenouvellement_bPrecedent_Click(pFormUID)
                    Case "bActualise"
                        ' Same reload as a type change, but with False as the second argument and
                        ' the current ordering kept.
                        frmAssistantRenouvellement_LoadTab2(pFormUID, False)
                    Case "bPrevisu"
                        frmAssistantRenouvellement_bPrevisu_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                ' A double click moves forward only when bSuivant is already enabled. This keeps
                ' the same condition as pressing the button.
                If (pEvent.ItemUID = "gSelection" OrElse pEvent.ItemUID = "gSelCTR") AndAlso SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled Then
                    frmAssistantRenouvellement_bSuivant_Click(pFormUID)
                End If

            Case SAPbouiCOM.BoEventTypes.et_LOST_FOCUS
                Select Case pEvent.ItemUID
                    Case "tNom"
                        frmAssistantRenouvellement_RenseigneAdresse(Nothing, pFormUID, Nothing)
                    Case "tDateDeb"
                        ' Start date and duration both trigger the end-date recalculation. They
                        ' differ only in the Boolean argument.
                        frmAssistantRenouvellement_RecalculDateFin(pFormUID, False)
                    Case "tDuree"
                        frmAssistantRenouvellement_RecalculDateFin(pFormUID, True)
                    Case "mDevis"
                        ' Only the price and discount columns of the three groups have a case.
                        ' Leaving a net-price column does nothing, so a hand-typed net stays until
                        ' its gross or discount cell is left again and the formula overwrites it.
                        Select Case pEvent.ColUID
                            Case "PrixLoc", "RemiseLoc"
                                ' The matrix and column fields are module-level and shared, so
                                ' they are re-read from the form named by pFormUID on every event.
                                ' They only ever hold the columns of the most recent edit.
                                frmAssistantRenouvellement_mDevis = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix)
                                frmAssistantRenouvellement_DevisModel_ColPrixLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixLoc")
                                frmAssistantRenouvellement_DevisModel_ColRemiseLoc = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseLoc")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetLoc = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetLoc")

                                ' pEvent.Row is used directly as the matrix row index for both the
                                ' price and the discount cell of that line.
                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                ' A zero discount copies the gross price straight into the net
                                ' cell. Otherwise net = gross - gross * discount / 100, so gross
                                ' 200 with discount 15 gives 200 - 30 = 170.
                                If frmAssistantRenouvellement_DevisModel_wRemise = 0 Then
                                    CType(frmAssistantRenouvellement_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = SBOTools.SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut)
                                Else
                                    CType(frmAssistantRenouvellement_DevisModel_ColPrixNetLoc.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = SBOTools.SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - (frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100))
                                End If
                                ' Refreshes the form so the recomputed net price shows right away.
                                SBOforms.Item(pFormUID).Update()

                            Case "PrixEnt", "RemiseEnt"
                                ' Same re-read of the matrix and columns as the rental group, here
                                ' for the Ent columns.
                                frmAssistantRenouvellement_mDevis = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix)
                                frmAssistantRenouvellement_DevisModel_ColPrixEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixEnt")
                                frmAssistantRenouvellement_DevisModel_ColRemiseEnt = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseEnt")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetEnt = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetEnt")

                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                ' Unlike the rental columns, there is no zero-discount branch
                                ' here; the formula always runs. A discount above 100 gives a
                                ' negative net, e.g. 50 with 120 gives -10.
                                CType(frmAssistantRenouvellement_DevisModel_ColPrixNetEnt.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = SBOTools.SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - (frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100))
                                SBOforms.Item(pFormUID).Update()

                            Case "PrixRac", "RemiseRac"
                                frmAssistantRenouvellement_mDevis = CType(SBOforms.Item(pFormUID).Items.Item("mDevis").Specific, SAPbouiCOM.Matrix)
                                frmAssistantRenouvellement_DevisModel_ColPrixRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixRac")
                                frmAssistantRenouvellement_DevisModel_ColRemiseRac = frmAssistantRenouvellement_mDevis.Columns.Item("RemiseRac")
                                frmAssistantRenouvellement_DevisModel_ColPrixNetRac = frmAssistantRenouvellement_mDevis.Columns.Item("PrixNetRac")
                                frmAssistantRenouvellement_DevisModel_wPrixBrut = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColPrixRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                frmAssistantRenouvellement_DevisModel_wRemise = SBOTools.SBOVal(CType(frmAssistantRenouvellement_DevisModel_ColRemiseRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value)
                                ' Same formula as the other price groups, e.g. gross 80 with
                                ' discount 25 gives 80 - 20 = 60.
                                CType(frmAssistantRenouvellement_DevisModel_ColPrixNetRac.Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value = SBOTools.SBOStr(frmAssistantRenouvellement_DevisModel_wPrixBrut - (frmAssistantRenouvellement_DevisModel_wPrixBrut * frmAssistantRenouvellement_DevisModel_wRemise / 100))
                                SBOforms.Item(pFormUID).Update()
                        End Select
                End Select

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Saves the form layout under the "NorneFen" key when the wizard closes.
                SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

            ' These event types are accepted with no action.
            Case SAPbouiCOM.BoEventTypes.et_KEY_DOWN

            Case SAPbouiCOM.BoEventTypes.et_GOT_FOCUS

            Case SAPbouiCOM.BoEventTypes.et_CLICK

            ' This handler can cancel the event through pBubbleEvent.
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                frmAssistantRenouvellement_ChooseFromList(pFormUID, pEvent, pBubbleEvent)
        End Select
    End Sub


    ''' <summary>
    ''' Pane 1: the contracts that can be renewed, as CFL_CTR offers them (long-term rentals not yet
    ''' renewed: ended ones, or running ones for engaged equipment), sorted by the column pressed.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab1(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
        Try
            ' The status test follows the form type: MG2S_FAssREND lists only Status='A', any
            ' other type lists every status except 'A'. ValidationCS uses the same type test to
            ' set IsDealRenew.
            Dim ReqSql As String = "SELECT ContractID AS 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', CntrcTmplt AS 'Modèle', StartDate AS 'Du', EndDate AS 'Au' FROM OCTR" &
                " WHERE U_TypeLoc='L' AND CntrcType='S' AND ISNULL(U_IXVINOR_CTRREN,'')=''" & IIf(SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND", " AND Status='A'", " AND Status<>'A'")
            ' The pressed column UID is bracket-quoted with any ] doubled, so aliases with spaces
            ' work as identifiers; pressing "Nom Client" gives ORDER BY [Nom Client]. The sort is
            ' always ascending, and without a column there is no ORDER BY.
            If pOrderBy IsNot Nothing Then ReqSql &= " ORDER BY [" & pOrderBy.Replace("]", "]]") & "]"
            CType(SBOforms.Item(pFormUID).Items.Item("gSelCTR").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(ReqSql)
        Catch ex As Exception
            ' Failures are only reported in the status bar and not rethrown, so the caller cannot
            ' tell whether the grid was reloaded.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_LoadTab1 : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 2: what the contract is renewed from, for the renewed contract's customer, by
    ''' cTypeSelec: delivery notes not yet commissioned (L), the customer's other running contracts
    ''' (C) or equipment cards on no running contract (E); restricted by tFiltre unless pReload and
    ''' sorted as the last title press asked.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab2(ByVal pFormUID As String, ByVal pReload As Boolean)
        Try
            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
            Dim oCombo As SAPbouiCOM.ComboBox = oForm.Items.Item("cTypeSelec").Specific
            ' With no selection type chosen, the method returns before touching the grid, the
            ' filter or bSuivant.
            If oCombo.Selected Is Nothing Then Exit Sub
            ' On a type change the "Filtre" data source is cleared before it is read below, so the
            ' new type starts unfiltered; bActualise passes False and keeps the typed filter.
            If pReload Then SBOTools.SetValDataSource(pFormUID, "Filtre", "", True)
            Dim Filtre As String = MG2S_ClassLib.Objets.StrClean(SBOTools.GetValDataSource(pFormUID, "Filtre", True).Trim, False)
            ' Val then CInt turns the stored number into a plain integer before it goes into the
            ' SQL. An empty or non-numeric value gives "0", whose customer subquery finds no row,
            ' so every query returns nothing.
            Dim NumContrat As String = CInt(Val(SBOTools.GetValDataSource(pFormUID, "NumContrat", True))).ToString
            ' This is SQL text, not a value: each query below compares against the renewed
            ' contract's customer at the time it runs.
            Dim Client As String = "(SELECT CstmrCode FROM OCTR WHERE ContractID=" & NumContrat & ")"
            Select Case oCombo.Selected.Value
                Case "L"
                    lNomFiltre.Caption = "N° BL"
                    frmAssistantRenouvellement_ReqSql = "SELECT DocEntry AS 'Clé', DocNum AS 'N° BL', DocDate AS 'Date', CardCode AS 'Code Client', CardName AS 'Nom Client' FROM ODLN WHERE CANCELED='N' AND ISNULL(U_IXVINOR_MES,'')<>'O' AND CardCode=" & Client
                    ' The filter matches anywhere inside the number, so "12" matches BL 1203 as
                    ' well as 512.
                    If Filtre <> "" Then frmAssistantRenouvellement_ReqSql &= " AND CAST(DocNum AS VARCHAR(20)) LIKE '%" & Filtre & "%'"
                Case "C"
                    lNomFiltre.Caption = "N° de contrat"
                    frmAssistantRenouvellement_ReqSql = "SELECT ContractID AS 'Clé', ContractID AS 'Contrat', CstmrCode AS 'Code Client', CstmrName AS 'Nom Client', CntrcTmplt AS 'Modèle', StartDate AS 'Du', EndDate AS 'Au' FROM OCTR" &
                        " WHERE Status='A' AND CntrcType='S' AND U_TypeLoc='L' AND ContractID<>" & NumContrat & " AND CstmrCode=" & Client
                    If Filtre <> "" Then frmAssistantRenouvellement_ReqSql &= " AND CAST(ContractID AS VARCHAR(20)) LIKE '%" & Filtre & "%'"
                Case Else
                    lNomFiltre.Caption = "N° de série"
                    ' Cards are excluded when any CTR1 line of an active service contract
                    ' (CntrcType 'S', SrvcType other than 'W') points at them. The InsID IS NOT
                    ' NULL test matters because a NULL in a NOT IN list makes every row fail the
                    ' test.
                    frmAssistantRenouvellement_ReqSql = "SELECT insID AS 'FE', internalSN AS 'N° de série', itemCode AS 'Article', itemName AS 'Description', manufSN AS 'N° série fabricant', customer AS 'Code Client', custmrName AS 'Nom Client' FROM OINS WHERE status='A' AND customer=" & Client &
                        " AND insID NOT IN (SELECT CTR1.InsID FROM CTR1 INNER JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE OCTR.Status='A' AND OCTR.SrvcType<>'W' AND OCTR.CntrcType='S' AND CTR1.InsID IS NOT NULL)"
                    If Filtre <> "" Then frmAssistantRenouvellement_ReqSql &= " AND internalSN LIKE '%" & Filtre & "%'"
            End Select
            CType(oForm.Items.Item("gSelection").Specific, SAPbouiCOM.Grid).DataTable.ExecuteQuery(frmAssistantRenouvellement_ReqSql & frmAssistantRenouvellement_ReqSql_OrderBy)
            ' bSuivant is disabled after every reload, so a selection made before the reload
            ' cannot carry on to the next step.
            oForm.Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_LoadTab2 : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Pane 3 of a renewal of engaged equipment: each new card selected, with the old card it
    ''' replaces to be typed in "Ancien équipement".
    ''' </summary>
    Public Sub frmAssistantRenouvellement_LoadTab3(ByVal pFormUID As String)
        Try
            ' Seeding with "-1" keeps the IN list valid even when the collection is empty: IN (-1)
            ' gives an empty grid instead of a syntax error. Cards 7 and 9 give "-1,7,9".
            Dim InsIDs As String = "-1"
            For Each InsID As String In frmAssistantRenouvellement_colListeFE
                InsIDs &= "," & CInt(InsID).ToString
            Next
            SBOforms.Item(pFormUID).PaneLevel = 3
            Dim oGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelFE").Specific
            ' "Ancien équipement" starts as an empty text column for the user to fill.
            ' ValidationCS later reads it with CInt, so each row needs a number there.
            oGrid.DataTable.ExecuteQuery("SELECT insID AS 'FE', '' AS 'Ancien équipement', internalSN AS 'Numéro de Série', itemCode AS 'Ref. Article' FROM OINS WHERE insID IN (" & InsIDs & ")")
            For i As Integer = 0 To oGrid.Columns.Count - 1
                ' Every column is locked except "Ancien équipement", matched by its UID, so only
                ' the old card can be typed.
                oGrid.Columns.Item(i).Editable = (oGrid.Columns.Item(i).UniqueID = "Ancien équipement")
            Next
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_LoadTab3 : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Function frmAssistantRenouvellement_VerifTab5(ByVal pFormUID As String) As Boolean
        Return VerifDevisAssistant(pFormUID, 5)
    End Function

    ''' <summary>
    ''' Renewal of engaged equipment from a running contract of the customer: the new cards take
    ''' the place of the old ones, the chosen contract gets the renewal's end date and model
    ''' quotation, and the renewed contract is terminated.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_ValidationCS(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
        Dim GridSel As SAPbouiCOM.Grid = oForm.Items.Item("gSelection").Specific
        Dim GridFE As SAPbouiCOM.Grid = oForm.Items.Item("gSelFE").Specific
        ' IsDealRenew follows the same form-type test as LoadTab1 and later decides both the
        ' description rewrite and the closing of the old contract.
        Dim clsAnnul As New clsAnnulRenouvellementLD_CS With {.IsDealRenew = (oForm.TypeEx = "MG2S_FAssREND")}
        Dim oWaiter As New IXVINOR_Waiter.clsWaiter
        Dim NumContrat As String = SBOTools.GetValDataSource(pFormUID, "NumContrat", True)

        If frmAssistantRenouvellement_Key Is Nothing Then
            SBOapp.MessageBox("Une erreur est survenue, veuillez relancer l'assistant")
            Exit Sub
        End If
        ' An empty result means every field passed. Otherwise it holds the label of the first
        ' field at fault, with "(Err)" marking a wrong value rather than a missing one. "Date de
        ' fin(Err)" gives the "information correcte" message for Date de fin. These checks run
        ' before the transaction, so nothing is written when they fail.
        Dim retChk As String = frmAssistantRenouvellement_CheckSaisie(pFormUID)
        If retChk <> String.Empty Then
            If retChk.Contains("(Err)") Then
                SBOapp.MessageBox("Veuillez renseigner une information correcte dans le champ " & retChk.Replace("(Err)", ""))
            Else
                SBOapp.MessageBox("Veuillez renseigner une information dans le champ " & retChk)
            End If
            Exit Sub
        End If

        Try
            oWaiter.Show("Traitement en cours..." & vbNewLine & "Merci de bien vouloir patienter...", "CC")
            ' From here on every exception lands in the Catch below, which rolls back while the
            ' transaction is still open.
            SBOTools.StartTransaction("")
            If Not frmAssistantRenouvellement_GenereDevisModele(pFormUID) Then Throw New Exception("Echec de la génération du devis modèle")
            Dim oDevis As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            oDevis.GetByKey(frmAssistantRenouvellement_DevisModele_DocEntry)
            clsAnnul.DevisModele = frmAssistantRenouvellement_DevisModele_DocEntry.ToString
            clsAnnul.Chantier = oDevis.UserFields.Fields.Item("U_IXVINOR_Chantier").Value
            ' An empty ShipToCode becomes Nothing, so ModifFEetGarantie gets Nothing instead of an
            ' empty string as the agency.
            Dim Agence As String = IIf(oDevis.ShipToCode = "", Nothing, oDevis.ShipToCode)

            ' For each row, column 0 is the new card and "Ancien équipement" the old one it
            ' replaces. An empty or non-numeric old-card cell makes CInt throw, which rolls back
            ' the whole renewal.
            For i As Integer = 0 To GridFE.Rows.Count - 1
                If Not ModifFEetGarantie(pFormUID, CInt(GridFE.DataTable.GetValue(0, i)), Agence, clsAnnul, CInt(GridFE.DataTable.GetValue("Ancien équipement", i))) Then
                    Throw New Exception(SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")")
                End If
            Next

            ' The chosen contract carries on with the renewal's end, remarks and description.
            clsAnnul.BaseContractID = NumContrat
            clsAnnul.AncienSuiviRen = frmAssistantRenouvellement_AncienSuiviRen
            ' The chosen contract is column 0 ("Clé") of the first selected row.
            ' GetDataTableRowIndex maps the grid row to its data table row, so the right contract
            ' is read even when the grid display differs from the table order.
            clsAnnul.UpdatedContractID = GridSel.DataTable.GetValue(0, GridSel.GetDataTableRowIndex(GridSel.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString
            Dim oContract As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oContract.GetByKey(CInt(clsAnnul.UpdatedContractID))
            ' SaveInfoCS is given the contract before any of the changes below are made to it.
            clsAnnul.SaveInfoCS(oContract)
            oContract.Remarks = "Renouvellement du contrat n°" & NumContrat & vbCr & SBOTools.GetValDataSource(pFormUID, "Remarques", True)
            ' The new end date comes from tDateFIN, and both end-date user fields are set to the
            ' same value.
            oContract.EndDate = SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN"))
            oContract.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = oContract.EndDate
            oContract.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oContract.EndDate
            If clsAnnul.IsDealRenew Then
                Dim DureeTotale As Integer = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & MG2S_ClassLib.Objets.StrClean(oForm.DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'")
                Dim Duree As Integer = CInt(oForm.DataSources.UserDataSources.Item("Duree").Value)
                Dim DureeFact As Integer = CInt(MG2S_ClassLib.Objets.xVal(oForm.DataSources.UserDataSources.Item("DureeFact").Value))
                ' With a total of 36, 30 months already invoiced and a new duration of 12, 42
                ' exceeds 36, giving "12 mois dont 6 mois fermes". With 20 invoiced, 32 fits and
                ' the text says "12 mois fermes".
                If DureeFact + Duree > DureeTotale Then
                    oContract.Description = "Location full service " & Duree.ToString & " mois dont " & (DureeTotale - DureeFact).ToString & " mois fermes (Renouvellement)"
                Else
                    oContract.Description = "Location full service " & Duree.ToString & " mois fermes (Renouvellement)"
                End If
            End If
            ' Lines ending after the new contract end are cut back to it; lines ending earlier
            ' keep their own date.
            For i As Integer = 0 To oContract.Lines.Count - 1
                oContract.Lines.SetCurrentLine(i)
                If oContract.Lines.EndDate > oContract.EndDate Then oContract.Lines.EndDate = oContract.EndDate
            Next
            If oContract.Update() <> 0 Then Throw New Exception("Impossible de modifier le contrat " & clsAnnul.UpdatedContractID & " : " & SBOcomp.GetLastErrorDescription)

            ' Its model quotation becomes the renewal's; the undo gives it back the former one.
            Dim oExtension As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
            ' Without an extension row for the chosen contract, U_NumDevis is not written and
            ' DevisModeleOfUpdatedCtr stays unset.
            If oExtension.GetByKey(clsAnnul.UpdatedContractID) Then
                clsAnnul.DevisModeleOfUpdatedCtr = oExtension.UserFields.Fields.Item("U_NumDevis").Value.ToString
                oExtension.UserFields.Fields.Item("U_NumDevis").Value = frmAssistantRenouvellement_DevisModele_DocNum.ToString
                If oExtension.Update() <> 0 Then Throw New Exception(SBOcomp.GetLastErrorDescription)
            End If

            Dim oAncien As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            oAncien.GetByKey(CInt(NumContrat))
            ' Writing the chosen contract's ID into U_IXVINOR_CTRREN makes the renewed contract
            ' fail LoadTab1's empty-CTRREN filter, so it no longer appears in pane 1.
            oAncien.UserFields.Fields.Item("U_IXVINOR_CTRREN").Value = CInt(clsAnnul.UpdatedContractID)
            If oAncien.Update() <> 0 Then Throw New Exception("Impossible de modifier le contrat " & NumContrat & " : " & SBOcomp.GetLastErrorDescription)
            If clsAnnul.IsDealRenew AndAlso Not frmAssistantRenouvellement_CloseOldContrat_ISS_DEAL(pFormUID, clsAnnul.UpdatedContractID, clsAnnul) Then Throw New Exception("Rupture du contrat " & NumContrat & " impossible")

            ' One card event is written per row of gSelFE, then one contract event. Each AjouteEvt
            ' is followed at once by the matching AddLastEvt call on clsAnnul.
            For i As Integer = 0 To GridFE.Rows.Count - 1
                frmAssistantRenouvellement_AjouteEvt("IXVINOR_NORNEFEN_EVTFE", CInt(GridFE.DataTable.GetValue(0, i)), clsAnnul.UpdatedContractID, "")
                clsAnnul.AddLastEvtFE()
            Next
            frmAssistantRenouvellement_AjouteEvt("IXVINOR_NORNEFEN_EVTCS", -1, clsAnnul.UpdatedContractID, NumContrat)
            clsAnnul.AddLastEvtCS()

            ' Save and UpdateActivity run inside the transaction, so a failure in either rolls
            ' back everything above.
            frmAssistantRenouvellement_NumOp = clsAnnul.Save()
            UpdateActivity(pFormUID, frmAssistantRenouvellement_NumOp)
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' This runs after the commit. An exception from it reaches the Catch with no
            ' transaction open, so nothing is rolled back and only the status bar message appears.
            UpdateDevisModeleContractID(CInt(clsAnnul.UpdatedContractID))
            oWaiter.Close()
            SBOapp.MessageBox("Renouvellement effectuée.")
            ' The form closes only on success. On failure it stays open with its entries for
            ' another try.
            oForm.Close()
        Catch ex As Exception
            ' Only a transaction still open is rolled back.
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_ValidationCS : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            oWaiter.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Records a renewal event (nature 11) of a card (pInsID) or, with -1, of a contract, on the
    ''' contract it now belongs to; pLibelle1 names the renewed contract.
    ''' </summary>
    Private Sub frmAssistantRenouvellement_AjouteEvt(ByVal pTable As String, ByVal pInsID As Integer, ByVal pContractID As String, ByVal pLibelle1 As String)
        Dim oEvt As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item(pTable)
        ' The next code is the highest numeric Code plus one, or 0 when the table is empty (-1 +
        ' 1): codes 0 to 41 give 42. The CAST needs every existing Code to be numeric.
        oEvt.Code = CStr(CInt(SBOTools.GetSelect("SELECT ISNULL(MAX(CAST(Code AS INTEGER)),-1)+1 FROM [@" & pTable & "]")))
        oEvt.Name = oEvt.Code
        ' With -1, as for the contract event, U_insID is left unset.
        If pInsID >= 0 Then oEvt.UserFields.Fields.Item("U_insID").Value = pInsID
        oEvt.UserFields.Fields.Item("U_CardCode").Value = frmAssistantRenouvellement_CardCode
        oEvt.UserFields.Fields.Item("U_ContractID").Value = CInt(pContractID)
        oEvt.UserFields.Fields.Item("U_Date").Value = Date.Today
        ' The time is stored as an HHmm integer, so 14:05 gives 1405 and 09:30 gives 930.
        oEvt.UserFields.Fields.Item("U_Heure").Value = CInt(Format(Date.Now, "HHmm"))
        oEvt.UserFields.Fields.Item("U_Nature").Value = 11
        oEvt.UserFields.Fields.Item("U_Libelle1").Value = pLibelle1
        oEvt.UserFields.Fields.Item("U_User").Value = SBOcomp.UserName
        oEvt.UserFields.Fields.Item("U_Computer").Value = My.Computer.Name
        ' The exception goes up to ValidationCS, whose Catch rolls back the renewal.
        If oEvt.Add() <> 0 Then Throw New Exception(SBOcomp.GetLastErrorDescription)
    End Sub

    Public Function frmAssistantRenouvellement_GenereDevisModele(ByVal pFormUID As String) As Boolean
        ' On failure it returns False before DocNum is updated, so DocNum still holds the value
        ' from any earlier run. tNumAtCard is passed on as the customer reference text.
        If Not GenereDevisModeleAssistant(pFormUID, frmAssistantRenouvellement_CardCode, False, SBOTools.GetValEditText(pFormUID, "tNumAtCard"), frmAssistantRenouvellement_DevisModele_DocEntry) Then Return False
        frmAssistantRenouvellement_DevisModele_DocNum = CInt(GetDocNumDevisModele(frmAssistantRenouvellement_DevisModele_DocEntry))
        Return True
    End Function

    ''' <summary>
    ''' Shows the periods the new contract's documents will cover, with the periodicity of the form.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_bPrevisu_Click(ByVal pFormUID As String)
        ' Val reads tFrequQte, so a non-numeric or empty quantity is passed as 0.
        frmGenereDocs.AffichePeriodes(SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateDeb")), SBOTools.DStr2Date(SBOTools.GetValEditText(pFormUID, "tDateFIN")),
                                      SBOTools.GetValComboBox(pFormUID, "cFrequUnit"), Val(SBOTools.GetValEditText(pFormUID, "tFrequQte")))
    End Sub
End Module
