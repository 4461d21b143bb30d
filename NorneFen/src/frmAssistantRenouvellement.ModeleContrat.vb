' Fills the renewal assistant form from the chosen contract template and keeps its end date in
' step with it. Selecting a template reads the template's duration and rental type from OCTT. For
' forms of type MG2S_FAssREND, that duration is adjusted against the engagement's total and
' initial durations and the months already billed. The end date is then written as start plus that
' many months, minus one day, and billing frequency, document type and series are copied from the
' template's user fields. Choosing a document type rebuilds the series combo from NNM1. Both
' template routines raise frmAssistantRenouvellement_EnCoursSelectModele while they run and lower
' it again in Finally, even after an error.
Imports MG2S_SBOClass
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_ClassLib

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Handles a template choice in cModeleCon. A start date in tDateDeb is required before
    ''' anything runs, but the end date is computed from the DateMES data source.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_cModeleCon_ComboSelect(ByVal pFormUID As String)
        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        frmAssistantRenouvellement_EnCoursSelectModele = True
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset
            Dim oCombo As SAPbouiCOM.ComboBox

            Dim oContTemplate As SAPbobsCOM.ContractTemplates
            oContTemplate = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContractTemplates)

            oCombo = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            '-- Lecture des infos Generales du modele de contrat
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Template duration is in months and is used for every form type; U_TypeLoc is copied
            ' to the form below.
            oRecordSet.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & StrClean(oCombo.Selected.Value) & "'")
            If Not oRecordSet.EoF Then
                Dim dtDateFin As Date = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value

                Dim lDuree As Integer = oRecordSet.Fields.Item("Duration").Value

                'Ajouter la recup de la duree engagement oblig 
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" Then

                    ' Both lookups use the engagement code held in TypeEng, and a missing value
                    ' counts as 0.
                    Dim lDureeTot As Integer = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    Dim lDureeIni As Integer = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")

                    ' Takes the larger of the template duration and the months the engagement
                    ' still has after its initial period. Example: Duration 12, DureeTotale 48,
                    ' DureeInitiale 36 gives max(12, 12) = 12.
                    lDuree = IIf(lDuree > lDureeTot - lDureeIni, lDuree, lDureeTot - lDureeIni)
                    Dim DureeFermes As Integer = lDuree
                    ' When the old contract already billed more than the initial period, the
                    ' excess is taken off the firm months only. Example: DureeFact 40,
                    ' DureeInitiale 36, lDuree 12 gives 8 firm months.
                    If xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) > lDureeIni Then
                        DureeFermes -= (xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) - lDureeIni)
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois dont " & DureeFermes.ToString & " fermes (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    Else
                        ' When fewer months were billed than the initial period, the shortfall is
                        ' added to both the duration and the firm months. Example: DureeFact 30,
                        ' DureeInitiale 36, lDuree 12 gives 18.
                        lDuree += (lDureeIni - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
                        DureeFermes += (lDureeIni - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    End If

                    ' Stores the adjusted duration so that RecalculDateFin can reuse it for
                    ' MG2S_FAssREND forms.
                    SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value = lDuree

                    SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = True
                    SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = True
                    SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = True
                Else
                    ' Other form types hide the engagement duration controls, so only the template
                    ' duration applies.
                    SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = False
                    SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = False
                    SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = False
                End If

                ' Adds the months, then steps back one day, so a contract starting on the first of
                ' a month ends on the last day of its final month. DateAdd clamps month-end
                ' overflow, so starting on the 31st lands on the last day of shorter months before
                ' the day is removed.
                dtDateFin = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, lDuree, dtDateFin))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dtDateFin, "ddMMyyyy")

                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeLoc").Value = oRecordSet.Fields.Item("U_TypeLoc").Value
            End If

            'Recup FreqFact
            If oContTemplate.GetByKey(StrClean(oCombo.Selected.Value)) Then
                Dim sValue As String

                ' Runs whenever GetByKey finds the template, even if the OCTT query above returned
                ' no row.
                sValue = oContTemplate.UserFields.Fields.Item("U_MG2S_FQte").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("FrequQte").Value = sValue

                sValue = oContTemplate.UserFields.Fields.Item("U_MG2S_FUnite").Value
                If sValue <> "" Then
                    ' The unit is selected only when the template provides one; otherwise the
                    ' current selection is kept.
                    CType(SBOforms.Item(pFormUID).Items.Item("cFrequUnit").Specific, SAPbouiCOM.ComboBox).Select(sValue, SAPbouiCOM.BoSearchKey.psk_ByValue)
                End If

                sValue = oContTemplate.UserFields.Fields.Item("U_MG2S_TypeDoc").Value
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeDoc").Value = sValue
                If sValue <> "" Then
                    ' This call clears and refills cSouche, so the series selection below must
                    ' come after it to find its value in the refreshed list.
                    frmAssistantRenouvellement_cTypeDoc_Select(pFormUID)
                End If

                sValue = oContTemplate.UserFields.Fields.Item("U_IXVINOR_Souche").Value
                CType(SBOforms.Item(pFormUID).Items.Item("cSouche").Specific, SAPbouiCOM.ComboBox).Select(sValue, SAPbouiCOM.BoSearchKey.psk_ByValue)


            End If


        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantRenouvellement_EnCoursSelectModele = False
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes DateFIN without reselecting the template. With pDurationUpdate False, the
    ''' duration comes from the template, or from Duree on MG2S_FAssREND forms. With it True, Duree
    ''' is taken as edited and the firm-month label is refreshed.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_RecalculDateFin(ByVal pFormUID As String, Optional ByVal pDurationUpdate As Boolean = False)
        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            Exit Sub
        End If

        frmAssistantRenouvellement_EnCoursSelectModele = True

        Try
            Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

            ' With no template selected, nothing is recalculated.
            If oCombo.Selected IsNot Nothing Then

                '-- Lecture des infos Generales du modele de contrat
                Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                oRecordSet.DoQuery("SELECT Duration, U_TypeLoc FROM OCTT WHERE TmpltName='" & StrClean(oCombo.Selected.Value) & "'")
                ' If pDurationUpdate is False and the template row is not found, the duration
                ' stays 0 and DateFIN becomes the day before DateMES.
                Dim lDuree As Integer = 0

                If Not pDurationUpdate AndAlso Not oRecordSet.EoF Then
                    lDuree = oRecordSet.Fields.Item("Duration").Value
                    If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" Then
                        lDuree = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value
                    Else
                        SBOforms.Item(pFormUID).Items.Item("lDeal1").Visible = False
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Visible = False
                        SBOforms.Item(pFormUID).Items.Item("tDuree").Visible = False
                    End If
                End If

                If pDurationUpdate Then

                    Dim lDureeTot As Integer = SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")
                    Dim lDureeIni As Integer = SBOTools.GetSelect("Select isnull(U_DureeInitiale, 0) FROM [@MG2S_DEALFE] where Code = '" & StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx) & "'")

                    lDuree = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value

                    Dim DureeFermes As Integer = lDuree
                    ' Firm months are capped so that billed plus new months stay within the
                    ' engagement total. Example: DureeFact 40, Duree 12, DureeTotale 48 gives 52 >
                    ' 48, so 8 firm months.
                    If xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value) + lDuree > lDureeTot Then
                        DureeFermes = lDureeTot - xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value)
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois dont " & DureeFermes.ToString & " fermes (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    Else
                        SBOforms.Item(pFormUID).Items.Item("lDeal2").Specific.caption = "mois (Ancien contrat : " & SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value & " mois facturés)"
                    End If
                End If

                ' The same end-date rule as the template choice applies: DateMES plus lDuree
                ' months minus one day, stored as ddMMyyyy.
                Dim dtDateFin As Date = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value
                dtDateFin = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, lDuree, dtDateFin))
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = Format(dtDateFin, "ddMMyyyy")
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_RecalculDateFin : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        Finally
            frmAssistantRenouvellement_EnCoursSelectModele = False
        End Try
    End Sub

    ''' <summary>
    ''' When cTermEchu is "Y", the generation day is forced to 1 and locked; any other value unlocks
    ''' it but keeps whatever day is already there.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_cTermEchu_ComboSelect(ByVal pFormUID As String)
        Try
            If SBOTools.GetValComboBox(pFormUID, "cTermEchu") = "Y" Then
                SBOTools.SetValEditText(pFormUID, "tJourGen", "1")
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = False
            Else
                SBOforms.Item(pFormUID).Items.Item("tJourGen").Enabled = True
            End If


        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_cModeleCon_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the series list for the document type picked in cTypeDoc and resets the Souche data
    ''' source. pConserveSelect keeps an existing selection, and DefaultSouche preselects a matching
    ''' series.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_cTypeDoc_Select(ByVal pFormUID As String, Optional ByVal pConserveSelect As Boolean = False, Optional DefaultSouche As String = Nothing)
        Try
            Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cTypeDoc").Specific
            Dim iObjcode As Integer
            ' F, L and C map to invoice, delivery and order object codes. Any other value leaves
            ' iObjcode at 0, and the query then filters on ObjectCode 0.
            Select Case oCombo.Selected.Value
                Case "F" 'Facture
                    iObjcode = BoObjectTypes.oInvoices
                Case "L" 'Livraison
                    iObjcode = BoObjectTypes.oDeliveryNotes
                Case "C" 'Contrat
                    iObjcode = BoObjectTypes.oOrders
            End Select

            Dim strSQL As String = "SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & iObjcode.ToString
            Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oRs.DoQuery(strSQL)
            oCombo = SBOforms.Item(pFormUID).Items.Item("cSouche").Specific
            ' Removes the first entry repeatedly until the combo is empty, so the entries from the
            ' previous document type do not remain.
            Do While (oCombo.ValidValues.Count > 0)
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            Loop

            ' Entry "0" is always listed first and is the value used when no specific series is
            ' chosen.
            oCombo.ValidValues.Add("0", "(souche par défaut)")

            Do While Not oRs.EoF
                oCombo.ValidValues.Add(oRs.Fields.Item("Series").Value.ToString, oRs.Fields.Item("SeriesName").Value.ToString)

                ' Sets the data source as soon as the matching series has been added, since the
                ' value must already exist in the combo.
                If Not DefaultSouche Is Nothing AndAlso oRs.Fields.Item("Series").Value.ToString = DefaultSouche Then
                    SBOTools.SetValDataSource(pFormUID, "Souche", DefaultSouche, True)
                End If

                oRs.MoveNext()
            Loop
            ' Without pConserveSelect, the selection is reset to "0" even after a DefaultSouche
            ' match above. With pConserveSelect, it is reset only if nothing ended up selected.
            If Not pConserveSelect OrElse oCombo.Selected Is Nothing Then
                SBOTools.SetValDataSource(pFormUID, "Souche", "0", True)
            End If

        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : frmAssistantRenouvellement_cTypeDoc_Select : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

End Module
