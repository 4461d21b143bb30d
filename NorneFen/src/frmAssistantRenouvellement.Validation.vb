' Fills and checks the fields of a contract-renewal assistant form in SAP Business One. Site
' addresses are read through SBOcomp recordsets into the user data sources of the form named by
' its UID. The checks read the selection grid and the contract fields. Each check reports a
' failure in a message box and returns False, and the tab-4 checks also switch the form to pane 4.
' The final validation needs VerifTab4 and then VerifTab5 to pass before it calls one of three
' validation routines, chosen by the cTypeSelec combo.
Option Strict Off
Option Explicit On
Imports System.Windows.Forms
Imports System.Math
Imports MG2S_SBOClass

Partial Module frmAssistantRenouvellement

    ''' <summary>
    ''' Chooses one of three lookups in priority order: by quote number, then by site code, then by
    ''' the client and the name currently on the form. A match copies the first row's name and three
    ''' address lines, postal code and city into six user data sources. With no match, the site-code
    ''' and form lookups blank those six fields and show a status message, while the quote lookup
    ''' leaves them as they were. Any exception becomes a status-bar message.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_RenseigneAdresse(ByVal NumDevis As String, ByVal pformUID As String, Optional ByVal codeChantier As String = Nothing)

        Try

            Dim rsAdr As SAPbobsCOM.Recordset
            ' One recordset serves whichever single query branch runs.
            rsAdr = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            If NumDevis IsNot Nothing Then

                ' The quote is matched on DocNum. The site is found through the quote's customer
                ' and its U_IXVINOR_Chantier name, not through a site code.
                Dim sql As String = "Select T1.* from [@IXVINOR_Chantiers] T1 Inner Join OQUT T2 on T1.U_codecli=T2.CardCode and T1.U_Nom = T2.U_IXVINOR_Chantier where T2.DocNum='" & MG2S_ClassLib.Objets.StrClean(NumDevis, False) & "'"
                rsAdr.DoQuery(sql)

                ' Only the first returned row is read, so if several sites share the same customer
                ' and name, the first one the query returns wins.
                If Not rsAdr.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = rsAdr.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = rsAdr.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = rsAdr.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = rsAdr.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = rsAdr.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = rsAdr.Fields.Item("U_Ville").Value
                End If

            ElseIf codeChantier IsNot Nothing Then
                ' Reached only when NumDevis is Nothing, so a quote number takes precedence even
                ' when a site code is also passed.
                rsAdr.DoQuery("select * from [@IXVINOR_Chantiers] where [code]='" & MG2S_ClassLib.Objets.StrClean(codeChantier, False) & "'")
                If Not rsAdr.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = rsAdr.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = rsAdr.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = rsAdr.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = rsAdr.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = rsAdr.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = rsAdr.Fields.Item("U_Ville").Value
                Else
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_RenseigneAdresse : Nom de chantier non valide", CType(20, SAPbouiCOM.BoMessageTime), False)
                End If

            Else
                ' Redressement nom de chantier
                Dim sql As String = "Select * from [@IXVINOR_Chantiers] where U_codecli='" & MG2S_ClassLib.Objets.StrClean(SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Client").ValueEx, False) & "' and U_Nom = '" & MG2S_ClassLib.Objets.StrClean(CType(SBOforms.Item(pformUID).Items.Item("tNom").Specific, SAPbouiCOM.EditText).Value.ToString, False) & "'"

                ' Matches the client held in the Client data source against the text typed in
                ' tNom. On a match, Nom is overwritten with the name as stored on the site record.
                rsAdr.DoQuery(sql)

                If Not rsAdr.EoF Then
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = rsAdr.Fields.Item("U_Nom").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = rsAdr.Fields.Item("U_Adr1").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = rsAdr.Fields.Item("U_Adr2").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = rsAdr.Fields.Item("U_Adr3").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = rsAdr.Fields.Item("U_CP").Value
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = rsAdr.Fields.Item("U_Ville").Value
                Else
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Nom").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse1").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse2").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Adresse3").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("CP").ValueEx = ""
                    SBOforms.Item(pformUID).DataSources.UserDataSources.Item("Ville").ValueEx = ""
                    SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_RenseigneAdresse : Nom de chantier non valide", CType(20, SAPbouiCOM.BoMessageTime), False)
                End If
            End If

            ' Refreshes the form after every branch, including a quote lookup that found nothing.
            SBOforms.Item(pformUID).Update()

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_RenseigneAdresse : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try

    End Sub

    ''' <summary>
    ''' Walks every row of the gSelFE grid and stops at the first row that fails. Each row must name
    ''' an old equipment, and no old equipment may appear on two rows. An empty grid returns True.
    ''' </summary>
    Public Function frmAssistantRenouvellement_VerifTab3(ByVal pFormUID As String) As Boolean

        Dim Grid1 As SAPbouiCOM.Grid = CType(SBOforms.Item(pFormUID).Items.Item("gSelFE").Specific, SAPbouiCOM.Grid)
        Dim table1 As SAPbouiCOM.DataTable = Grid1.DataTable
        Dim rowNbr As Integer


        ' Holds the old-equipment values already seen. For example, rows A, B, A pass the first
        ' two rows and fail on the third.
        Dim AncienEquip As New Hashtable

        For rowNbr = 0 To table1.Rows.Count - 1

            Dim OldEq As String = CStr(table1.GetValue("Ancien équipement", rowNbr))

            If OldEq = "" Then
                SBOapp.MessageBox("Veuillez sélectionner l'ancien équipement pour le numéro de série " & table1.GetValue("Numéro de Série", rowNbr).ToString & " de l'article " & table1.GetValue("Ref. Article", rowNbr).ToString, 1, "Ok", "", "")
                Return False
            Else

                If AncienEquip.ContainsKey(OldEq) Then
                    SBOapp.MessageBox("Vous ne pouvez pas affecter un ancien équipement identique pour deux equipement de remplacement", 1, "Ok", "", "")
                    Return False
                Else
                    AncienEquip.Add(OldEq, OldEq)
                End If

            End If

        Next


        Return True

    End Function

    ''' <summary>
    ''' Runs its checks in this order: a start date is set, a contract template is selected, the
    ''' combined duration is long enough (MG2S_FAssREND forms only), the template exists in OCTT,
    ''' and the entered duration or dates fit the template. Each failure shows a message, switches
    ''' to pane 4 and returns False.
    ''' </summary>
    Public Function frmAssistantRenouvellement_VerifTab4(ByVal pFormUID As String) As Boolean

        Dim LeForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        If SBOTools.GetValEditText(pFormUID, "tDateDeb") = "" Then
            SBOapp.MessageBox("Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'", 1, "Ok", "", "")
            LeForm.PaneLevel = 4
            Return False
        End If

        Dim cTypContr As SAPbouiCOM.ComboBox
        cTypContr = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
        If cTypContr.Selected Is Nothing Then
            SBOapp.MessageBox("Veuillez renseigner un modèle de contrat", 1, "Ok", "", "")
            LeForm.PaneLevel = 4
            Return False
        End If

        If LeForm.TypeEx = "MG2S_FAssREND" Then
            ' The required total comes from the @MG2S_DEALFE row whose Code is the TypeEng value,
            ' with isnull giving 0 for an empty column. Example: a required total of 36, DureeFact
            ' 12 and Duree 20 gives 32 < 36, so the message asks for at least 24 months.
            Dim dureeFactFE As Integer = CInt(SBOTools.GetSelect("Select isnull(U_DureeTotale, 0) FROM [@MG2S_DEALFE] where Code = '" & MG2S_ClassLib.Objets.StrClean(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("TypeEng").ValueEx, False) & "'"))
            Dim dureeHL As Integer = CInt(MG2S_ClassLib.Objets.xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DureeFact").Value))
            Dim duree As Integer = CInt(MG2S_ClassLib.Objets.xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value))

            If (dureeHL + duree) < dureeFactFE Then
                SBOapp.MessageBox("Veuillez renseigner une durée au moins égale à " & (dureeFactFE - dureeHL).ToString & " mois pour atteindre une durée totale de facuration de " & dureeFactFE.ToString & " mois.", 1, "Ok", "", "")
                LeForm.PaneLevel = 4
                Return False
            End If
        End If

        Dim rs As SAPbobsCOM.Recordset
        rs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Looks up the template by the name selected in the combo. Finding no row means the
        ' template is rejected.
        rs.DoQuery("SELECT Duration FROM OCTT WHERE TmpltName='" & MG2S_ClassLib.Objets.StrClean(cTypContr.Selected.Value, False) & "'")
        If Not rs.EoF Then

            ' Both dates are converted before the form type is tested, so they are read on
            ' MG2S_FAssREND forms too. A value CDate cannot convert raises an exception that this
            ' function does not catch.
            Dim dDtMes As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value)
            Dim dDtFin As Date = CDate(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFin").Value)

            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" Then
                Dim duree As Integer = CInt(MG2S_ClassLib.Objets.xVal(SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Duree").Value))

                ' MG2S_FAssREND forms compare the entered Duree with the template Duration. For
                ' example, Duration 12 accepts a Duree of 12 or more and rejects 11.
                If CInt(rs.Fields.Item("Duration").Value) <= duree Then
                    'OK
                Else
                    SBOapp.MessageBox("Validation impossible, la durée du contrat ne peut être inférieur à " & CInt(rs.Fields.Item("Duration").Value).ToString & " mois", 1, "Ok", "", "")
                    LeForm.PaneLevel = 4
                    Return False
                End If
            Else
                ' Other forms compare the day span between DateMES and DateFin with Duration × 31.
                ' For example, Duration 12 allows up to 372 days, so a 365-day span passes and a
                ' 400-day span fails.
                If DateDiff(DateInterval.Day, dDtMes, dDtFin) <= CInt(rs.Fields.Item("Duration").Value) * 31 Then
                    'OK
                Else
                    SBOapp.MessageBox("Validation impossible, les dates dépassent la durée du modèle", 1, "Ok", "", "")
                    LeForm.PaneLevel = 4
                    Return False
                End If
            End If

        Else
            SBOapp.MessageBox("Le modèle de contrat n'est pas valide", 1, "Ok", "", "")
            LeForm.PaneLevel = 4
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Entry point for final validation. Both tab checks must succeed before anything is validated.
    ''' </summary>
    Public Sub frmAssistantRenouvellement_Validation(ByVal pFormUID As String)

        Try

            If frmAssistantRenouvellement_VerifTab4(pFormUID) = False Then
                Exit Sub
            End If

            If frmAssistantRenouvellement_VerifTab5(pFormUID) = False Then
                Exit Sub
            End If

            ' Values other than L, E and C fall through with no action. If nothing is selected,
            ' reading Selected.Value throws and the catch below reports it.
            Select Case (CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value)
                Case "L"
                    frmAssistantRenouvellement_ValidationBL(pFormUID)
                Case "E"
                    frmAssistantRenouvellement_ValidationFE(pFormUID)
                Case "C"
                    frmAssistantRenouvellement_ValidationCS(pFormUID)
            End Select

        Catch ex As Exception
            ' Exceptions raised by the checks or by the chosen validation routine all end up here
            ' as one status-bar message with the message text and stack trace.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_Validation : " & ex.Message & vbCrLf & ex.StackTrace, CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try

    End Sub


End Module
