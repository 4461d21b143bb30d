' Cancels a 'ReintegrationFE' operation in two phases inside one transaction. Phase 1 handles
' contracts listed in CorrespondanceCSPartiels_FE: each stored equipment card gets the contract's
' customer and a cleared user field, and a contract line is appended for it from OINS. This phase
' does not call ReactiveCS or change the contract type. Phase 2 handles contracts in
' CorrespondanceCSRIN_FE the same way as the contract-level cancellation: ReactiveCS with the
' saved status and end date, serial-number contract type, and lines filled from the first current
' line onward. MarkAsUndone and the commit follow. RemovePJ and CorrectServiceContractNextKey run
' after the commit.
Imports SAPbobsCOM
Imports MG2S_SBOClass.SBOTools
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap

<Serializable()> Friend Class clsAnnulReintegrationLD_FE
    Inherits clsAnnulation
    Implements ISerializable

#Region "Variables"
    ''' <summary>
    ''' Key is a contract number. Value is a Collection of InsID strings handled in phase 2 with
    ''' ReactiveCS.
    ''' </summary>
    Public CorrespondanceCSRIN_FE As Hashtable
    ''' <summary>
    ''' Same key/value shape, handled in phase 1 with no ReactiveCS call and no contract type
    ''' change.
    ''' </summary>
    Public CorrespondanceCSPartiels_FE As Hashtable

    ''' <summary>
    ''' Looked up by contract number only in phase 2, together with CorrespondanceCSRIN_TermDate.
    ''' </summary>
    Public CorrespondanceCSRIN_Status As Hashtable
    Public CorrespondanceCSRIN_TermDate As Hashtable
#End Region
#Region "Procedures liées à la sérialisation"
    ''' <summary>
    ''' All four tables are written under fixed key names. The deserializing constructor reads the
    ''' same names, and a mismatch makes it throw "Impossible de désérialiser l'objet".
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("CorrespondanceCSRIN_FE", CorrespondanceCSRIN_FE)
            info.AddValue("CorrespondanceCSRIN_Status", CorrespondanceCSRIN_Status)
            info.AddValue("CorrespondanceCSRIN_TermDate", CorrespondanceCSRIN_TermDate)
            info.AddValue("CorrespondanceCSPartiels_FE", CorrespondanceCSPartiels_FE)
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
            CorrespondanceCSPartiels_FE = info.GetValue("CorrespondanceCSPartiels_FE", GetType(Hashtable))
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
#End Region
#Region "Constructeur"
    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.ReintegrationFE
    End Sub
