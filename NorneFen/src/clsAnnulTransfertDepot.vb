' Undoes a depot transfer: RestaureFEetCS runs inside a transaction, which is then committed,
' after which RemovePJ and MarkAsUndone are called.
Imports System
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms
Imports SAPbobsCOM

Imports MG2S_SBOClass.SBOTools

<Serializable()> _
Public Class clsAnnulTransfertDepot
    Inherits clsAnnulation
    Implements ISerializable


    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.Transfert_Depot
    End Sub

    ''' <summary>
    ''' Annulation du transfert de dépot
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        ' Any failure, including one from RestaureFEetCS, rolls back if a transaction is still
        ' open and is rethrown as an ExceptionAnnulation carrying only the message.
        Try
            AddLog("Annulation Transfert Dépot : Début", 3)
            StartTransaction("")
            RestaureFEetCS("Annulation Transfert Dépot")
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            ' RemovePJ and MarkAsUndone run after the commit; if either throws, InTransaction
            ' decides whether the catch still issues a rollback.
            RemovePJ()
            MarkAsUndone()
            AddLog("Annulation Transfert Dépot : Fin", 4)
        Catch ex As Exception
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return "Transfert de dépôt n°" & NumOperation
    End Function

    ''' <summary>
    ''' Only the base state is serialized because the class adds no fields; both serialization
    ''' members just forward to the base.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)

    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)


    End Sub

End Class
