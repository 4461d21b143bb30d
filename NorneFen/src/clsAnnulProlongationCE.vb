Imports System.Runtime.Serialization
Imports SAPbobsCOM
Imports MG2S_ClassLib.Objets
Imports MG2S_SBOClass.SBOTools

<Serializable()> Friend Class clsAnnulProlongationCE
    Inherits clsAnnulation
    Implements ISerializable

    Public ContractID As String
    ''' <summary>
    ''' Nothing means no new contract was created. DoAnnulation and ToString both branch on it.
    ''' </summary>
    Public NewContractID As String
    Public DateDeFin As Date
    Public AncienSuiviRen As String
    ''' <summary>
    ''' Nothing skips the whole quotation step in DoAnnulation.
    ''' </summary>
    Public AncienDevis As String

    Public Sub New()
        Me.TypeOperation = enTypeOperation.ProlongationCE
    End Sub

    ''' <summary>
    ''' The key names here must match the ones read in the serialization constructor below.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("DateDeFin", DateDeFin)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("AncienSuiviRen", AncienSuiviRen)
            info.AddValue("AncienDevis", AncienDevis)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' A missing key does not fail the load. Fields after it stay Nothing, and AncienSuiviRen is
    ''' empty when it was not read.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            DateDeFin = info.GetDateTime("DateDeFin")
            NewContractID = info.GetString("NewContractID")
            AncienSuiviRen = info.GetString("AncienSuiviRen")
            AncienDevis = info.GetString("AncienDevis")
        Catch ex As Exception
            ' Only AncienSuiviRen gets a fallback, so DoAnnulation writes an empty string rather
            ' than Nothing into its user field.
            If AncienSuiviRen Is Nothing Then AncienSuiviRen = ""
        End Try
    End Sub

    Public Overrides Sub DoAnnulation()
        Dim ErrCode As Integer = Nothing
        Dim ErrMsg As String = ""
        Dim oCS As ServiceContracts
        Dim RS As Recordset
        Dim vColNewFEs As New Collection

        AddLog("ProlongationCE_Annulation : Début", LogLevel.Error)

        oCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        RS = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        Dim sID As String = ContractID

        ' The check runs before the transaction opens, so a refusal needs no rollback.
        If checkServicesCallsOnCS(sID.ToString) Then
            Throw New ExceptionAnnulation("ProlongationCE_Annulation : Validation impossible, il existe un appel de service sur ce contrat", False)
        End If

        StartTransaction("")

        '1) on supprime le contrat de location créé (par Relink new-old) (si existant)

        If (NewContractID IsNot Nothing) Then
            ' The InsIDs are collected first so that step 2 can add the same equipment back onto
            ' the original contract.
            RS.DoQuery("select InsID from CTR1 where ContractID='" & Replace(NewContractID, "'", "''") & "'")
            Do While Not RS.EoF()
                vColNewFEs.Add(RS.Fields.Item(0).Value.ToString)
                RS.MoveNext()
            Loop

            ' Both the unlink and the load must succeed; if either fails, the transaction is
            ' rolled back and the undo stops.
            If UnLinkServiceContract(NewContractID) AndAlso oCS.GetByKey(NewContractID) Then

                ' The new contract is terminated as of now, not removed.
                oCS.Status = BoSvcContractStatus.scs_Terminated
                oCS.TerminationDate = Now

                If oCS.Update() <> 0 Then
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                End If

                ' Contains is checked first because removing a missing key from a VB Collection
                ' throws.
                If colBackupLinkServiceContract.Contains(sID) Then
                    colBackupLinkServiceContract.Remove(sID.ToString)
                End If
            Else
                EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
            End If
        End If



        AddLog("ProlongationCE_Annulation : Mise à jour du contrat de location", LogLevel.Force)
        '2) on remet à jour le contrat de location
        If Not oCS.GetByKey(sID) Then
            EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible d'accéder au contrat de service numéro " & sID.ToString, False)
        End If

        ' An InsID with no OINS row is skipped. The first line is filled directly while the
        ' contract has no lines, and a new line is added otherwise.
        For Each fe As String In vColNewFEs
            RS.DoQuery("select * from OINS where insid='" & Replace(fe, "'", "''") & "'")
            If Not RS.EoF Then
                If oCS.Lines.Count > 0 Then
                    oCS.Lines.Add()
                End If

                oCS.Lines.InternalSerialNum = RS.Fields.Item("InternalSN").Value
                oCS.Lines.ItemCode = RS.Fields.Item("ItemCode").Value
                oCS.Lines.ItemName = RS.Fields.Item("ItemName").Value
                oCS.Lines.ItemGroup = RS.Fields.Item("ItemGroup").Value
                oCS.Lines.ManufacturerSerialNum = RS.Fields.Item("manufSN").Value

            End If
            RS.MoveNext()
        Next


        ' The saved end date is written to the header, to the user field and, through the loop
        ' below, to every line, including those just added.
        oCS.EndDate = DateDeFin
        oCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = DateDeFin
        oCS.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = AncienSuiviRen

        For i As Integer = 0 To oCS.Lines.Count - 1
            oCS.Lines.SetCurrentLine(i)
            oCS.Lines.EndDate = oCS.EndDate
        Next

        If oCS.Update() <> 0 Then
            SBOcomp.GetLastError(ErrCode, ErrMsg)
            EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationCE_Annulation : Impossible d'annuler la prolongation du contrat de service de location ! Err#" & ErrCode.ToString & ":" & ErrMsg, False)
        End If
        AddLog("ProlongationCE_Annulation : Mise à jour du contrat de location effectuée", LogLevel.Info)


        If (AncienDevis IsNot Nothing) Then
            AddLog("ProlongationCE_Annulation : Modification des Devis ", LogLevel.Force)
            ' Closes the quotation of both the original and the new contract, each looked up by
            ' its code.
            RS.DoQuery("Select U_NumDevis, Code from [@IXVINOR_CONTRATSERVICE] where code in('" & Replace(sID, "'", "''") & "','" & Replace(NewContractID, "'", "''") & "')")

            Do While Not RS.EoF()
                AddLog("ProlongationCE_Annulation : Cloture du Devis (UI) " & RS.Fields.Item(0).Value.ToString, LogLevel.Force)
                frmDevis.CloseDevis(RS.Fields.Item(0).Value.ToString, RS.Fields.Item(1).Value.ToString, "", -1)
                RS.MoveNext()

            Loop
            ' Duplicates the old closed quotation, found from AncienDevis and ContractID, into the
            ' series read from U_Souche. The new document's DocNum is then stored on the original
            ' contract's row.
            Dim devisDocentry As String = DuplicateClosedQuotations_ByDocEntry(GetDocEntryDevisModele(AncienDevis, ContractID, ""), GetSoucheDevisModele("U_Souche"), True)
            Dim vDevisNumDoc As String = GetDocNumDevisModele(devisDocentry)

            RS.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & Replace(devisDocentry, "'", "''") & "') where code='" & Replace(sID.ToString, "'", "''") & "'")
        End If

        ' Here MarkAsUndone comes before the commit, whereas in clsAnnulFinContratCD it comes
        ' after RemovePJ.
        MarkAsUndone()
        EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevel.Error, False, "Opération annulée")
        RemovePJ()
        '4)Correction des appels de service
        AddLog("ProlongationCE_Annulation : Correction des appels de service", LogLevel.Force)
        ' This step runs after the commit, and its exception is the only one in this method raised
        ' with True as the second argument.
        If Not CorrectServiceContractNextKey() Then
            EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
            Throw New ExceptionAnnulation("La prolongation du contrat d'entretien a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If
        AddLog("ProlongationCE_Annulation : prolongation annulé", LogLevel.Force)


    End Sub
    ''' <summary>
    ''' The warning is added only when the extension created a new contract.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim aStr As String = "Prolongation du contrat d'entretien n°" & ContractID
        If NewContractID IsNot Nothing Then
            aStr &= vbCrLf & "Attention : le contrat d'entretien n°" & NewContractID & " sera supprimé, et la(es) FE réintégrée(s) au contrat initial (n°" & ContractID & ") lors de l'annulation"
        End If
        Return aStr
    End Function


End Class
