Imports MG2S_SBOClass

''' <summary>
''' Undo record of a return request.
''' </summary>
<Serializable()>
Public Class clsAnnulDemandeRestitution
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public Sub New()
        TypeOperation = enTypeOperation.DemandeRestitution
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
