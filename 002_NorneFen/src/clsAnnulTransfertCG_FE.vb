Imports MG2S_SBOClass

''' <summary>
''' Undo record of the transfer of a card under warranty.
''' </summary>
<Serializable()>
Public Class clsAnnulTransfertCG_FE
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public IdFE As Integer
    Public AncienContractId As String
    Public NewContractId As String
    Public Client As String
    Public ancienneDate As Date
    Public AncienDevis As String
    Public InfosDevis As Hashtable

    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCG_FE
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
    End Sub

    Public Overrides Function ToString() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub DoAnnulation()
        Throw New NotImplementedException()
    End Sub

End Class
