''' <summary>
''' Undo record of the transfer of a card under warranty: the undo of a card's transfer, then the
''' contract that was moved to the new start date gets its former dates back.
''' </summary>
<Serializable()>
Friend Class clsAnnulTransfertCG_FE
    Inherits clsAnnulTransfertLD_FE
    Implements Runtime.Serialization.ISerializable

    Public AncienneDate As Date

    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCG_FE
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            AncienneDate = info.GetDateTime("AncienneDate")
        Catch ex As Exception
            AncienneDate = Nothing
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("AncienneDate", AncienneDate)
    End Sub

    Public Overrides Sub DoAnnulation()
        MyBase.DoAnnulation()
        ' Only a contract that held this card alone was moved to the new start date; a shared one
        ' was copied, and the copy is gone with the base undo.
        If NewContractId Is Nothing AndAlso AncienneDate <> Nothing Then
            clsAnnulTransfertCG_CS.RetablitDebutContrat(CInt(AncienContractId), AncienneDate, "AnnulTransfertCG_FE")
        End If
    End Sub

End Class
