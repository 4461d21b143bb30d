' Adds the same framework-contract button to the customer master-data form, reading the customer
' code from item "5". A form load creates the button when it is missing, a click opens
' frmSelectionModeleContrat for that customer, and RefreshData sets the caption. The caption says
' the contract exists only when the path stored in U_MG2S_ContratC names an existing file.
Imports MG2S_SBOClass
Imports MG2S_ClassLib
Imports MG2S_ClassLib.MG

Imports SAPbobsCOM
Imports SAPbouiCOM

Module frmFicheClient

    Public Sub FicheClient_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK

                Select Case pEvent.ItemUID
                    Case "MG2S_CtCd"
                        FicheClient_ContratCadre_Click(pFormUID)
                End Select
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD
                FicheClient_Load(pFormUID)

        End Select

    End Sub
    ''' <summary>
    ''' The button is created only when looking it up throws. It goes 20 px to the right of item
    ''' "2", with its top and height, and is 100 px wide.
    ''' </summary>
    Public Sub FicheClient_Load(ByVal pFormUID As String)
        Dim oForm As SAPbouiCOM.Form = SBOApp.Forms.Item(pFormUID)
        Dim ItemEnCours As SAPbouiCOM.Item
        Dim oButton As SAPbouiCOM.Button
        Try
            ItemEnCours = SBOForms.Item(pFormUID).Items.Item("MG2S_CtCd")
            oButton = ItemEnCours.Specific
        Catch ex As Exception
            ItemEnCours = oForm.Items.Add("MG2S_CtCd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            ItemEnCours.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 20
            ItemEnCours.Top = oForm.Items.Item("2").Top
            ItemEnCours.Width = 100
            ItemEnCours.Height = oForm.Items.Item("2").Height
            CType(ItemEnCours.Specific, SAPbouiCOM.Button).Caption = "Contrat Cadre"
        End Try

    End Sub
    ''' <summary>
    ''' If the button cannot be found, it is created first and then looked up again. Any later
    ''' failure, in the query or in the item reads, is reported in the status bar and leaves the
    ''' caption unchanged.
    ''' </summary>
    Public Sub FicheClient_RefreshData(pFormUID As String)
        Try

            Dim bouton As SAPbouiCOM.Button
            Try
                bouton = SBOForms.Item(pFormUID).Items.Item("MG2S_CtCd").Specific
            Catch ex As Exception
                FicheClient_Load(pFormUID)
                bouton = SBOForms.Item(pFormUID).Items.Item("MG2S_CtCd").Specific
            End Try

            Dim oCC As SAPbobsCOM.Recordset = sboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            oCC.DoQuery("SELECT U_MG2S_ContratC FROM OCRD WHERE CardCode='" & _
                        Objets.StrClean((CType(SBOForms.Item(pFormUID).Items.Item("5").Specific, SAPbouiCOM.EditText).Value).ToString, False) & "'")

            ' For example, a path stored for a file that has since been deleted gives the "Créer
            ' contrat cadre" caption, so the user is offered a new contract.
            If System.IO.File.Exists((oCC.Fields.Item("U_MG2S_ContratC").Value).ToString) Then

                bouton.Caption = "Contrat Cadre"
            Else
                bouton.Caption = "Créer contrat cadre"
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : FicheClient_RefreshData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 20, True)
        End Try

    End Sub
    ''' <summary>
    ''' The customer code is read from the active form's item "5", not from pFormUID. The selection
    ''' parameters are set before frmSelectionModeleContrat_Load, which receives False.
    ''' </summary>
    Public Sub FicheClient_ContratCadre_Click(pFormUID As String)
        Try
            frmSelectionModeleContrat.ResetParam()
            Dim oEditCardCode As SAPbouiCOM.EditText = CType(SBOForms.ActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText)
            If oEditCardCode.Value.ToString = "" Then
                SBOApp.MessageBox("Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.")
                Exit Sub
            End If
            frmSelectionModeleContrat.CardCode = oEditCardCode.Value.ToString
            frmSelectionModeleContrat.PrefixDoc = "ContratCadre"
            frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
            frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
            frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
        Catch ex As Exception
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", 5, -1)
        End Try

    End Sub


End Module
