Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools

''' <summary>
''' Undo record of a destruction: the card gets back what SaveInfoFE kept of it (customer,
''' agency, status), and the contracts that held it get back their cards.
''' </summary>
<Serializable()>
Public Class clsAnnulDestruction
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    Public IdFE As Integer
    ''' <summary>Contract number → the InsIDs of its lines when it was recorded.</summary>
    Public CardsOfCS As New Hashtable

    ''' <summary>
    ''' Used when a destruction is recorded; it tags the stored operation as a destruction.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.Destruction
    End Sub

    ''' <summary>
    ''' A missing or mistyped key is replaced by one generic error, and the record does not load.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            IdFE = info.GetInt32("IdFE")
            CardsOfCS = info.GetValue("CardsOfCS", GetType(Hashtable))
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Base data is written first, then the two keys that the deserializing constructor reads back
    ''' under the same names.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", IdFE)
            info.AddValue("CardsOfCS", CardsOfCS)
        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>A contract is recorded with its cards, read before the destruction unlinks it.</summary>
    Public Shadows Sub AddElements(ByVal id As String, ByVal type As enTypeElement)
        MyBase.AddElements(id, type)
        ' Only contracts get a snapshot, and only once each: a later call, made after unlinking,
        ' cannot replace it, and Hashtable.Add never meets a duplicate key.
        If type = enTypeElement.ContratDeService AndAlso Not CardsOfCS.ContainsKey(id) Then
            Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            Dim Cards As New Collection
            ' Lines without a card are left out, and ORDER BY Line keeps the order that
            ' DoAnnulation replays. A contract with no card lines still gets an empty collection.
            oRs.DoQuery("SELECT InsID FROM CTR1 WHERE InsID IS NOT NULL AND ContractID=" & CInt(id) & " ORDER BY Line")
            Do Until oRs.EoF
                Cards.Add(oRs.Fields.Item("InsID").Value.ToString)
                oRs.MoveNext()
            Loop
            CardsOfCS.Add(id, Cards)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Destruction de la fiche d'équipement " & IdFE.ToString
    End Function

    Public Overrides Sub DoAnnulation()
        Try
            AddLog("Annulation Destruction : Début", 3)
            StartTransaction("")
            ' This runs inside the same transaction, so a failure on any contract below also rolls
            ' back the card restore.
            RestaureFEetCS("Annulation Destruction")

            ' A contract that no longer holds its cards (it was unlinked) is given them back.
            Dim oSC As ServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            Dim oRs As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            For Each numCS As String In CardsOfCS.Keys
                If Not oSC.GetByKey(CInt(numCS)) Then Throw New ExceptionAnnulation("Annulation Destruction : Impossible d'acceder au contrat n°" & numCS, False)
                ' Only the contract type is checked: a serial-number contract is left as it is,
                ' whatever lines it has.
                If oSC.ContractType = BoContractTypes.ct_SerialNumber Then Continue For
                oSC.ContractType = BoContractTypes.ct_SerialNumber
                ' The first card found fills the current line, and each later one adds a line.
                ' Example: cards 12, 15 and 20, with 15 gone from OINS, put 12 on line one and 20
                ' on an added line two.
                Dim IndexLine As Integer = 0
                For Each InsID As String In CType(CardsOfCS(numCS), Collection)
                    oRs.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN FROM OINS WHERE InsID=" & CInt(InsID))
                    ' A card deleted since the destruction is skipped without error and does not
                    ' use up a line.
                    If oRs.EoF Then Continue For
                    If IndexLine <> 0 Then oSC.Lines.Add()
                    IndexLine += 1
                    oSC.Lines.ItemCode = oRs.Fields.Item("ItemCode").Value.ToString
                    oSC.Lines.ItemName = oRs.Fields.Item("ItemName").Value.ToString
                    oSC.Lines.ItemGroup = CInt(oRs.Fields.Item("ItemGroup").Value)
                    oSC.Lines.InternalSerialNum = oRs.Fields.Item("InternalSN").Value.ToString
                    oSC.Lines.ManufacturerSerialNum = oRs.Fields.Item("manufSN").Value.ToString
                Next
                If oSC.Update() <> 0 Then Throw New ExceptionAnnulation("Annulation Destruction : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
                ' The contract number leaves colBackupLinkServiceContract only after its update
                ' has succeeded.
                If colBackupLinkServiceContract.Contains(numCS) Then colBackupLinkServiceContract.Remove(numCS)
            Next

            ' RemovePJ and MarkAsUndone run after the commit; if they throw, the restore stays
            ' committed and the error is still reported.
            EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            RemovePJ()
            MarkAsUndone()
            AddLog("Annulation Destruction : Fin", 4)
        Catch ex As Exception
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' Every exception, including an ExceptionAnnulation thrown above, is rethrown as a new
            ' one that carries only its message and False.
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

End Class
