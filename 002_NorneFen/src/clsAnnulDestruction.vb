Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools

''' <summary>
''' Undo record of a destruction: the card gets back what SaveInfoFE kept of it (customer,
''' agency, status) and goes back on the contracts that held it.
''' </summary>
<Serializable()>
Public Class clsAnnulDestruction
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public IdFE As Integer

    Public Sub New()
        TypeOperation = enTypeOperation.Destruction
    End Sub

    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            IdFE = info.GetInt32("IdFE")
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", IdFE)
        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Overrides Function ToString() As String
        Return "Destruction de la fiche d'équipement " & IdFE.ToString
    End Function

    Public Overrides Sub DoAnnulation()
        Try
            AddLog("Annulation Destruction : Début", 3)
            StartTransaction("")
            RestaureFEetCS("Annulation Destruction")

            ' The card goes back on each contract it was taken off, unless it is on it again.
            Dim oFE As CustomerEquipmentCards = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
            Dim oSC As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            If ColCS.Count > 0 AndAlso Not oFE.GetByKey(IdFE) Then Throw New ExceptionAnnulation("Annulation Destruction : Impossible d'acceder à l'équipement n°" & IdFE.ToString, False)
            For Each numCS As String In ColCS
                If Not oSC.GetByKey(CInt(numCS)) Then Throw New ExceptionAnnulation("Annulation Destruction : Impossible d'acceder au contrat n°" & numCS, False)
                Dim OnContract As Boolean = False
                For i As Integer = 0 To oSC.Lines.Count - 1
                    oSC.Lines.SetCurrentLine(i)
                    If oSC.Lines.ItemCode = oFE.ItemCode AndAlso oSC.Lines.InternalSerialNum = oFE.InternalSerialNum Then OnContract = True
                Next
                If Not OnContract Then
                    If oSC.Lines.InternalSerialNum <> "" Then oSC.Lines.Add()
                    oSC.Lines.ItemCode = oFE.ItemCode
                    oSC.Lines.ItemName = oFE.ItemDescription
                    oSC.Lines.InternalSerialNum = oFE.InternalSerialNum
                    oSC.Lines.ManufacturerSerialNum = oFE.ManufacturerSerialNum
                    If oSC.Update() <> 0 Then Throw New ExceptionAnnulation("Annulation Destruction : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Next

            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            RemovePJ()
            MarkAsUndone()
            AddLog("Annulation Destruction : Fin", 4)
        Catch ex As Exception
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

End Class