#End Region
    ''' <summary>
    ''' oEquip, oSC and oRs are shared by both phases. Each phase reloads them with GetByKey or
    ''' DoQuery before using them.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim oEquip As CustomerEquipmentCards = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards), CustomerEquipmentCards)
        Dim oSC As ServiceContracts = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts), ServiceContracts)
        Dim oRs As Recordset = DirectCast(SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset), Recordset)
        AddLog("ReintegrationLD_FE_Annulation : Début", 3)
        StartTransaction("")

#Region "Phase 1 annulation des réintégrations partielle"
        AddLog("ReintegrationLD_FE_Annulation : Phase 1 annulation des réintégrations partielle", 3)

        ' Each partial contract is loaded as it stands. Its contract type is left unchanged and
        ' ReactiveCS is not called for it.
        For Each numCS As String In CorrespondanceCSPartiels_FE.Keys
            AddLog("ReintegrationLD_FE_Annulation : Contrat " & numCS, 3)
            If Not oSC.GetByKey(numCS) Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder au contrat n°" & numCS, False)
            End If


            For Each InsID As String In CType(CorrespondanceCSPartiels_FE(numCS), Collection)
                AddLog("ReintegrationLD_FE_Annulation : InsID " & InsID, 3)
                ' A missing card rolls back the whole transaction, including any contracts already
                ' updated earlier in the loop.
                If Not oEquip.GetByKey(InsID) Then
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder à l'équipement n°" & InsID, False)
                End If
                oEquip.CustomerCode = oSC.CustomerCode
                oEquip.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
                If oEquip.Update() <> 0 Then
                    Dim sErr As String = SBOcomp.GetLastErrorDescription
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier l'équipement n°" & InsID & " : " & sErr, False)
                End If
                ' Unlike phase 2, this test uses the contract's current line count instead of a
                ' counter. A line is added before each InsID whenever Count is non-zero, so new
                ' lines go after the existing ones. When Count is 0, the current line is filled
                ' directly.
                If oSC.Lines.Count <> 0 Then
                    oSC.Lines.Add()
                End If
                ' CInt turns InsID into an integer before it is joined into the query, so a
                ' non-numeric InsID throws here.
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
            ' The contract is saved once, after all cards listed for it are processed.
            If oSC.Update <> 0 Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next
#End Region

#Region "Phase 2 annulation des réintégrations totales"
        AddLog("ReintegrationLD_FE_Annulation : Phase 2 annulation des réintégrations totales", 3)
        For Each numCS As String In CorrespondanceCSRIN_FE.Keys
            AddLog("ReintegrationLD_FE_Annulation : Contrat " & numCS, 3)
            ' ReactiveCS runs before GetByKey, so the contract is loaded only after that call.
            ReactiveCS(numCS, CorrespondanceCSRIN_Status(numCS), CorrespondanceCSRIN_TermDate(numCS))
            If Not oSC.GetByKey(numCS) Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder au contrat n°" & numCS, False)
            End If
            oSC.ContractType = BoContractTypes.ct_SerialNumber
            ' Counter-based line filling: the first InsID writes into the current line, and each
            ' later one adds a line first. With two InsIDs, Lines.Add is called once.
            Dim IndexLine As Integer = 0
            For Each InsID As String In CType(CorrespondanceCSRIN_FE(numCS), Collection)
                AddLog("ReintegrationLD_FE_Annulation : InsID " & InsID, 3)
                If Not oEquip.GetByKey(InsID) Then
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible d'acceder à l'équipement n°" & InsID, False)
                End If
                oEquip.CustomerCode = oSC.CustomerCode
                oEquip.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""
                If oEquip.Update() <> 0 Then
                    ' The error text is read before EndTransaction so it belongs to the failed
                    ' card Update.
                    Dim sErr As String = SBOcomp.GetLastErrorDescription
                    EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier l'équipement n°" & InsID & " : " & sErr, False)
                End If
                If IndexLine <> 0 Then
                    oSC.Lines.Add()
                End If
                IndexLine += 1
                oRs.DoQuery("SELECT InternalSN, ItemCode, ItemName, ItemGroup, manufSN,InsID FROM OINS WHERE InsID =" & CInt(InsID))
                If Not oRs.EoF Then
                    oSC.Lines.ItemName = oRs.Fields.Item("ItemName").Value.ToString
                    oSC.Lines.ItemCode = oRs.Fields.Item("ItemCode").Value.ToString
                    oSC.Lines.ItemGroup = CInt(oRs.Fields.Item("ItemGroup").Value.ToString)
                    oSC.Lines.InternalSerialNum = oRs.Fields.Item("InternalSN").Value.ToString
                    oSC.Lines.ManufacturerSerialNum = oRs.Fields.Item("manufSN").Value.ToString
                End If
            Next
            ' This single Update saves the new contract type and every line filled above.
            If oSC.Update <> 0 Then
                EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("ReintegrationLD_FE_Annulation : Impossible de modifier le contrat n°" & numCS & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next
#End Region
        ' MarkAsUndone shares the transaction, so it commits or rolls back together with both
        ' phases.
        MarkAsUndone()
        EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        ' RemovePJ runs only after the commit has succeeded.
        RemovePJ()
        AddLog("ReintegrationLD_FE_Annulation : Correction des appels de service", 4)
        If Not CorrectServiceContractNextKey() Then
            EndTransaction(BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' This exception passes True. Every earlier failure in the method passes False.
            Throw New ExceptionAnnulation("La réintégration de(s) fiche(s) équipement(s) a(ont) été annulée(s), mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If
        AddLog("ReintegrationLD_FE_Annulation : réintégration annulée", 4)
    End Sub

    Public Overrides Function ToString() As String
        ' The totals section lists contract numbers separated by ", ". Substring drops the last ",
        ' " and a period closes the list.
        ToString = "Réintégration n°" & NumOperation
        If CorrespondanceCSRIN_FE.Count > 0 Then
            ToString &= vbNewLine & "Totale pour le(s) contrat(s) "
            For Each numCS As String In CorrespondanceCSRIN_FE.Keys
                ToString &= numCS & ", "
            Next
            ToString = ToString.Substring(0, ToString.Length - 2) & "."
        End If

        ' Example: CorrespondanceCSPartiels_FE = {"20": ["5","7"]} appends a new line, "Partielle
        ' pour le(s) contrat(s) ", then "20 (FE 5, 7) ". Each contract ends with ") ".
        If CorrespondanceCSPartiels_FE.Count > 0 Then
            ToString &= vbNewLine & "Partielle pour le(s) contrat(s) "
            For Each numCS As String In CorrespondanceCSPartiels_FE.Keys
                ToString &= numCS & " (FE "
                ' The Collection stored for the contract is enumerated directly, and each element
                ' is read as a String.
                For Each numFE As String In CorrespondanceCSPartiels_FE(numCS)
                    ToString &= numFE & ", "
                Next
                ' Substring removes the ", " left after the last FE before the closing parenthesis
                ' is added.
                ToString = ToString.Substring(0, ToString.Length - 2) & ") "
            Next
        End If
    End Function
End Class
