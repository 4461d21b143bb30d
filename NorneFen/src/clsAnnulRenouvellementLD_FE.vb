' Undoes a long-term rental renewal made from FEs, extending the inherited
' clsAnnulMiseEnServiceLD_FE undo with the base contract, its previous renewal follow-up and a
' deal-renewal flag, serialized alongside the base state. DoAnnulation closes the copied quotation
' first. Then, in one transaction, it removes the created contracts, restores inherited state,
' clears the base contract's renewal link and, for deal renewals, points the contract at a copy of
' its model quotation. It commits before removing attachments.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

<Serializable()>
Friend Class clsAnnulRenouvellementLD_FE
    Inherits clsAnnulMiseEnServiceLD_FE
    Implements Runtime.Serialization.ISerializable

    Public BaseContractID As String
    Public AncienSuiviRen As String
    ''' <summary>
    ''' When True, ToString may report a modification and DoAnnulation reinstates a copy of the
    ''' model quotation.
    ''' </summary>
    Public IsDealRenew As Boolean = False

    ''' <summary>
    ''' No explicit MyBase.New call: Visual Basic runs the base parameterless constructor implicitly
    ''' before TypeOperation is set.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.RenouvellementLD_FE
    End Sub

    ''' <summary>
    ''' A missing BaseContractID or IsDealRenew key leaves IsDealRenew False; AncienSuiviRen is read
    ''' separately and becomes Nothing when absent.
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
        ' Writes the same three keys the deserialization constructor reads.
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
    ''' Unlike the BL variant the text ends after the contracts, e.g. ColNewCS holding 12 and 15
    ''' gives "Renouvellement du contrat 40 : création des contrats de location 12, 15".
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
            ' si tous les BL sauf 1 ont un renouvellement, c'est une modification
            If IsDealRenew AndAlso InfosCSs.ContainsKey(CInt(ColNewCS(1))) Then
                NR = NR + "modification"
            Else
                NR = NR + "création"
            End If
            NR = NR + " du contrat de location " + ColNewCS(1).ToString()
        End If
        Return NR
    End Function

    Public Overrides Sub DoAnnulation()
        Dim FuncName As String = "Annulation Renouvellement LLD depuis FE"

        Dim Rs1 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOTools.AddLog(FuncName + " : Début", 3)

        ' supression du devis qui avait été dupliqué pour renouvelement
        Rs1.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        ' Closing the copied quotation happens before StartTransaction, outside the transaction.
        If Rs1.EoF = False Then
            frmDevis.CloseDevis(Rs1.Fields.Item(0).Value.ToString(), "", "", CInt(DevisModele))
        End If

        ' The failure path below rolls this transaction back before throwing.
        SBOTools.StartTransaction("")
        SupprimeCScréés(FuncName)
        RestaureFEetCS(FuncName)

        ' A missing or literal NULL (any case) follow-up is normalised to empty before the renewal
        ' link is cleared.
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL" Then AncienSuiviRen = ""
        Rs1.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & Objets.StrClean(AncienSuiviRen, False) & "' WHERE ContractID=" & CInt(BaseContractID).ToString())

        If IsDealRenew Then
            ' le renouvellement dupliquait le devis du contrat pour que l'utilisateur puisse facturer la somme due
            ' lors de l'annulation, il faut supprimer le devis et remettre l'ancien modèle du contrat
            Rs1.DoQuery("Select DocEntry from OQUT where DocNum in (SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code ='" & BaseContractID.Replace("'", "''") & "') AND U_IXVINOR_ContractID='" + Objets.StrClean(BaseContractID, False) + "'")
            ' If no quotation tied to the base contract matches, the step is skipped and the undo
            ' still commits.
            If Rs1.EoF = False Then
                ' le devis existe, on le duplique
                Dim NouveauDevis As String = SBOTools.DuplicateClosedQuotations_ByDocEntry(Rs1.Fields.Item(0).Value.ToString(), GetSoucheDevisModele("U_Souche"), True)
                ' An empty DocEntry means duplication failed, so everything is rolled back.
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
