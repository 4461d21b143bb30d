Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools

''' <summary>
''' Undo record of an unfreeze: the contract is frozen again at the internal customer with its
''' former end date, its cards get back the internal customer and what the unfreeze changed of
''' them, and the model quotation of the contract is the former one again.
''' </summary>
<Serializable()>
Public Class clsAnnulDegelLD
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Kept as text but converted with CInt throughout DoAnnulation, so it must hold a numeric
    ''' contract number.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Number of the model quotation before the unfreeze; Nothing or empty skips the quotation step
    ''' of DoAnnulation.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Only read when the quotation number did not change, under the keys U_IXVINOR_Chantier and
    ''' U_MARCHE.
    ''' </summary>
    Public InfosDevis As Hashtable
    ''' <summary>Card number → InfosFE of the card before the unfreeze.</summary>
    Private InfosFEsDegel As New Hashtable
    ''' <summary>"DateFin" → the contract's end date before the unfreeze.</summary>
    Private InfosCSDegel As New Hashtable

    ''' <summary>
    ''' Used when an unfreeze is recorded; setinfosFE and setinfosCS fill the saved card and
    ''' contract data before the record is stored.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.Degel
    End Sub

    ''' <summary>
    ''' Key names must match GetObjectData; a record missing any of the five keys fails with a
    ''' generic exception that does not carry the original one.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = info.GetValue("InfosDevis", GetType(Hashtable))
            InfosFEsDegel = info.GetValue("InfosFEsDegel", GetType(Hashtable))
            InfosCSDegel = info.GetValue("InfosCSDegel", GetType(Hashtable))
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' The two Hashtables are serialized with their contents, so every value put in them must be
    ''' serializable, as InfosFE is.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
        info.AddValue("ContractID", ContractID)
        info.AddValue("AncienDevis", AncienDevis)
        info.AddValue("InfosDevis", InfosDevis)
        info.AddValue("InfosFEsDegel", InfosFEsDegel)
        info.AddValue("InfosCSDegel", InfosCSDegel)
    End Sub

    ''' <summary>
    ''' Keeps the caller's table itself, not a copy; keys must be card numbers as strings and values
    ''' InfosFE, because DoAnnulation iterates the keys as String and casts the values.
    ''' </summary>
    Public Sub setinfosFE(ByVal pInfos As Hashtable)
        InfosFEsDegel = pInfos
    End Sub

    ''' <summary>
    ''' Only the "DateFin" entry is read; without it the contract's end dates are left as they are.
    ''' </summary>
    Public Sub setinfosCS(ByVal pInfos As Hashtable)
        InfosCSDegel = pInfos
    End Sub

    Public Overrides Function ToString() As String
        Return "Dégel du contrat longue durée n°" & ContractID
    End Function

    ''' <summary>
    ''' Checks service calls and reads the internal customer before the transaction, then inside one
    ''' transaction unlinks the cards, refreezes the contract, restores the cards, reassigns the
    ''' other contracts, relinks, restores the quotation and marks the record undone.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim oSC As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        Dim oFE As CustomerEquipmentCards = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        AddLog("Degel_Annulation : Début", 3)
        ' Checked before the transaction so nothing is opened or rolled back; the message goes to
        ' a message box.
        If checkServicesCallsOnCS(ContractID) Then Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)

        SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
        ' Internal customer code, trimmed, from the parameters row keyed "1"; the contract, its
        ' cards and the other contracts are all given back to it.
        Dim ClientInt As String = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_ClientInt").Value.ToString.Trim
        Try
            StartTransaction("")
            ' Every card is unlinked before any customer changes and relinked only after all
            ' updates succeed.
            For Each InsID As String In InfosFEsDegel.Keys
                If Not UnLinkCustomerEquipmentCard(InsID) Then Throw New ExceptionAnnulation("Degel_Annulation : Délinkage de la FE " & InsID & " : " & LastErrorString, False)
            Next

            ' CInt throws on a non-numeric ContractID; the catch below rolls back and wraps it.
            If Not oSC.GetByKey(CInt(ContractID)) Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible d'accéder au contrat n°" & ContractID, False)
            oSC.Status = BoSvcContractStatus.scs_Frozen
            oSC.CustomerCode = ClientInt
            ' With a saved date of, say, 31/12, the header end date, U_IXVINOR_FINCTR and each
            ' contract line all get 31/12.
            If InfosCSDegel.ContainsKey("DateFin") Then
                oSC.EndDate = CDate(InfosCSDegel("DateFin"))
                oSC.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oSC.EndDate
                For i As Integer = 0 To oSC.Lines.Count - 1
                    oSC.Lines.SetCurrentLine(i)
                    oSC.Lines.EndDate = oSC.EndDate
                Next
            End If
            ' Update returns 0 on success, so any other value is an error.
            If oSC.Update() <> 0 Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de geler le contrat n°" & ContractID & " : " & SBOcomp.GetLastErrorDescription, False)

            For Each InsID As String In InfosFEsDegel.Keys
                ' Cast from the stored table; a value that is not an InfosFE throws and rolls
                ' everything back.
                Dim Infos As InfosFE = InfosFEsDegel(InsID)
                If Not oFE.GetByKey(CInt(InsID)) Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible d'accéder à l'équipement n°" & InsID, False)
                oFE.CustomerCode = ClientInt
                ' The address and site history are restored only when InstallLocation was saved;
                ' the agency fields and market are written in every case.
                If Infos.InstallLocation IsNot Nothing Then
                    oFE.InstallLocation = Infos.InstallLocation
                    oFE.Street = Infos.Street
                    oFE.Block = Infos.Block
                    oFE.County = Infos.County
                    oFE.City = Infos.City
                    oFE.ZipCode = Infos.ZipCode
                    oFE.UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = Infos.HistoChantiers
                End If
                oFE.UserFields.Fields.Item("U_IXVINOR_Agence").Value = Infos.Agence
                oFE.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = Infos.AgenceInt
                oFE.UserFields.Fields.Item("U_MARCHE").Value = Infos.Marche
                If oFE.Update() <> 0 Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de modifier l'équipement n°" & InsID & " : " & SBOcomp.GetLastErrorDescription, False)
            Next

            ' The other contracts of these cards went to the unfreeze's customer with them.
            For Each numCS As String In ColCS
                ' ColCS is held by the base class; the contract itself is skipped because it was
                ' updated above, and a contract that cannot be read is passed over.
                If numCS <> ContractID AndAlso oSC.GetByKey(CInt(numCS)) Then
                    oSC.CustomerCode = ClientInt
                    If oSC.Update() <> 0 Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Next

            ' Relinking last means each card is linked again to contracts that already carry the
            ' internal customer.
            For Each InsID As String In InfosFEsDegel.Keys
                If Not ReLinkCustomerEquipmentCard(InsID) Then Throw New ExceptionAnnulation("Degel_Annulation : Relinkage de la FE " & InsID & " : " & LastErrorString, False)
            Next

            ' The model quotation: the one the unfreeze made is closed and the former one opened
            ' again, or, when the unfreeze changed it in place, its site and market are restored.
            Dim oContratService As UserTable = SBOcomp.UserTables.Item("IXVINOR_CONTRATSERVICE")
            ' Current model quotation number of the contract, or "" when the contract has no row
            ' in that table.
            Dim DevisActuel As String = If(oContratService.GetByKey(ContractID), oContratService.UserFields.Fields.Item("U_NumDevis").Value.ToString, "")
            If AncienDevis IsNot Nothing AndAlso AncienDevis <> "" Then
                Dim oDevis As Documents = SBOcomp.GetBusinessObject(BoObjectTypes.oQuotations)
                ' AndAlso stops at the first false test, so Close is called only for a current
                ' quotation that was found and is still open, and throws only when Close fails.
                If DevisActuel <> AncienDevis Then
                    If oDevis.GetByKey(GetDocEntryDevisModele(DevisActuel, CInt(ContractID), "")) AndAlso oDevis.DocumentStatus = BoStatus.bost_Open AndAlso oDevis.Close() <> 0 Then
                        Throw New ExceptionAnnulation("Degel_Annulation : Impossible de clôturer le devis n°" & DevisActuel & " : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                    ' The former quotation is closed, so it is duplicated into a new open document
                    ' whose number is then stored on the contract row.
                    Dim Reouvert As String = DuplicateClosedQuotations_ByDocEntry(GetDocEntryDevisModele(AncienDevis, CInt(ContractID), ""), GetSoucheDevisModele("U_Souche"), True)
                    ' Val keeps a non-numeric result from throwing here, so the failure shows as
                    ' this message when no document number is found.
                    If GetDocNumDevisModele(CInt(Val(Reouvert))) = "" Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de rouvrir le devis n°" & AncienDevis & " : " & LastErrorString, False)
                    oContratService.UserFields.Fields.Item("U_NumDevis").Value = GetDocNumDevisModele(CInt(Reouvert))
                    If oContratService.Update() <> 0 Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de modifier le contrat n°" & ContractID & " : " & SBOcomp.GetLastErrorDescription, False)
                ElseIf InfosDevis IsNot Nothing AndAlso InfosDevis.Count > 0 AndAlso oDevis.GetByKey(GetDocEntryDevisModele(AncienDevis, CInt(ContractID), "")) Then
                    oDevis.UserFields.Fields.Item("U_IXVINOR_Chantier").Value = InfosDevis("U_IXVINOR_Chantier")
                    oDevis.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis("U_MARCHE")
                    If oDevis.Update() <> 0 Then Throw New ExceptionAnnulation("Degel_Annulation : Impossible de modifier le devis n°" & AncienDevis & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            End If

            ' Marked before the commit, so a failure here also rolls back every change above.
            MarkAsUndone()
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            ' Rolls back only while the transaction is open; ExceptionAnnulation is rethrown
            ' unchanged and any other exception is wrapped so callers see one type.
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            If TypeOf ex Is ExceptionAnnulation Then Throw
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
        ' Outside the try: the undo is already committed, so a failure from here on is not rolled
        ' back.
        RemovePJ()
        If Not CorrectServiceContractNextKey() Then
            Throw New ExceptionAnnulation("Le dégel du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If
        AddLog("Degel_Annulation : Dégel annulé", 4)
    End Sub

End Class
