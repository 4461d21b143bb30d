Imports MG2S_SBOClass

''' <summary>
''' Undo record of a commissioning: the contracts it created (ColNewCS), the delivery notes it used
''' (ColBLs), the model quotation and site.
''' </summary>
<Serializable()>
Public MustInherit Class clsAnnulMiseEnService_generic
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public ColNewCS As New Collection
    Public ColBLs As New Collection
    Public DevisModele As String
    Public Chantier As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
    End Sub

    Public Sub SupprimeCScréés(ByVal pAnnStr As String)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ToString() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub DoAnnulation()
        Throw New NotImplementedException()
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceLD_BL
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceLD_BL
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceLD_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceLD_FE
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceCD_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCD
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceCE_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_FE
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceCE_CS
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_CS
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
