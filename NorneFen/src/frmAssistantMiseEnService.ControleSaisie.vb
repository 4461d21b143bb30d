' Validates the mandatory fields of the service-start assistant forms, restricts the customer
' choose-from-list, and fills in the customer on the second tab. The check picks a field list from
' the form's TypeEx, then walks its "ItemName:Message" entries and returns the message of the
' first field that fails, so the caller gets one message at a time. The CFL filter and the tab
' loader both work on the same form through the shared SBOforms collection, and the tab loader
' reads the current customer from the module-level frmAssistantMiseEnService_CardCode.
Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' Returns String.Empty when every listed field passes. Any unrecognised TypeEx falls back to
    ''' the default list.
    ''' </summary>
    Function frmAssistantMiseEnService_CheckSaisie(ByVal pformUid As String) As String

        Dim Iterator As Integer = 0
        Dim ItemChampName As String
        Dim ItemA_Controler As SAPbouiCOM.Item
        Dim liste_champs_Obligatoires() As String

        Select Case SBOforms.Item(pformUid).TypeEx
            Case "MG2S_FAssMESP"
                liste_champs_Obligatoires = frmAssistantMiseEnService_Champs_Obligatoires_Ponctuelles
            Case "MG2S_FAssMES"
                liste_champs_Obligatoires = frmAssistantMiseEnService_Champs_Obligatoires
            Case "MG2S_FAssMESE"
                liste_champs_Obligatoires = frmAssistantMiseEnService_Champs_Obligatoires_Entretien
            Case Else
                liste_champs_Obligatoires = frmAssistantMiseEnService_Champs_Obligatoires
        End Select

        For Iterator = 0 To liste_champs_Obligatoires.Length - 1
            ' Each entry must contain ":" because the item name is the text before it and the
            ' returned message is the text after it. An entry without ":" makes IndexOf return -1,
            ' and Substring then throws.
            ItemChampName = liste_champs_Obligatoires(Iterator).Substring(0, liste_champs_Obligatoires(Iterator).IndexOf(":"))
            ItemA_Controler = SBOforms.Item(pformUid).Items.Item(ItemChampName)
            ' The first letter of the item name picks the control type. "t" means EditText and "c"
            ' means ComboBox. Items with any other prefix are listed but never checked.
            Select Case ItemChampName.Substring(0, 1).ToLower
                Case "t"
                    ' Trim makes a value of only spaces count as empty.
                    If (DirectCast(ItemA_Controler.Specific, SAPbouiCOM.EditText).Value.Trim = "") Then
                        Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1)
                    Else
                        If ItemChampName.Equals("tJourGen") Then
                            Dim Date1 As Integer
                            ' The day of month is only bounded when cTermEchu is "N". A
                            ' non-numeric value or a day outside 1 to 31 (e.g. 0 or 32) returns the message
                            ' plus "(Err)".
                            If SBOTools.GetValComboBox(pformUid, "cTermEchu") = "N" Then
                                If Integer.TryParse(DirectCast(ItemA_Controler.Specific, SAPbouiCOM.EditText).Value, Date1) Then
                                    If Date1 > 31 OrElse Date1 < 1 Then
                                        Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1) & "(Err)"
                                    End If
                                Else
                                    Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1) & "(Err)"
                                End If
                            End If
                        ElseIf ItemChampName.Equals("tFrequQte") Then
                            Dim Frequence As Integer
                            ' A non-numeric frequency fails, and so does 0 or anything above 12.
                            ' For example, 13 returns the message plus "(Err)", while 12 passes.
                            If Integer.TryParse(DirectCast(ItemA_Controler.Specific, SAPbouiCOM.EditText).Value, Frequence) Then
                                If Frequence > 12 OrElse Frequence = 0 Then
                                    Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1) & "(Err)"
                                End If
                            Else
                                Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1) & "(Err)"
                            End If
                        End If
                    End If
                Case "c"
                    ' A combo with no selected entry fails before any field-specific rule runs.
                    If DirectCast(ItemA_Controler.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing Then
                        Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1)
                    End If
                    If ItemChampName.Equals("cSouche") Then
                        ' For cSouche, a selected entry whose value is 0 counts as no choice, so
                        ' it also returns the message.
                        If DirectCast(ItemA_Controler.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing OrElse DirectCast(ItemA_Controler.Specific, SAPbouiCOM.ComboBox).Selected.Value = 0 Then
                            Return liste_champs_Obligatoires(Iterator).Substring(liste_champs_Obligatoires(Iterator).IndexOf(":") + 1)
                        End If
                    End If
            End Select
        Next
        Return String.Empty
    End Function

    ' Modification de la condition sur le CFL Tiers pour choisir uniquement les 
    Public Sub ModifConditionOnCFL(ByRef pForm As SAPbouiCOM.Form, Optional ByVal CodeCanalPartenaire As String = Nothing)
        Try
            'Declaration des conditions qui vont filtrer les tiers affiches par le CFL
            Dim oConditions As SAPbouiCOM.Conditions
            Dim oCondition As SAPbouiCOM.Condition
            oConditions = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_Conditions)

            ' The brackets group the conditions as ((U_TypeLoc = "C" OR U_TypeLoc = "P") AND
            ' (Status = "D")). The first condition opens two brackets, the second closes one, and
            ' the third opens and closes the rest, so three open and three close in all.
            oCondition = oConditions.Add()
            oCondition.BracketOpenNum = 2
            oCondition.Alias = "U_TypeLoc"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "C"
            oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_OR

            oCondition = oConditions.Add()
            oCondition.Alias = "U_TypeLoc"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "P"
            oCondition.BracketCloseNum = 1
            oCondition.Relationship = SAPbouiCOM.BoConditionRelationship.cr_AND

            oCondition = oConditions.Add()
            oCondition.BracketOpenNum = 1
            oCondition.Alias = "Status"
            oCondition.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            oCondition.CondVal = "D"
            oCondition.BracketCloseNum = 2
            ' The conditions replace any filter already on the list with the ID "CFLDemande".
            DirectCast(pForm.ChooseFromLists.Item("CFLDemande"), SAPbouiCOM.IChooseFromList).SetConditions(oConditions)
        Catch ex As Exception
            ' Errors are only shown in the status bar and are not rethrown, so the caller goes on
            ' with the list's previous conditions.
            SBOTools.SetStatusBarMessage("NorneFen : ModifConditionOnCFL : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_LoadTab2(ByVal pFormUID As String)
        ' The field always takes the stored customer code, even when that code is empty.
        SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific.Value = frmAssistantMiseEnService_CardCode
        'Si pas de client en cours
        If frmAssistantMiseEnService_CardCode = "" Then
            SBOforms.Item(pFormUID).Items.Item("lCardName").Specific.Value = ""
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = True
        ElseIf SBOforms.Item(pFormUID).TypeEx <> "MG2S_FAssMESE" Then
            ' Clicking the field and then sending TAB moves focus out of it, so the form handles
            ' the code it was just given. Only then is the field disabled. For MG2S_FAssMESE
            ' forms, a preset code leaves the field's enabled state as it was.
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Click(SAPbouiCOM.BoCellClickType.ct_Regular)
            SBOapp.SendKeys("{TAB}")
            SBOforms.Item(pFormUID).Items.Item("tCardCode").Enabled = False
        End If

        ' The create button stays disabled until the field holds a code, whether it came from the
        ' stored value or was left for the user to type.
        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = (SBOforms.Item(pFormUID).Items.Item("tCardCode").Specific.Value <> "")
    End Sub

End Module
