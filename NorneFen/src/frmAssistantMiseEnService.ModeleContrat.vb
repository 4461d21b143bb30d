' Fills the service start-up wizard form from the selected contract template and keeps the
' document series list in step with the chosen document type. Selecting a template reads its
' duration and rental type to compute the end date. Unless only the end date is requested, it then
' copies the template's frequency, unit, document type and series. Choosing a document type calls
' frmAssistantMiseEnService_cTypeDoc_Select, which reloads the cSouche combo from NNM1, so the
' series list must be rebuilt before a series value is selected in it.
Partial Module frmAssistantMiseEnService

    Public Sub frmAssistantMiseEnService_cModeleCon_ComboSelect(ByVal pFormUID As String, Optional ByVal OnlyDateFin As Boolean = False)

        ' A start date is required before any template value is applied; without one the user is
        ' warned and nothing changes.
        If IXVINOR_SBOClass.SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        ' The flag stays True while template values are pushed into the form. The Finally block
        ' resets it, including on the early Exit Sub below and on errors.
        frmAssistantMiseEnService_EnCoursSelectModele = True
        Try
            Dim oModele As SAPbobsCOM.ContractTemplates = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)
            Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            If oCombo.Selected Is Nothing Then
                frmAssistantMiseEnService_EnCoursSelectModele = False
                Exit Sub
            End If
            Dim oRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRS.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & IXVINOR_ClassLib.Objets.StrClean(oCombo.Selected.Value) & "'")
            If oRS.EoF = False Then
                Dim DateFin As Date = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value
                ' The end date is the DateMES value plus Duration months, minus one day. For
                ' example, a start on the 15th with a 12-month duration ends on the 14th of the
                ' same month a year later. It is stored as ddMMyyyy text.
                DateFin = DateAdd(DateInterval.Month, CInt(oRS.Fields.Item("Duration").Value), DateFin)
                DateFin = DateAdd(DateInterval.Day, -1, DateFin)
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(DateFin, "ddMMyyyy")
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeLoc").Value = CStr(oRS.Fields.Item("U_TypeLoc").Value)
            End If

            ' With OnlyDateFin set, only the end date and rental type above are refreshed. The
            ' template's own fields are left untouched.
            If oModele.GetByKey(IXVINOR_ClassLib.Objets.StrClean(oCombo.Selected.Value)) = True AndAlso OnlyDateFin = False Then
                Dim ValFQte As String = oModele.UserFields.Fields.Item("U_MG2S_FQte").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FrequQte").Value = ValFQte

                ValFQte = oModele.UserFields.Fields.Item("U_MG2S_FUnite").Value
                ' The unit combo is only changed when the template has a unit. An empty value
                ' keeps the current choice.
                If ValFQte <> "" Then CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Select(ValFQte, SAPbouiCOM.BoSearchKey.psk_ByValue)


                ValFQte = oModele.UserFields.Fields.Item("U_MG2S_TypeDoc").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoc").Value = ValFQte
                ' Rebuilding the series list for the new document type must happen before the
                ' template's series is selected on the next lines. The rebuild replaces every
                ' entry in cSouche and selects the default one.
                If ValFQte <> "" Then frmAssistantMiseEnService_cTypeDoc_Select(pFormUID)

                ValFQte = oModele.UserFields.Fields.Item("U_IXVINOR_Souche").Value
                CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox).Select(ValFQte, SAPbouiCOM.BoSearchKey.psk_ByValue)

            End If
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantMiseEnService_EnCoursSelectModele = False
        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_cTermEchu_ComboSelect(ByVal pFormUID As String)
        Try
            ' Answering Y forces the generation day to 1 and locks the field. Any other answer
            ' unlocks it without changing its value.
            If IXVINOR_SBOClass.SBOTools.GetValComboBox(pFormUID, "cTermEchu") = "Y" Then
                IXVINOR_SBOClass.SBOTools.SetValEditText(pFormUID, "tJourGen", "1")
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = False
            Else
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = True
            End If
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub


    Public Sub frmAssistantMiseEnService_cTypeDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False)

        Try
            Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific
            Dim myObjectCode As Integer
            ' Maps the document type to its object code: F is invoices, L is deliveries and C is
            ' orders. Any other value leaves the code at 0 for the series query.
            Select Case oCombo.Selected.Value
                Case "F"
                    myObjectCode = SAPbobsCOM.BoObjectTypes.oInvoices
                Case "L"
                    myObjectCode = SAPbobsCOM.BoObjectTypes.oDeliveryNotes
                Case "C"
                    myObjectCode = SAPbobsCOM.BoObjectTypes.oOrders
            End Select
            Dim myQuery As String = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" + myObjectCode.ToString()
            Dim myRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            myRs.DoQuery(myQuery)

            oCombo = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
            ' Removing index 0 until the count reaches zero empties the list whatever its size.
            While oCombo.ValidValues.Count > 0
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While
            ' The default entry "0" is always first, so selecting index 0 picks it unless
            ' pConserveSelect asks to keep the current selection.
            oCombo.ValidValues.Add("0", "(souche par défaut)")
            While Not myRs.EoF
                oCombo.ValidValues.Add(CType(myRs.Fields.Item("Series").Value, Object).ToString(), CType(myRs.Fields.Item("SeriesName").Value, Object).ToString())
                myRs.MoveNext()
            End While
            If pConserveSelect = False Then oCombo.Select(0, SAPbouiCOM.BoSearchKey.psk_Index)
        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Module
