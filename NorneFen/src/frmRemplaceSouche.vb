' Builds a small SAP Business One dialog that replaces the U_Souche value on every matching row of
' the IXVINOR_CONTRATSERVICE user table. Loading the form from inline XML gives it a unique uid
' from a counter, then InitCombos fills the source combo with the U_Souche values in use and calls
' cSoucheIni_Select. cSoucheIni_Select fills the target combo with the series sharing the source
' series' object code from NNM1. The item event handler routes source-combo selections back to
' cSoucheIni_Select and the OK click to bOK_Click, which rewrites the matching rows one at a time
' behind a progress bar. Errors are caught and shown on the status bar instead of propagating.
Imports MG2S_SBOClass

Module frmRemplaceSouche
    ''' <summary>
    ''' Counter appended to the form uid so each opened dialog gets its own uid, e.g. the first load
    ''' gets MG2S_RemplSouche0 and the next MG2S_RemplSouche1; it is only ever incremented.
    ''' </summary>
    Public IXVINOR_RemplSouche_Count As Integer = 0

    ''' <summary>
    ''' Dispatcher for this form's item events; pBubbleEvent is never changed, so every event still
    ''' continues to the application's default handling.
    ''' </summary>
    Public Sub frmRemplaceSouche_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bOK"
                        bOK_Click(pFormUID)
                End Select
            ' Only a selection in the source combo rebuilds the target list; selecting in
            ' cSoucheFin is not routed anywhere.
            Case SAPbouiCOM.BoEventTypes.et_COMBO_SELECT
                Select Case pEvent.ItemUID
                    Case "cSoucheIni"
                        cSoucheIni_Select(pFormUID)
                End Select

        End Select
    End Sub

    Public Sub frmRemplaceSouche_Load()
        Dim XMLDoc As New Xml.XmlDocument
        Dim FormUID As String
        Try
            ' The uid is built from the counter before incrementing it, so the first dialog ends
            ' in 0.
            FormUID = "MG2S_RemplSouche" & IXVINOR_RemplSouche_Count.ToString
            IXVINOR_RemplSouche_Count = IXVINOR_RemplSouche_Count + 1

            ' Both combos are declared with empty ValidValues and are filled afterwards from the
            ' database; the image path is built from AppPath at load time.
            XMLDoc.InnerXml = "<?xml version=""1.0"" encoding=""UTF-16"" ?><Application><forms>" & _
                                     "<action type=""add""><form appformnumber=""-1"" FormType=""MG2S_RemplSouche"" type=""4"" BorderStyle=""4"" uid=""SBOFormEditor_13"" title=""Remplacement de souche"" visible=""1"" default_button="""" pane=""0"" color=""0"" left=""473"" top=""169"" width=""431"" height=""151"" client_width=""423"" client_height=""124"" " & _
         "AutoManaged=""0"" SupportedModes=""15"" ObjectType=""""><datasources><dbdatasources><action type=""add""/></dbdatasources><userdatasources><action type=""add""/></userdatasources></datasources><Menus/><items><action type=""add"">" & _
           "<item uid=""img"" type=""117"" left=""27"" tab_order=""0"" width=""43"" top=""23"" height=""45"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific picture=""" & AppPath & "flèches.jpg""><databind databound=""0"" table="""" alias=""""/></specific></item>" & _
           "<item uid=""label1"" type=""8"" left=""86"" tab_order=""0"" width=""180"" top=""29"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto=""cSoucheIni"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Pour tous les contrats ayant la souche""/></item>" & _
           "<item uid=""cSoucheIni"" type=""113"" left=""269"" tab_order=""0"" width=""130"" top=""30"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific AffectsFormMode=""1"" TabOrder=""0""><ValidValues><action type=""add""/></ValidValues><databind databound=""0"" table=""""" & _
       " alias=""""/></specific></item>" & _
           "<item uid=""label2"" type=""8"" left=""86"" tab_order=""0"" width=""180"" top=""52"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto=""cSoucheFin"" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Remplacer par la souche""/></item>" & _
           "<item uid=""cSoucheFin"" type=""113"" left=""269"" tab_order=""0"" width=""130"" top=""51"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""1"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific AffectsFormMode=""1"" TabOrder=""0""><ValidValues><action type=""add""/></ValidValues><databind databound=""0"" table=""""" & _
       " alias=""""/></specific></item>" & _
           "<item uid=""bOK"" type=""4"" left=""272"" tab_order=""0"" width=""65"" top=""94"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""OK""/></item>" & _
           "<item uid=""2"" type=""4"" left=""342"" tab_order=""0"" width=""65"" top=""94"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Interrompre""/></item>" & _
    "</action></items><ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""-1"" ObjectType=""-1"" MultiSelection=""0"" IsSystem=""1""/></action></ChooseFromListCollection><DataBrowser/><Settings Enabled=""0""/></form></action></forms></Application>"
            ' Overwrites the uid attribute in the XML with the counter-based uid, which must
            ' happen before LoadBatchActions so repeated opens do not share a uid.
            XMLDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormUID

            SBOTools.FormXMLLoadSettings("NorneFen", XMLDoc, True, False, "")
            SBOapp.LoadBatchActions(XMLDoc.InnerXml)

            ' Runs after the form exists, because the combos are looked up through the
            ' application's forms by this uid.
            InitCombos(FormUID)

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the Code of every row whose U_Souche equals the source combo value, then loads each
    ''' row by key, sets U_Souche to the target value and updates it. If nothing is selected in a
    ''' combo, Selected is Nothing and the resulting exception lands in the Catch. A failed Update
    ''' throws on that row, so rows already updated keep the new value and the remaining ones are
    ''' left untouched.
    ''' </summary>
    Public Sub bOK_Click(pFormUID As String)
        Dim oRsT As SAPbobsCOM.Recordset
        Dim oUserTable As SAPbobsCOM.UserTable
        Dim cSouche_Ini, cSouche_Fin As SAPbouiCOM.ComboBox
        Dim oProgressBar As SAPbouiCOM.ProgressBar = Nothing
        Try
            oRsT = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oUserTable = SBOcomp.UserTables.Item("IXVINOR_CONTRATSERVICE")
            cSouche_Ini = SBOforms.Item(pFormUID).Items.Item("cSoucheIni").Specific
            cSouche_Fin = SBOforms.Item(pFormUID).Items.Item("cSoucheFin").Specific

            ' Single quotes in the value are doubled because it is placed inside a quoted SQL
            ' string literal.
            oRsT.DoQuery("SELECT Code FROM [@IXVINOR_CONTRATSERVICE] WHERE U_Souche='" & cSouche_Ini.Selected.Value.ToString.Replace("'", "''") & "'")
            ' The bar's maximum is the row count, e.g. 3 matching contracts give a maximum of 3
            ' with one step per updated row.
            oProgressBar = SBOapp.StatusBar.CreateProgressBar("Mise à jour des contrats de service en cours...", oRsT.RecordCount, False)
            oProgressBar.Value = 0

            While Not oRsT.EoF
                oUserTable.GetByKey(oRsT.Fields.Item("Code").Value)
                oUserTable.UserFields.Fields.Item("U_Souche").Value = cSouche_Fin.Selected.Value.ToString
                If oUserTable.Update() <> 0 Then
                    Throw New Exception(SBOcomp.GetLastErrorDescription())
                End If
                ' The guard keeps the value from going past Maximum.
                If oProgressBar.Value < oProgressBar.Maximum Then
                    oProgressBar.Value = oProgressBar.Value + 1
                End If
                oRsT.MoveNext()
            End While
            ' The bar is stopped on success here and, in the Catch, only if it was created before
            ' the failure; it starts as Nothing for that check.
            oProgressBar.Stop()
            SBOTools.StatusBarSetText("NorneFen : " & "Mise à jour des contrats de service terminée.", , SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", , SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            If oProgressBar IsNot Nothing Then
                oProgressBar.Stop()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads the object code of the selected source series from NNM1, then rebuilds the target list
    ''' with every series of that same object code, ordered by Series, and preselects the source
    ''' series so the target defaults to no change. A series missing from NNM1 gives an object code
    ''' of 0, so the list holds only the series whose ObjectCode is 0. Nothing happens when the
    ''' source combo has no selection.
    ''' </summary>
    Public Sub cSoucheIni_Select(pFormUID As String)
        Dim oRsT As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim cSoucheFin As SAPbouiCOM.ComboBox = SBOapp.Forms.Item(pFormUID).Items.Item("cSoucheFin").Specific
        Dim cSoucheIni As SAPbouiCOM.ComboBox = SBOapp.Forms.Item(pFormUID).Items.Item("cSoucheIni").Specific
        If cSoucheIni.Selected IsNot Nothing Then
            oRsT.DoQuery("SELECT ObjectCode FROM NNM1 WHERE Series=" & cSoucheIni.Selected.Value.ToString)
            Dim ObjectKey As Integer
            If oRsT.EoF Then
                ObjectKey = 0
            Else
                ObjectKey = oRsT.Fields.Item("ObjectCode").Value
            End If
            ' Removing index 0 until the count is zero clears the list, since each removal shifts
            ' the rest down.
            While cSoucheFin.ValidValues.Count > 0
                cSoucheFin.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            oRsT.DoQuery("SELECT Series, SeriesName, ObjectCode FROM NNM1 WHERE ObjectCode=" & ObjectKey.ToString & " ORDER BY Series")
            While Not oRsT.EoF
                ' The label is SeriesName followed by the object code cast to BoObjectTypes;
                ' Enum.ToString gives the member name when the code matches one and the number's
                ' text otherwise.
                cSoucheFin.ValidValues.Add(oRsT.Fields.Item("Series").Value.ToString, oRsT.Fields.Item("SeriesName").Value.ToString & " (" & CType(oRsT.Fields.Item("ObjectCode").Value, SAPbobsCOM.BoObjectTypes).ToString & ")")
                oRsT.MoveNext()
            End While
            If cSoucheFin.ValidValues.Count > 0 Then
                cSoucheFin.Select(cSoucheIni.Selected.Value, SAPbouiCOM.BoSearchKey.psk_ByValue)
            End If

            ' Dropping the reference and forcing a collection lets the COM recordset be released
            ' now rather than at some later collection.
            oRsT = Nothing
            GC.Collect()
        End If
    End Sub

    ''' <summary>
    ''' Fills the source combo with each distinct non-empty, non-zero U_Souche value in the contract
    ''' table, labelled with its series name joined from NNM1. It then selects the first entry and
    ''' refreshes the target combo from it.
    ''' </summary>
    Public Sub InitCombos(pFormUID As String)
        Dim oRsT As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim cSoucheIni As SAPbouiCOM.ComboBox = SBOapp.Forms.Item(pFormUID).Items.Item("cSoucheIni").Specific
        While cSoucheIni.ValidValues.Count > 0
            cSoucheIni.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While
        ' The LEFT JOIN keeps values with no matching series; for those the name and object code
        ' come back empty, so the label has no object part.
        oRsT.DoQuery("SELECT DISTINCT U_Souche, SeriesName, ObjectCode FROM [@IXVINOR_CONTRATSERVICE] LEFT JOIN NNM1 ON Series=U_Souche WHERE U_Souche IS NOT NULL AND U_Souche<>'' AND U_Souche<>0 ORDER BY U_Souche")
        Dim PrevValue As String = ""
        Dim CurrValue As String
        While Not oRsT.EoF
            CurrValue = oRsT.Fields.Item("U_Souche").Value.ToString
            ' Rows are ordered by U_Souche, so repeats are adjacent and this comparison with the
            ' previous value adds each value once, e.g. 5, 5, 7 yields entries 5 and 7.
            If CurrValue <> PrevValue Then
                Dim Libelle As String = oRsT.Fields.Item("SeriesName").Value.ToString
                If oRsT.Fields.Item("ObjectCode").Value.ToString <> "" Then
                    Libelle = Libelle & " (" & CType(oRsT.Fields.Item("ObjectCode").Value, SAPbobsCOM.BoObjectTypes).ToString & ")"
                End If
                cSoucheIni.ValidValues.Add(oRsT.Fields.Item("U_Souche").Value.ToString, Libelle)
            End If
            PrevValue = CurrValue
            oRsT.MoveNext()
        End While
        If cSoucheIni.ValidValues.Count > 0 Then
            cSoucheIni.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Else
            SBOTools.SetStatusBarMessage("NorneFen : " & "Aucun contrat de service avec une souche spécifique n'a été trouvé...", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End If
        ' Called even when the source list is empty; cSoucheIni_Select then finds no selection and
        ' leaves the target combo empty.
        cSoucheIni_Select(pFormUID)
        oRsT = Nothing
        GC.Collect()
    End Sub


End Module
