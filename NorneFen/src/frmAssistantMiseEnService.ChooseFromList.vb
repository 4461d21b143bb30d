' Handles choose-from-list picks on the service setup assistant form and fills the form from them.
' In an edit field, a customer pick stores the customer code and name, keeps the code in
' frmAssistantMiseEnService_CardCode and reloads the bank account (RIB) combo. A request pick on
' tDemande runs frmAssistantMiseEnService_PrerenseigneDemande, which reads the OCTR row and copies
' its template, dates and customer into the form before reloading the RIB and the address. In the
' ArticleLoc, ArticleEnt and ArticleRac matrix columns, a pick prices the item from the customer's
' price list and writes the price and discount percent into the matching columns.
' frmAssistantMiseEnService_LoadModeles rebuilds the contract template combo, filtered by the
' form's TypeEx.
Option Explicit On

Imports System.Collections.Generic
Imports System.Xml
Imports System.Math
Imports System.Data
Imports System.Drawing


Partial Module frmAssistantMiseEnService

#Region "Selection CFL"
    ''' <summary>
    ''' Dispatches on the type of the item that raised the event: edit fields and matrices each have
    ''' their own branch, and any other type is ignored. Any exception is shown on the status bar
    ''' rather than passed back to the event loop.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_ChooseFromList(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent)

        Try
            ' An event with no item UID has nothing to look up in Items, so it is skipped.
            If Not pEvent.ItemUID = "" Then
                If SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                    'Traitement du CFL des champs EDIT
                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent = pEvent
                    ' The chosen value goes into the user data source named by this edit's
                    ' DataBind.Alias, not into the edit's Value.
                    Dim oEdit As SAPbouiCOM.EditText = SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                    ' Any edit-field pick enables the create button, and a cancelled pick disables
                    ' it again in the Else branch below.
                    SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = True

                    ' SelectedObjects is Nothing when the list is closed without a choice, which
                    ' the Else branch handles.
                    If Not oCFLEvento.SelectedObjects Is Nothing Then
                        If pEvent.ItemUID = "tCardCode" Then
                            ' For the customer list, column 0 of the first selected row is the
                            ' code and column 1 the name.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = oCFLEvento.SelectedObjects.GetValue(1, 0).ToString()

                            ' Module-level value shared with PrerenseigneDemande, which also sets
                            ' it, so whichever ran last decides the customer used later.
                            frmAssistantMiseEnService_CardCode = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()


                            'Affichage des conditions spécifiques
                            ShowContratsConditionsSpecifics(frmAssistantMiseEnService_CardCode)

                            'Chargement du RIB
                            LoadCustomerRIB(pFormUID, "cRIB", frmAssistantMiseEnService_CardCode)

                            'Si un seul RIB, il est sélectionné, sinon on affiche la combo
                            frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)
                        Else
                            ' Any other edit field takes the column named by its
                            ' ChooseFromListAlias from the first selected row.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item(oEdit.DataBind.Alias).Value = oCFLEvento.SelectedObjects.GetValue(oEdit.ChooseFromListAlias, 0).ToString()
                            ' tModeleDoc only stores its value, and only tDemande goes on to
                            ' prefill the form from the request.
                            If Not pEvent.ItemUID = "tModeleDoc" Then
                                If pEvent.ItemUID = "tDemande" Then
                                    'Chargement des infos de la demande d'intervention sélectionnée
                                    frmAssistantMiseEnService_PrerenseigneDemande(pFormUID)
                                End If
                            End If
                        End If
                    Else
                        SBOforms.Item(pFormUID).Items.Item("bCreerCh").Enabled = False
                        If pEvent.ItemUID = "tCardCode" Then
                            ' On a cancelled customer pick, the RIB combo and the RIB data source
                            ' are both emptied before the combo selection runs again, so no
                            ' account from the previous customer remains.
                            MG2S_SBOClass.SBOTools.ClearComboBox(SBOforms.Item(pFormUID).Items.Item("cRIB").Specific)
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("RIB").ValueEx = ""

                            frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)
                        End If
                    End If
                ElseIf SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_MATRIX Then
                    'Traitement du CFL des champs MATRIX
                    Dim lRecordSet As SAPbobsCOM.Recordset
                    Dim oCFLEvento As SAPbouiCOM.IChooseFromListEvent = pEvent

                    If Not oCFLEvento.SelectedObjects Is Nothing Then
                        'Traitement des champs de la matrice Articles loc+ent+rac
                        If CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).UniqueID = "ArticleLoc" Then
                            Dim sref As String = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            ' The customer code is read from the tCardCode edit field here, not
                            ' from frmAssistantMiseEnService_CardCode.
                            Dim sCardCode As String = MG2S_SBOClass.SBOTools.GetValEditText(pFormUID, "tCardCode")
                            Dim lPrix, lPrixRemise As Double
                            lRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim oEdit As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).Cells.Item(pEvent.Row).Specific
                            ' The picked item code is also kept in a user data source named after
                            ' the column.
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleLoc").ValueEx = sref

                            'Prix de base
                            lPrixRemise = MG2S_SBOClass.SBOTools.GetItemPrice(sref, sCardCode)

                            'Recherche du prix nu (diff du prix franco)
                            lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & MG2S_ClassLib.Objets.StrClean(sref) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & MG2S_ClassLib.Objets.StrClean(sCardCode) & "')")
                            ' If that price list has no row for the item, the list price falls
                            ' back to the discounted price, which makes the discount 0.
                            If lRecordSet.EoF Then
                                lPrix = lPrixRemise
                            Else
                                lPrix = lRecordSet.Fields.Item(0).Value
                            End If

                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixLoc", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(lPrix))
                            ' Discount percent = (list − discounted) × 100 / list. For example, a
                            ' list price of 200 and a discounted price of 150 give 25. A zero list
                            ' price writes 0 instead of dividing.
                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseLoc", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(If(lPrix = 0, 0.0, (lPrix - lPrixRemise) * 100 / lPrix)))

                            ' Any error while writing the cell is ignored, and the price and
                            ' discount already written stay in place.
                            Try
                                'Mise à jour du champ
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            Catch ex As Exception
                            End Try
                        End If

                        ' Same steps as ArticleLoc, but the results go to PrixEnt and RemiseEnt.
                        If CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).UniqueID = "ArticleEnt" Then
                            Dim sref As String = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            Dim sCardCode As String = MG2S_SBOClass.SBOTools.GetValEditText(pFormUID, "tCardCode")
                            Dim lPrix, lPrixRemise As Double
                            lRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim oEdit As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).Cells.Item(pEvent.Row).Specific
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleEnt").ValueEx = sref

                            'Prix de base
                            lPrixRemise = MG2S_SBOClass.SBOTools.GetItemPrice(sref, sCardCode)

                            'Recherche du prix nu (diff du prix franco)
                            lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & MG2S_ClassLib.Objets.StrClean(sref) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & MG2S_ClassLib.Objets.StrClean(sCardCode) & "')")
                            If lRecordSet.EoF Then
                                lPrix = lPrixRemise
                            Else
                                lPrix = lRecordSet.Fields.Item(0).Value
                            End If

                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixEnt", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(lPrix))
                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseEnt", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(If(lPrix = 0, 0.0, (lPrix - lPrixRemise) * 100 / lPrix)))

                            Try
                                'Mise à jour du champ
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            Catch ex As Exception
                            End Try
                        End If

                        ' Same steps as ArticleLoc, but the results go to PrixRac and RemiseRac.
                        If CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).UniqueID = "ArticleRac" Then
                            Dim sref As String = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            Dim sCardCode As String = MG2S_SBOClass.SBOTools.GetValEditText(pFormUID, "tCardCode")
                            Dim lPrix, lPrixRemise As Double
                            lRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                            Dim oEdit As SAPbouiCOM.EditText = CType(SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific, SAPbouiCOM.Matrix).Columns.Item(pEvent.ColUID).Cells.Item(pEvent.Row).Specific
                            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ArticleRac").ValueEx = sref

                            'Prix de base
                            lPrixRemise = MG2S_SBOClass.SBOTools.GetItemPrice(sref, sCardCode)

                            'Recherche du prix nu (diff du prix franco)
                            lRecordSet.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & MG2S_ClassLib.Objets.StrClean(sref) & "' AND PriceList=(SELECT ListNum FROM OCRD WHERE CardCode='" & MG2S_ClassLib.Objets.StrClean(sCardCode) & "')")
                            If lRecordSet.EoF Then
                                lPrix = lPrixRemise
                            Else
                                lPrix = lRecordSet.Fields.Item(0).Value
                            End If

                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "PrixRac", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(lPrix))
                            MG2S_SBOClass.SBOTools.SetValEditText(pFormUID, pEvent.ItemUID, "RemiseRac", pEvent.Row, MG2S_SBOClass.SBOTools.SBOStr(If(lPrix = 0, 0.0, (lPrix - lPrixRemise) * 100 / lPrix)))

                            Try
                                'Mise à jour du champ
                                oEdit.Value = oCFLEvento.SelectedObjects.GetValue(0, 0).ToString()
                            Catch ex As Exception
                            End Try
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            MG2S_SBOClass.SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub
#End Region

