' Turns service contracts into sales documents (orders, deliveries, invoices or drafts of them)
' from a selection form, one document per billing period not yet covered. GenereDocs_Load builds
' the form and restores the last filters; the preview and generate buttons save the filters and
' call Genere, which selects the matching contracts and hands each to TraiteContrat, whatever
' engine is chosen. TraiteContrat cuts the contract into periods, drops frozen or already covered
' ones, lists the rest in the matrix and, outside preview, calls GenereDoc to copy the contract's
' template quotation into a new document. Genere resets the module's type flags and series lists,
' GenereDoc fills them, and Impression reads them to preset the print form.
Imports System.Data.SqlClient
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools
Imports SAPbobsCOM
Imports SAPbouiCOM

Module frmGenereDocs

    ''' <summary>
    ''' When True, SaveSettings returns at once and writes nothing, so the filters of the run are
    ''' not kept for the next opening.
    ''' </summary>
    Public MG2S_GenDoc_DoNotSave As Boolean = False
    ''' <summary>
    ''' Suffix of the next form UID. GenereDocs_Load reads it and then increments it, so successive
    ''' openings get MG2S_GenDoc0, MG2S_GenDoc1 and so on, and several generation forms can be open
    ''' at once.
    ''' </summary>
    Public MG2S_GenDoc_Count As Integer
    ''' <summary>
    ''' Set by GenereDoc when it picks the invoice type for a non-draft document. Genere clears it
    ''' at the start of each run and Impression reads it afterwards.
    ''' </summary>
    Public OnAGenereDesFactures As Boolean
    ''' <summary>
    ''' Same role as the invoice flag, for delivery notes.
    ''' </summary>
    Public OnAGenereDesBL As Boolean
    ''' <summary>
    ''' Same role as the invoice flag, for orders.
    ''' </summary>
    Public OnAGenereDesBC As Boolean
    ''' <summary>
    ''' Distinct series numbers (U_Souche) used per document type during one run, in first-use
    ''' order. Genere recreates them before any contract is handled; Impression preselects item 0
    ''' and names the others in a warning.
    ''' </summary>
    Public ColSouchesFactures, ColSouchesBL, ColSouchesBC As MG2S_ClassLib.MG2SCollectionArrayList
    ''' <summary>
    ''' Set True by GenereDoc whenever it adds the document as a draft.
    ''' </summary>
    Public OnAGenereDesDocsPreEnregistres As Boolean

    ''' <summary>
    ''' Declared WithEvents so that SelectCompleted of the selection window reaches
    ''' FrmSelect_SelectCompleted. Each press of bSelCaract assigns a new window here, replacing the
    ''' previous one.
    ''' </summary>
    Private WithEvents FrmSelect As MG2S_SBOClass.frmSelect


    ''' <summary>
    ''' Opens the form behind menu 2049, switches it to find mode, copies the clicked matrix cell
    ''' into its item 8 and presses its item 1, so the record whose number sits in the cell is
    ''' searched and shown. Find mode has to be set before the value is written, otherwise the value
    ''' would edit a record instead of being a search criterion.
    ''' </summary>
    Public Sub mcDevisMod_LinkPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim AFrm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)

        'Appel du formulaire de gestion du devis.
        SBOapp.ActivateMenuItem("2049")
        ' Right after ActivateMenuItem the active form is the one the menu just opened; all later
        ' item accesses go to it, not to the generation form.
        Dim aF As SAPbouiCOM.Form = SBOforms.ActiveForm
        aF.Mode = BoFormMode.fm_FIND_MODE
        CType(aF.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = _
            CType(CType(AFrm.Items.Item("Matrix").Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).Cells.Item(pEvent.Row).Specific, SAPbouiCOM.EditText).Value
        aF.Items.Item("1").Click(BoCellClickType.ct_Regular)
    End Sub

    ''' <summary>
    ''' Writes the first column of the first chosen row into the user data source bound to the edit
    ''' item that raised the choice, so the form shows the picked code. Errors go to the status bar
    ''' instead of reaching the event loop.
    ''' </summary>
    Public Sub ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)
        Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent
        Dim oEdit As SAPbouiCOM.EditText

        Try
            oCFLEvento = CType(pEvent, SAPbouiCOM.IChooseFromListEvent)

            oEdit = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

            ' SelectedObjects is Nothing when the user closes the list without choosing; the field
            ' then keeps its value.
            If Not oCFLEvento.SelectedObjects Is Nothing Then
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString
            End If

        Catch ex As Exception
            StatusBarSetText("NorneFen : ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                                         5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Preview: same path as generation but Genere runs with pPrevisu True, so periods are listed
    ''' in the matrix without creating documents and the print form is not opened.
    ''' </summary>
    Public Sub Previsu_Click(ByVal pFormUID As String)

        SaveSettings(pFormUID)
        Genere(pFormUID, True)

    End Sub

    ''' <summary>
    ''' Real generation. Settings are saved first so the filters used are the ones restored at the
    ''' next opening, even if generation then fails.
    ''' </summary>
    Public Sub bGenerer_Click(ByVal pFormUID As String)

        Try

            SaveSettings(pFormUID)
            Genere(pFormUID)

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : bGenerer_Click : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps items 38 and 39 20 points narrower than the form, and item 39 40 points taller than
    ''' the matrix; for a form 800 wide they become 780 wide. Any error is swallowed so a resize
    ''' never stops on a message.
    ''' </summary>
    Public Sub GenereDocs_FormResize(ByVal pformUID As String)

        Try
            Dim newFormWidth As Integer = SBOforms.Item(pformUID).Width
            Dim newMatrixHeight As Integer = SBOforms.Item(pformUID).Items.Item("Matrix").Height

            SBOforms.Item(pformUID).Items.Item("38").Width = newFormWidth - 20
            SBOforms.Item(pformUID).Items.Item("39").Width = newFormWidth - 20
            SBOforms.Item(pformUID).Items.Item("39").Height = newMatrixHeight + 40
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Opens the form behind menu 2058 and presets it for the documents just generated: document
    ''' type, first series used, and the date range of the run. It warns about other series and
    ''' other document types that the preset does not cover.
    ''' </summary>
    Public Sub Impression(ByVal pFormUID As String)
        Try
            Dim MsgSuppSouches As String = ""
            SBOapp.ActivateMenuItem("2058")
            Dim aF As SAPbouiCOM.Form = SBOforms.ActiveForm
            Dim MainTypeCM As SAPbouiCOM.ComboBox = aF.Items.Item("3").Specific
            Dim SerieCM As SAPbouiCOM.ComboBox = aF.Items.Item("25").Specific
            Dim i As Integer

            ' Only one branch runs: invoices win over deliveries, and deliveries over orders. The
            ' type values passed to Select match the type that branch generated.
            If OnAGenereDesFactures Then
                MainTypeCM.Select("13 --", BoSearchKey.psk_ByValue)
                If ColSouchesFactures.Count > 0 Then
                    SerieCM.Select(ColSouchesFactures.Item(0).ToString, BoSearchKey.psk_ByValue)
                    If ColSouchesFactures.Count > 1 Then
                        ' Starts at the second collected series (index i - 1 = 1), since the first
                        ' is the preselected one. With series 10, 12 and 15 collected, 10 is
                        ' selected and the labels of 12 and 15 are listed.
                        For i = 2 To ColSouchesFactures.Count
                            MsgSuppSouches &= "'" & MG2S_SBOClass.SBOTools.GetIntituleSerie(CInt(ColSouchesFactures.Item(i - 1).ToString), BoObjectTypes.oInvoices) & "', "
                        Next
                        ' Drops the trailing ", " left by the last loop pass. It runs only when at
                        ' least one extra series was listed, so the string is never shorter than
                        ' two characters here.
                        MsgSuppSouches = MsgSuppSouches.Substring(0, MsgSuppSouches.Length - 2)
                        ' More than two series means at least two extra ones, hence the plural
                        ' wording.
                        If ColSouchesFactures.Count > 2 Then
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oInvoices) & "' préselectionnée, des factures ont également été générées sur les souches " & MsgSuppSouches & ".")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oInvoices) & "' préselectionnée, des factures ont également été générées sur la souche " & MsgSuppSouches & ".")
                        End If
                    End If
                End If

            ElseIf OnAGenereDesBL Then
                MainTypeCM.Select("15 --", BoSearchKey.psk_ByValue)
                If ColSouchesBL.Count > 0 Then
                    SerieCM.Select(ColSouchesBL.Item(0).ToString, BoSearchKey.psk_ByValue)
                    If ColSouchesBL.Count > 1 Then
                        For i = 2 To ColSouchesBL.Count
                            MsgSuppSouches &= "'" & MG2S_SBOClass.SBOTools.GetIntituleSerie(CInt(ColSouchesBL.Item(i - 1).ToString), BoObjectTypes.oDeliveryNotes) & "', "
                        Next
                        MsgSuppSouches = MsgSuppSouches.Substring(0, MsgSuppSouches.Length - 2)
                        If ColSouchesBL.Count > 2 Then
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oDeliveryNotes) & "' préselectionnée, des BL ont également été générés sur les souches " & MsgSuppSouches & ".")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oDeliveryNotes) & "' préselectionnée, des BL ont également été générés sur la souche " & MsgSuppSouches & ".")
                        End If
                    End If
                End If

            ElseIf OnAGenereDesBC Then
                MainTypeCM.Select("17 --", BoSearchKey.psk_ByValue)
                If ColSouchesBC.Count > 0 Then
                    SerieCM.Select(ColSouchesBC.Item(0).ToString, BoSearchKey.psk_ByValue)
                    If ColSouchesBC.Count > 1 Then
                        For i = 2 To ColSouchesBC.Count
                            MsgSuppSouches &= "'" & MG2S_SBOClass.SBOTools.GetIntituleSerie(CInt(ColSouchesBC.Item(i - 1).ToString), BoObjectTypes.oOrders) & "', "
                        Next
                        MsgSuppSouches = MsgSuppSouches.Substring(0, MsgSuppSouches.Length - 2)
                        If ColSouchesBC.Count > 2 Then
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oOrders) & "' préselectionnée, des BC ont également été générés sur les souches " & MsgSuppSouches & ".")
                        Else
                            SBOapp.MessageBox("Attention : En plus de la souche '" & MG2S_SBOClass.SBOTools.GetIntituleSerie(SerieCM.Selected.Value, BoObjectTypes.oOrders) & "' préselectionnée, des BC ont également été générés sur la souche " & MsgSuppSouches & ".")
                        End If
                    End If
                End If
            End If

            ' Only the period dates DateDu and DateAu reach the print form; the document date
            ' filters are not copied.
            CType(aF.Items.Item("7").Specific, SAPbouiCOM.EditText).Value = MG2S_SBOClass.SBOTools.GetValEditText(pFormUID, "DateDu")
            CType(aF.Items.Item("9").Specific, SAPbouiCOM.EditText).Value = MG2S_SBOClass.SBOTools.GetValEditText(pFormUID, "DateAu")

            ' These four tests cover every mix of two or three document types; a run that produced
            ' only one type shows none of these messages.
            If OnAGenereDesFactures And OnAGenereDesBL And OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des factures, des BL et des BC ont également été générés.")
            End If

            If OnAGenereDesFactures And OnAGenereDesBL And Not OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des factures, des BL ont également été générés.")
            End If

            If OnAGenereDesFactures And Not OnAGenereDesBL And OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des factures, des BC ont également été générés.")
            End If

            If Not OnAGenereDesFactures And OnAGenereDesBL And OnAGenereDesBC Then
                SBOapp.MessageBox("Attention : En plus des BL, des BC ont également été générés.")
            End If

        Catch ex As System.Exception
            StatusBarSetText("NorneFen : Impression : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                                         5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Writes each form filter under the NorneFen / GenereDocs_LastParams key so LoadSettings can
    ''' restore it. cModeleCon is read with the last argument False, unlike the other fields, and
    ''' LoadSettings writes it back with the same argument. Failures go to the status bar and do not
    ''' stop generation.
    ''' </summary>
    Public Sub SaveSettings(ByVal pFormUID As String)

        Try
            If MG2S_GenDoc_DoNotSave Then Exit Sub

            ' Values go to the current user's VB program settings, under
            ' NorneFen\GenereDocs_LastParams. Customer groups and properties are not part of the
            ' saved settings.
            SaveSetting("NorneFen", "GenereDocs_LastParams", "DateDu", GetValDataSource(pFormUID, "DateDu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "DateAu", GetValDataSource(pFormUID, "DateAu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "DateDocDu", GetValDataSource(pFormUID, "DateDocDu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "DateDocAu", GetValDataSource(pFormUID, "DateDocAu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "ClientDu", GetValDataSource(pFormUID, "ClientDu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "ClientAu", GetValDataSource(pFormUID, "ClientAu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cCdes", GetValDataSource(pFormUID, "cCdes", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cLivr", GetValDataSource(pFormUID, "cLivr", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cFact", GetValDataSource(pFormUID, "cFact", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "oPre", GetValDataSource(pFormUID, "oPre", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cVerif", GetValDataSource(pFormUID, "cVerif", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cImpr", GetValDataSource(pFormUID, "cImpr", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cMensu", GetValDataSource(pFormUID, "cMensu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cTrime", GetValDataSource(pFormUID, "cTrime", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cSemes", GetValDataSource(pFormUID, "cSemes", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cAnnu", GetValDataSource(pFormUID, "cAnnu", True))
            SaveSetting("NorneFen", "GenereDocs_LastParams", "cAutres", GetValDataSource(pFormUID, "cAutres", True))

            SaveSetting("NorneFen", "GenereDocs_LastParams", "cModeleCon", GetValDataSource(pFormUID, "cModeleCon", False))

            SaveSetting("NorneFen", "GenereDocs_LastParams", "ContractID", GetValDataSource(pFormUID, "ContractID", True))

        Catch ex As Exception
            StatusBarSetText("NorneFen : SaveSettings : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                             5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Refills the form from the stored filters. Only the dates are skipped when nothing is stored;
    ''' every other field is written even when its stored value is empty, so on a first use they end
    ''' up blank. GenereDocs_Load calls it after filling the combo lists and then replaces an empty
    ''' template choice with "(tous)".
    ''' </summary>
    Public Sub LoadSettings(ByVal pFormUID As String)

        Try

            ' Dates are restored only when stored. They are stored as yyyyMMdd (ValueEx).
            If GetSetting("NorneFen", "GenereDocs_LastParams", "DateDu", "") <> "" Then SetValDataSource(pFormUID, "DateDu", Objets.Date2SQL(DStr2Date(GetSetting("NorneFen", "GenereDocs_LastParams", "DateDu", "")), False, False), True)
            If GetSetting("NorneFen", "GenereDocs_LastParams", "DateAu", "") <> "" Then SetValDataSource(pFormUID, "DateAu", Objets.Date2SQL(DStr2Date(GetSetting("NorneFen", "GenereDocs_LastParams", "DateAu", "")), False, False), True)
            If GetSetting("NorneFen", "GenereDocs_LastParams", "DateDocDu", "") <> "" Then SetValDataSource(pFormUID, "DateDocDu", Objets.Date2SQL(DStr2Date(GetSetting("NorneFen", "GenereDocs_LastParams", "DateDocDu", "")), False, False), True)
            If GetSetting("NorneFen", "GenereDocs_LastParams", "DateDocAu", "") <> "" Then SetValDataSource(pFormUID, "DateDocAu", Objets.Date2SQL(DStr2Date(GetSetting("NorneFen", "GenereDocs_LastParams", "DateDocAu", "")), False, False), True)

            ' An absent key comes back as "", which clears the field rather than leaving the
            ' form's default.
            SetValDataSource(pFormUID, "ClientDu", GetSetting("NorneFen", "GenereDocs_LastParams", "ClientDu", ""), True)
            SetValDataSource(pFormUID, "ClientAu", GetSetting("NorneFen", "GenereDocs_LastParams", "ClientAu", ""), True)

            SetValDataSource(pFormUID, "cCdes", GetSetting("NorneFen", "GenereDocs_LastParams", "cCdes", ""), True)
            SetValDataSource(pFormUID, "cLivr", GetSetting("NorneFen", "GenereDocs_LastParams", "cLivr", ""), True)
            SetValDataSource(pFormUID, "cFact", GetSetting("NorneFen", "GenereDocs_LastParams", "cFact", ""), True)
            SetValDataSource(pFormUID, "oPre", GetSetting("NorneFen", "GenereDocs_LastParams", "oPre", ""), True)
            SetValDataSource(pFormUID, "cImpr", GetSetting("NorneFen", "GenereDocs_LastParams", "cImpr", ""), True)
            SetValDataSource(pFormUID, "cVerif", GetSetting("NorneFen", "GenereDocs_LastParams", "cVerif", ""), True)
            SetValDataSource(pFormUID, "cMensu", GetSetting("NorneFen", "GenereDocs_LastParams", "cMensu", ""), True)
            SetValDataSource(pFormUID, "cTrime", GetSetting("NorneFen", "GenereDocs_LastParams", "cTrime", ""), True)
            SetValDataSource(pFormUID, "cSemes", GetSetting("NorneFen", "GenereDocs_LastParams", "cSemes", ""), True)
            SetValDataSource(pFormUID, "cAnnu", GetSetting("NorneFen", "GenereDocs_LastParams", "cAnnu", ""), True)
            SetValDataSource(pFormUID, "cAutres", GetSetting("NorneFen", "GenereDocs_LastParams", "cAutres", ""), True)
            SetValDataSource(pFormUID, "ContractID", GetSetting("NorneFen", "GenereDocs_LastParams", "ContractID", ""), True)

            SetValDataSource(pFormUID, "cModeleCon", GetSetting("NorneFen", "GenereDocs_LastParams", "cModeleCon", ""), False)

        Catch ex As Exception
            StatusBarSetText("NorneFen : LoadSettings : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                             5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' Creates one document for the period starting at DateNext of the contract in the current row
    ''' of TbContrats. It copies the contract's template quotation through XML into a new object of
    ''' the target type, then sets series, dates, contract link and period fields before adding it.
    ''' The result is "Ok", the DI error text when Add fails, a fixed message when the template is
    ''' missing, or the message of any exception. Each document is added on its own, outside any
    ''' transaction.
    ''' </summary>
    Public Function GenereDoc(ByRef TbContrats As SAPbobsCOM.Recordset, ByVal DateNext As Date, Optional ByVal DocPreEnregistre As Boolean = False) As String
        Dim DocDevis As SAPbobsCOM.Documents
        Dim DocFactur As SAPbobsCOM.Documents
        Dim Xdoc As New System.Xml.XmlDocument
        Dim objOperation As System.Reflection.PropertyInfo
        Dim TypeDoc As SAPbobsCOM.BoObjectTypes
        Dim SerieDoc As SAPbobsCOM.BoObjectTypes
        Dim Entr As Integer
        Dim FinPer As Date

        Try
            ' Trace at log level 4 with contract code, period start and draft flag.
            AddLog("GenereDoc(" & TbContrats.Fields.Item("Code").Value.ToString & "," & DateNext.ToString & "," & DocPreEnregistre.ToString & ")", 4)

            DocDevis = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
            Dim TbMUEvt As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            'On va calculer la date de deb de periode suivante
            Select Case TbContrats.Fields.Item("U_FrequUnite").Value.ToString
                ' FinPer is first the start of the following period, as NextPeriode computes it:
                ' "J" adds days, "S" adds weeks, "M" months, "A" years. For M with quantity 3 and
                ' a start on the 1st, it is the 1st three months later.
                Case "J"
                    FinPer = DateNext.AddDays(CType(TbContrats.Fields.Item("U_FrequQte").Value, Double))
                Case "S"
                    FinPer = DateNext.AddDays(CType(TbContrats.Fields.Item("U_FrequQte").Value, Double) * CType(7, Double))
                Case "M"
                    FinPer = DateNext.AddMonths(CType(TbContrats.Fields.Item("U_FrequQte").Value, Integer))
                Case "A"
                    FinPer = DateNext.AddYears(CType(TbContrats.Fields.Item("U_FrequQte").Value, Integer))
                ' Any other unit is treated as months, as in NextPeriode.
                Case Else
                    FinPer = DateNext.AddMonths(CType(TbContrats.Fields.Item("U_FrequQte").Value, Integer))
            End Select

            ' Makes FinPer the last day of the period, inclusive; in the example above, the last
            ' day of the third month.
            FinPer = FinPer.AddDays(-1)

            Dim JourEch As Date = DateNext

            ' Outside billing in arrears the document is dated on the generation day JourGen, in
            ' the start's month or, when that day has passed, in the next month. JourGen 10 and a
            ' start on the 15th gives the 10th of the next month; a start on the 5th gives the
            ' 10th of the same month. JourGen 31 in a 30-day month lands on the 1st of the next
            ' month, and the last step steps back to the 30th.
            If TbContrats.Fields.Item("U_MG2S_TermEchu").Value.ToString <> "Y" Then
                Dim JourGen As Integer = TbContrats.Fields.Item("U_JourGen").Value
                If JourEch.Day > JourGen Then JourEch = JourEch.AddMonths(1)
                JourEch = JourEch.AddDays(JourGen - JourEch.Day)
                If JourEch.Day < JourGen Then JourEch = JourEch.AddDays(-JourEch.Day)
            Else
                ' Billing in arrears: the document is dated on the last day of the period it
                ' covers.
                JourEch = FinPer
            End If

            ' Drafts are created as draft objects; the real target type is kept in SerieDoc and
            ' set later as DocObjectCode. This branch does not touch the type flags or series
            ' lists that Impression reads.
            If DocPreEnregistre Then
                TypeDoc = BoObjectTypes.oDrafts

                OnAGenereDesDocsPreEnregistres = True

                Select Case TbContrats.Fields.Item("U_TypeDoc").Value.ToString
                    Case "C"
                        SerieDoc = BoObjectTypes.oOrders
                    Case "L"
                        SerieDoc = BoObjectTypes.oDeliveryNotes
                    Case Else
                        SerieDoc = BoObjectTypes.oInvoices
                End Select
            Else
                Select Case TbContrats.Fields.Item("U_TypeDoc").Value.ToString
                    Case "C"
                        TypeDoc = BoObjectTypes.oOrders

                        OnAGenereDesBC = True

                        ' AddDistinct keeps one entry per series, in first-use order, so the first
                        ' contract handled decides the series Impression preselects.
                        ColSouchesBC.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)
                    Case "L"
                        TypeDoc = BoObjectTypes.oDeliveryNotes

                        OnAGenereDesBL = True

                        ColSouchesBL.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)
                    ' For invoices the series is checked first: the query lists ORTT dates with
                    ' Rate 1 whose Currency equals the series' EndStr. When it returns rows, one
                    ' of them must fall in the month and year of the document date JourEch.
                    Case Else

                        'Test de l'existence d'une période pour cette souche
                        TbMUEvt.DoQuery("SELECT RateDate " & _
                        "FROM ORTT INNER JOIN NNM1 ON ORTT.Currency=NNM1.EndStr " & _
                        "WHERE ORTT.Rate=1 AND NNM1.Series=" & StrClean(CStr(TbContrats.Fields.Item("U_Souche").Value), False))

                        ' No row at all means no check, and the invoice is generated.
                        If Not TbMUEvt.EoF Then
                            Dim TestOK As Boolean = False
                            Do While Not TbMUEvt.EoF
                                If Month(CDate(TbMUEvt.Fields.Item("RateDate").Value)) = Month(JourEch) AndAlso Year(CDate(TbMUEvt.Fields.Item("RateDate").Value)) = Year(JourEch) Then
                                    TestOK = True
                                End If
                                TbMUEvt.MoveNext()
                            Loop

                            ' The exception is caught at the end of this function, so its message
                            ' becomes the result shown in the matrix and no invoice is added. The
                            ' invoice flag and series are not recorded for this contract.
                            If Not TestOK Then
                                Throw New Exception("Facture hors période active pour cette souche")
                            End If
                        End If

                        TypeDoc = BoObjectTypes.oInvoices

                        OnAGenereDesFactures = True

                        ColSouchesFactures.AddDistinct(TbContrats.Fields.Item("U_Souche").Value)
                End Select
            End If

            ' The empty target object the template's XML is read into below.
            DocFactur = SBOcomp.GetBusinessObject(TypeDoc)

            ' Looks up the template quotation from U_NumDevis and the contract code; -1 means none
            ' was found. The type flag and series were recorded above, so they stay set even when
            ' this contract ends here.
            Entr = GetDocEntryDevisModele(TbContrats.Fields.Item("U_NumDevis").Value.ToString, _
                                          CInt(TbContrats.Fields.Item("Code").Value.ToString), "")

            If Entr = -1 Then Return "Devis modèle introuvable !"

            DocDevis.GetByKey(Entr)

            ' Export settings must be in place before GetAsXML; with XMLAsString True, GetAsXML
            ' returns the XML as a string, which is what InnerXml needs.
            SBOcomp.XmlExportType = 3
            SBOcomp.XMLAsString = True

            Xdoc.InnerXml = DocDevis.GetAsXML

            ' Replacing the Object node makes ReadXml build the target type instead of a
            ' quotation.
            Xdoc.SelectSingleNode("//Object").InnerText = TypeDoc

            ' Every property of IDocuments that has no setter is removed from the header row, so
            ' the XML read back holds only values the new document can accept. A removal that
            ' fails is logged at level 1 and the loop goes on.
            Dim arProp() As Reflection.PropertyInfo = System.Type.GetType("SAPbobsCOM.Documents,Interop.SAPbobsCOM", False, True).GetInterface("IDocuments").GetProperties
            For Each objOperation In arProp
                If Not objOperation.CanWrite Then
                    Try
                        If Xdoc.SelectSingleNode("/BOM/BO/Documents/row").SelectSingleNode("//" & objOperation.Name) IsNot Nothing Then
                            Xdoc.SelectSingleNode("/BOM/BO/Documents/row").RemoveChild(Xdoc.SelectSingleNode("//" & objOperation.Name))
                        End If
                    Catch ex As Exception
                        AddLog("NorneFen : Exception lors de la suppression de la propriété " & objOperation.Name & " de la branche /BOM/BO/Documents/row du XML du document : " & ex.Message & ex.StackTrace, 1)
                    End Try
                End If
            Next

            ' Same pruning for the line properties of IDocument_Lines.
            Dim arProp2() As Reflection.PropertyInfo = System.Type.GetType("SAPbobsCOM.Document_Lines,Interop.SAPbobsCOM", False, True).GetInterface("IDocument_Lines").GetProperties
            For Each objOperation In arProp2
                If Not objOperation.CanWrite Then
                    Try
                        If Xdoc.SelectSingleNode("/BOM/BO/Document_Lines/row").SelectSingleNode("//" & objOperation.Name) IsNot Nothing Then
                            Xdoc.SelectSingleNode("/BOM/BO/Document_Lines/row").RemoveChild(Xdoc.SelectSingleNode("//" & objOperation.Name))
                        End If

                    Catch ex As Exception
                        AddLog("NorneFen : Exception lors de la suppression de la propriété " & objOperation.Name & " de la branche /BOM/BO/Document_Lines/row du XML du document : " & ex.Message & ex.StackTrace, 1)
                    End Try
                End If
            Next

            ' These header values must come fresh on the new document: its number comes from the
            ' series, its due date is set below only for orders, and the other four fields are
            ' removed as well. RemoveChild is called on each without a presence test, so a missing
            ' node ends the function through the catch with the exception message as result.
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//DocumentSubType"))
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//DocNum"))
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//DocObjectCode"))
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//WareHouseUpdateType"))
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//NumberOfInstallments"))
            Xdoc.SelectSingleNode("//row").RemoveChild(Xdoc.SelectSingleNode("//DocDueDate"))

            ' Each line loses LineNum and LineStatus, so the new document numbers its own lines
            ' and does not take over the template's line status.
            For Each aL As System.Xml.XmlNode In Xdoc.SelectNodes("/BOM/BO/Document_Lines/row")
                If aL.SelectSingleNode("LineNum") IsNot Nothing Then aL.RemoveChild(aL.SelectSingleNode("LineNum"))
                If aL.SelectSingleNode("LineStatus") IsNot Nothing Then aL.RemoveChild(aL.SelectSingleNode("LineStatus"))
            Next

            ' Loads the pruned XML into the target object; from here on values are set on the
            ' object, not in the XML.
            DocFactur.Browser.ReadXml(Xdoc.OuterXml, 0)

            ' Series from the contract; it is set again below, where an empty or zero U_Souche
            ' falls back to the default series of the type.
            DocFactur.Series = CType(TbContrats.Fields.Item("U_Souche").Value, Integer)

            ' A draft has to know the document it stands for, otherwise it would not carry the
            ' type chosen from U_TypeDoc.
            If DocPreEnregistre Then
                DocFactur.DocObjectCode = SerieDoc
            End If

            ' Document and tax dates both take the computed date. Only orders get a due date,
            ' since the template's DocDueDate node was removed.
            DocFactur.DocDate = JourEch
            If TypeDoc = BoObjectTypes.oOrders Then
                DocFactur.DocDueDate = JourEch
            End If
            DocFactur.TaxDate = JourEch

            ' Links the document to the contract; Contrat_GetNextPeriodeDateDeb and
            ' Contrat_LoadDocs find the contract's documents through this field.
            DocFactur.UserFields.Fields.Item("U_IXVINOR_ContractID").Value = TbContrats.Fields.Item("ContractID").Value.ToString

            ' Resolves the series again: U_Souche when it holds a non-zero number, otherwise
            ' GetDefaultSerie for the target type.
            Dim NextSerieCM As Integer

            If TbContrats.Fields.Item("U_Souche").Value.ToString <> "" Then
                NextSerieCM = CType(TbContrats.Fields.Item("U_Souche").Value, Integer)
            Else
                NextSerieCM = 0
            End If

            If NextSerieCM = 0 Then
                DocFactur.Series = GetDefaultSerie(CType(TypeDoc, SAPbobsCOM.BoObjectTypes))
            Else
                DocFactur.Series = NextSerieCM
            End If

            ' Period start and end stored on the document; Contrat_LoadDocs and
            ' Contrat_GetNextPeriodeDateDeb read them back, so the next run skips this period.
            DocFactur.UserFields.Fields.Item("U_MG2S_DebPer").Value = DateNext
            DocFactur.UserFields.Fields.Item("U_MG2S_FinPer").Value = FinPer

            ' Renewal tracking is set only when the contract end is past U_IXVINOR_FINCTR and this
            ' document closes the period ending on endDate.
            If DocFactur.Add = 0 Then
                'PROVISOIRE 16072012 : On teste que la date de fin de période du document généré est égale à la date de fin du contrat pour positionner le suivi du renouvellement

                '22_08_2013 : 1322 : Si date de fin du document est supérieur à date de fin du contrat, c'est qu'on a généré une facture de régularisation.
                '                      Il convient donc de le faire uniquement sur la dernière période facturée.
                If TbContrats.Fields.Item("endDate").Value > TbContrats.Fields.Item("U_IXVINOR_FINCTR").Value Then
                    ' The update runs only for the document whose period ends exactly on endDate,
                    ' so a contract billed in several periods is marked once.
                    If FinPer = TbContrats.Fields.Item("endDate").Value Then
                        SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset).DoQuery("UPDATE OCTR SET U_IXVINOR_SUIVIREN='FO' WHERE ContractID=" & TbContrats.Fields.Item("ContractID").Value.ToString)
                    End If
                End If

                '--------------------------------
                GenereDoc = "Ok"
            Else
                ' Add failed: the DI error text becomes the result shown in the matrix; no renewal
                ' update runs.
                GenereDoc = SBOcomp.GetLastErrorDescription
            End If
        Catch ex As Exception
            StatusBarSetText("NorneFen : GenereDoc : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                                     5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            ' Exceptions are shown on the status bar and also returned, so the matrix row shows
            ' why no document exists.
            GenereDoc = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Start of the period after pDateDebPeriode. "S" with quantity 2 adds 14 days. Days and weeks
    ''' keep a fractional quantity, while months and years convert it to Integer with VB rounding to
    ''' even, so 1.5 becomes 2 and 2.5 becomes 2. An unknown unit counts as months.
    ''' </summary>
    Public Function NextPeriode(ByVal pDateDebPeriode As Date, ByVal pFrequUnite As String, ByVal pFrequQte As Double) As Date

        Select Case pFrequUnite
            Case "J"
                NextPeriode = pDateDebPeriode.AddDays(pFrequQte)
            Case "S"
                NextPeriode = pDateDebPeriode.AddDays(pFrequQte * 7)
            Case "M"
                NextPeriode = pDateDebPeriode.AddMonths(CType(pFrequQte, Integer))
            Case "A"
                NextPeriode = pDateDebPeriode.AddYears(CType(pFrequQte, Integer))
            Case Else
                NextPeriode = pDateDebPeriode.AddMonths(CType(pFrequQte, Integer))
        End Select

    End Function

    ''' <summary>
    ''' Shows the periods a contract's documents will cover, from pDateDeb to pDateFin cut with the
    ''' periodicity as NextPeriode steps it; the last period stops at pDateFin.
    ''' </summary>
    Public Sub AffichePeriodes(ByVal pDateDeb As Date, ByVal pDateFin As Date, ByVal pFrequUnite As String, ByVal pFrequQte As Double)
        Dim DebPer, FinPer As Date
        Dim Liste As String = ""
        Dim i As Integer = 0

        ' Without both dates or with no quantity there is nothing to cut (and no end to the loop).
        If pDateDeb = Nothing OrElse pDateFin = Nothing OrElse pFrequQte <= 0 Then
            SBOapp.MessageBox("Renseignez les dates de début et de fin du contrat et sa périodicité pour prévisualiser les périodes.")
            Exit Sub
        End If

        DebPer = pDateDeb
        While DebPer <= pDateFin
            ' Each period ends the day before the next start, cut back to pDateFin. A contract
            ' starting on the 1st, ending on the 15th of its third month and billed monthly shows
            ' a full first month, a full second month, then the 1st to the 15th.
            FinPer = NextPeriode(DebPer, pFrequUnite, pFrequQte).AddDays(-1)
            If FinPer > pDateFin Then FinPer = pDateFin
            i += 1
            Liste &= vbCrLf & "Période " & i.ToString & " : du " & Format(DebPer, "dd/MM/yyyy") & " au " & Format(FinPer, "dd/MM/yyyy")
            ' After a period cut back to pDateFin, the next start lies past pDateFin and the loop
            ' stops.
            DebPer = FinPer.AddDays(1)
        End While

        SBOapp.MessageBox("Périodes du contrat :" & Liste)
    End Sub

    ''' <summary>
    ''' Each non-cancelled event of nature 3 opens a row, in date order. Its end is the earliest
    ''' non-cancelled nature 4 event dated on the same day or later, or 31/12/2099 when there is
    ''' none. Two nature 3 events before a single nature 4 event therefore give two overlapping rows
    ''' with the same end.
    ''' </summary>
    Public Function Contrat_LoadGels(ByVal pContractID As String) As System.Data.DataTable
        'Retourne pour le contrat pContractID une DataTable contenant toutes les périodes gelées/figées sous la forme [Debut,Fin]
        'Remarque Limitation : si plusieurs périodes successives gelées, alors elles sont retournées séparément sous forme de plusieurs blocs. 

        Dim TbEvts As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim TbEvtsFin As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim dt As New System.Data.DataTable
        Dim r As DataRow


        dt.Columns.Add("Debut", GetType(System.DateTime))
        dt.Columns.Add("Fin", GetType(System.DateTime))

        TbEvts.DoQuery("SELECT U_Date1 FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID & " AND U_Nature=3 AND U_Annule<>'Y' ORDER BY U_Date1")
        Do While Not TbEvts.EoF

            r = dt.Rows.Add

            r("Debut") = TbEvts.Fields.Item("U_Date1").Value

            'Pour chaque période gelée identifiée, on recherche la date de fin
            TbEvtsFin.DoQuery("SELECT Min(U_Date1) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID _
                & " AND U_Nature=4 AND U_Annule<>'Y' AND U_Date1>='" & Date2SQL(CDate(TbEvts.Fields.Item("U_Date1").Value), False, False) & "'")

            ' MIN over no matching row still returns one row, whose empty date reads as
            ' 30/12/1899; both cases mean the freeze has no end yet.
            If TbEvtsFin.EoF OrElse TbEvtsFin.Fields.Item(0).Value = CDate("30/12/1899") Then
                r("Fin") = CDate("31/12/2099")
            Else
                'La période gelée a une fin.
                r("Fin") = TbEvtsFin.Fields.Item(0).Value
            End If

            TbEvts.MoveNext()
        Loop

        Return dt
    End Function

    ''' <summary>
    ''' True when a single freeze row begins on or before the period start and ends on or after the
    ''' period end. The #yyyy-MM-dd# form is the date literal DataTable.Select expects, so the
    ''' result does not depend on the regional date format.
    ''' </summary>
    Public Function Contrat_IsPeriodeTotallementGelée(ByVal pdtGels As System.Data.DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        Return pdtGels.Select("Debut<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0
    End Function

    ''' <summary>
    ''' With a freeze from the 10th to the 20th and a period from the 1st to the 31st, the first
    ''' test fails (start after the 1st), the second fails (end before the 31st) and the third
    ''' succeeds, so the period counts as partly frozen. A freeze ending exactly on the period start
    ''' fails the first test because its end must be strictly later. A freeze that covers the whole
    ''' period also passes the second test.
    ''' </summary>
    Public Function Contrat_IsPeriodePartiellementGelée(ByVal pdtGels As System.Data.DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        'La période du contrat est partiellement gelée si :
        '   - la date de début du contrat se trouve au milieu d'une période gelée.
        '   - la date de fin du contrat se trouve au milieu d'une période gelée.
        '   - une période gelée recouvre complètement la période du contrat.

        Return pdtGels.Select("Debut<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin>#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "#").Length > 0 OrElse _
                pdtGels.Select("Debut<=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "# AND Fin>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0 OrElse _
                pdtGels.Select("Debut>=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND Fin<#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#").Length > 0
    End Function

    ''' <summary>
    ''' Start of the next period to bill. The base is 01/01/1980, or, when a non-cancelled nature 3
    ''' event exists, the latest non-cancelled nature 4 date, through GetDate with 31/12/2099 as
    ''' fallback. When the latest billed period end is later than the base, the day after it wins.
    ''' TraiteContrat then raises the result to at least the contract start.
    ''' </summary>
    Public Function Contrat_GetNextPeriodeDateDeb(ByVal pContractID As String, ByVal pTableDoc As String, ByVal pPreEnr As Boolean) As DateTime
        '01/04/2015

        '------------------------
        'REMARQUE : Considère que le premier evt 1 lancé (activité relancée est valide). Cf. isMiseEnServiceAnnulée
        'REMARQUE IMPORTANTE : FIN réelle d'un contrat = MAX( Date de fin de facturation (Contrat Cadre) ; Date d'effet de resil enregistrée ) 

        Dim TbEvts As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim TbEvtsResia As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim Qry As String
        Dim NextPeriodeDateDeb As Date = CDate("01/01/1980")
        Dim MaxDateRésiationEffective As Date = CDate("01/01/1980")
        Dim MaxDateFinPeriodeFacturee As Date = CDate("01/01/1980")

        ' ORDR gives RDR1 and ODLN gives DLN1, the line tables joined below for their TargetType.
        Dim CodeTbDoc = pTableDoc.Substring(1, 3) & "1"    'pour table AR Invoice, code table = INV1

        'S'il y a déjà eu une résia puis réactivation, on doit prendre la date d'effet de la dernière réactivation pour prochaine période +1jour...
        'Donc non, on prend en compte uniquement le dernier evt 1 lancé ET actif. Les suivants (annulés) seront pris en compte par la date de fin de la DERNIERE période facturée
        TbEvts.DoQuery("SELECT MAX(U_Date1) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID & " AND U_Nature=3 AND U_Annule<>'Y'")

        If Not TbEvts.EoF AndAlso TbEvts.Fields.Item(0).Value > CDate("01/01/1980") Then

            TbEvtsResia.DoQuery("SELECT MAX(U_Date1) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID & " AND U_Nature=4 AND U_Annule<>'Y'")
            If TbEvts.EoF OrElse TbEvts.Fields.Item(0).Value < CDate("01/01/1980") Then
                MaxDateRésiationEffective = CDate("31/12/2099")
            Else
                MaxDateRésiationEffective = GetDate(TbEvtsResia.Fields.Item(0).Value, CDate("31/12/2099"))
            End If
        End If

        NextPeriodeDateDeb = MaxDateRésiationEffective

        '----------------------------------------------------------
        Qry = "SELECT MAX(Fin) FROM (" & _
            "SELECT MAX(U_MG2S_FinPer) AS Fin FROM " & pTableDoc & " T0 INNER JOIN " & CodeTbDoc & " T1 ON T1.DocEntry=T0.DocEntry WHERE U_IXVINOR_ContractID=" & pContractID & " AND CANCELED='N' AND ISNULL(TargetType,0)<>14"
        ' With drafts enabled, period ends of non-cancelled drafts that are not closed count as
        ' billed too.
        If pPreEnr Then Qry &= " UNION ALL " & _
            "SELECT MAX(U_MG2S_FinPer) AS Fin FROM ODRF WHERE U_IXVINOR_ContractID=" & pContractID & " AND CANCELED='N' and DocStatus<>'C' "

        ' The outer MAX merges the document and draft maxima through the derived table v into a
        ' single value.
        Qry &= ")v"

        TbEvts.DoQuery(Qry)

        '...pour ensuite comparer avec la date issue du calcul précédent (date de debut de la prochaine période, cf. MS sur réactivation.  
        If Not TbEvts.EoF Then
            MaxDateFinPeriodeFacturee = GetDate(TbEvts.Fields.Item(0).Value, #12/31/1899#)
        End If

        ' With no events the base stays 01/01/1980; if the last billed period ended on the last
        ' day of a month, the next period starts on the 1st of the following month.
        If MaxDateFinPeriodeFacturee > NextPeriodeDateDeb Then
            NextPeriodeDateDeb = MaxDateFinPeriodeFacturee.AddDays(1)
        End If

        '--------------------------------
        'Return la plus grande.
        Return NextPeriodeDateDeb
    End Function

    ''' <summary>
    ''' Unlike Contrat_GetNextPeriodeDateDeb, drafts are taken whatever their status and document
    ''' lines are not examined. TraiteContrat does not pass pMaxFinPeriode, so only the table is
    ''' used there.
    ''' </summary>
    Public Function Contrat_LoadDocs(ByVal pContractID As String, ByVal pTableDoc As String, ByVal pPreEnr As Boolean,
                                     Optional ByRef pMaxFinPeriode As DateTime = Nothing) As System.Data.DataTable
        'Retourne une DataTable avec la liste des periodes couvertes par un document non-annulé [DebutPeriode,FinPeriode]
        'Retourne par la même occasion la date de la fin de période la plus lointaine.
        '-------------------------

        Dim TbDocs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim Qry As String
        Dim dt As New System.Data.DataTable
        Dim dr As DataRow
        Dim MaxFinPeriode As Date = CDate("01/01/1980")

        dt.Columns.Add("DebutPeriode", GetType(System.DateTime))
        dt.Columns.Add("FinPeriode", GetType(System.DateTime))

        Qry = "SELECT U_MG2S_DebPer, U_MG2S_FinPer FROM " & pTableDoc & " WHERE U_IXVINOR_ContractID=" & pContractID & " AND CANCELED='N'"
        If pPreEnr Then Qry &= " Union all " & _
            "Select U_MG2S_DebPer, U_MG2S_FinPer FROM ODRF WHERE U_IXVINOR_ContractID=" & pContractID & " AND CANCELED='N'"
        TbDocs.DoQuery(Qry)

        Do While Not TbDocs.EoF
            dr = dt.Rows.Add
            dr("DebutPeriode") = TbDocs.Fields.Item("U_MG2S_DebPer").Value
            dr("FinPeriode") = TbDocs.Fields.Item("U_MG2S_FinPer").Value

            ' MaxFinPeriode starts at 01/01/1980 and keeps the latest period end seen; with no
            ' document it stays there.
            If dr("FinPeriode") > MaxFinPeriode Then MaxFinPeriode = dr("FinPeriode")

            TbDocs.MoveNext()
        Loop

        pMaxFinPeriode = MaxFinPeriode

        Return dt
    End Function

    ''' <summary>
    ''' True when one document covers the whole period, the same span or a wider one. A document
    ''' from the 1st to the 31st covers a period from the 1st to the 15th; the reverse does not.
    ''' </summary>
    Public Function Contrat_ExistsDoc(ByVal pdtDocs As System.Data.DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        Dim filtre As String = "DebutPeriode<=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND FinPeriode>=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#"
        MG2S_SBOClass.SBOTools.AddLog("NorneFen : Test existance doc " & filtre, 6)
        Return pdtDocs.Select(filtre).Length > 0
    End Function

    ''' <summary>
    ''' A document from the 1st to the 15th against a period from the 1st to the 31st ends inside
    ''' the period, so the result is True. A document lying entirely inside the period without
    ''' touching its first day or last day matches both clauses too. A document of exactly the same
    ''' span matches neither clause.
    ''' </summary>
    Public Function Contrat_ExistsDocPartiel(ByVal pdtDocs As System.Data.DataTable, ByVal pDateDebPeriode As Date, ByVal pDateFinPeriode As Date) As Boolean
        '30/06/2018 : On renvoit True si c'est Toute période qui recouvre en partie la période concernée. Si exacte ou Dans la période, alors false.
        Dim filtre As String = "(FinPeriode>=#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND FinPeriode<#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#)" &
            "  OR (DebutPeriode>#" & Format(pDateDebPeriode, "yyyy-MM-dd") & "# AND DebutPeriode<=#" & Format(pDateFinPeriode, "yyyy-MM-dd") & "#)"
        MG2S_SBOClass.SBOTools.AddLog("NorneFen : Test existance doc periode partielle " & filtre, 6)
        Return pdtDocs.Select(filtre).Length > 0
    End Function

    ''' <summary>
    ''' Looks at the commissioning event (nature 1) with the highest numeric Code and returns True
    ''' when it is cancelled. Without any such event it falls back to nature 2 events and also
    ''' reports their date through pDateTrfSiPasMES. With no event of either nature the result is
    ''' False and the date stays 1/1/1899.
    ''' </summary>
    Public Function Contrat_IsMiseEnServiceAnnulée(ByVal pContractID As String, ByRef pDateTrfSiPasMES As DateTime) As Boolean
        'Test si dernier evt1 Mise En Service est annule.
        'Si pas d'enregistrement de MES puis remisé en etat de facturation => true (donc on prend Etat de Facturation) 
        '-----------------------------------------------

        Dim TbEvt As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim Qry As String
        pDateTrfSiPasMES = #1/1/1899#

        ' ISNULL turns the empty MAX into -1, so the query returns a row even for a contract
        ' without events.
        TbEvt.DoQuery("SELECT ISNULL(Max(Cast(Code as Int)),-1) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID & " AND U_Nature=1")
        If TbEvt.EoF Then Return False

        If TbEvt.Fields.Item(0).Value = -1 Then
            'Pas d'enregistrement de MES, donc on vérifie si on a un enr de remisage.
            TbEvt.DoQuery("SELECT TOP 1 U_Annule, U_Date1 FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=" & pContractID & " AND U_Nature=2 ORDER BY U_Annule, CAST(Code AS INT)")
            If TbEvt.EoF Then Return False

            pDateTrfSiPasMES = TbEvt.Fields.Item("U_Date1").Value
            Return TbEvt.Fields.Item("U_Annule").Value = "Y"
        Else
            Qry = "SELECT U_Annule FROM [@IXVINOR_NorneFen_EvtCS] WHERE Code=" & TbEvt.Fields.Item(0).Value.ToString
        End If

        TbEvt.DoQuery(Qry)
        ' Reads U_Annule of that latest nature 1 event; anything other than "Y" means the
        ' commissioning stands.
        Return TbEvt.Fields.Item(0).Value = "Y"
    End Function

    ''' <summary>
    ''' Validates the filters, builds the contract query from them, runs the chosen engine for each
    ''' contract while moving a progress bar, then shows collected alerts. Unless previewing, it
    ''' opens the print form preset by Impression.
    ''' </summary>
    Public Sub Genere(ByVal pFormUID As String, Optional ByVal pPrevisu As Boolean = False)

        'Cette procédure de génération est totalement hors transaction, ce qui signifie que sous tous les cas de figure les
        'documents qui auront été générés un par un seront en base.

        Dim Qry As String
        Dim Tb As SAPbobsCOM.Recordset
        Dim TbWAitByMode As SAPbobsCOM.Recordset

        Dim MaMatrix As SAPbouiCOM.Matrix
        Dim PB As SAPbouiCOM.ProgressBar = Nothing
        Dim CM As SAPbouiCOM.ComboBox

        Dim AlerteTxt, AlerteDate As String
        Dim Msg As String = ""

        Try
            ' Flags and series lists are reset before anything else, because GenereDoc adds to the
            ' lists without creating them and Impression reads them after the loop.
            OnAGenereDesFactures = False
            OnAGenereDesBL = False
            OnAGenereDesBC = False

            ColSouchesBC = New MG2S_ClassLib.MG2SCollectionArrayList
            ColSouchesBL = New MG2S_ClassLib.MG2SCollectionArrayList
            ColSouchesFactures = New MG2S_ClassLib.MG2SCollectionArrayList

            ' At least one upper date is required; TraiteContrat takes DateAu, or DateDocAu when
            ' it is empty, as the limit for alerts and periods.
            If GetValEditText(pFormUID, "DateAu").Trim = "" And GetValEditText(pFormUID, "DateDocAu").Trim = "" Then
                SBOforms.Item(pFormUID).ActiveItem = "DateAu"
                SBOapp.MessageBox("Vous devez au minimum indiquer soit une date de fin de période, soit une date de fin de pièce à générer.")
                Exit Sub
            End If

            If Not (GetValCheckBox(pFormUID, "cCdes") Or GetValCheckBox(pFormUID, "cLivr") Or GetValCheckBox(pFormUID, "cFact")) Then
                SBOapp.MessageBox("Vous devez indiquer au moins un type de document à générer. (Commande, Livraison, Facture)")
                Exit Sub
            End If

            MaMatrix = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            ' Earlier results are cleared; TraiteContrat adds one row per period through the
            ' form's user data sources.
            MaMatrix.Clear()

            Tb = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            TbWAitByMode = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

            ' Contracts need a template quotation number, a service type other than W and a status
            ' of A or T; LEFT JOIN adds the contract's service fields, matched on Code =
            ' ContractID.
            Qry = "SELECT * FROM OCTR LEFT JOIN [@IXVINOR_CONTRATSERVICE] ON Code=ContractID " &
                "WHERE U_NumDevis<>'' AND U_NumDevis IS NOT NULL AND SrvcType<>'W' AND Status in('A','T') "
            If GetValEditText(pFormUID, "DateDu").Trim <> "" Then
                ' Overlap test: a contract passes when its end, taken from TermDate when set and
                ' from EndDate otherwise, is not before the lower date and its start is not after
                ' the upper date.
                Qry &= " AND (case when TermDate >'19000101' then termDate else EndDate end)>='" & StrClean(GetValEditText(pFormUID, "DateDu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "DateAu").Trim <> "" Then
                Qry &= " AND StartDate<='" & StrClean(GetValEditText(pFormUID, "DateAu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "DateDocAu").Trim <> "" Then
                Qry &= " AND StartDate<='" & StrClean(GetValEditText(pFormUID, "DateDocAu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "DateDocDu").Trim <> "" Then
                Qry &= " AND (case when TermDate >'19000101' then termDate else EndDate end)>='" & StrClean(GetValEditText(pFormUID, "DateDocDu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "ClientDu").Trim <> "" Then
                Qry &= " AND CstmrCode>='" & StrClean(GetValEditText(pFormUID, "ClientDu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "ClientAu").Trim <> "" Then
                Qry &= " AND CstmrCode<='" & StrClean(GetValEditText(pFormUID, "ClientAu"), False) & "' "
            End If
            If GetValEditText(pFormUID, "ContractID").Trim <> "" Then
                Qry &= " AND ContractID='" & StrClean(GetValEditText(pFormUID, "ContractID"), False) & "' "
            End If
            ' The IN list takes one letter per checked type. With orders and deliveries checked,
            ' the text "'C','L'," loses its trailing comma and becomes IN ('C','L'). The test
            ' after it leaves out invoice contracts flagged with an incomplete file.
            Qry &= " AND U_TypeDoc IN ("
            If GetValCheckBox(pFormUID, "cCdes") Then Qry &= "'C',"
            If GetValCheckBox(pFormUID, "cLivr") Then Qry &= "'L',"
            If GetValCheckBox(pFormUID, "cFact") Then Qry &= "'F'"
            If Qry.EndsWith(",") Then Qry = Left(Qry, Qry.Length - 1)
            Qry &= ") AND (U_TypeDoc<>'F' OR U_DOS_INCOMPLET<>'Y') "

            ' Frequency filter: each checked box adds its case followed by " OR ", and the last
            ' one is stripped. With monthly and yearly checked it gives AND ((U_FrequUnite='M' AND
            ' U_FrequQte=1) OR (U_FrequUnite='A' AND U_FrequQte=1)). With none checked the empty "
            ' AND ()" is removed, so every frequency passes.
            Qry &= " AND ("
            If GetValCheckBox(pFormUID, "cMensu") Then Qry &= "(U_FrequUnite='M' AND U_FrequQte=1) OR "
            If GetValCheckBox(pFormUID, "cTrime") Then Qry &= "(U_FrequUnite='M' AND U_FrequQte=3) OR "
            If GetValCheckBox(pFormUID, "cSemes") Then Qry &= "(U_FrequUnite='M' AND U_FrequQte=6) OR "
            If GetValCheckBox(pFormUID, "cAnnu") Then Qry &= "(U_FrequUnite='A' AND U_FrequQte=1) OR "
            If GetValCheckBox(pFormUID, "cAutres") Then Qry &= "NOT ((U_FrequUnite='M' AND U_FrequQte=1) OR (U_FrequUnite='M' AND U_FrequQte=3) OR (U_FrequUnite='M' AND U_FrequQte=6) OR (U_FrequUnite='A' AND U_FrequQte=1))"
            If Qry.EndsWith(" OR ") Then Qry = Left(Qry, Qry.Length - " OR ".Length)
            Qry &= ")"
            If Qry.EndsWith(" AND ()") Then Qry = Left(Qry, Qry.Length - " AND ()".Length)

            ' The template filter applies only to a real template name; "" and "(tous)" mean all
            ' templates.
            CM = CType(SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox)
            If Not CM.Selected Is Nothing Then
                If CM.Selected.Value <> "" And CM.Selected.Value <> "(tous)" Then
                    Qry &= " AND CntrcTmplt='" & StrClean(CM.Selected.Value, False) & "'"
                End If
            End If

            ' ListeEntiers rebuilds the group list from parsed integers, so a value that is not a
            ' whole number raises an exception and ends Genere.
            If GetValDataSource(pFormUID, "GrpClients", True) <> "" Then
                Qry &= " And CstmrCode in (Select CardCode from OCRD where GroupCode in (" & ListeEntiers(GetValDataSource(pFormUID, "GrpClients", True)) & "))"
            End If

            If GetValDataSource(pFormUID, "CarClients", True) <> "" Then
                ' With CarClients "3, 7" this adds: CstmrCode in (Select CardCode from OCRD Where
                ' 1=0 or QryGroup3='Y' or QryGroup7='Y' ), so a customer with any one of the
                ' chosen properties passes.
                Qry &= " And CstmrCode in (Select CardCode from OCRD Where 1=0 " 'Permet de lancer les ou's suivant sans avoir de 'where'. Attention : ne pas déplacer car utilisation du premier OR
                Dim QrySuivantGroupe As String = GetValDataSource(pFormUID, "CarClients", True)

                For Each s As String In QrySuivantGroupe.Split(CType(",", Char))
                    Qry &= " or QryGroup" & Integer.Parse(s.Trim).ToString & "='Y' "
                Next

                Qry &= ")"
            End If

            AddLog("Liste des contrats pour lesquels générer des docs : " & Qry, 5)

            Tb.DoQuery(Qry)

            ' The bar's maximum is the number of contracts found, and it moves by one per
            ' contract.
            PB = SBOapp.StatusBar.CreateProgressBar("Génération des documents en cours...", Tb.RecordCount, False)
            PB.Value = 0

            ' bGenererS goes to the same handler as bGenerer; it is enabled once a query has found
            ' contracts.
            If Not Tb.EoF Then SBOforms.Item(pFormUID).Items.Item("bGenererS").Enabled = True

            Dim chr As DateTime = Now
            Dim sMoteur As String = CType(SBOforms.Item(pFormUID).Items.Item("cMoteur").Specific, SAPbouiCOM.ComboBox).Value

            ' Once a progress update fails with [66000-88], updates stop for the rest of the run;
            ' any other failure is ignored for that contract only.
            Dim DejaTrouveErreurProgressBar As Boolean = False
            Do While Not Tb.EoF
                '----------------------
                Try
                    If Not DejaTrouveErreurProgressBar Then PB.Value += 1
                Catch ex As Exception
                    If ex.Message.Contains("[66000-88]") Then DejaTrouveErreurProgressBar = True
                End Try

                '----------------------


                AlerteTxt = GetStr(Tb.Fields.Item("U_AlerteTxt").Value, False).Trim
                ' AlerteDate travels as text; when the field is empty GetDate falls back to
                ' 31/12/1899, which TraiteContrat treats as no alert date.
                AlerteDate = GetDate(Tb.Fields.Item("U_AlerteDate").Value, #12/31/1899#)

                ' Every engine name leads to TraiteContrat. A value outside V1 to V5 handles no
                ' contract, though the loop still runs to the end.
                Select Case sMoteur
                    Case "V1"
                        oldoldTraiteContrat(pFormUID, Tb.Fields.Item("Code").Value, Tb.Fields.Item("CstmrCode").Value, Tb.Fields.Item("CstmrName").Value, SBOTools.GetInstallLocationContrat(CType(Tb.Fields.Item("Code").Value.ToString, Integer)), Tb.Fields.Item("Descriptio").Value, Tb.Fields.Item("U_TypeDoc").Value, Tb.Fields.Item("StartDate").Value, Tb.Fields.Item("EndDate").Value, Tb.Fields.Item("TermDate").Value, Tb.Fields.Item("U_FrequQte").Value, Tb.Fields.Item("U_FrequUnite").Value, Tb.Fields.Item("U_JourGen").Value, Tb.Fields.Item("U_NumDevis").Value, (Tb.Fields.Item("U_MG2S_TermEchu").Value.ToString = "Y"), pPrevisu, Tb, AlerteDate, AlerteTxt, Msg)
                    Case "V2"
                        oldTraiteContrat(pFormUID, Tb.Fields.Item("Code").Value, Tb.Fields.Item("CstmrCode").Value, Tb.Fields.Item("CstmrName").Value, SBOTools.GetInstallLocationContrat(CType(Tb.Fields.Item("Code").Value.ToString, Integer)), Tb.Fields.Item("Descriptio").Value, Tb.Fields.Item("U_TypeDoc").Value, Tb.Fields.Item("StartDate").Value, Tb.Fields.Item("EndDate").Value, Tb.Fields.Item("TermDate").Value, Tb.Fields.Item("U_FrequQte").Value, Tb.Fields.Item("U_FrequUnite").Value, Tb.Fields.Item("U_JourGen").Value, Tb.Fields.Item("U_NumDevis").Value, (Tb.Fields.Item("U_MG2S_TermEchu").Value.ToString = "Y"), pPrevisu, Tb, AlerteDate, AlerteTxt, Msg)
                    Case "V3"
                        TraiteContrat_V3(pFormUID, Tb.Fields.Item("Code").Value, Tb.Fields.Item("CstmrCode").Value, Tb.Fields.Item("CstmrName").Value, SBOTools.GetInstallLocationContrat(CType(Tb.Fields.Item("Code").Value.ToString, Integer)), Tb.Fields.Item("Descriptio").Value, Tb.Fields.Item("U_TypeDoc").Value, Tb.Fields.Item("StartDate").Value, Tb.Fields.Item("EndDate").Value, Tb.Fields.Item("TermDate").Value, Tb.Fields.Item("U_FrequQte").Value, Tb.Fields.Item("U_FrequUnite").Value, Tb.Fields.Item("U_JourGen").Value, Tb.Fields.Item("U_NumDevis").Value, (Tb.Fields.Item("U_MG2S_TermEchu").Value.ToString = "Y"), pPrevisu, Tb, AlerteDate, AlerteTxt, Msg)
                    Case "V4"
                        TraiteContrat_V4(pFormUID, Tb.Fields.Item("Code").Value, Tb.Fields.Item("CstmrCode").Value, Tb.Fields.Item("CstmrName").Value, SBOTools.GetInstallLocationContrat(CType(Tb.Fields.Item("Code").Value.ToString, Integer)), Tb.Fields.Item("Descriptio").Value, Tb.Fields.Item("U_TypeDoc").Value, Tb.Fields.Item("StartDate").Value, Tb.Fields.Item("EndDate").Value, Tb.Fields.Item("TermDate").Value, Tb.Fields.Item("U_FrequQte").Value, Tb.Fields.Item("U_FrequUnite").Value, Tb.Fields.Item("U_JourGen").Value, Tb.Fields.Item("U_NumDevis").Value, (Tb.Fields.Item("U_MG2S_TermEchu").Value.ToString = "Y"), pPrevisu, Tb, AlerteDate, AlerteTxt, Msg)
                    Case "V5"
                        TraiteContrat(pFormUID, Tb.Fields.Item("Code").Value, Tb.Fields.Item("CstmrCode").Value, Tb.Fields.Item("CstmrName").Value, SBOTools.GetInstallLocationContrat(CType(Tb.Fields.Item("Code").Value.ToString, Integer)), Tb.Fields.Item("Descriptio").Value, Tb.Fields.Item("U_TypeDoc").Value, Tb.Fields.Item("StartDate").Value, Tb.Fields.Item("EndDate").Value, Tb.Fields.Item("TermDate").Value, Tb.Fields.Item("U_FrequQte").Value, Tb.Fields.Item("U_FrequUnite").Value, Tb.Fields.Item("U_JourGen").Value, Tb.Fields.Item("U_NumDevis").Value, (Tb.Fields.Item("U_MG2S_TermEchu").Value.ToString = "Y"), pPrevisu, Tb, AlerteDate, AlerteTxt, Msg)
                End Select

                Tb.MoveNext()
            Loop

            Dim chr2 As DateTime = Now

            ' Logs at level 5 the engine, elapsed seconds and number of matrix rows.
            AddLog("Genere avec moteur " & sMoteur & " : " & DateDiff(DateInterval.Second, chr, chr2).ToString & " secs ; " & MaMatrix.RowCount.ToString & " lignes", 5)

            If Msg <> "" Then
                SetMessageBox(Msg, "Alertes de génération")
            End If

            ' Preview creates nothing, so there is nothing to print.
            If Not pPrevisu Then
                Impression(pFormUID)
            End If

            ' The bar is stopped here on the normal path and in the catch below on failure; a
            ' failing Stop is ignored.
            Try
                PB.Stop()
            Catch ex As Exception
            End Try

            SBOapp.MessageBox("Traitements terminés.")
        Catch ex As Exception
            Try
                If PB IsNot Nothing Then PB.Stop()
            Catch ex2 As Exception
            End Try
            StatusBarSetText("NorneFen : Genere : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                                         5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
            SBOforms.Item(pFormUID).Freeze(False)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the chosen property codes, looks up their names in OCQG, and stores names in
    ''' CarNames and codes in CarClients, which Genere turns into the QryGroup filter. An empty or
    ''' cancelled choice leaves CarClients empty and shows "(Toutes)". Names joined by line breaks
    ''' longer than 250 characters are cut to 247 plus "...", so a 260-character list shows exactly
    ''' 250.
    ''' </summary>
    Private Sub FrmSelect_SelectCompleted(ParentFormUid As String, Colselected As Collection) Handles FrmSelect.SelectCompleted

        Dim Qry As String
        Dim Sname As String = ""
        Dim Scode As String = ""

        If Not Colselected Is Nothing Then
            Qry = "Select GroupName, GroupCode from OCQG where GroupCode in "

            For Each s As String In Colselected
                ' Codes are joined with ", ", as ListeEntiers and the split in Genere expect.
                If Scode <> "" Then
                    Scode &= ", "
                End If
                Scode &= s
            Next

            If Scode <> "" Then
                Dim TbGr As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                TbGr.DoQuery(Qry & "(" & ListeEntiers(Scode) & " )")

                Do While Not TbGr.EoF
                    If Sname <> "" Then
                        Sname &= vbNewLine
                    End If
                    Sname &= TbGr.Fields.Item(0).Value.ToString
                    TbGr.MoveNext()
                Loop

            End If
        End If

        If Sname = "" Then
            Sname = "(Toutes)"
        End If

        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarNames").ValueEx = IIf(Len(Sname) > 250, Left(Sname, 247) & "...", Sname)
        SBOforms.Item(ParentFormUid).DataSources.UserDataSources.Item("CarClients").ValueEx = Scode
    End Sub

    ''' <summary>
    ''' Parses each comma-separated item as an Integer and joins them again with ", ": " 3,07 "
    ''' becomes "3, 7". An empty item makes Integer.Parse throw, so callers only pass non-empty
    ''' lists.
    ''' </summary>
    Private Function ListeEntiers(ByVal pListe As String) As String
        Dim Res As String = ""
        For Each s As String In pListe.Split(","c)
            If Res <> "" Then Res &= ", "
            Res &= Integer.Parse(s.Trim).ToString
        Next
        Return Res
    End Function


    ''' <summary>
    ''' Opens the generation form with the last settings used. The menu passes False; the flag is
    ''' not read.
    ''' </summary>
    Public Sub GenereDocs_Load(ByVal pPrevisu As Boolean)
        Dim ParsedXml As New Xml.XmlDocument
        Try
            ' A new UID for every opening, so a form already open keeps its own items and data
            ' sources.
            Dim pFormUID As String = "MG2S_GenDoc" & MG2S_GenDoc_Count.ToString : MG2S_GenDoc_Count += 1

            ParsedXml.Load(AppPath & "frmGenDoc.srf")
            ' The image paths stored in the form file are pointed at AppPath before the XML is
            ' loaded.
            ParsedXml.InnerXml = ParsedXml.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
            ' The form UID has to be in the XML before LoadBatchActions, since the form is then
            ' reached through SBOforms by this UID.
            ParsedXml.SelectSingleNode("/Application/forms/action/form/@uid").Value = pFormUID

            FormXMLLoadSettings("NorneFen", ParsedXml, True, False, "")
            SBOapp.LoadBatchActions(ParsedXml.InnerXml)

            With SBOforms.Item(pFormUID)
                ' "(tous)" comes first, ahead of the template names read from OCTT, and Genere
                ' reads it as no template filter.
                CType(.Items.Item("cModeleCon").Specific, SAPbouiCOM.ComboBox).ValidValues.Add("(tous)", "(tous)")
                UI.ComboBox.LoadValidValuesByXML(pFormUID, "cModeleCon", "SELECT TmpltName FROM OCTT", True)

                ' The engines Genere can run; V5 is the current one.
                For Each sMoteur As String In New String() {"V1", "V2", "V3", "V4", "V5"}
                    CType(.Items.Item("cMoteur").Specific, SAPbouiCOM.ComboBox).ValidValues.Add(sMoteur, "Moteur " & sMoteur)
                Next

                .DataSources.UserDataSources.Item("CarNames").ValueEx = "(Toutes)"

                ' Restores the saved filters only after both combos have their lists.
                LoadSettings(pFormUID)

                If GetValDataSource(pFormUID, "cModeleCon", False) = "" Then SetValDataSource(pFormUID, "cModeleCon", "(tous)", False)
                ' The engine choice is not among the saved settings; each opening starts on V5.
                SetValDataSource(pFormUID, "Moteur", "V5", True)
            End With

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : GenereDocs_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Routes the form's buttons, the customer pickers, the link arrows of the matrix, the resize and
    ''' the selection of customer properties.
    ''' </summary>
    Public Sub GenereDocs_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Try
            Select Case pEvent.EventType
                Case SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED
                    Select Case pEvent.ItemUID
                        Case "bPrevisu" : Previsu_Click(pFormUID)
                        Case "bGenerer", "bGenererS" : bGenerer_Click(pFormUID)
                        Case "bSelCaract"
                            ' The selection window gets the parent form UID, which it passes back
                            ' to FrmSelect_SelectCompleted. Its key column is the aliased
                            ' GroupCode, so the selection returns numeric group codes that
                            ' ListeEntiers can parse.
                            FrmSelect = New MG2S_SBOClass.frmSelect(pFormUID, True, "")
                            FrmSelect.KeyColumn = "Caractéristique No"
                            FrmSelect.title = "Sélection de caractéristique(s)"
                            FrmSelect.SQL_Select(True, Nothing) = "select GroupCode 'Caractéristique No',GroupName 'Nom'  from OCQG "
                    End Select
                ' The choice of customers for ClientDu and ClientAu goes through ChooseFromList,
                ' which copies the picked code into the field's data source.
                Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                    ChooseFromList(pFormUID, pEvent)
                Case SAPbouiCOM.BoEventTypes.et_MATRIX_LINK_PRESSED
                    If pEvent.ItemUID = "Matrix" Then mcDevisMod_LinkPressed(pFormUID, pEvent)
                Case SAPbouiCOM.BoEventTypes.et_FORM_RESIZE
                    GenereDocs_FormResize(pFormUID)
            End Select
        Catch ex As Exception
            SetStatusBarMessage("NorneFen : GenereDocs_ItemEvent : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        End Try
    End Sub

    ''' <summary>
    ''' Engine V5. Lists in the matrix the contract's periods from its next period start up to the
    ''' period end (DateAu) and the document date (DateDocAu) asked, leaving out the frozen periods and
    ''' those a document already covers; unless previewing, generates the document of each one and
    ''' shows its result. The contract's alert is added to pMsg once its date is within the generation.
    ''' </summary>
    Public Sub TraiteContrat(ByVal pFormUID As String, ByVal pContractID As Object, ByVal pCardCode As Object, ByVal pCardName As Object, ByVal pInstallLocation As Object, ByVal pDescription As Object, ByVal pTypeDoc As Object, ByVal pStartDate As Object, ByVal pEndDate As Object, ByVal pTermDate As Object, ByVal pFrequQte As Object, ByVal pFrequUnite As Object, ByVal pJourGen As Object, ByVal pNumDevis As Object, ByVal pTermeEchu As Boolean, ByVal pPrevisu As Boolean, ByVal pTb As SAPbobsCOM.Recordset, ByVal pAlerteDate As String, ByVal pAlerteTxt As String, ByRef pMsg As String)
        Try
            Dim MaMatrix As SAPbouiCOM.Matrix = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            Dim oUDS As SAPbouiCOM.UserDataSources = SBOforms.Item(pFormUID).DataSources.UserDataSources
            Dim DateAu As String = GetValEditText(pFormUID, "DateAu").Trim
            Dim DateDocAu As String = GetValEditText(pFormUID, "DateDocAu").Trim
            Dim PreEnr As Boolean = GetValCheckBox(pFormUID, "oPre")
            Dim TableDoc As String
            Dim DateTrf As DateTime
            Dim Res As String

            ' The table matches the type GenereDoc creates for the same letter, so existing
            ' documents are searched where new ones will be added.
            Select Case pTypeDoc.ToString
                Case "C"
                    TableDoc = "ORDR"
                Case "L"
                    TableDoc = "ODLN"
                Case Else
                    TableDoc = "OINV"
            End Select

            ' Example: with DateAu empty and DateDocAu set, an alert dated before DateDocAu is
            ' reported. An alert date of 31/12/1899 or earlier means no date, and the alert is
            ' skipped.
            Dim DateLimite As Date = DStr2Date(IIf(DateAu <> "", DateAu, DateDocAu))
            If pAlerteTxt <> "" AndAlso CDate(pAlerteDate) > #12/31/1899# AndAlso CDate(pAlerteDate) <= DateLimite Then
                pMsg &= "Contrat " & pContractID.ToString & " (" & pCardName.ToString & ") : " & pAlerteTxt & " (" & pAlerteDate & ")" & vbNewLine
            End If

            ' A contract whose commissioning was cancelled is not billed.
            If Contrat_IsMiseEnServiceAnnulée(pContractID.ToString, DateTrf) Then Exit Sub

            ' Loaded once per contract. Documents added in the loop are not put into dtDocs, but
            ' the loop moves forward and never tests a period twice.
            Dim dtGels As System.Data.DataTable = Contrat_LoadGels(pContractID.ToString)
            Dim dtDocs As System.Data.DataTable = Contrat_LoadDocs(pContractID.ToString, TableDoc, PreEnr)

            ' Billing resumes at the first period not covered, but never before the contract
            ' start.
            Dim DateDeb As Date = Contrat_GetNextPeriodeDateDeb(pContractID.ToString, TableDoc, PreEnr)
            If DateDeb < CDate(pStartDate) Then DateDeb = CDate(pStartDate)

            ' The contract ends on its termination date when it has one, as Genere selects it.
            Dim DateFinContrat As Date = CDate(pEndDate)
            ' An empty termination date reads as a date at or before 1/1/1900, so EndDate stays
            ' the end.
            If CDate(pTermDate) > #1/1/1900# Then DateFinContrat = CDate(pTermDate)

            ' Example: a monthly contract starting on the 1st, no documents, DateAu on the 10th of
            ' its third month: three periods are listed, the third one because it starts before
            ' DateAu even though it ends later. Only the start is compared with the contract end,
            ' so the last period may run past it.
            Do While DateDeb <= DateFinContrat
                If DateAu <> "" AndAlso DateDeb > DStr2Date(DateAu) Then Exit Do

                Dim DateSuiv As Date = NextPeriode(DateDeb, pFrequUnite.ToString, CDbl(pFrequQte))
                ' Without a frequency the periods do not move on.
                If DateSuiv <= DateDeb Then Exit Do
                Dim DateFin As Date = DateSuiv.AddDays(-1)
                ' Same rule as GenereDoc, so the date shown in preview is the one the document
                ' will receive.
                Dim DateDoc As Date = DatePiece(DateDeb, DateFin, CInt(pJourGen), pTermeEchu)
                ' Periods whose document date would be past DateDocAu end the contract, since
                ' later periods only have later dates.
                If DateDocAu <> "" AndAlso DateDoc > DStr2Date(DateDocAu) Then Exit Do

                ' Frozen periods, fully or partly, and periods a document already covers, fully or
                ' partly, are neither generated nor shown.
                If Not (Contrat_IsPeriodeTotallementGelée(dtGels, DateDeb, DateFin) OrElse Contrat_IsPeriodePartiellementGelée(dtGels, DateDeb, DateFin) _
                        OrElse Contrat_ExistsDoc(dtDocs, DateDeb, DateFin) OrElse Contrat_ExistsDocPartiel(dtDocs, DateDeb, DateFin)) Then

                    Res = ""
                    ' In preview the result column stays empty.
                    If Not pPrevisu Then Res = GenereDoc(pTb, DateDeb, PreEnr)

                    ' The matrix columns are bound to these user data sources and AddRow copies
                    ' their current values into the new row, so every value has to be set before
                    ' AddRow.
                    oUDS.Item("mContrat").ValueEx = pContractID.ToString
                    oUDS.Item("mClient").ValueEx = pCardCode.ToString
                    oUDS.Item("mNomCli").ValueEx = pCardName.ToString
                    oUDS.Item("mChantier").ValueEx = GetStr(pInstallLocation, False)
                    oUDS.Item("mDescr").ValueEx = pDescription.ToString
                    oUDS.Item("mTypeDoc").ValueEx = pTypeDoc.ToString
                    oUDS.Item("mDevis").ValueEx = pNumDevis.ToString
                    oUDS.Item("mDebPer").ValueEx = Date2SQL(DateDeb, False, False)
                    oUDS.Item("mFinPer").ValueEx = Date2SQL(DateFin, False, False)
                    oUDS.Item("mDateDoc").ValueEx = Date2SQL(DateDoc, False, False)
                    oUDS.Item("mResultat").ValueEx = Res
                    MaMatrix.AddRow()
                End If

                ' The next period starts the day after DateFin, since DateSuiv is DateFin plus one
                ' day.
                DateDeb = DateSuiv
            Loop

        Catch ex As Exception
            StatusBarSetText("NorneFen : TraiteContrat : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", _
                             5, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    ''' <summary>
    ''' The date of a period's document, as GenereDoc dates it: the generation day of the month
    ''' that follows the start, or the period end for a term billed in arrears.
    ''' </summary>
    Private Function DatePiece(ByVal pDateDeb As Date, ByVal pDateFin As Date, ByVal pJourGen As Integer, ByVal pTermeEchu As Boolean) As Date
        ' Billing in arrears: the document carries the period end.
        If pTermeEchu Then Return pDateFin

        Dim JourEch As Date = pDateDeb
        ' Example with JourGen 28 and a start on the 30th: the next month's 30th, then 2 days
        ' back, gives the 28th of the next month. When the target day is missing from that month,
        ' AddDays overshoots into the month after and the last step brings the date back to the
        ' month's last day.
        If JourEch.Day > pJourGen Then JourEch = JourEch.AddMonths(1)
        JourEch = JourEch.AddDays(pJourGen - JourEch.Day)
        If JourEch.Day < pJourGen Then JourEch = JourEch.AddDays(-JourEch.Day)
        Return JourEch
    End Function

    ''' <summary>
    ''' Engines V1 to V4 run the current engine.
    ''' </summary>
    Public Sub TraiteContrat_V3(ByVal pFormUID As String, ByVal pContractID As Object, ByVal pCardCode As Object, ByVal pCardName As Object, ByVal pInstallLocation As Object, ByVal pDescription As Object, ByVal pTypeDoc As Object, ByVal pStartDate As Object, ByVal pEndDate As Object, ByVal pTermDate As Object, ByVal pFrequQte As Object, ByVal pFrequUnite As Object, ByVal pJourGen As Object, ByVal pNumDevis As Object, ByVal pTermeEchu As Boolean, ByVal pPrevisu As Boolean, ByVal pTb As SAPbobsCOM.Recordset, ByVal pAlerteDate As String, ByVal pAlerteTxt As String, ByRef pMsg As String)
        ' Passes every argument unchanged; pMsg is ByRef all the way, so alerts reach Genere's
        ' Msg.
        TraiteContrat(pFormUID, pContractID, pCardCode, pCardName, pInstallLocation, pDescription, pTypeDoc, pStartDate, pEndDate, pTermDate, pFrequQte, pFrequUnite, pJourGen, pNumDevis, pTermeEchu, pPrevisu, pTb, pAlerteDate, pAlerteTxt, pMsg)
    End Sub
    ''' <summary>
    ''' Reached from Genere when the engine is V4; forwards unchanged to TraiteContrat.
    ''' </summary>
    Public Sub TraiteContrat_V4(ByVal pFormUID As String, ByVal pContractID As Object, ByVal pCardCode As Object, ByVal pCardName As Object, ByVal pInstallLocation As Object, ByVal pDescription As Object, ByVal pTypeDoc As Object, ByVal pStartDate As Object, ByVal pEndDate As Object, ByVal pTermDate As Object, ByVal pFrequQte As Object, ByVal pFrequUnite As Object, ByVal pJourGen As Object, ByVal pNumDevis As Object, ByVal pTermeEchu As Boolean, ByVal pPrevisu As Boolean, ByVal pTb As SAPbobsCOM.Recordset, ByVal pAlerteDate As String, ByVal pAlerteTxt As String, ByRef pMsg As String)
        TraiteContrat(pFormUID, pContractID, pCardCode, pCardName, pInstallLocation, pDescription, pTypeDoc, pStartDate, pEndDate, pTermDate, pFrequQte, pFrequUnite, pJourGen, pNumDevis, pTermeEchu, pPrevisu, pTb, pAlerteDate, pAlerteTxt, pMsg)
    End Sub
    ''' <summary>
    ''' Reached from Genere when the engine is V2; forwards unchanged to TraiteContrat.
    ''' </summary>
    Public Sub oldTraiteContrat(ByVal pFormUID As String, ByVal pContractID As Object, ByVal pCardCode As Object, ByVal pCardName As Object, ByVal pInstallLocation As Object, ByVal pDescription As Object, ByVal pTypeDoc As Object, ByVal pStartDate As Object, ByVal pEndDate As Object, ByVal pTermDate As Object, ByVal pFrequQte As Object, ByVal pFrequUnite As Object, ByVal pJourGen As Object, ByVal pNumDevis As Object, ByVal pTermeEchu As Boolean, ByVal pPrevisu As Boolean, ByVal pTb As SAPbobsCOM.Recordset, ByVal pAlerteDate As String, ByVal pAlerteTxt As String, ByRef pMsg As String)
        TraiteContrat(pFormUID, pContractID, pCardCode, pCardName, pInstallLocation, pDescription, pTypeDoc, pStartDate, pEndDate, pTermDate, pFrequQte, pFrequUnite, pJourGen, pNumDevis, pTermeEchu, pPrevisu, pTb, pAlerteDate, pAlerteTxt, pMsg)
    End Sub
    ''' <summary>
    ''' Reached from Genere when the engine is V1; forwards unchanged to TraiteContrat.
    ''' </summary>
    Public Sub oldoldTraiteContrat(ByVal pFormUID As String, ByVal pContractID As Object, ByVal pCardCode As Object, ByVal pCardName As Object, ByVal pInstallLocation As Object, ByVal pDescription As Object, ByVal pTypeDoc As Object, ByVal pStartDate As Object, ByVal pEndDate As Object, ByVal pTermDate As Object, ByVal pFrequQte As Object, ByVal pFrequUnite As Object, ByVal pJourGen As Object, ByVal pNumDevis As Object, ByVal pTermeEchu As Boolean, ByVal pPrevisu As Boolean, ByVal pTb As SAPbobsCOM.Recordset, ByVal pAlerteDate As String, ByVal pAlerteTxt As String, ByRef pMsg As String)
        TraiteContrat(pFormUID, pContractID, pCardCode, pCardName, pInstallLocation, pDescription, pTypeDoc, pStartDate, pEndDate, pTermDate, pFrequQte, pFrequUnite, pJourGen, pNumDevis, pTermeEchu, pPrevisu, pTb, pAlerteDate, pAlerteTxt, pMsg)
    End Sub
End Module
