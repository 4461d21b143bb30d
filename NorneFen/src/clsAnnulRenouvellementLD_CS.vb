' Undoes a long-term rental renewal that updated an existing contract. It extends the inherited
' clsAnnulMiseEnServiceLD_FE undo with the base contract, the updated contract, that contract's
' former model quotation number, the previous renewal follow-up and a deal-renewal flag, all kept
' through ISerializable. DoAnnulation closes the copied quotation first. Then, in one transaction,
' it removes the created contracts, restores inherited state, puts back the updated contract's
' U_NumDevis, clears the base contract's renewal link and handles deal renewals. It commits before
' removing attachments.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

<Serializable()>
Friend Class clsAnnulRenouvellementLD_CS
    Inherits clsAnnulMiseEnServiceLD_FE
    Implements Runtime.Serialization.ISerializable

    Public BaseContractID As String
    ''' <summary>
    ''' Key of the contract the renewal updated; looked up in the IXVINOR_ContratService user table
    ''' and shown by ToString.
    ''' </summary>
    Public UpdatedContractID As String
    Public AncienSuiviRen As String
    Public IsDealRenew As Boolean = False
    ''' <summary>
    ''' U_NumDevis of UpdatedContractID before the renewal; Nothing means no restoration is
    ''' attempted, any other value is written back.
    ''' </summary>
    Public DevisModeleOfUpdatedCtr As String

    Public Sub New()
        MyBase.new()
        TypeOperation = enTypeOperation.RenouvellementLD_CS
    End Sub

    ''' <summary>
    ''' Base state is restored first; a missing BaseContractID or IsDealRenew key leaves IsDealRenew
    ''' False.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.new(info, context)

        Try
            BaseContractID = info.GetString("BaseContractID")
            IsDealRenew = info.GetBoolean("IsDealRenew")
        Catch ex As Exception
            IsDealRenew = False
        End Try
        ' One Try covers two keys. If either is missing, AncienSuiviRen becomes Nothing and
        ' UpdatedContractID empty, even when the first key was read. DevisModeleOfUpdatedCtr
        ' is read on its own and stays Nothing when missing.
        Try
            AncienSuiviRen = info.GetString("AncienSuiviRen")
            UpdatedContractID = info.GetString("UpdatedContractID")
        Catch ex As Exception
            AncienSuiviRen = Nothing
            UpdatedContractID = ""
        End Try
        Try
            DevisModeleOfUpdatedCtr = info.GetString("DevisModeleOfUpdatedCtr")
        Catch ex As Exception
            DevisModeleOfUpdatedCtr = Nothing
        End Try
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, _
  Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Writes the five keys the deserialization constructor reads; any failure becomes a
        ' generic exception.
        MyBase.GetObjectData(info, context)

        Try
            info.AddValue("BaseContractID", BaseContractID)
            info.AddValue("IsDealRenew", IsDealRenew)
            info.AddValue("UpdatedContractID", UpdatedContractID)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
            info.AddValue("DevisModeleOfUpdatedCtr", DevisModeleOfUpdatedCtr)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Function ToString() As String
         ' E.g. BaseContractID 40 and UpdatedContractID 41 give "Renouvellement du contrat 40 :
         ' Mise à jour du contrats de location 41".
         Return "Renouvellement du contrat " + BaseContractID + " : " & _
                "Mise à jour du contrats de location " + UpdatedContractID 
    End Function

    Public Overrides Sub DoAnnulation()
        Dim FuncName As String = "Annulation Renouvellement LLD depuis FE"

        Dim Rs1 As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        SBOTools.AddLog(FuncName + " : Début", 3)

        ' supression du devis qui avait été dupliqué pour renouvelement
        Rs1.DoQuery("select DocNum from OQUT where docEntry='" & Replace(DevisModele, "'", "''") & "'")
        ' Runs before StartTransaction, so closing the copied quotation is outside the
        ' transaction; CInt(DevisModele) needs a numeric value.
        If Rs1.EoF = False Then
            frmDevis.CloseDevis(Rs1.Fields.Item(0).Value.ToString(), "", "", CInt(DevisModele))
        End If

        ' Everything up to the commit shares this transaction; the failure paths below roll it
        ' back before throwing.
        SBOTools.StartTransaction("")
        SupprimeCScréés(FuncName)
        RestaureFEetCS(FuncName)

        ' The contract that carried on gets its former model quotation back.
        If DevisModeleOfUpdatedCtr IsNot Nothing Then
            Dim oExtension As SAPbobsCOM.UserTable = SBOcomp.UserTables.Item("IXVINOR_ContratService")
            ' If the record is not found the restore is skipped silently; a failed Update rolls
            ' back and throws ExceptionAnnulation with the DI API error description and False as
            ' second argument, unlike the True used for the quotation failure below.
            If oExtension.GetByKey(UpdatedContractID) Then
                oExtension.UserFields.Fields.Item("U_NumDevis").Value = DevisModeleOfUpdatedCtr
                If oExtension.Update() <> 0 Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Impossible de rétablir le devis modèle du contrat " + UpdatedContractID + " : " + SBOcomp.GetLastErrorDescription, False)
                End If
            End If
        End If

        ' A missing or literal NULL (any case) follow-up is normalised to empty before the base
        ' contract's renewal link is cleared.
        If AncienSuiviRen Is Nothing OrElse AncienSuiviRen.ToUpper = "NULL" Then AncienSuiviRen = ""
        Rs1.DoQuery("UPDATE OCTR SET U_IXVINOR_CTRREN='', U_IXVINOR_SUIVIREN='" & Objets.StrClean(AncienSuiviRen, False) & "' WHERE ContractID=" & CInt(BaseContractID).ToString())

        If IsDealRenew Then
            ' le renouvellement dupliquait le devis du contrat pour que l'utilisateur puisse facturer la somme due
            ' lors de l'annulation, il faut supprimer le devis et remettre l'ancien modèle du contrat
            Rs1.DoQuery("Select DocEntry from OQUT where DocNum in (SELECT U_NumDevis from [@IXVINOR_CONTRATSERVICE] where code ='" & BaseContractID.Replace("'", "''") & "') AND U_IXVINOR_ContractID='" + Objets.StrClean(BaseContractID, False) + "'")
            ' No matching quotation tied to the base contract means the step is skipped and the
            ' undo still commits.
            If Rs1.EoF = False Then
                ' le devis existe, on le duplique
                Dim NouveauDevis As String = SBOTools.DuplicateClosedQuotations_ByDocEntry(Rs1.Fields.Item(0).Value.ToString(), GetSoucheDevisModele("U_Souche"), True)
                ' An empty DocEntry from the duplication means failure: the transaction is rolled
                ' back and SBOTools.LastErrorString is reported.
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
