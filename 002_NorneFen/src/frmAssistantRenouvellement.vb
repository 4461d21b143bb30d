Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement
    Public MG2S_FAssREN_Count As Integer
    Public frmAssistantRenouvellement_Key As String
    Public frmAssistantRenouvellement_CardCode As String
    Public frmAssistantRenouvellement_TypeDocSource As String
    Public frmAssistantRenouvellement_NbEcran As Integer = 5

    Public lNomFiltre As SAPbouiCOM.StaticText
    Public lNomFiltreItem As SAPbouiCOM.Item
    Public tFiltre As SAPbouiCOM.EditText
    Public tFiltreItem As SAPbouiCOM.Item
    Public bActualise As SAPbouiCOM.Item
    Public tInfosItem As SAPbouiCOM.Item
    Public tInfos As SAPbouiCOM.EditText

    Public ZeGrid As SAPbouiCOM.Grid
    Public frmAssistantRenouvellement_ReqSql As String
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

    Public frmAssistantRenouvellement_DevisModele_DocEntry As Integer
    Public frmAssistantRenouvellement_DevisModele_DocNum As Integer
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
    Public frmAssistantRenouvellement_AncienSuiviRen As String
    Public frmAssistantRenouvellement_NumOp As Integer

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


    Public Sub frmAssistantRenouvellement_LoadTab1(ByVal pFormUID As String, Optional ByVal pOrderBy As String = Nothing)
            Throw New NotImplementedException()
    End Sub
    Public Sub frmAssistantRenouvellement_LoadTab2(ByVal pFormUID As String, ByVal pReload As Boolean)
            Throw New NotImplementedException()
    End Sub
    Public Sub frmAssistantRenouvellement_LoadTab3(ByVal pFormUID As String)
            Throw New NotImplementedException()
    End Sub
    Public Function frmAssistantRenouvellement_VerifTab5(ByVal pFormUID As String) As Boolean
            Throw New NotImplementedException()
    End Function
    Public Sub frmAssistantRenouvellement_ValidationCS(ByVal pFormUID As String)
            Throw New NotImplementedException()
    End Sub
    Public Function frmAssistantRenouvellement_GenereDevisModele(ByVal pFormUID As String) As Boolean
            Throw New NotImplementedException()
    End Function
    Public Sub frmAssistantRenouvellement_bPrevisu_Click(ByVal pFormUID As String)
            Throw New NotImplementedException()
    End Sub
End Module
