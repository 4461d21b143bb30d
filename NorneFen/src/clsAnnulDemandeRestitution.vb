Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools

''' <summary>
''' Undo record of a return request: the request fields of the recorded cards (ColFE) are cleared
''' and the request's events cancelled.
''' </summary>
<Serializable()>
Public Class clsAnnulDemandeRestitution
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Used when a return request is recorded; the cards concerned are kept in the base class's
    ''' ColFE.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.DemandeRestitution
    End Sub

    ''' <summary>
    ''' No fields of its own to read; everything comes from the base class.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' Only the base class data is written.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
    End Sub

    Public Overrides Function ToString() As String
        ' For ColFE holding "12" and "15" the loop gives "... équipement 12, 15, " and Substring
        ' drops the last comma and space.
        Dim Texte As String = "Demande de restitution n°" & NumOperation & " : fiche(s) d'équipement "
        For Each InsID As String In ColFE
            Texte &= InsID & ", "
        Next
        Return Texte.Substring(0, Texte.Length - 2)
    End Function

    Public Overrides Sub DoAnnulation()
        Dim oFE As CustomerEquipmentCards = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        Try
            AddLog("Annulation Demande de restitution : Début", 3)
            StartTransaction("")
            ' Each card gets DmdRestitu "N", an empty return date and empty return details; one
            ' card that cannot be read or updated rolls back every card.
            For Each InsID As String In ColFE
                If Not oFE.GetByKey(CInt(InsID)) Then Throw New ExceptionAnnulation("Annulation Demande de restitution : Impossible d'accéder à l'équipement n°" & InsID, False)
                oFE.UserFields.Fields.Item("U_IXVINOR_DmdRestitu").Value = "N"
                oFE.UserFields.Fields.Item("U_MG2S_RestDate").SetNullValue()
                oFE.UserFields.Fields.Item("U_MG2S_RestInfos").Value = ""
                If oFE.Update() <> 0 Then Throw New ExceptionAnnulation("Annulation Demande de restitution : Impossible de modifier l'équipement n°" & InsID & " : " & SBOcomp.GetLastErrorDescription, False)
            Next
            ' Commit comes before RemovePJ and MarkAsUndone, so a failure in those leaves the
            ' cards already cleared.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            RemovePJ()
            MarkAsUndone()
            AddLog("Annulation Demande de restitution : Fin", 4)
        Catch ex As Exception
            ' Rolls back only while the transaction is open; other exceptions are wrapped as
            ' ExceptionAnnulation with the message on the status bar.
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            If TypeOf ex Is ExceptionAnnulation Then Throw
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

End Class