#Region "Préremplissage demandes d'intervention"
    ''' <summary>
    ''' Looks up the OCTR row whose ContractID matches the NumDemande data source and copies its
    ''' fields into the form, or blanks those fields when there is no such row. Both paths end by
    ''' refreshing the RIB combo and calling LoadSelect.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_PrerenseigneDemande(ByVal pFormUID As String)

        Dim lRecordSet As SAPbobsCOM.Recordset
        Dim sText As String

        'Lecture de la demande
        lRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' Field indexes used below follow this column order: 0 Remarks1, 1 cstmrCode, 2
        ' CntrcTmplt, 3 StartDate, 4 EndDate, 5 cstmrName.
        lRecordSet.DoQuery("Select Remarks1, cstmrCode, CntrcTmplt, StartDate, EndDate,cstmrName  from OCTR where ContractID='" & MG2S_ClassLib.Objets.StrClean(MG2S_SBOClass.SBOTools.GetValDataSource(pFormUID, "NumDemande")) & "'")
        If Not lRecordSet.EoF Then
            'Récupération du numéro de demande
            sText = lRecordSet.Fields.Item(0).Value.ToString()
            ' Keeps the text starting two characters after the first colon, which skips the colon
            ' and one following character. "Demande: Pompe" becomes "Pompe". Min stops "ab:" from
            ' throwing and gives an empty string. A colon at index 0 leaves the text unchanged.
            If sText.IndexOf(":") > 0 Then
                sText = sText.Substring(Min(sText.IndexOf(":") + 2, sText.Length))
            End If
            'Renseigner le modèle de contrat renseigné sur la demande de SAV
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = lRecordSet.Fields.Item(2).Value.ToString()

            'Date d'intervention
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = CStr(lRecordSet.Fields.Item(3).Value)
            ' Called once ModeleCon and DateMES are set. DateFIN from the request is written only
            ' afterwards, so the request's value is the one left in that data source.
            frmAssistantMiseEnService_cModeleCon_ComboSelect(pFormUID, False)

            'Date de fin
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = CStr(lRecordSet.Fields.Item(4).Value)

            'Libellé
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = CStr(lRecordSet.Fields.Item(1).Value)
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = CStr(lRecordSet.Fields.Item(5).Value)
            ' "Nom" gets the remarks text after the trimming above.
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = sText

            'CardCode
            frmAssistantMiseEnService_CardCode = CStr(lRecordSet.Fields.Item(1).Value)

            'Chargement du RIB
            LoadCustomerRIB(pFormUID, "cRIB", lRecordSet.Fields.Item(1).Value)

            'Préremplir l'adresse de livraison
            frmAssistantMiseEnService_RenseigneAdresse(Nothing, pFormUID, Nothing)
        Else
            'Pas de demande d'intervention liée
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("ModeleCon").Value = ""
            ' With no matching request, every field the found branch fills is cleared, along with
            ' the shared customer code and the RIB list.
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateMES").Value = ""
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("DateFIN").Value = ""
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Client").Value = ""
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomClient").Value = ""
            SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Nom").Value = ""
            frmAssistantMiseEnService_CardCode = ""
            LoadCustomerRIB(pFormUID, "cRIB", "")
        End If

        ' Runs in both branches, so the RIB combo is refreshed whether the account list was just
        ' loaded or just cleared.
        frmAssistantMiseEnService_cRIB_ComboSelect(pFormUID)
        frmAssistantMiseEnService_LoadSelect(pFormUID, False)
    End Sub

    ''' <summary>
    ''' Rebuilds the cModeleCon combo's valid values from non-deleted OCTT templates. Which
    ''' templates are shown depends on the form's TypeEx.
    ''' </summary>
    Public Sub frmAssistantMiseEnService_LoadModeles(ByVal pFormUID As String)

        Try
            Dim lSQL As String = ""
            Dim lRecordSet As SAPbobsCOM.Recordset

            'On détermine le SQL à utiliser en fonction du type de form
            Select Case SBOforms.Item(pFormUID).TypeEx
                ' The three form types split templates by U_TypeLoc: 'L'; then 'C' or 'P'; then
                ' every other value, including NULL.
                Case "MG2S_FAssMES"
                    lSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and U_TypeLoc='L'"
                Case "MG2S_FAssMESP"
                    lSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc='C' or U_TypeLoc='P')"
                Case "MG2S_FAssMESE"
                    lSQL = "SELECT TmpltName FROM OCTT WHERE Deleted='N' and (U_TypeLoc IS NULL OR (U_TypeLoc<>'C' and U_TypeLoc<>'L' and U_TypeLoc<>'P'))"
                Case Else
                    ' Any other form type runs a query that returns one literal row instead of
                    ' template names.
                    lSQL = "SELECT 'Type de form invalide'"
            End Select

            lRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            lRecordSet.DoQuery(lSQL)

            'Combo modele
            Dim oCombo As SAPbouiCOM.ComboBox = SBOforms.Item(pFormUID).Items.Item("cModeleCon").Specific
            ' Always removing index 0 until Count reaches zero empties the list without the index
            ' shifts that a forward loop would hit.
            While oCombo.ValidValues.Count > 0
                oCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
            End While

            'Ajout des lignes
            While Not lRecordSet.EoF
                ' The template name is used as both the value and the description.
                oCombo.ValidValues.Add(lRecordSet.Fields.Item("TmpltName").Value.ToString(), lRecordSet.Fields.Item("TmpltName").Value.ToString())
                lRecordSet.MoveNext()
            End While

        Catch ex As Exception
            ' The combo may be left partly filled when an error stops the loop.
            MG2S_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub


#End Region


End Module
