Imports SAPbobsCOM
<Serializable()>
 Friend Class clsAnnulTransfertCG_CS
    Inherits clsAnnulTransfertLD_CS
    Implements Runtime.Serialization.ISerializable

    Public AncienneDate As Date

    Public Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("AncienneDate", AncienneDate)
    End Sub


    Public Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ' This key must match the one written in GetObjectData. If it is missing, AncienneDate
            ' stays at Nothing.
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch ex As Exception
            AncienneDate = Nothing
        End Try
        
    End Sub

    Public Overrides Sub DoAnnulation()
        ' The base undo runs before the dates change, and gives the contract its former end date
        ' back (RestoreInfoCS): only its start date is restored here, when an old one is known. A
        ' Date left at Nothing (its default value) skips this step.
        MyBase.DoAnnulation()
        If ContractID <> NewContractID And AncienneDate <> Nothing Then
            RetablitDebutContrat(CInt(ContractID), AncienneDate, "AnnulTransfertCG_CS", True)
        End If

    End Sub

    ''' <summary>
    ''' Moves a warranty contract back to pDebut, keeping its length (or its end date when
    ''' pGardeFin), for the undo of a transfer that had moved it to a new start date.
    ''' </summary>
    Friend Shared Sub RetablitDebutContrat(ByVal pContractID As Integer, ByVal pDebut As Date, ByVal pSource As String, Optional ByVal pGardeFin As Boolean = False)
        Dim oContract As SAPbobsCOM.ServiceContracts = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        If oContract.GetByKey(pContractID) Then
            ''Tout d'abord, nous allons apporter une petite modification aux dates : 
            Dim nDuree As Integer = DateDiff(DateInterval.Day, oContract.StartDate, oContract.EndDate)

            ' The length is measured before StartDate is overwritten, so this order matters.
            ' For example, 1 Mar to 31 Mar gives 30 days, and a pDebut of 1 Jan then
            ' gives an end date of 31 Jan.
            oContract.StartDate = pDebut
            If Not pGardeFin Then oContract.EndDate = DateAdd(DateInterval.Day, nDuree, oContract.StartDate)

            ' Each line gets the header dates so that all lines cover the same period.
            For i As Integer = 0 To oContract.Lines.Count - 1
                oContract.Lines.SetCurrentLine(i)
                oContract.Lines.StartDate = oContract.StartDate
                oContract.Lines.EndDate = oContract.EndDate
            Next

            If oContract.Update <> 0 Then
                Throw New ExceptionAnnulation(pSource & " : Le transfert a été annulé, néanmoins, les anciennes date du contrat n'ont pu être rétablies (début : " & Format(pDebut, "dd/MM/yyyy") & " ; Fin : " & Format(oContract.EndDate, "dd/MM/yyyy") & ")", True)
            End If

        End If
    End Sub

    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCG_CS
    End Sub

    Public Overrides Overloads Function ToString() As String
        Dim txt As String
        txt = "Transfert du contrat de garantie n°" & ContractID & " qui appratenais à " & Client
        If NewContractID IsNot Nothing AndAlso ContractID <> NewContractID Then txt &= vbCrLf & "Attention : le contrat de garantie n°" & NewContractID & " sera supprimé, et la/les FE réintégré au contrat initial (n°" & ContractID & ") lors de l'annulation"
        Return txt
    End Function

End Class
