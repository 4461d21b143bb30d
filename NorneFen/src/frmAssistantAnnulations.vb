' Runs a one-step wizard that lists past recorded operations which can still be undone, lets the
' user pick one and then replays its undo. frmAssistantAnnulation_Load builds a new form from the
' frmAssANN.srf file, and frmAssistantAnnulation_ItemEvent then routes its clicks and combo
' changes. frmAssistantAnnulation_loadSelect fills the gSelection grid, and a row click fills the
' tInfos text with the affected contracts and serial numbers. frmAssistantAnnulation_Validation
' rebuilds a clsAnnulation from the stored XML and runs it. The sort column and sort direction
' live in module fields, so every open copy of the form shares them.
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

Module frmAssistantAnnulations

    ''' <summary>
    ''' Supplies the suffix for each new form UID, so each opened wizard gets its own UID, such as
    ''' MG2S_FAsANN0 and then MG2S_FAsANN1.
    ''' </summary>
    Public MG2S_FAssAnn_Count As Integer 'RETENIR QUAND ON OUVRE DES DOUBLONS ET LUI PASSER L'ORDRE DE FERMER LES AUTRES FORM
    ''' <summary>
    ''' Number of panes in the wizard. PaneLevel starts at 1, which already equals this value, so
    ''' the first press of bSuivant goes straight to validation.
    ''' </summary>
    Const frmAssistantAnnulation_NbEcran As Integer = 1
    ''' <summary>
    ''' Lists an operation only if it is the newest operation, among those with U_Annule='N', that
    ''' touched any of its (type, element) pairs, keyed as type*element such as 1*42. If operations
    ''' 5 and 7 both touched 1*42, only 7 is listed. Operations with no elements pass through the IS
    ''' NULL branch. The left join repeats an operation once per element, which is why loadSelect
    ''' adds DISTINCT.
    ''' </summary>
    Private frmAssistantAnnulations_Reqsql_Load As String = "select T1.U_IDOperation as 'Numéro Opération', T1.U_Type as Type, " &
                           "T1.U_DateOperation as Date," &
                           "T1.U_HeureOperation as Heure, " &
                           "T1.U_USer as Utilisateur, " &
                           "T1.U_poste as Poste  " &
                           "from [@MG2S_DataAnnulation] T1 " &
                           "left join [@MG2S_ELEMENTSANNULE] T4 on T4.U_IdOperation=T1.U_IdOperation " &
                           "where (cast(T1.u_idoperation as integer) in ( " &
                           "select max(cast(T2.U_IdOperation as integer)) from [@MG2S_ELEMENTSANNULE] T2 " &
                           "inner join [@MG2S_DataAnnulation] T4 on T4.U_IdOperation=T2.U_IdOperation where T4.U_Annule='N' " &
                           "and cast(T2.U_Type as varchar(2))+'*'+cast(T2.U_IdElement as varchar(10)) in " &
                           "( select cast(T3.U_Type as varchar(2))+'*'+cast(T3.U_IdElement as varchar(10)) from [@MG2S_ELEMENTSANNULE] T3 WHERE T3.u_idoperation=T1.u_idoperation ) ) " &
                           "      or T4.U_IdOperation IS NULL) "

    ''' <summary>
    ''' Column UID of the last pressed grid header. When it is empty, loadSelect sorts by operation
    ''' number, descending.
    ''' </summary>
    Public frmAssistantAnnulation_OrderBy As String = ""
    Public frmAssistantAnnulation_OrderBy_ASC As Boolean = True
    ''' <summary>
    ''' When True, combo selections no longer reload the grid. Nothing in this module sets it.
    ''' </summary>
    Public frmAssistantAnnulation_SkipAutoActu As Boolean = False


    ''' <summary>
    ''' Routes the form's events to the handlers below. A double-click on the grid advances only
    ''' when bSuivant is enabled, which means a row is selected.
    ''' </summary>
    Public Sub frmAssistantAnnulation_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "gSelection" : frmAssistantAnnulation_gSelection_ItemPressed(pFormUID, pEvent)
                    Case "bSuivant" : frmAssistantAnnulation_bSuivant_Click(pFormUID)
                    Case "bPrecedent" : frmAssistantAnnulation_bPrecedent_Click(pFormUID)
                    Case "bActualise" : frmAssistantAnnulation_loadSelect(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                If frmAssistantAnnulation_SkipAutoActu = True Then Exit Sub
                frmAssistantAnnulation_loadSelect(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE ' 20
                ' Stores the form layout on close. Load reads it back through FormXMLLoadSettings.
                Call SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")

            Case SAPbouiCOM.BoEventTypes.et_DOUBLE_CLICK
                If pEvent.ItemUID = "gSelection" Then
                    If SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True Then
                        frmAssistantAnnulation_bSuivant_Click(pFormUID)
                    End If
                End If

        End Select
    End Sub

    ''' <summary>
    ''' A header click (Row -1) sorts the grid and a row click selects that row. Both paths then
    ''' refresh the bSuivant state and the tInfos text.
    ''' </summary>
    Public Sub frmAssistantAnnulation_gSelection_ItemPressed(pFormUID As String, pEvent As SAPbouiCOM.ItemEvent)

        Dim vSens As Boolean = True

        Try
            Dim myGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific

            SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
            Dim ClientInt As String = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString

            If pEvent.ColUID <> "RowsHeader" Then 'TRI SUR LE CLIC D'UNE COLONNE
                If pEvent.Row = -1 Then 'SI AUCUNE LIGNE SELECTIONNE EN MEME TEMPS
                    ' Pressing the same header again flips the direction, because Xor True inverts
                    ' it. Pressing Date twice gives ASC and then DESC. A new column always starts
                    ' ascending.
                    If pEvent.ColUID = frmAssistantAnnulation_OrderBy Then
                        frmAssistantAnnulation_OrderBy_ASC = frmAssistantAnnulation_OrderBy_ASC Xor vSens
                    Else
                        frmAssistantAnnulation_OrderBy = pEvent.ColUID
                        frmAssistantAnnulation_OrderBy_ASC = True
                    End If
                    frmAssistantAnnulation_loadSelect(pFormUID)
                Else 'SI ON CLIQUE SUR UNE LIGNE : 

                    'on supprime toute autre lignes. (gestion monosélection)
                    myGrid.Rows.SelectedRows.Clear()

                    If myGrid.Rows.IsSelected(pEvent.Row) Then
                        myGrid.Rows.SelectedRows.Remove(pEvent.Row)
                    Else
                        myGrid.Rows.SelectedRows.Add(pEvent.Row)
                    End If
                End If
            End If


            ' Next is allowed only with a selection, because Validation and Renseigne_tInfos read
            ' the first selected row.
            If myGrid.Rows.SelectedRows.Count > 0 Then
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True
            Else
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If

            ' Renseigne_tInfos can also pop up a warning about open documents. The box is hidden
            ' when the returned text is empty.
            CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value = Renseigne_tInfos(pFormUID)
            If CType(SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Specific, SAPbouiCOM.EditText).Value <> String.Empty Then
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = True
            Else
                SBOapp.Forms.Item(pFormUID).Items.Item("tInfos").Visible = False
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantAnnulation_gSelection_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' On the last pane the button becomes the finish action and calls Validation. With one pane, a
    ''' PaneLevel of 1 fails the &lt; test, so the first press validates at once.
    ''' </summary>
    Public Sub frmAssistantAnnulation_bSuivant_Click(pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bPrecedent").Enabled = True

        If SBOforms.Item(pFormUID).PaneLevel < frmAssistantAnnulation_NbEcran Then
            SBOforms.Item(pFormUID).PaneLevel += 1

            If SBOforms.Item(pFormUID).PaneLevel = frmAssistantAnnulation_NbEcran Then
                CType(SBOforms.Item(pFormUID).Items.Item("bSuivant").Specific, SAPbouiCOM.Button).Caption = "Terminer"
                SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
            End If
        Else
            frmAssistantAnnulation_Validation(pFormUID)
        End If
    End Sub

    ''' <summary>
    ''' Steps back one pane, restores the Suivant caption and disables Precedent once pane 1 is
    ''' reached.
    ''' </summary>
    Public Sub frmAssistantAnnulation_bPrecedent_Click(pFormUID As String)
        SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = True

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
    ''' Column 0 of the selected row holds the operation number. GetDataTableRowIndex maps the grid
    ''' row to its DataTable row after sorting.
    ''' </summary>
    Public Sub frmAssistantAnnulation_Validation(pFormUID As String)
        Dim oLocaAnnul As clsAnnulation

        Try
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim myGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            ' Single quotes are doubled before the value goes into the SQL literal.
            oRecordset.DoQuery("Select U_DATA_XML,U_VERSION_XML, U_Type from [@MG2S_DATAAnnulation] where U_IDOperation='" & myGrid.DataTable.GetValue(0, myGrid.GetDataTableRowIndex(myGrid.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString.Replace("'", "''") & "'")

            If oRecordset.EoF = False Then
                oLocaAnnul = clsAnnulation.FromXML(oRecordset.Fields.Item(0).Value.ToString)
            End If

            ' Button 1 is "Oui". Declining, or finding no record, leaves through Exit Sub, so the
            ' Finally block still runs but the form stays open.
            If Not (oLocaAnnul Is Nothing) AndAlso SBOapp.MessageBox("Confirmez vous l'annulation?" & vbCrLf & oLocaAnnul.ToString, 1, "Oui", "Non", "") = 1 Then
                ' The text in tComment is stored with the undo.
                oLocaAnnul.AnnulationComment = SBOforms.Item(pFormUID).Items.Item("tComment").Specific.String 'textbox commentaire (transaction add)
                oLocaAnnul.DoAnnulation()
            Else
                Exit Sub
            End If

            SBOapp.MessageBox("Annulation de l'opération effectuée avec succés.", 1, "Ok", "", "")
        Catch exAnnul As ExceptionAnnulation
            If exAnnul.ShowInMsgBox = True Then
                SBOTools.AddLog(exAnnul.Message, 1)
                SBOapp.MessageBox(exAnnul.Message, 1, "Ok", "", "")
            Else 'on utilise la barre d'état pour notifier l'utilisateur
                SBOTools.SetStatusBarMessage(exAnnul.Message, 5, True)
            End If
        Catch ex1 As Exception
            SBOTools.SetStatusBarMessage(ex1.Message, 5, True)
        Finally
            'ROLLBACK AUTOMATIQUE EN CAS D'ERREUR
            If SBOTools.InTransaction Then 'Si une erreur est survenu dans la transaction
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            End If
        End Try

        ' Reached after success or after a handled error, so the wizard closes in both cases.
        SBOforms.Item(pFormUID).Close()
    End Sub

    ''' <summary>
    ''' Returns a warning that lists the open invoices (OINV) and open deliveries (ODLN) linked to
    ''' the contract, each dated in format 103 (day/month/year). It returns an empty string when
    ''' there are none. With two matches, the plural heading is followed by one line per document.
    ''' </summary>
    Function GetDocsEnCours(pContractID As String) As String
        Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        GetDocsEnCours = ""
        oRecordset.DoQuery("SELECT 'Facture '+CAST(DocNum AS VARCHAR(20))+' du '+CONVERT(VARCHAR(50),DocDate,103) FROM OINV WHERE DocStatus='O' AND U_IXVINOR_ContractID=" & StrClean(pContractID, False) & " UNION ALL " & _
                           "SELECT 'BL '+CAST(DocNum AS VARCHAR(20))+' du '+CONVERT(VARCHAR(50),DocDate,103) FROM ODLN WHERE DocStatus='O' AND U_IXVINOR_ContractID=" & StrClean(pContractID, False))
        If oRecordset.RecordCount > 0 Then
            If oRecordset.RecordCount > 1 Then
                GetDocsEnCours = "Les documents suivants sont toujours en cours pour le contrat " & pContractID & " : " & vbCrLf
            Else
                GetDocsEnCours = "Le document suivant est toujours en cours pour le contrat " & pContractID & " : " & vbCrLf
            End If
            While Not oRecordset.EoF
                GetDocsEnCours += oRecordset.Fields.Item(0).Value + vbCrLf
                oRecordset.MoveNext()
            End While
        End If
        ' Releases the COM recordset once it has been read.
        If System.Runtime.InteropServices.Marshal.IsComObject(oRecordset) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oRecordset)
    End Function

    ''' <summary>
    ''' Builds the tInfos text for the first selected row. It uses columns 0 and 1 of the load query
    ''' (operation number and type), lists element rows of type '1' as contracts and joins rows of
    ''' type '2' to OINS for serial numbers.
    ''' </summary>
    Function Renseigne_tInfos(pFormUID As String) As String
        Dim oMatrix As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
        Dim oSelectedRows As SAPbouiCOM.SelectedRows = oMatrix.Rows.SelectedRows
        Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If oMatrix.Rows.SelectedRows.Count = 0 Then
            Return ""
        End If

        Dim vIDOpe As String = oMatrix.DataTable.GetValue(0, oMatrix.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
        Dim vTypeOpe As String = oMatrix.DataTable.GetValue(1, oMatrix.GetDataTableRowIndex(oSelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder)))
        Dim vResult As String = "Contrat(s) conncerné(s) : "
        Dim vInfocourant = ""

        'recherche de la liste des contrats concernés
        oRecordset.DoQuery("select U_Idelement from [@MG2S_ElementsAnnule] where U_IdOperation='" & vIDOpe.Replace("'", "''") & "' and U_type='1'")

        While Not oRecordset.EoF
            Dim vContracID = oRecordset.Fields.Item(0).Value.ToString
            ' Open documents are checked only for operation types 10, 20, 30, 40 and 50.
            If vTypeOpe = "10" OrElse vTypeOpe = "20" OrElse vTypeOpe = "30" OrElse vTypeOpe = "40" OrElse vTypeOpe = "50" Then
                vInfocourant += GetDocsEnCours(vContracID)
            End If
            vResult += vContracID
            oRecordset.MoveNext()
            ' The comma is added only while rows remain, so contracts 12 and 15 give "12, 15".
            If Not oRecordset.EoF Then vResult += ", "
        End While

        vResult += vbCrLf & "Numéro(s) de série conncerné(s) : "

        oRecordset.DoQuery("select InternalSN from [@MG2S_ElementsAnnule] inner join OINS on OINS.Insid =U_Idelement where U_IdOperation='" & vIDOpe.Replace("'", "''") & "' and U_type='2'")
        While Not oRecordset.EoF
            vResult += oRecordset.Fields.Item(0).Value.ToString
            oRecordset.MoveNext()
            If Not oRecordset.EoF Then vResult += ", "
        End While

        ' All open-document warnings are gathered and shown in a single box.
        If vInfocourant <> "" Then
            SBOapp.MessageBox("ATTENTION : " & vbCrLf & vInfocourant, 1, "Ok", "", "")
        End If

        Return StrClean(vResult, False)
    End Function



    ''' <summary>
    ''' Opens the undo wizard on the list of the operations that can be undone.
    ''' </summary>
    Public Sub frmAssistantAnnulation_Load()
        ' Creates a new wizard form from its .srf definition under a new UID.
        Dim oXmlDoc As New Xml.XmlDocument

        Try
            Dim strNewUniqueId As String = "MG2S_FAsANN" & MG2S_FAssAnn_Count.ToString
            MG2S_FAssAnn_Count += 1

            oXmlDoc.Load(AppPath & "frmAssANN.srf")
            ' Points the image paths in the form definition at AppPath.
            oXmlDoc.InnerXml = oXmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' Rewrites the form UID so several copies can be open at once.
            oXmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = strNewUniqueId
            SBOTools.FormXMLLoadSettings("NorneFen", oXmlDoc, True, False, "")

            ' The form must exist before loadSelect can reach its grid, so the grid is filled only
            ' after this call.
            SBOapp.LoadBatchActions(oXmlDoc.InnerXml)

            Dim oForm As SAPbouiCOM.Form = SBOforms.Item(strNewUniqueId)
            frmAssistantAnnulation_loadSelect(strNewUniqueId)
            oForm.Items.Item("bSuivant").Enabled = False
            oForm.Items.Item("bPrecedent").Enabled = False
            oForm.PaneLevel = 1
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantAnnulation_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the operations that can be undone, once each, in the order of the column whose title
    ''' was pressed last.
    ''' </summary>
    Public Sub frmAssistantAnnulation_loadSelect(ByVal pFormUID As String)
        Try
            ' The query is wrapped so that DISTINCT removes the per-element duplicates and ORDER
            ' BY can use the column aliases. Closing brackets in the column name are doubled to
            ' keep the identifier quoted.
            Dim Qry As String = "SELECT DISTINCT * FROM (" & frmAssistantAnnulations_Reqsql_Load & ") Operations"
            If frmAssistantAnnulation_OrderBy <> "" Then
                Qry &= " ORDER BY [" & frmAssistantAnnulation_OrderBy.Replace("]", "]]") & "]" & IIf(frmAssistantAnnulation_OrderBy_ASC, " ASC", " DESC")
            Else
                Qry &= " ORDER BY [Numéro Opération] DESC"
            End If
            Dim myGrid As SAPbouiCOM.Grid = SBOforms.Item(pFormUID).Items.Item("gSelection").Specific
            myGrid.DataTable.ExecuteQuery(Qry)
            ' Next stays disabled until a row is picked again after a reload.
            SBOforms.Item(pFormUID).Items.Item("bSuivant").Enabled = False
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantAnnulation_loadSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub
End Module
