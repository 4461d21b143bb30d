' Extends a service-contract form of the SAP Business One client with two extra panes: pane 8
' holds the periodicity, generation day, type of generated document, series, alert text and a
' model quotation, and pane 9 holds a history grid of generated documents. ContratDeService_Load
' adds the data sources, the choose-from-list and bare items in one batch, then CorrigePositions
' places and binds them; CorrigePositions runs again on every resize. ContratDeService_RefreshData
' reads or creates the user-table row keyed by the contract code in item "10", then refills the
' series combo and the history grid. ContratDeService_SaveData writes the bound values back under
' the ContractID taken from an XML parameter. The form's DBDataSource "@IXVINOR_CONTRATSERVICE"
' and its user data source IXVINOR_TNDoc carry the values between these methods.
#Region "Option"
Option Strict Off
Option Explicit On
#End Region

Imports System.Xml
Imports MG2S_SBOClass

''' <summary>
''' The module keeps no state of its own. Each method looks the form up again in SBOforms by
''' pFormUID, so the same code serves every open contract form.
''' </summary>
Module frmContratDeService
#Region " _____/ FORM EVENTS \_____ "

    ''' <summary>
    ''' Dispatches the after-events of the contract form. Form load builds the extra items, and
    ''' resize re-places them. Button presses are routed by item uid. Changing the document-type
    ''' combo rebuilds the series list with pConserveSelect left False, so the series goes back to
    ''' the default entry. pBubbleEvent is not touched here.
    ''' </summary>
    Public Sub ContratDeService_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                ContratDeService_Load(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                ContratDeService_Resize(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ChooseFromList(pFormUID, pEvent)
            Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                Select Case pEvent.ItemUID
                    Case "IXVINOR_Avt"
                        ContratDeService_GenereWord_Click(pFormUID)
                    Case "IXVINOR_Vtes" : ContratDeService_Ventes_Click(pFormUID)
                    Case "IXVINOR_Hist" : ContratDeService_Historique_Click(pFormUID)
                    Case "IXVINOR_AjL" : ContratDeService_AjoutLigne_Click(pFormUID)
                    Case "IXVINOR_SuL" : ContratDeService_SupprimeLigne_Click(pFormUID)
                    Case "IXVINOR_FNDoc" : IXVINOR_FNDoc_Click(pFormUID)
                    Case "IXVINOR_BSDoc" : IXVINOR_BSDoc_Click(pFormUID)
                    Case "IXVINOR_BNDoc" : IXVINOR_BNDoc_Click(pFormUID)
                    Case "IXVINOR_BPrev" : IXVINOR_BPrev_Click(pFormUID)
                End Select

            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "IXVINOR_TDoc" : ContratDeService_TDoc_Select(pFormUID)
                End Select
        End Select

    End Sub

    ''' <summary>
    ''' Handles the before-event, which is the only point at which the client's own action can still
    ''' be cancelled. Only a link press in the history grid is handled;
    ''' ContratDeService_LoadDocOfHisto sets pBubbleEvent to False itself.
    ''' </summary>
    Public Sub ContratDeService_BeforeItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                Select Case pEvent.ItemUID
                    Case "IXVINOR_GHis" : ContratDeService_LoadDocOfHisto(pFormUID, pEvent, pBubbleEvent)
                End Select
        End Select
    End Sub

#End Region
    Sub MatrixVte_ManageEnabled(ByVal pFormUID As String)
    End Sub
    Sub MatrixVte_LoadData(ByVal pFormUID As String)
    End Sub
    Sub MatrixVte_AjouteLigne(ByVal pFormUID As String)
    End Sub
    Sub MatrixVte_SupprimeLigne(ByVal pFormUID As String)
    End Sub
    Public Sub MatrixVte_Clean(ByVal pFormUID As String)
    End Sub

    ''' <summary>
    ''' Sends a single "update" batch that sets position, size, pane, caption and data binding for
    ''' the items that ContratDeService_Load added bare. Because the action is an update, those
    ''' items must already exist, which is why Load calls this method only after its own batch.
    ''' Apart from the second IXVINOR_BPrev entry, all items sit on pane 8.
    ''' </summary>
    Sub CorrigePositions(ByVal pFormUID As String)
        Dim sXML As String

        Try
            ' Bound fields point to the user-table columns (U_FrequQte, U_FrequUnite, U_JourGen,
            ' U_TypeDoc, U_Souche, U_AlerteTxt, U_AlerteDate). IXVINOR_TNDoc is instead bound to
            ' the user data source of the same name, with an empty table, so it is not saved with
            ' the table binding. ContratDeService_SaveData copies it separately.
            sXML = "<?xml version=""1.0"" encoding=""UTF-16"" ?>" & _
                     "<Application>" & _
                       "<forms>" & _
                         "<action type=""update"">" & _
                           "<form uid=""" & pFormUID & """ >" & _
                             "<items>" & _
                               "<action type=""update"">" & _
                                 " <item uid=""IXVINOR_F01"" type=""100"" left=""24"" tab_order=""0"" width=""328"" top=""143"" height=""53"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                   " <AutoManagedAttribute />" & _
                                   "<specific />" & _
                                 "</item>" & _
                                 " <item uid=""IXVINOR_F01L"" type=""8"" left=""31"" tab_order=""0"" width=""121"" top=""136"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                   " <AutoManagedAttribute />" & _
                                   "<specific caption=""Modele de document"" />" & _
                                 " </item>" & _
                                 " <item uid=""IXVINOR_TNDoc"" type=""16"" left=""62"" tab_order=""0"" width=""80"" top=""160"" height=""14"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                   " <AutoManagedAttribute />" & _
                                   " <specific TabOrder=""0"" ChooseFromListUID=""IXVINOR_CFLDev"" ChooseFromListAlias=""DocNum"">" & _
                                     " <databind databound=""1"" table="""" alias=""IXVINOR_TNDoc"" />" & _
                                   "</specific>" & _
                                 " </item>" & _
                                 " <item uid=""IXVINOR_FNDoc"" type=""116"" left=""45"" tab_order=""0"" width=""12"" top=""160"" height=""11"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_TNDoc"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                 "  <AutoManagedAttribute><Attribute id=""2"" description=""editable"" modeView=""1"" /></AutoManagedAttribute>" & _
                                 "  <specific linkedObject="""" LinkedObjectType="""" />" & _
                                 "  </item>" & _
                                 " <item uid=""IXVINOR_BSDoc"" type=""4"" left=""144"" tab_order=""0"" width=""78"" top=""158"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                 "  <AutoManagedAttribute />" & _
                                 "  <specific caption=""Selectionner"" />" & _
                                 "  </item>" & _
                               "<item uid=""IXVINOR_LFrq"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific caption=""Périodicité"" /></item>" & _
                               "<item uid=""IXVINOR_FQte"" type=""16"" left=""520"" tab_order=""0"" width=""16"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_FrequQte""/></specific></item>" & _
                               "<item uid=""IXVINOR_FUnt"" type=""113"" left=""536"" tab_order=""0"" width=""84"" top=""140"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_FrequUnite"" /></specific></item>" & _
                               "<item uid=""IXVINOR_LJG"" type=""8"" left=""460"" tab_order=""0"" width=""100"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific caption=""Jour de génération"" /></item>" & _
                               "<item uid=""IXVINOR_TJG"" type=""16"" left=""570"" tab_order=""0"" width=""50"" top=""157"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LJG"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_JourGen""/></specific></item>" & _
                               "<item uid=""IXVINOR_LDoc"" type=""8"" left=""460"" tab_order=""0"" width=""85"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific caption=""Document généré"" /></item>" & _
                               "<item uid=""IXVINOR_TDoc"" type=""113"" left=""550"" tab_order=""0"" width=""70"" top=""191"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_TypeDoc"" /></specific></item>" & _
                               "<item uid=""IXVINOR_LSou"" type=""8"" left=""460"" tab_order=""0"" width=""50"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific caption=""Souche"" /></item>" & _
                               "<item uid=""IXVINOR_TSou"" type=""113"" left=""520"" tab_order=""0"" width=""100"" top=""208"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""0"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /> <specific AffectsFormMode=""1"" TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_ContratService"" alias=""U_Souche"" /></specific></item>" & _
                               "<item uid=""IXVINOR_LAltT"" type=""8"" left=""24"" tab_order=""0"" width=""160"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /><specific caption=""Message d'alerte à la génération : "" /></item>" & _
                               "<item uid=""IXVINOR_AltT"" type=""16"" left=""180"" tab_order=""0"" width=""440"" top=""238"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /><specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteTxt""/></specific></item>" & _
                               "<item uid=""IXVINOR_LAltD"" type=""8"" left=""24"" tab_order=""0"" width=""220"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /><specific caption=""Ne l'afficher que si la période inclue cette date : "" /></item>" & _
                               "<item uid=""IXVINOR_AltD"" type=""16"" left=""245"" tab_order=""0"" width=""65"" top=""256"" height=""16"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto=""IXVINOR_LFrq"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /><specific TabOrder=""0""><databind databound=""1"" table=""@IXVINOR_CONTRATSERVICE"" alias=""U_AlerteDate""/></specific></item>" & _
                               "<item uid=""IXVINOR_BPrev"" type=""4"" left=""460"" tab_order=""0"" width=""160"" top=""270"" height=""19"" visible=""1"" enabled=""1"" from_pane=""8"" to_pane=""8"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute /><specific caption=""Prévisualiser périodes"" /></item>"
            ' IXVINOR_BPrev is declared a second time, on panes 0 to 0, with the top and height of
            ' item "53" read when this runs. That way the button follows item "53" after each
            ' resize.
            sXML &= " <item uid=""IXVINOR_BPrev"" type=""4"" left=""460"" tab_order=""0"" width=""160"" top=""" & SBOforms.Item(pFormUID).Items.Item("53").Top.ToString & """ height=""" & SBOforms.Item(pFormUID).Items.Item("53").Height.ToString & """ visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1"">" & _
                                "  <AutoManagedAttribute />" & _
                                "  <specific caption=""Prévisualiser périodes"" />" & _
                                "  </item>"
            ' This closes the items action and sets the form settings in the same batch, so both
            ' are applied by the one LoadBatchActions call.
            sXML &= "</action>" & _
                            "</items>" & _
                            "<Settings Enabled=""0"" MatrixUID=""1"" EnableRowFormat=""1""/>" & _
                            "</form>" & _
                           "</action>" & _
                         "</forms>" & _
                       "</Application>"

            ' The whole update is applied in one call. A problem with any item surfaces as a
            ' single COMException.
            SBOapp.LoadBatchActions(sXML)
        Catch ex As System.Runtime.InteropServices.COMException
            ' A COMException with error code -7001 is passed over without any message; any other
            ' code goes to the status bar with the long display time. Exceptions of other types
            ' are not caught here, and both callers catch them.
            If ex.ErrorCode <> -7001 Then
                SBOTools.SetStatusBarMessage("NorneFen : CorrigePositons : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
            End If
        End Try

    End Sub

#Region " _____/ MENU EVENTS \_____ "
    ''' <summary>
    ''' Puts the defaults of a new contract on the pane-8 fields: a frequency of 1 "M", no
    ''' generation day, no model quotation, document type "F" and series "0". The method has no Try,
    ''' so a failing Select reaches the caller; when called from ContratDeService_Load it ends in
    ''' that method's status-bar message.
    ''' </summary>
    Public Sub ContratDeService_MenuNouveau_Click(ByVal pFormUID As String)
        Dim SBOForm As SAPbouiCOM.Form

        SBOForm = SBOforms.Item(pFormUID)

        'On commence par s'assurer que les valeurs par défaut des périodes sont remplies : 
        DirectCast(SBOForm.Items.Item("IXVINOR_FQte").Specific, SAPbouiCOM.EditText).Value = "1"
        ' "M" must be one of the values J, S, M, A that ContratDeService_Load adds to this combo,
        ' because Select by value throws on an unknown value.
        DirectCast(SBOForm.Items.Item("IXVINOR_FUnt").Specific, SAPbouiCOM.ComboBox).Select("M", SAPbouiCOM.BoSearchKey.psk_ByValue)
        DirectCast(SBOForm.Items.Item("IXVINOR_TJG").Specific, SAPbouiCOM.EditText).Value = ""


        'On s'assure aussi que les valeurs de documents transf sont reinitialisées
        DirectCast(SBOForm.Items.Item("IXVINOR_TNDoc").Specific, SAPbouiCOM.EditText).Value = ""
        ' "F" is one of the F, L, C values added in ContratDeService_Load. It is set before the
        ' series so that the series combo matches an invoice type.
        DirectCast(SBOForm.Items.Item("IXVINOR_TDoc").Specific, SAPbouiCOM.ComboBox).Select("F", SAPbouiCOM.BoSearchKey.psk_ByValue)
        ' "0" is the "(souche par défaut)" entry that ContratDeService_TDoc_Select always adds
        ' first. If that method has not yet filled the combo, this Select throws.
        DirectCast(SBOForm.Items.Item("IXVINOR_TSou").Specific, SAPbouiCOM.ComboBox).Select("0", SAPbouiCOM.BoSearchKey.psk_ByValue)

        ' The form is left on pane 4 after the defaults are written.
        SBOforms.Item(pFormUID).PaneLevel = 4

    End Sub

    Public Sub ContratDeService_MoveRec(ByVal pFormUID As String)
    End Sub
#End Region

#Region " _____/ UI FUNCTIONS \_____ "
    ''' <summary>
    ''' Re-places the extra items each time the form is resized; the extra IXVINOR_BPrev copy takes
    ''' the new top and height of item "53". On failure it reports to the status bar and unfreezes
    ''' the form.
    ''' </summary>
    Public Sub ContratDeService_Resize(ByVal pFormUID As String)
        Try

            ' This runs before the pane switch, so the re-placed items are in place when the pane
            ' is set again.
            CorrigePositions(pFormUID)
            ' The current pane is saved first. Switching to pane 4 and back to the saved value
            ' leaves the user on the pane they had, after a pass through pane 4.
            Dim ips As Integer = SBOforms.Item(pFormUID).PaneLevel
            SBOforms.Item(pFormUID).PaneLevel = 4
            SBOforms.Item(pFormUID).PaneLevel = ips

        Catch ex As System.Exception
            SBOTools.SetStatusBarMessage("NorneFen : ContratDeService_Resize : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            SBOforms.Item(pFormUID).Freeze(False)
        End Try
    End Sub


    Public Sub ContratDeService_RefreshData(ByVal pFormUID As String)
        Dim SBOForm As SAPbouiCOM.Form
        Dim SBOItem As SAPbouiCOM.Item
        Dim SBOCondition As SAPbouiCOM.Condition
        Dim SBOConditions As SAPbouiCOM.Conditions = New SAPbouiCOM.Conditions
        Dim SBOEditText As SAPbouiCOM.EditText

        Try
            SBOForm = SBOforms.Item(pFormUID)

            ' A form that has not had ContratDeService_Load yet has no such data source, and the
            ' Query below would fail. Calling Load adds the source and the items first.
            If Not SBOTools.DBSourceExists(pFormUID, "@IXVINOR_CONTRATSERVICE") Then
                ContratDeService_Load(pFormUID)
            End If

            SBOItem = SBOForm.Items.Item("10")
            SBOEditText = SBOItem.Specific()

            ' The condition is a single one inside one bracket pair. For example, a code "125" in
            ' item "10" selects at most one row, because Code is the key of a user table.
            SBOCondition = SBOConditions.Add()
            SBOCondition.BracketOpenNum = 1
            SBOCondition.Alias = "Code"
            SBOCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            SBOCondition.CondVal = SBOEditText.Value
            SBOCondition.BracketCloseNum = 1

            SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Query(SBOConditions)

            If SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Size = 0 Then
                Dim ztbl As SAPbobsCOM.UserTable
                ' Creates the missing row with the same defaults as a new contract and Code and
                ' Name both set to the contract code. The return value of Add is not read; the
                ' second Query below shows whether the row now exists.
                ztbl = SBOcomp.UserTables.Item("IXVINOR_CONTRATSERVICE")
                ztbl.Code = SBOEditText.Value
                ztbl.Name = SBOEditText.Value
                ztbl.UserFields.Fields.Item("U_FrequQte").Value = "1"
                ztbl.UserFields.Fields.Item("U_FrequUnite").Value = "M"
                ztbl.UserFields.Fields.Item("U_JourGen").Value = ""
                ztbl.UserFields.Fields.Item("U_TypeDoc").Value = "F"
                ztbl.UserFields.Fields.Item("U_Souche").Value = "0"
                ztbl.UserFields.Fields.Item("U_AlerteTxt").Value = ""
                ztbl.UserFields.Fields.Item("U_AlerteDate").Value = ""
                ztbl.UserFields.Fields.Item("U_NumDevis").Value = String.Empty
                ztbl.Add()

                SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Query(SBOConditions)
                ' When the row still does not exist, the bound items get the defaults directly,
                ' including empty alert fields, so the form shows defaults without a stored row.
                If SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").Size = 0 Then
                    DirectCast(SBOForm.Items.Item("IXVINOR_FQte").Specific, SAPbouiCOM.EditText).Value = "1"
                    DirectCast(SBOForm.Items.Item("IXVINOR_FUnt").Specific, SAPbouiCOM.ComboBox).Select("M", SAPbouiCOM.BoSearchKey.psk_ByValue)
                    DirectCast(SBOForm.Items.Item("IXVINOR_TJG").Specific, SAPbouiCOM.EditText).Value = ""
                    DirectCast(SBOForm.Items.Item("IXVINOR_TDoc").Specific, SAPbouiCOM.ComboBox).Select("F", SAPbouiCOM.BoSearchKey.psk_ByValue)
                    DirectCast(SBOForm.Items.Item("IXVINOR_TSou").Specific, SAPbouiCOM.ComboBox).Select("0", SAPbouiCOM.BoSearchKey.psk_ByValue)
                    DirectCast(SBOForm.Items.Item("IXVINOR_AltT").Specific, SAPbouiCOM.EditText).Value = ""
                    DirectCast(SBOForm.Items.Item("IXVINOR_AltD").Specific, SAPbouiCOM.EditText).Value = ""
                End If
            End If

            ' U_NumDevis is read at row 0, the single row returned by the key query. It is copied
            ' into the unbound user data source IXVINOR_TNDoc, which ContratDeService_SaveData
            ' reads back.
            SBOTools.SetValDataSource(pFormUID, "IXVINOR_TNDoc", SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE").GetValue("U_NumDevis", 0), True)
            ' With True, the series list is rebuilt for the stored document type but index 0 is
            ' not selected, so the stored U_Souche stays shown.
            ContratDeService_TDoc_Select(pFormUID, True)
            GridHisto_LoadData(pFormUID)

            ' The preview button is hidden when combo "107" has no selection or holds "W", and
            ' shown otherwise. ContratDeService_Ventes_Click applies the same test.
            If DirectCast(SBOForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse DirectCast(SBOForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected.Value = "W" Then
                SBOForm.Items.Item("IXVINOR_BPrev").Visible = False
            Else
                SBOForm.Items.Item("IXVINOR_BPrev").Visible = True
            End If

            Try
                ' Only when CSmodifiables is set is the form returned to OK mode after the values
                ' written above. If this fails, the failure is logged at level 2 along with the
                ' current mode, and the refresh is not aborted.
                If CSmodifiables Then
                    SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                End If
            Catch ex As Exception
                SBOTools.AddLog("NorneFen : ContratDeService_RefreshData : Impossible de passer le contrat de service en mode Ok. Mode actuel = " & SBOForm.Mode.ToString & " : " & ex.Message & "  (Stacktrace=" & ex.StackTrace & ")", 2)
            End Try
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_RefreshData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
#End Region

#Region " _____/ SAVE FUNCTIONS \_____ "
    Public Sub ContratDeService_SaveData(ByVal pFormUID As String, ByVal ContractID As String)
        Dim SBOForm As SAPbouiCOM.Form
        Dim ztbl As SAPbobsCOM.UserTable
        Dim DTSource As SAPbouiCOM.DBDataSource
        Dim SBOCommand As String
        Dim i As Integer
        'Récupération de l'ID du contrat à partir du XML
        Dim xmlContratServ As XmlDocument = New XmlDocument()
        SBOForm = SBOapp.Forms.Item(pFormUID)

        Try
            ' The parameter holds XML, and the ID is taken from it. For example,
            ' "<ServiceContractParams><ContractID>125</ContractID></ServiceContractParams>" gives
            ' "125". If the node is missing, SelectSingleNode returns Nothing, InnerText throws,
            ' and the catch below shows the error.
            xmlContratServ.InnerXml = ContractID
            ContractID = xmlContratServ.SelectSingleNode("//ServiceContractParams//ContractID").InnerText

            If SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE Or SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then

                ztbl = SBOcomp.UserTables.Item("IXVINOR_ContratService")
                DTSource = SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE")
                ' GetByKey decides between Update and Add. Saving twice for the same contract
                ' therefore updates the row created the first time instead of adding a duplicate
                ' key.
                If ztbl.GetByKey(ContractID) Then
                    SBOCommand = "UPDATE"
                Else
                    SBOCommand = "ADD"
                End If

                ztbl.Code = ContractID
                ztbl.Name = ContractID

                ' Every bound value is read at DTSource.Offset, the current row of the form's data
                ' source.
                ztbl.UserFields.Fields.Item("U_FrequQte").Value = DTSource.GetValue("U_FrequQte", DTSource.Offset)
                ztbl.UserFields.Fields.Item("U_FrequUnite").Value = DTSource.GetValue("U_FrequUnite", DTSource.Offset)
                ztbl.UserFields.Fields.Item("U_JourGen").Value = DTSource.GetValue("U_JourGen", DTSource.Offset)
                ztbl.UserFields.Fields.Item("U_TypeDoc").Value = DTSource.GetValue("U_TypeDoc", DTSource.Offset)
                ztbl.UserFields.Fields.Item("U_Souche").Value = DTSource.GetValue("U_Souche", DTSource.Offset)
                ' The model quotation is not bound to the table, so it comes from the user data
                ' source filled by ContratDeService_RefreshData or ChooseFromList.
                ztbl.UserFields.Fields.Item("U_NumDevis").Value = SBOTools.GetValDataSource(pFormUID, "IXVINOR_TNDoc", True)
                ztbl.UserFields.Fields.Item("U_AlerteTxt").Value = DTSource.GetValue("U_AlerteTxt", DTSource.Offset)
                ' The alert date is held as a string in the data source. DStr2Date turns it into a
                ' Date before it is stored.
                ztbl.UserFields.Fields.Item("U_AlerteDate").Value = SBOTools.DStr2Date(DTSource.GetValue("U_AlerteDate", DTSource.Offset))

                If SBOCommand = "UPDATE" Then
                    i = ztbl.Update()
                Else
                    i = ztbl.Add()
                End If

                ' A non-zero result is a DI API error; its text comes from
                ' GetLastErrorDescription. In that case the form keeps its mode, so the save can
                ' be tried again.
                If i <> 0 Then
                    SBOTools.StatusBarSetText("NorneFen : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
                Else
                    SBOTools.StatusBarSetText("Enregistrement réussi", SAPbouiCOM.BoMessageTime.bmt_Long, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
                    SBOForm.Mode = SAPbouiCOM.BoFormMode.fm_OK_MODE
                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_SaveData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            SBOapp.MessageBox(ex.Message)
        End Try
    End Sub
#End Region

#Region " _____/ GF FUNCTIONS \_____ "
    Public Sub ContratDeService_GotFocus(ByVal pFormUID As String)
    End Sub

    Public Sub ContratDeService_MatrixVte_Click(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
    End Sub

    Public Sub ContratDeService_MatrixVte_MouseDown(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
    End Sub

    Public Sub ContratDeService_MatrixVte_ChooseFromList(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
    End Sub
#End Region

#Region " _____/ CLICK EVENTS \_____ "

    ''' <summary>
    ''' Opens the Word model selection for an amendment of this contract. It passes the card code
    ''' from item "2" and the contract code from item "10".
    ''' </summary>
    Public Sub ContratDeService_GenereWord_Click(ByVal pFormUID As String)
        Dim CardCode As SAPbouiCOM.EditText
        Dim ContractID As SAPbouiCOM.EditText
        Try
            CardCode = SBOforms.Item(pFormUID).Items.Item("2").Specific
            ContractID = SBOforms.Item(pFormUID).Items.Item("10").Specific

            'Vérification que ContractID contient bien une valeur, sinon affichage d'un message informant l'utilisateur qu' il faut d' abord sauvegarder le contrat 
            If ContractID.Value.ToString.Trim = "" Then
                SBOapp.MessageBox("Le contrat doit d'abord être créé dans la base pour pouvoir générer un document Word.")
                Exit Sub
            End If

            ' ResetParam is called before the properties are set. The load call comes last, after
            ' every property, and frmSelectionModeleContrat_Load is called with True.
            frmSelectionModeleContrat.ResetParam()
            frmSelectionModeleContrat.insID = Nothing
            frmSelectionModeleContrat.CardCode = CardCode.Value
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Avenant
            frmSelectionModeleContrat.PrefixDoc = "Av_Contrat"
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de document Word"
            frmSelectionModeleContrat.ContractID = ContractID.Value
            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(True)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_GenereWord_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")")
        End Try

    End Sub

    ''' <summary>
    ''' Shows pane 8. The visibility of the preview button is re-evaluated on each show, because
    ''' combo "107" may have changed since the last refresh.
    ''' </summary>
    Public Sub ContratDeService_Ventes_Click(ByVal pFormUID As String)
        Dim SBOForm As SAPbouiCOM.Form
        SBOForm = SBOforms.Item(pFormUID)
        SBOForm.PaneLevel = 8

        If DirectCast(SBOForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse DirectCast(SBOForm.Items.Item("107").Specific, SAPbouiCOM.ComboBox).Selected.Value = "W" Then
            SBOForm.Items.Item("IXVINOR_BPrev").Visible = False
        Else
            SBOForm.Items.Item("IXVINOR_BPrev").Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Shows pane 9 only. The grid is not reloaded here; it keeps what ContratDeService_RefreshData
    ''' last loaded.
    ''' </summary>
    Public Sub ContratDeService_Historique_Click(ByVal pFormUID As String)
        SBOforms.Item(pFormUID).PaneLevel = 9
    End Sub

    Public Sub ContratDeService_AjoutLigne_Click(ByVal pFormUID As String)
    End Sub

    Public Sub ContratDeService_SupprimeLigne_Click(ByVal pFormUID As String)
    End Sub
#End Region
    ''' <summary>
    ''' Rebuilds the series combo IXVINOR_TSou for the document type chosen in IXVINOR_TDoc. It maps
    ''' F, L and C to the DI object types for invoices, delivery notes and orders, then lists that
    ''' object's series from NNM1. If IXVINOR_TDoc has no selection, Selected is Nothing and the
    ''' exception is reported in the status bar.
    ''' </summary>
    Public Sub ContratDeService_TDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False)
        Dim ComboBox As SAPbouiCOM.ComboBox
        Dim FATargeType As Integer 'FA : Facture client ; BL : Bon de livraison ; BC : BC client
        Dim rsSeries As SAPbobsCOM.Recordset
        Dim SQLQuery As String
        Try
            ComboBox = SBOforms.Item(pFormUID).Items.Item("IXVINOR_TDoc").Specific

            Select Case ComboBox.Selected.Value
                ' For example, "F" gives oInvoices, whose value 13 becomes the ObjectCode in the
                ' query. This is the same value the history grid uses for OINV.
                Case "F" : FATargeType = SAPbobsCOM.BoObjectTypes.oInvoices
                Case "L" : FATargeType = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                Case "C" : FATargeType = SAPbobsCOM.BoObjectTypes.oOrders
            End Select

            SQLQuery = "SELECT"
            SQLQuery &= " Series, SeriesName"
            SQLQuery &= " FROM NNM1 WHERE ObjectCode=" & FATargeType.ToString

            rsSeries = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rsSeries.DoQuery(SQLQuery)

            ComboBox = SBOforms.Item(pFormUID).Items.Item("IXVINOR_TSou").Specific

            'On efface toutes les souches  de la combo
            While ComboBox.ValidValues.Count > 0
                ComboBox.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While

            ' "0" is always the first entry. That makes index 0 at the end the default series, and
            ' it is the value that the new-contract defaults select.
            ComboBox.ValidValues.Add("0", "(souche par défaut)")

            While Not rsSeries.EoF
                ' Each series number becomes the combo value and its name the description. The
                ' order is the one the recordset returns, since the query has no ORDER BY.
                ComboBox.ValidValues.Add(rsSeries.Fields.Item("Series").Value.ToString, rsSeries.Fields.Item("SeriesName").Value.ToString)
                rsSeries.MoveNext()
            End While

            ' When pConserveSelect is True, the stored U_Souche stays selected instead of being
            ' reset to the default series.
            If Not pConserveSelect Then
                ComboBox.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_TDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


#Region " _____/ CHOOSE FROM LIST EVENTS \_____ "
    ''' <summary>
    ''' Handles the choose-from-list of the model quotation field only. When the user cancels the
    ''' list, SelectedObjects is Nothing and nothing changes.
    ''' </summary>
    Public Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Try
            If pEvent.ItemUID = "IXVINOR_TNDoc" AndAlso SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                Dim SBOEditItem As SAPbouiCOM.EditText
                Dim SBOCFLEvent As SAPbouiCOM.IChooseFromListEvent = pEvent

                SBOEditItem = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                If (Not SBOCFLEvent.SelectedObjects Is Nothing) Then
                    ' The value is read from column 1 of the first selected row. It is written
                    ' into the user data source named by the field's binding alias.
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(SBOEditItem.DataBind.Alias).Value = SBOCFLEvent.SelectedObjects.GetValue(1, 0).ToString()
                    ' Update mode is needed because ContratDeService_SaveData writes only in
                    ' update or add mode.
                    SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_UPDATE_MODE
                End If
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Opens the quotation form on the entry that GetDocEntryDevisModele returns. That method is
    ''' given the value of the model quotation field and the contract code from item "10".
    ''' </summary>
    Public Sub IXVINOR_FNDoc_Click(ByVal pFormUID As String)
        Dim _DocEntryDep As [String]
        Dim Form As SAPbouiCOM.Form = Nothing
        Try
            Dim DocEntryDevis As String = IXVINOR_SBOClass.SBOTools.GetValDataSource(pFormUID, "IXVINOR_TNDoc", True)
            Dim ContratService As String = IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "10")
            _DocEntryDep = GetDocEntryDevisModele(DocEntryDevis, ContratService, "")
            SBOapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, "", _DocEntryDep)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : IXVINOR_FNDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            If Form IsNot Nothing Then Form.Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the focus in the quotation field and empties it. The TAB then leaves the field while it
    ''' is empty, which opens its choose-from-list, IXVINOR_CFLDev. The click must come first so
    ''' that the TAB acts on this field.
    ''' </summary>
    Public Sub IXVINOR_BSDoc_Click(ByVal pFormUID As String)
        Try
            SBOforms.Item(pFormUID).Items.Item("IXVINOR_TNDoc").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_TNDoc").Specific, SAPbouiCOM.EditText).Value = ""

            SBOapp.SendKeys("{TAB}")
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : IXVINOR_BSDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a new document through menu "2049" and fills it from the contract. The card code goes
    ''' from item "2" to item "4", the value of combo "7" goes to combo "85", and item "46" goes to
    ''' item "14". The new form is frozen while it is filled and unfrozen on both the success and
    ''' the error path.
    ''' </summary>
    Public Sub IXVINOR_BNDoc_Click(ByVal pFormUID As String)
        Dim Form As SAPbouiCOM.Form = Nothing
        Dim mLoca As String

        Try
            SBOapp.ActivateMenuItem("2049")
            ' ActiveForm is taken right after the menu call, so the code relies on the form that
            ' menu opened being the active one.
            Form = SBOforms.ActiveForm
            Form.Freeze(True)
            Form.Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE

            ' The series comes from row "1" of IXVINOR_NorneFen_Params. If that value is not in
            ' combo "88", Select throws and the rest of the fields are not filled.
            Dim tblParams As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params")
            tblParams.GetByKey("1")
            mLoca = tblParams.UserFields.Fields.Item("U_Souche").Value.ToString
            DirectCast(Form.Items.Item("88").Specific, SAPbouiCOM.ComboBox).Select(mLoca, SAPbouiCOM.BoSearchKey.psk_ByValue)

            DirectCast(Form.Items.Item("4").Specific, SAPbouiCOM.EditText).Value = DirectCast(SBOforms.Item(pFormUID).Items.Item("2").Specific, SAPbouiCOM.EditText).Value

            ' If combo "7" has no selection, Selected is Nothing and this line throws. The catch
            ' still unfreezes the new form, leaving the fields after this one empty.
            DirectCast(Form.Items.Item("85").Specific, SAPbouiCOM.ComboBox).Select(DirectCast(SBOforms.Item(pFormUID).Items.Item("7").Specific, SAPbouiCOM.ComboBox).Selected.Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
            DirectCast(Form.Items.Item("14").Specific, SAPbouiCOM.EditText).Value = DirectCast(SBOforms.Item(pFormUID).Items.Item("46").Specific, SAPbouiCOM.EditText).Value


            Form.Freeze(False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : IXVINOR_BNDoc_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            If Form IsNot Nothing Then Form.Freeze(False)
        End Try
    End Sub


    ''' <summary>
    ''' Adds the NorneFen part of the contract form once it is loaded: the sales tab (pane 8) with
    ''' the fields of [@IXVINOR_ContratService] and the model quotation field with its
    ''' choose-from-list, the history tab (pane 9) with its grid, and the buttons. The items are
    ''' added bare; CorrigePositions then places and binds them. A new contract (add mode) gets the
    ''' defaults of ContratDeService_MenuNouveau_Click.
    ''' </summary>
    Public Sub ContratDeService_Load(ByVal pFormUID As String)
        Dim sXML As String

        Try
            ' Builds a single "add" batch for the data sources, choose-from-list and items. The
            ' combos get the fixed values that other methods select by value: J, S, M, A for the
            ' frequency unit and F, L, C for the document type. The grid is bound to the DataTable
            ' IXVINOR_DTHis, which GridHisto_LoadData fills.
            sXML = "<?xml version=""1.0"" encoding=""UTF-16"" ?>" & _
                     "<Application>" & _
                       "<forms>" & _
                         "<action type=""update"">" & _
                           "<form uid=""" & pFormUID & """ >" & _
                             "<datasources>" & _
                               "<dbdatasources><action type=""add""><datasource tablename=""@IXVINOR_CONTRATSERVICE"" /></action></dbdatasources>" & _
                               "<userdatasources><action type=""add""><datasource uid=""IXVINOR_TNDoc"" type=""9"" size=""11"" /></action></userdatasources>" & _
                               "<DataTables><DataTable Uid=""IXVINOR_DTHis"" /></DataTables>" & _
                             "</datasources>" & _
                             "<ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""IXVINOR_CFLDev"" ObjectType=""23"" MultiSelection=""0"" IsSystem=""0"" /></action></ChooseFromListCollection>" & _
                             "<items>" & _
                               "<action type=""add"">" & _
                                 "<item uid=""IXVINOR_Vtes"" type=""99"" left=""115"" width=""100"" top=""100"" height=""19"" AffectsFormMode=""0""><specific caption=""Ventes"" pane=""8"" /></item>" & _
                                 "<item uid=""IXVINOR_Hist"" type=""99"" left=""220"" width=""100"" top=""100"" height=""19"" AffectsFormMode=""0""><specific caption=""Historique"" pane=""9"" /></item>" & _
                                 "<item uid=""IXVINOR_GHis"" type=""128"" left=""24"" width=""600"" top=""130"" height=""180"" from_pane=""9"" to_pane=""9""><specific DataTable=""IXVINOR_DTHis"" SelectionMode=""1"" /></item>" & _
                                 "<item uid=""IXVINOR_Avt"" type=""4"" left=""110"" width=""90"" top=""370"" height=""19"" AffectsFormMode=""0""><specific caption=""Avenant"" /></item>" & _
                                 "<item uid=""IXVINOR_BNDoc"" type=""4"" left=""230"" width=""100"" top=""158"" height=""19"" from_pane=""8"" to_pane=""8"" AffectsFormMode=""0""><specific caption=""Nouveau devis"" /></item>" & _
                                 "<item uid=""IXVINOR_AjL"" type=""4"" visible=""0"" from_pane=""8"" to_pane=""8""><specific caption=""Ajouter ligne"" /></item>" & _
                                 "<item uid=""IXVINOR_SuL"" type=""4"" visible=""0"" from_pane=""8"" to_pane=""8""><specific caption=""Supprimer ligne"" /></item>" & _
                                 "<item uid=""IXVINOR_F01"" type=""100"" /><item uid=""IXVINOR_F01L"" type=""8"" />" & _
                                 "<item uid=""IXVINOR_TNDoc"" type=""16"" /><item uid=""IXVINOR_FNDoc"" type=""116"" /><item uid=""IXVINOR_BSDoc"" type=""4"" />" & _
                                 "<item uid=""IXVINOR_LFrq"" type=""8"" /><item uid=""IXVINOR_FQte"" type=""16"" />" & _
                                 "<item uid=""IXVINOR_FUnt"" type=""113""><specific><ValidValues><action type=""add"">" & _
                                   "<ValidValue value=""J"" description=""Jour(s)"" /><ValidValue value=""S"" description=""Semaine(s)"" /><ValidValue value=""M"" description=""Mois"" /><ValidValue value=""A"" description=""Année(s)"" />" & _
                                 "</action></ValidValues></specific></item>" & _
                                 "<item uid=""IXVINOR_LJG"" type=""8"" /><item uid=""IXVINOR_TJG"" type=""16"" /><item uid=""IXVINOR_LDoc"" type=""8"" />" & _
                                 "<item uid=""IXVINOR_TDoc"" type=""113""><specific><ValidValues><action type=""add"">" & _
                                   "<ValidValue value=""F"" description=""Facture"" /><ValidValue value=""L"" description=""Bon de livraison"" /><ValidValue value=""C"" description=""Commande"" />" & _
                                 "</action></ValidValues></specific></item>" & _
                                 "<item uid=""IXVINOR_LSou"" type=""8"" /><item uid=""IXVINOR_TSou"" type=""113"" />" & _
                                 "<item uid=""IXVINOR_LAltT"" type=""8"" /><item uid=""IXVINOR_AltT"" type=""16"" /><item uid=""IXVINOR_LAltD"" type=""8"" /><item uid=""IXVINOR_AltD"" type=""16"" />" & _
                                 "<item uid=""IXVINOR_BPrev"" type=""4"" />" & _
                               "</action>" & _
                             "</items>" & _
                           "</form>" & _
                         "</action>" & _
                       "</forms>" & _
                     "</Application>"
            ' The add batch must run before CorrigePositions, whose update action only works on
            ' items that already exist.
            SBOapp.LoadBatchActions(sXML)
            CorrigePositions(pFormUID)

            ' Only a form opened in add mode gets the new-contract defaults; an existing contract
            ' gets its values from ContratDeService_RefreshData.
            If SBOforms.Item(pFormUID).Mode = SAPbouiCOM.BoFormMode.fm_ADD_MODE Then
                ContratDeService_MenuNouveau_Click(pFormUID)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : ContratDeService_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the document of the history row whose link was pressed, on the form of the row's
    ''' object type (invoice, delivery or order). The client's own link is cancelled, because the
    ''' rows of the grid are of several types.
    ''' </summary>
    Public Sub ContratDeService_LoadDocOfHisto(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Dim oGrid As SAPbouiCOM.Grid
        Dim Row As Integer

        Try
            ' pBubbleEvent is set first, so the client's own link stays cancelled even when the
            ' lookup below fails.
            pBubbleEvent = False
            oGrid = SBOforms.Item(pFormUID).Items.Item("IXVINOR_GHis").Specific
            ' The grid row number is converted to the matching DataTable row before values are
            ' read from it.
            Row = oGrid.GetDataTableRowIndex(pEvent.Row)
            ' ObjType holds 13, 15 or 17, as set by the history query, and is cast to the form
            ' type to open. DocEntry is passed as the key of the document.
            SBOapp.OpenForm(CType(oGrid.DataTable.GetValue("ObjType", Row), SAPbouiCOM.BoFormObjectEnum), "", oGrid.DataTable.GetValue("DocEntry", Row).ToString)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : ContratDeService_LoadDocOfHisto : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the history grid with the documents generated from the contract in item "10", one
    ''' SELECT a kind of document (U_TypeDoc F, L and C), with the periods they cover. The object
    ''' type and the entry stay hidden: ContratDeService_LoadDocOfHisto opens the document from
    ''' them.
    ''' </summary>
    Public Sub GridHisto_LoadData(ByVal pFormUID As String)
        Dim oGrid As SAPbouiCOM.Grid
        Dim ContractID As String
        Dim SQLQuery As String = ""

        Try
            oGrid = SBOforms.Item(pFormUID).Items.Item("IXVINOR_GHis").Specific
            ' The contract code is passed through StrClean before it goes into the SQL text.
            ContractID = IXVINOR_ClassLib.Objets.StrClean(IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "10"), True)

            ' Each triple gives the table, the object type and the label of one kind of document.
            ' The three SELECTs are joined into one query. For example, the invoice part reads
            ' "SELECT 'Facture' AS Document, … 13 AS ObjType, DocEntry FROM OINV WHERE
            ' U_IXVINOR_ContractID='125' AND CANCELED='N'".
            For Each TbDoc As String() In New String()() {New String() {"OINV", "13", "Facture"}, New String() {"ODLN", "15", "Bon de livraison"}, New String() {"ORDR", "17", "Commande"}}
                ' The separator is added only before the second and third SELECT, because the
                ' string is still empty on the first pass.
                If SQLQuery <> "" Then SQLQuery &= " UNION ALL "
                SQLQuery &= "SELECT '" & TbDoc(2) & "' AS Document, DocNum, DocDate, U_MG2S_DebPer AS DebPer, U_MG2S_FinPer AS FinPer, DocTotal, " & TbDoc(1) & " AS ObjType, DocEntry" & _
                            " FROM " & TbDoc(0) & " WHERE U_IXVINOR_ContractID='" & ContractID & "' AND CANCELED='N'"
            Next
            ' The ORDER BY applies to the whole union, so invoices, deliveries and orders are
            ' interleaved by date and then by number.
            SQLQuery &= " ORDER BY DocDate, DocNum"
            oGrid.DataTable.ExecuteQuery(SQLQuery)

            ' Captions are set after each ExecuteQuery, since the columns come from the query
            ' itself.
            oGrid.Columns.Item("DocNum").TitleObject.Caption = "N°"
            oGrid.Columns.Item("DocDate").TitleObject.Caption = "Date"
            oGrid.Columns.Item("DebPer").TitleObject.Caption = "Début de période"
            oGrid.Columns.Item("FinPer").TitleObject.Caption = "Fin de période"
            oGrid.Columns.Item("DocTotal").TitleObject.Caption = "Total"
            ' The link arrow of the number; its object is replaced by the row's own type when pressed.
            CType(oGrid.Columns.Item("DocNum"), SAPbouiCOM.EditTextColumn).LinkedObjectType = "13"
            oGrid.Columns.Item("ObjType").Visible = False
            oGrid.Columns.Item("DocEntry").Visible = False
            ' Every column, including the hidden ones, is made read-only.
            For i As Integer = 0 To oGrid.Columns.Count - 1
                oGrid.Columns.Item(i).Editable = False
            Next
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : GridHisto_LoadData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the periods the contract's documents will cover, from its start date to its end date
    ''' (or its termination date when earlier), cut with the periodicity on the form.
    ''' </summary>
    Public Sub IXVINOR_BPrev_Click(ByVal pFormUID As String)
        Dim SBOForm As SAPbouiCOM.Form
        Dim DTContrat As SAPbouiCOM.DBDataSource
        Dim DTSource As SAPbouiCOM.DBDataSource
        Dim DateFin, DateRes As Date

        Try
            SBOForm = SBOforms.Item(pFormUID)
            DTContrat = SBOForm.DataSources.DBDataSources.Item("OCTR")
            DTSource = SBOForm.DataSources.DBDataSources.Item("@IXVINOR_CONTRATSERVICE")

            ' The dates come from the form's own OCTR data source at its current row and are
            ' converted with DStr2Date.
            DateFin = SBOTools.DStr2Date(DTContrat.GetValue("EndDate", DTContrat.Offset))
            DateRes = SBOTools.DStr2Date(DTContrat.GetValue("TermDate", DTContrat.Offset))
            ' Nothing compared with a Date is its default value, so a termination date equal to
            ' that default is ignored. For example, an end date of 31/12 with a termination date
            ' of 30/06 gives 30/06; a termination date after 31/12 leaves 31/12.
            If DateRes <> Nothing AndAlso DateRes < DateFin Then DateFin = DateRes
            ' The frequency unit is trimmed before it is passed on. The quantity is turned into a
            ' number by xVal, and both are read from the current row of the contract's user-table
            ' data source.
            frmGenereDocs.AffichePeriodes(SBOTools.DStr2Date(DTContrat.GetValue("StartDate", DTContrat.Offset)), DateFin, DTSource.GetValue("U_FrequUnite", DTSource.Offset).Trim, IXVINOR_ClassLib.Objets.xVal(DTSource.GetValue("U_FrequQte", DTSource.Offset)))
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : IXVINOR_BPrev_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
End Module
