' Fills the delivery-address combo of the transfer assistant form and writes a transferred
' customer equipment card back to SAP Business One, with a logged event row. The load routine
' reads the customer code and site name from the form and rebuilds the "cAgence" choices from the
' customer's ship-to addresses. It then hands the address fields to
' frmAssistantTransfert_RenseigneAdresse, with a site code when one matches in @IXVINOR_Chantiers.
' The update routine loads the card, snapshots it into the clsAnnulation object before any change,
' and applies the form's customer, address, agency and market values. Only after a successful
' Update does it insert an event row and record that row in the same snapshot object; failures are
' reported through the module-level LastErrorNum, LastErrorSource and LastErrorString.
Imports SAPbouiCOM
Imports SAPbobsCOM
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Soap.SoapFormatter
Imports IXVINOR_Waiter.frmWaiter
Imports MG2S_ClassLib
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports Microsoft.VisualBasic.FileIO


Partial Module frmAssistantTransfert


    ' procedure de chargement des adresses de livraison
    Public Sub frmAssistantTransfert_LoadAdresseLiv(ByVal pFormUID As String)
        Dim oRs As SAPbobsCOM.Recordset
        Dim oCb As SAPbouiCOM.ComboBox
        Dim clCardCode As String
        Dim clnom As String
        Dim lastAdresse As String
        Dim idxAdresse As Integer
        clCardCode = CType(SBOForms.Item(pFormUID).Items.Item("cardCode").Specific, SAPbouiCOM.EditText).Value.ToString().Trim
        oCb = SBOForms.Item(pFormUID).Items.Item("cAgence").Specific
        clnom = CType(SBOForms.Item(pFormUID).Items.Item("Nom").Specific, SAPbouiCOM.EditText).Value.Trim
        ' Sauvegarde de la derniere adresse
        Try
            ' With nothing selected, reading Selected.Value fails, so the remembered address falls
            ' back to an empty string.
            lastAdresse = oCb.Selected.Value
        Catch ex As Exception
            lastAdresse = ""
        End Try
        ' Vidage de la combo
        idxAdresse = oCb.ValidValues.Count
        ' Entries are removed from the last index down so the remaining indices stay valid; with
        ' three entries, indices 2, 1 and 0 are removed, and an empty combo skips the loop.
        Do Until idxAdresse = 0
            oCb.ValidValues.Remove(idxAdresse - 1, SAPbouiCOM.BoSearchKey.psk_Index)
            idxAdresse = idxAdresse - 1
        Loop
        ' With no customer code, the customer data sources are cleared, the address is filled
        ' without a site code, and both the agency combo and the name field are disabled, leaving
        ' the combo empty.
        If clCardCode Is Nothing Or clCardCode = "" Then ' c'est une entreprise
            SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardCode").ValueEx = ""
            SBOApp.Forms.Item(pFormUID).DataSources.UserDataSources.Item("cardName").ValueEx = ""
            ' Recupération de l'adresse du client 
            frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
            SBOForms.Item(pFormUID).Items.Item("cAgence").Enabled = False
            SBOForms.Item(pFormUID).Items.Item("Nom").Enabled = False
        Else ' C'est un client avec une liste de lieu
            Try
                oRs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                ' Only ship-to addresses (AdresType 'S') become choices, with the address name as
                ' the value and no description.
                oRs.DoQuery("Select Address from CRD1 where cardcode='" & StrClean(clCardCode) & "' AND AdresType='S'")
                Do While Not oRs.EoF
                    oCb.ValidValues.Add(oRs.Fields.Item("Address").Value.ToString, Nothing)
                    oRs.MoveNext()
                Loop
                ' The site is matched on both the customer code and the name typed in "Nom"; the
                ' first matching row's code is passed on, otherwise Nothing.
                oRs.DoQuery("Select * from [@IXVINOR_Chantiers] where U_CodeCli='" & StrClean(clCardCode) & "' AND U_Nom='" & StrClean(clnom) & "'")
                If oRs.EoF Then
                    frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, Nothing)
                Else
                    frmAssistantTransfert_RenseigneAdresse(Nothing, pFormUID, CStr(oRs.Fields.Item("code").Value))
                End If
                ' The blank entry added after the addresses is the fallback target when the
                ' previous selection cannot be restored.
                oCb.ValidValues.Add("", "")
                SBOForms.Item(pFormUID).Items.Item("cAgence").Enabled = True
                SBOForms.Item(pFormUID).Items.Item("Nom").Enabled = True
                Try
                    ' If the remembered address is no longer among the rebuilt choices, Select
                    ' throws and the blank entry is selected instead.
                    oCb.Select(lastAdresse, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    oCb.Select("", SAPbouiCOM.BoSearchKey.psk_ByValue)
                End Try
            Catch ex As Exception
                ' Errors in the customer branch go to the status bar with the stack trace instead
                ' of being rethrown, so the combo can be left partly filled.
                SBOTools.SetStatusBarMessage("NorneFen : frmAssistantTransfert_loadAdresseLiv : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
            End Try
        End If
    End Sub

    ' procedure de mise à jour de l'équipement client
    Public Function frmAssistantTransfert_majFE(pFormUID As String, InsID As Integer, pContractID As Integer, ByRef svg As clsAnnulation) As Boolean
        Try
            Dim form As SAPbouiCOM.Form = SBOForms.Item(pFormUID)

            Dim oCSTcards As SAPbobsCOM.CustomerEquipmentCards
            oCSTcards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
            Dim sqlstr As String
            Dim oRc As SAPbobsCOM.Recordset
            Dim clientLast As String
            Dim lastAdresse As String
            oRc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ")", 4)

            oCSTcards.GetByKey(InsID)
            ' The snapshot is taken before any property is changed, so clsAnnulation holds the
            ' card as it was before the transfer.
            svg.SaveInfoFE(InsID, oCSTcards)
            ' The original customer code is kept for U_Libelle3 of the event row.
            clientLast = oCSTcards.CustomerCode
            ' Générer en fonction du résultat de la création une ligne dans la table des évènement FE
            lastAdresse = oCSTcards.InstallLocation & vbNewLine
            If oCSTcards.Street <> "" Then lastAdresse = lastAdresse & oCSTcards.Street & vbNewLine
            If oCSTcards.Block <> "" Then lastAdresse = lastAdresse & oCSTcards.Block & vbNewLine
            If oCSTcards.County <> "" Then lastAdresse = lastAdresse & oCSTcards.County & vbNewLine
            If oCSTcards.ZipCode <> "" Then lastAdresse = lastAdresse & oCSTcards.ZipCode & " "
            If oCSTcards.City <> "" Then lastAdresse = lastAdresse & oCSTcards.City
            ' client separe
            If form.DataSources.UserDataSources.Item("CardCode").Value.ToString.Trim <> "" Then
                ' changement de code client
                oCSTcards.CustomerCode = form.DataSources.UserDataSources.Item("CardCode").Value
            End If
            ' The six form fields are concatenated and trimmed, so the address is replaced only
            ' when at least one of them is non-blank; otherwise the card keeps its current site
            ' and address.
            If (SBOTools.GetValEditText(pFormUID, "Nom") & SBOTools.GetValEditText(pFormUID, "Adresse1") & SBOTools.GetValEditText(pFormUID, "Adresse2") & SBOTools.GetValEditText(pFormUID, "Adresse3") & SBOTools.GetValEditText(pFormUID, "CP") & SBOTools.GetValEditText(pFormUID, "Ville")).ToString.Trim <> "" Then
                ' The old site name plus a carriage return is put in front of the existing
                ' history, so the newest previous site comes first.
                oCSTcards.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = (oCSTcards.InstallLocation & Chr(13)) + oCSTcards.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
                ' changement de code chantier
                ' changement du code adresse
                oCSTcards.InstallLocation = SBOTools.GetValEditText(pFormUID, "Nom")
                oCSTcards.Street = SBOTools.GetValEditText(pFormUID, "Adresse1")
                oCSTcards.Block = SBOTools.GetValEditText(pFormUID, "Adresse2")
                oCSTcards.County = SBOTools.GetValEditText(pFormUID, "Adresse3")
                oCSTcards.ZipCode = SBOTools.GetValEditText(pFormUID, "CP")
                oCSTcards.City = SBOTools.GetValEditText(pFormUID, "Ville")
            End If
            ' The internal agency field is always cleared, and the agency is always taken from the
            ' combo, even when it is blank.
            oCSTcards.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
            oCSTcards.UserFields.Fields.Item("U_IXVINOR_Agence").Value = SBOTools.GetValComboBox(pFormUID, "cAgence")
            ' Mise à jour du marché si renseigne
            If SBOTools.GetValComboBox(pFormUID, "cMarche") <> "" Then
                oCSTcards.UserFields.Fields.Item("U_Marche").Value = SBOTools.GetValComboBox(pFormUID, "cMarche")
            Else
                ' An empty market selection stores a null value rather than an empty string.
                oCSTcards.UserFields.Fields.Item("U_Marche").SetNullValue()
            End If
            ' -------------------------------------------------------------------------------------------
            ' envoi dans SAPBO de l'equipement client
            If oCSTcards.Update <> 0 Then
                ' On Update failure, False is returned before any event row is written or added to
                ' the snapshot.
                LastErrorNum = -1
                LastErrorSource = "frmAssistantTransfert_majFE"
                LastErrorString = SBOcomp.GetLastErrorDescription
                AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : La mise à jour a échouée : " & LastErrorString, 0)
                Return False
            Else
                AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : Ok", 5)
            End If
            ' The code and name are both the highest existing numeric code plus one, computed in
            ' the same statement; codes 1 to 41 give "42", and an empty table gives a null max,
            ' which coalesce turns into '0'. Every existing code must cast to integer.
            sqlstr = "INSERT INTO [@IXVINOR_NORNEFEN_EVTFE] ([code],name,U_insID,U_CardCode,U_Date,U_Heure,U_Nature,U_Date1, U_Libelle1, U_Libelle2, U_Libelle3, U_Libelle4, U_User, U_Computer, U_ContractID) " _
                        & "SELECT cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), cast(coalesce(max(cast(code as integer)+1),'0') as varchar(10)), " & InsID.ToString & ", "
            sqlstr = sqlstr & "'" & StrClean(oCSTcards.CustomerCode) & "', "
            ' The date is stored as yyyyMMdd and the time as HHmm at run time (14:05 gives
            ' "1405"), while U_Date1 comes from the DateTRF data source.
            sqlstr = sqlstr & "'" & Format(System.DateTime.Now, "yyyyMMdd") & "',"
            sqlstr = sqlstr & "'" & Format(System.DateTime.Now, "HHmm") & "',"
            ' The nature is fixed at 2 for this kind of event.
            sqlstr = sqlstr & "2,"
            sqlstr = sqlstr & "'" & Format(CType(form.DataSources.UserDataSources.Item("DateTRF").Value, Date), "yyyyMMdd") & "',"
            sqlstr = sqlstr & "'" & StrClean(lastAdresse) & "',"
            ' Unlike lastAdresse, the new address joins all six parts with newlines even when some
            ' are empty.
            sqlstr = sqlstr & "'" & StrClean(oCSTcards.InstallLocation & vbNewLine & oCSTcards.Street & vbNewLine & oCSTcards.Block & vbNewLine & oCSTcards.County & vbNewLine & oCSTcards.ZipCode & vbNewLine & oCSTcards.City) & "',"
            sqlstr = sqlstr & "'" & StrClean(clientLast) & "',"
            sqlstr = sqlstr & "'" & StrClean(oCSTcards.CustomerCode) & "',"
            sqlstr = sqlstr & "'" & StrClean(SBOcomp.UserName) & "',"
            sqlstr = sqlstr & "'" & StrClean(My.Computer.Name) & "',"
            sqlstr = sqlstr & pContractID.ToString
            ' Selecting the aggregate from the table itself yields exactly one row, so one event
            ' is inserted even when the table is empty.
            sqlstr = sqlstr & " FROM [@IXVINOR_NORNEFEN_EVTFE]"
            AddLog(sqlstr, 6)
            oRc.DoQuery(sqlstr)
            ' This is reached only after the insert ran, so the snapshot records the newest event.
            svg.AddLastEvtFE()
            ' -------------------------------------------------------------------------------------------
            Return True
        Catch ex As Exception
            ' Any exception, including one in the event insert after a successful Update, returns
            ' False even though the card change is already saved.
            LastErrorNum = -1
            LastErrorSource = "frmAssistantTransfert_majFE"
            LastErrorString = ex.Message
            AddLog("frmAssistantTransfert_majFE(pFormUID=" & pFormUID & ",InsID=" & InsID.ToString & ",pContractID=" & pContractID.ToString & ") : Une exception s'est produite : " & ex.Message & ", Stacktrace=" & ex.StackTrace, 0)
            Return False
        End Try
    End Function


End Module
