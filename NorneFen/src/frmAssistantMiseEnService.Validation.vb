' Checks and fills a service-commissioning wizard form in SAP Business One. RenseigneAdresse finds
' a site row in the @IXVINOR_Chantiers table, either by site code or by the form's client plus the
' typed site name, and copies its name and address into the form's user data sources. Validation
' runs the tab checks in order (VerifTab2, VerifTab3, VerifTab4) and stops at the first failure.
' Only after all three pass does it branch on the cTypeSelec selection to one of three validation
' routines. CleanContractNameForDevisModele shortens a contract name by dropping its trailing
' month count.
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

Partial Module frmAssistantMiseEnService

    Public Sub frmAssistantMiseEnService_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)
        Try
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Only a Nothing code takes the name-based lookup, so an empty string still searches
            ' by code and reports an invalid site.
            If Not codeChantier Is Nothing Then
                ' StrClean is applied to the value before it is put into the SQL text. If several
                ' rows match, only the first one is used.
                oRecordSet.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & StrClean(codeChantier, False) & "'")
                If Not oRecordSet.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRecordSet.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRecordSet.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRecordSet.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRecordSet.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRecordSet.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRecordSet.Fields.Item("U_Ville").Value
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End If
            Else
                ' The lookup matches the client held in the form's Client data source and the name
                ' typed in tNom. If that client has the same name twice, the first row wins.
                Dim Requete As String = "Select * from [@IXVINOR_Chantiers] where U_codecli='" & StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx, False) & "' and U_Nom = '" & StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString(), False) & "'"
                oRecordSet.DoQuery(Requete)
                If Not oRecordSet.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = oRecordSet.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = oRecordSet.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = oRecordSet.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = oRecordSet.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = oRecordSet.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = oRecordSet.Fields.Item("U_Ville").Value
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_RenseigneAdresse : Nom de chantier non valide", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                End If
            End If
        Catch ex As Exception
            ' Any error, including a missing form item or data source, is shown on the status bar
            ' and is not thrown again.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True unless a check fails. Each failure shows a message box and sets PaneLevel 2 so
    ''' the user lands on the tab that holds the bad field.
    ''' </summary>
    Public Function frmAssistantMiseEnService_VerifTab2(ByVal pFormUID As String) As Boolean
        frmAssistantMiseEnService_VerifTab2 = True

        Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        ' This checks the tDateDeb edit text, while the span check below reads the DateMES and
        ' DateFin data sources.
        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'")
            oForm.PaneLevel = 2
            Return False
        End If

        Dim oComboBoxCModele As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific

        If oComboBoxCModele.Selected Is Nothing Then
            SBOapp.MessageBox("Veuillez renseigner un modèle de contrat")
            oForm.PaneLevel = 2
            Return False
        End If

        Dim oRs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' The selected combo value is used as a template name in OCTT, and its Duration is read as
        ' a number of months.
        oRs.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & StrClean(oComboBoxCModele.Selected.Value, False) & "'")
        If Not oRs.EoF Then
            Dim DateFin As DateTime
            Dim DateDebut As DateTime
            DateDebut = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value
            DateFin = SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFin").Value
            ' The difference is in days, not months. Each month of Duration counts as 31 days. For
            ' example, Duration 12 gives a limit of 372 days, so 1 Jan to 31 Dec (364 days)
            ' passes. An end date before the start gives a negative value and also passes.
            Dim DiffMois As Long = DateDiff(DateInterval.Day, DateDebut, DateFin)
            ' Si diff - nbMois Modele > 0  => Message Erreur + Goto Page 2
            If DiffMois > CInt(oRs.Fields.Item("Duration").Value) * 31 Then
                SBOapp.MessageBox("Validation impossible, les dates dépassent la durée du modèle")
                oForm.PaneLevel = 2
                Return False
            End If
        Else
            ' Reached when no OCTT template has the selected name.
            SBOapp.MessageBox("Le modèle de contrat n'est pas valide")
            oForm.PaneLevel = 2
            Return False
        End If
    End Function

    ''' <summary>
    ''' Example: "FULL SERVICE 24 MOIS" becomes "SERVICE 24 MOIS". " MOIS" is found at 10, the last
    ''' space in "SERVICE 2" is at 7, and the result is "SERVICE". With no " MOIS", or no space
    ''' before it, the replaced string is returned unchanged. Replace and IndexOf are
    ''' case-sensitive.
    ''' </summary>
    Public Function CleanContractNameForDevisModele(ByVal pContractName As String) As String
        Dim Res As String
        Res = pContractName.Replace("FULL SERVICE", "SERVICE")
        Dim PositionMois As Integer = Res.IndexOf(" MOIS")
        Dim PositionEspace As Integer = -1
        If PositionMois > 0 Then
            PositionEspace = Res.Substring(0, PositionMois - 1).LastIndexOf(" ")
        End If
        If PositionEspace > 0 Then
            Return Res.Substring(0, PositionEspace)
        End If
        Return Res
    End Function

    Public Sub frmAssistantMiseEnService_Validation(ByVal pFormUID As String)
        Try

            If Not frmAssistantMiseEnService_VerifTab2(pFormUID) Then
                Exit Sub
            End If

            If Not frmAssistantMiseEnService_VerifTab3(pFormUID) Then
                Exit Sub
            End If

            If Not frmAssistantMiseEnService_VerifTab4(pFormUID) Then
                Exit Sub
            End If

            ' "L", "E" and "G" each start their own routine, and any other value does nothing. If
            ' nothing is selected, reading Value on Nothing throws, and the Catch below reports
            ' it.
            Select Case CType(CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected, SAPbouiCOM.ValidValue).Value
                Case "L"
                    frmAssistantMiseEnService_ValidationBL(pFormUID)
                Case "E"
                    frmAssistantMiseEnService_ValidationFE(pFormUID)
                Case "G"
                    frmAssistantMiseEnService_ValidationCS(pFormUID)
            End Select
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_Validation : " & ex.Message & vbNewLine & ex.StackTrace, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

End Module
