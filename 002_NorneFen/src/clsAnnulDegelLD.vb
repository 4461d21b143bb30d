Imports MG2S_SBOClass

''' <summary>
''' Undo record of an unfreeze.
''' </summary>
<Serializable()>
Public Class clsAnnulDegelLD
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public ContractID As String
    Public AncienDevis As String
    Public InfosDevis As Hashtable

    Public Sub New()
        TypeOperation = enTypeOperation.Degel
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub setinfosFE(ByVal pInfos As Hashtable)
        Throw New NotImplementedException()
    End Sub

    Public Sub setinfosCS(ByVal pInfos As Hashtable)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ToString() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub DoAnnulation()
        Throw New NotImplementedException()
    End Sub

End Class
