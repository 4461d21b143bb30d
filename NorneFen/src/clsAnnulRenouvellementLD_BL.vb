' Undoes a long-term rental renewal made from BLs. It adds three things to the inherited
' clsAnnulMiseEnServiceLD_BL undo: the renewed base contract, its former renewal follow-up and a
' deal-renewal flag, all carried through ISerializable with the base state. ToString builds the
' user-facing description. DoAnnulation closes the copied quotation first. Then, in one
' transaction, it removes the created contracts, restores inherited state, resets each BL, clears
' the contract's renewal link and, for deal renewals, points the contract at a copy of its model
' quotation. It commits before removing attachments.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

<Serializable()>
Friend Class clsAnnulRenouvellementLD_BL
    Inherits clsAnnulMiseEnServiceLD_BL
    Implements Runtime.Serialization.ISerializable

    Public BaseContractID As String
    ''' <summary>
    ''' Follow-up value from before the renewal; DoAnnulation writes it back, with Nothing or "NULL"
    ''' becoming an empty string.
    ''' </summary>
    Public AncienSuiviRen As String
    Public IsDealRenew As Boolean = False

    Public Sub New()
        MyBase.new()
        TypeOperation = enTypeOperation.RenouvellementLD_BL
    End Sub

    ''' <summary>
    ''' BaseContractID and IsDealRenew share one Try: if either key is missing, IsDealRenew falls
    ''' back to False and BaseContractID keeps whatever was read. AncienSuiviRen is read on its own
    ''' and becomes Nothing when absent.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.new(info, context)

        Try
            BaseContractID = info.GetString("BaseContractID")
            IsDealRenew = info.GetBoolean("IsDealRenew")
        Catch ex As Exception
            IsDealRenew = False
        End Try
        Try
            AncienSuiviRen = info.GetString("AncienSuiviRen")
        Catch ex As Exception
            AncienSuiviRen = Nothing
        End Try
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, _
  Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Base data is written first, then the same three keys the deserialization constructor
        ' reads; any failure is replaced by a generic exception that drops the original.
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("BaseContractID", BaseContractID)
            info.AddValue("IsDealRenew", IsDealRenew)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' With several new contracts they are listed and the trailing ", " trimmed, e.g.
    ''' BaseContractID 40, ColNewCS holding 12 and 15, BLs 3 and 7 gives "Renouvellement du contrat
    ''' 40 : création des contrats de location 12, 15 depuis les BLs 3, 7"; the other branch reads
    ''' ColNewCS(1), so at least one entry is expected.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim NR As String
        NR = "Renouvellement du contrat " + BaseContractID + " : "
        If ColNewCS.Count > 1 Then
            NR += "création des contrats de location "
            For Each NumL As Integer In ColNewCS
                NR += NumL.ToString() + ", "
            Next
            NR = NR.Substring(0, NR.Length - 2)
        Else
            ' si tous les BL sauf 1 ont un renouvellement, c'est un renouvellement
            If IsDealRenew AndAlso InfosCSs.ContainsKey(ColNewCS(1)) Then
                NR = NR + "modification"
            Else
                NR = NR + "création"
            End If
            NR = NR + " du contrat de location " + ColNewCS(1).ToString()
        End If
        NR += " depuis "
        If ColBLs.Count > 1 Then
            NR += "les BLs "
            For Each NumL As Integer In ColBLs
                NR += NumL.ToString() + ", "
            Next
            NR = NR.Substring(0, NR.Length - 2)
        Else
            NR += "le BL " + ColBLs(1).ToString()
        End If
        Return NR
    End Function

    Public Overrides Sub DoAnnulation()
        Dim FuncName As String = "Annulation Renouvellement LLD depuis BL"
        Dim NumL As Integer
        Dim ErrMsg As String = ""
        Dim ErrCode As Integer

        Dim Rs1 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim BLDoc As SAPbobsCOM.Documents
        SBOTools.AddLog(FuncName + " : Début", 3)

        ' supression du devis qui avait été dupliqué pour renouvelement
        Rs1.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        ' Runs before StartTransaction, so closing the copied quotation is outside the transaction
        ' opened below; CInt(DevisModele) needs a numeric value.
        If Rs1.EoF = False Then
            frmDevis.CloseDevis(Rs1.Fields.Item(0).Value.ToString(), "", "", CInt(DevisModele))
        End If

        SBOTools.StartTransaction("")
        SupprimeCScréés(FuncName)
        RestaureFEetCS(FuncName)

        ' maj des BLs
        SBOTools.AddLog(FuncName + " : Annulation des modifications des BL", 4)
        ' Each BL is loaded as a delivery note and its U_IXVINOR_MES flag set back to N; the first
        ' failed update shows the DI API error in the status bar, rolls back and exits without
        ' MarkAsUndone.
        For Each NumL In ColBLs
            SBOTools.AddLog(FuncName + " : Annulation des modifications du BL " + NumL.ToString(), 5)
            BLDoc = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
            BLDoc.GetByKey(NumL)
            BLDoc.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"
            If BLDoc.Update <> 0 Then
                SBOcomp.GetLastError(ErrCode, ErrMsg)
                SBOTools.SetStatusBarMessage("NorneFen : Impossible d'annuler les modification du BL! Err#" + ErrCode.ToString() + ":" + ErrMsg, CType(5, SAPbouiCOM.BoMessageTime), True)
                SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Exit Sub
            Else
                SBOTools.AddLog(FuncName + " : Modification du BL " + NumL.ToString() + " effectuée", 5)
            End If
        Next

        ' A missing or literal NULL (any case) follow-up is normalised to empty; the update then
        ' clears U_IXVINOR_CTRREN and restores the follow-up on the base contract.
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL" Then AncienSuiviRen = ""
        Rs1.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & Objets.StrClean(AncienSuiviRen, False) & "' WHERE ContractID=" & CInt(BaseContractID).ToString())

        If IsDealRenew Then
            ' le renouvellement dupliquait le devis du contrat pour que l'utilisateur puisse facturer la somme due
            ' lors de l'annulation, il faut supprimer le devis et remettre l'ancien modèle du contrat
            Rs1.DoQuery("Select DocEntry from OQUT where DocNum in (SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code ='" & BaseContractID.Replace("'", "''") & "') AND U_IXVINOR_ContractID='" + Objets.StrClean(BaseContractID, False) + "'")
            ' Finds the quotation whose DocNum is the contract's U_NumDevis and which is tied to
            ' the same contract; if none exists this step is skipped and the undo still commits.
            If Rs1.EoF = False Then
                ' le devis existe, on le duplique
                Dim NouveauDevis As String = SBOTools.DuplicateClosedQuotations_ByDocEntry(Rs1.Fields.Item(0).Value.ToString(), GetSoucheDevisModele("U_Souche"), True)
                ' The duplicate's DocEntry comes back and U_NumDevis is pointed at its DocNum
                ' through a subquery; an empty result means duplication failed, so everything is
                ' rolled back.
                If NouveauDevis <> "" Then
                    Rs1.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & NouveauDevis.Replace("'", "''") & "') where Code='" + BaseContractID.Replace("'", "''") + "'")
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("L'annulation du renouvellement du contrat a échouée. Impossible de dupliquer le devis modèle : " + SBOTools.LastErrorString, True)
                End If
            End If
        End If

        MarkAsUndone()

        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog(FuncName + " : Suppression des pièces jointes", 4)
        ' Attachments are removed after the commit, outside the transaction.
        RemovePJ()
        SBOTools.AddLog(FuncName + " : Fin", 3)
    End Sub
End Class
