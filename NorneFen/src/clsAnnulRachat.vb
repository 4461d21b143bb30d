' Cancels a recorded 'Rachat' operation for the equipment card identified by IdFE. DoAnnulation
' opens a transaction, calls RestaureFEetCS, and commits. Only after the commit does it call
' RemovePJ and MarkAsUndone. IdFE is written and read through ISerializable next to the base class
' state, so it survives a serialize/deserialize round trip.
Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

<Serializable()> Friend Class clsAnnulRachat
    Inherits clsAnnulation
    Implements ISerializable

#Region "Variables"
    Public IdFE As String
#End Region
#Region "Procedures liées à la sérialisation"
    ''' <summary>
    ''' The base state is written first, then IdFE under the key "IdFE". The deserializing
    ''' constructor must read that same key name.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", IdFE)
        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            IdFE = info.GetString("IdFE")
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region
#Region "Constructeur"
    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.Rachat
    End Sub
#End Region

    Public Overrides Sub DoAnnulation()
        Try
            AddLog("Annulation Rachat : Début", 3)
            StartTransaction("")
            RestaureFEetCS("Annulation Rachat")
            ' RemovePJ and MarkAsUndone run only after this commit succeeds. If either of them
            ' throws, the catch finds InTransaction and rolls back when that flag is still set.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            RemovePJ()
            MarkAsUndone()
            AddLog("Annulation Rachat : Fin", 4)
        Catch ex As Exception
            ' Every failure, including one raised by RestaureFEetCS, is rethrown as
            ' ExceptionAnnulation with the flag False.
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub
    Public Overrides Function ToString() As String
        Return "Rachat de la fiche d'équipement " & IdFE
    End Function
End Class
