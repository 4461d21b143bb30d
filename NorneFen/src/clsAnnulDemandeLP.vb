Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools

''' <summary>
''' Undo record of a spot-rental request: a new request (isNewContractID) is terminated, a
''' cancelled one (deleted) is a draft request again, a changed one gets back AncienneInfos.
''' </summary>
<Serializable()>
Public Class clsAnnulDemandeLP
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Converted with CInt in each branch of DoAnnulation, so it must be numeric.
    ''' </summary>
    Public ContractID As String
    Public Client As String
    ''' <summary>
    ''' deleted is tested first in both ToString and DoAnnulation, so a record with both flags set
    ''' is treated as a deletion.
    ''' </summary>
    Public isNewContractID As Boolean
    Public deleted As Boolean
    ''' <summary>
    ''' Used only for an update, with the keys StartDate, EndDate, ContractTemplate, CustomerCode
    ''' and Remarks.
    ''' </summary>
    Public AncienneInfos As New Hashtable

    Public Sub New()
        TypeOperation = enTypeOperation.DemandeLocP
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            Client = info.GetString("Client")
            isNewContractID = info.GetBoolean("isNewContractID")
            deleted = info.GetBoolean("deleted")
            AncienneInfos = info.GetValue("AncienneInfos", GetType(Hashtable))
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
        info.AddValue("ContractID", ContractID)
        info.AddValue("Client", Client)
        info.AddValue("isNewContractID", isNewContractID)
        info.AddValue("deleted", deleted)
        info.AddValue("AncienneInfos", AncienneInfos)
    End Sub

    ''' <summary>
    ''' Same order of tests as DoAnnulation, so the text shown matches the branch the undo will
    ''' take.
    ''' </summary>
    Public Overrides Function ToString() As String
        If deleted Then Return "Suppression de la demande de location ponctuelle n°" & ContractID
        If isNewContractID Then Return "Création de la demande de location ponctuelle n°" & ContractID
        Return "Mise à jour de la demande de location ponctuelle n°" & ContractID
    End Function

    ''' <summary>
    ''' One transaction covers whichever branch runs; the attachments are removed and the record
    ''' marked undone only after the commit.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Const AnnStr As String = "Annulation Demande de location"
        Try
            AddLog(AnnStr & " : Début", 3)
            StartTransaction("")
            If deleted Then
                ' A deleted request is brought back as a draft.
                ReactiveCS(CInt(ContractID), BoSvcContractStatus.scs_Draft, Date.MinValue)
            ElseIf isNewContractID Then
                ' A request created by the operation is removed again.
                SupprimeCS(CInt(ContractID), AnnStr, "Annulation de la demande de location")
            Else
                Dim oSC As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
                If Not oSC.GetByKey(CInt(ContractID)) Then Throw New ExceptionAnnulation(AnnStr & " : Impossible d'accéder à la demande n°" & ContractID, False)
                ' Dates, template, customer and remarks are written back as saved before the
                ' operation.
                oSC.StartDate = CDate(AncienneInfos("StartDate"))
                oSC.EndDate = CDate(AncienneInfos("EndDate"))
                oSC.ContractTemplate = AncienneInfos("ContractTemplate")
                oSC.CustomerCode = AncienneInfos("CustomerCode")
                oSC.Remarks = AncienneInfos("Remarks")
                ' The request writes its end date in both end-date fields.
                oSC.UserFields.Fields.Item("U_IXVINOR_FININIT").Value = oSC.EndDate
                oSC.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = oSC.EndDate
                ' Each line takes the header dates so lines and header stay the same.
                For i As Integer = 0 To oSC.Lines.Count - 1
                    oSC.Lines.SetCurrentLine(i)
                    oSC.Lines.StartDate = oSC.StartDate
                    oSC.Lines.EndDate = oSC.EndDate
                Next
                If oSC.Update() <> 0 Then Throw New ExceptionAnnulation(AnnStr & " : Impossible de modifier la demande n°" & ContractID & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
            ' Commit comes before RemovePJ and MarkAsUndone; if either fails, the request changes
            ' stay committed and the error is still raised.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            RemovePJ()
            MarkAsUndone()
            AddLog(AnnStr & " : Fin", 4)
        Catch ex As Exception
            ' Rolls back only while the transaction is open; other exceptions are wrapped as
            ' ExceptionAnnulation with the message on the status bar.
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            If TypeOf ex Is ExceptionAnnulation Then Throw
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

End Class
