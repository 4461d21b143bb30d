' Cancels a 'ReintegrationCS' operation contract by contract. For each stored contract number it
' calls ReactiveCS with the saved status and end date, then reloads the contract as a
' serial-number contract. For each stored equipment card it copies the contract's customer onto
' the card, clears a user field, and rebuilds one contract line from the OINS row. All contract
' and card updates share one transaction, which is committed after MarkAsUndone. RemovePJ and
' CorrectServiceContractNextKey then run outside it. The three hashtables are keyed by the same
' contract numbers.
Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

<Serializable()> Friend Class clsAnnulReintegrationLD_CS
    Inherits clsAnnulation
    Implements ISerializable

#Region "Variables"
    ''' <summary>
    ''' Key is a contract number string. Value is a Collection of equipment InsID strings, as cast
    ''' in DoAnnulation. Its keys drive both the cancellation loop and ToString.
    ''' </summary>
    Public CorrespondanceCSRIN_FE As Hashtable
    ''' <summary>
    ''' Looked up by contract number and passed to ReactiveCS together with the matching
    ''' CorrespondanceCSRIN_TermDate entry.
    ''' </summary>
    Public CorrespondanceCSRIN_Status As Hashtable
    Public CorrespondanceCSRIN_TermDate As Hashtable
#End Region
#Region "Procedures liées à la sérialisation"
    ''' <summary>
    ''' All three tables are stored under fixed key names, which the deserializing constructor reads
    ''' back.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("CorrespondanceCSRIN_FE", CorrespondanceCSRIN_FE)
            info.AddValue("CorrespondanceCSRIN_Status", CorrespondanceCSRIN_Status)
            info.AddValue("CorrespondanceCSRIN_TermDate", CorrespondanceCSRIN_TermDate)
        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            CorrespondanceCSRIN_FE = info.GetValue("CorrespondanceCSRIN_FE", GetType(Hashtable))
            CorrespondanceCSRIN_Status = info.GetValue("CorrespondanceCSRIN_Status", GetType(Hashtable))
            CorrespondanceCSRIN_TermDate = info.GetValue("CorrespondanceCSRIN_TermDate", GetType(Hashtable))
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region
#Region "Constructeur"
    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.ReintegrationCS
    End Sub
#End Region
    Public Overrides Sub DoAnnulation()
        ' These business objects are created once and reused for every contract and card in the
        ' loops below.
        Dim oEquip As CustomerEquipmentCards = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards), CustomerEquipmentCards)
        Dim oSC As ServiceContracts = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts), ServiceContracts)
        Dim oRs As Recordset = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
        AddLog("ReintegrationLD_CS_Annulation : Début", 3)
        StartTransaction("")
#Region "Phase 1 annulation des réintégrations sur tout le contrat"
        For Each numCS As String In CorrespondanceCSRIN_FE.Keys
            AddLog("ReintegrationLD_CS_Annulation : Contrat " & numCS, 3)
            ' ReactiveCS runs before GetByKey, so oSC is loaded only after that call for the same
            ' contract.
            ReactiveCS(numCS, CorrespondanceCSRIN_Status(numCS), CorrespondanceCSRIN_TermDate(numCS))
            If Not oSC.GetByKey(numCS) Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible d'acceder au contrat n°" & numCS, False)
            End If
            oSC.ContractType = BoContractTypes.ct_SerialNumber
            ' The first InsID fills the contract's current line, and each later InsID adds a line
            ' first. With three InsIDs, Lines.Add is called twice and three lines are filled.
            Dim IndexLine As Integer = 0
            For Each InsID As String In CType(CorrespondanceCSRIN_FE(numCS), Collection)
                AddLog("ReintegrationLD_CS_Annulation : InsID " & InsID, 3)
                If Not oEquip.GetByKey(InsID) Then
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible d'acceder à l'équipement n°" & InsID, False)
                End If
                ' The card takes the customer of the contract it is being put back on.
                oEquip.CustomerCode = oSC.CustomerCode
                oEquip.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
                If oEquip.Update() <> 0 Then
                    ' The error text is read before EndTransaction so the message describes the
                    ' failed card Update.
                    Dim sErr As String = SBOcomp.GetLastErrorDescription
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible de modifier l'équipement n°" & InsID & " : " & sErr, False)
                End If
                If IndexLine <> 0 Then
                    oSC.Lines.Add()
                End If
                IndexLine += 1
                ' CInt makes InsID an integer before it is joined into the query, so a non-numeric
                ' InsID throws here.
                oRs.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID =" & CInt(InsID))
                ' When OINS has no row for the InsID, the current line keeps whatever values it
                ' already had.
                If Not oRs.EoF Then
                    oSC.Lines.ItemName = oRs.Fields.Item("ItemName").Value.ToString
                    oSC.Lines.ItemCode = oRs.Fields.Item("ItemCode").Value.ToString
                    oSC.Lines.ItemGroup = CInt(oRs.Fields.Item("ItemGroup").Value.ToString)
                    oSC.Lines.InternalSerialNum = oRs.Fields.Item("InternalSN").Value.ToString
                    oSC.Lines.ManufacturerSerialNum = oRs.Fields.Item("manufSN").Value.ToString
                End If
            Next
            ' The contract is saved once, after all of its lines are filled.
            If oSC.Update <> 0 Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_CS_Annulation : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next
#End Region
        ' MarkAsUndone runs inside the transaction, so it is committed together with the contract
        ' and card updates.
        MarkAsUndone()
        EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        RemovePJ()
#Region "Phase 2 correction des appels de service"
        AddLog("ReintegrationLD_CS_Annulation : Correction des appels de service", 4)
        If Not CorrectServiceContractNextKey() Then
            EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' This exception carries True, unlike every other failure path in this method, which
            ' passes False.
            Throw New ExceptionAnnulation("La réintégration du contrat de location a(ont) été annulée(s), mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If
#End Region
        AddLog("ReintegrationLD_CS_Annulation : réintégration annulée", 4)
    End Sub
    Public Overrides Function ToString() As String
        ' Example: NumOperation 8 with keys "12" and "15" gives "Réintégration n°8", a new line,
        ' then "Concernant le(s) contrat(s) 12, 15.". The final ", " is cut by Substring and a
        ' period is added. The contract order follows Hashtable enumeration.
        ToString = "Réintégration n°" & NumOperation
        If CorrespondanceCSRIN_FE.Count > 0 Then
            ToString &= vbNewLine & "Concernant le(s) contrat(s) "
            For Each numCS As String In CorrespondanceCSRIN_FE.Keys
                ToString &= numCS & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2) & "."
        End If
    End Function
End Class
