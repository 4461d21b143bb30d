' Undoes a freeze of a long-duration service contract. The serializable GelLD record keeps the
' contract number and the customer code to restore, and DoAnnulation applies the reversal through
' the SAP Business One DI API. DoAnnulation first reads the equipment cards linked to the contract
' and every contract that shares them. Inside one transaction it then unlinks the cards,
' reapproves the contract, gives the contract, its cards and the other contracts back to that
' customer, and relinks the cards. Attachment removal and the next-key correction run only after
' the commit.
Imports NorneFen.modNorneFen
Imports MG2S_SBOClass
Imports SAPbobsCOM

''' <summary>
''' ContractID holds the contract number as text, and DoAnnulation converts it with CInt, so it must
''' be an integer string. Client is the customer code written back onto the contract, its cards and
''' the other contracts.
''' </summary>
<Serializable()> Friend Class GelLD
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

#Region " Propriétés "

    ' ID du contrat
    Public ContractID As String
    ' Client contractant du contrat à annuler
    Public Client As String

#End Region

#Region " Implémentation de ISerializable "

    ''' <summary>
    ''' Tags the record as a freeze for the base class; both fields stay Nothing until the caller
    ''' sets them or deserialization restores them.
    ''' </summary>
    Public Sub New()
        Me.TypeOperation = enTypeOperation.Gel
    End Sub

    ' La méthode GetObjectData est appelée quand l'objet est sérialisé et permet de compléter les informations
    ' géré par .NET
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Base fields are written first and read back first through MyBase.New in the
        ' deserializing constructor; the key names ContractID and Client must match in both
        ' methods.
        Try
            ' Enregistrement des propriétés de la classe parente
            MyBase.GetObjectData(info, context)
            ' Enregistrement des propriétés propres de l'annullation
            info.AddValue("ContractID", Me.ContractID)
            info.AddValue("Client", Me.Client)

        Catch e As Exception
            ' Any failure, including one raised by the base class, surfaces as this generic
            ' exception, and the original exception is not attached as its inner exception.
            Throw New Exception("Impossible de sérialiser l'objet")

        End Try
    End Sub

    Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ' Lecture des propriétés propres de la prolongation
            Me.ContractID = info.GetString("ContractID")
            ' GetString throws when a key is absent, so data serialized without these keys ends in
            ' the exception below.
            Me.Client = info.GetString("Client")
        Catch e As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

#End Region

#Region " Méthodes "

    ' Lance l'annulation de l'opération
    Public Overrides Sub DoAnnulation()

        Dim rs As SAPbobsCOM.Recordset
        Dim rsTmp As SAPbobsCOM.Recordset
        Dim iErr As Integer
        Dim sErr As String = ""
        Dim SQL As String

        ' Objets métiers nécessaires
        Dim oCustomerEquipmentCards As SAPbobsCOM.CustomerEquipmentCards
        Dim oServiceContracts As SAPbobsCOM.ServiceContracts

        ' Déclaration des collections 
        Dim collCustomerEquipmentsCards As New Collection
        Dim colCustomerEquipmentCardsTraites As New Collection
        Dim colAutresContrats As New Collection

        SBOTools.AddLog("Gel_Annulation : Début", MG2S_SBOClass.clsTools.enSeverity.ERR_)

        rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rsTmp = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        oCustomerEquipmentCards = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
        oServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

        With Me
            ' Récupèration du numéro de contrat
            SQL = .ContractID

            ' Si des appels de service ont été créés, il n'est pas possible d'annuler le gel du contrat
            If checkServicesCallsOnCS(SQL.ToString) Then
                ' This check runs before any query or transaction, so a refused undo leaves
                ' nothing to roll back.
                Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
            End If

            ' Récupèration des FE liés au contrat
            rs.DoQuery("SELECT insID FROM CTR1 WHERE ContractID=" & CInt(SQL).ToString)
            While Not rs.EoF
                collCustomerEquipmentsCards.Add(rs.Fields.Item("insID").Value)
                rs.MoveNext()
            End While

            ' Récupèration des contrats de services de location liés aux FE
            rs.DoQuery("SELECT ContractID FROM CTR1 WHERE insID IN (SELECT insID FROM CTR1 WHERE ContractID=" & CInt(SQL).ToString & ")")
            While Not rs.EoF
                colAutresContrats.Add(rs.Fields.Item("ContractID").Value)
                rs.MoveNext()
            End While

            ' From here on, each explicit failure check calls EndTransaction with a rollback
            ' before it throws.
            SBOTools.StartTransaction("")

            ' Traitement des équippements
            SBOTools.AddLog("Gel_Annulation : Délinkage des FE", enSeverity.INFO)
            ' On délie les fiches équipements des contrats de services
            For Each iCustomerEquipmentsCardID As Integer In collCustomerEquipmentsCards
                ' Cards are unlinked before any customer change and relinked only after all of
                ' them, in the last loop.
                If Not SBOTools.UnLinkCustomerEquipmentCard(iCustomerEquipmentsCardID) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Gel_Annulation : Erreur lors du UnLink de la FE " & iCustomerEquipmentsCardID.ToString & " : " & SBOTools.LastErrorString, False)
                End If
                ' Ajout de la FE à la collection des FE traitées
                colCustomerEquipmentCardsTraites.Add(iCustomerEquipmentsCardID)
            Next

            SBOTools.AddLog("Gel_Validation : Traitement des CS (Maj du status Actif et affectation à l'ancien client)", enSeverity.INFO)
            ' GetByKey receives the string ContractID, which is implicitly converted to the
            ' integer key.
            If Not oServiceContracts.GetByKey(SQL) Then
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                Throw New ExceptionAnnulation("Gel_Annulation : Impossible d'accéder au contrat de service numéro " & SQL.ToString, False)
            Else
                ' Setting the status back to approved and the customer to Client reverses the
                ' freeze on this contract.
                oServiceContracts.Status = BoSvcContractStatus.scs_Approved
                oServiceContracts.CustomerCode = Client
                ' DI API Update returns 0 on success. Any non-zero error code converts to True and
                ' takes the failure branch.
                If oServiceContracts.Update Then
                    SBOcomp.GetLastError(iErr, sErr)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Gel_Annulation : Impossible d'annuler le gel du contrat de service de location ! Err#" & iErr.ToString & ":" & sErr, False)
                End If
                SBOTools.AddLog("Gel_Annulation : Traitement des CS (Maj du status Actif et affectation a l'ancien client) : Réussi", enSeverity.DEBUG)
            End If

            SBOTools.AddLog("Gel_Annulation : Traitement des FE (affectation a l'ancien client)", enSeverity.INFO)
            ' On réaffecte toutes les FE (dont le CS a été modifié au nouveau client) à l'ancien client
            For Each iCustomerEquipmentsCardID As Integer In collCustomerEquipmentsCards
                oCustomerEquipmentCards.GetByKey(iCustomerEquipmentsCardID)
                ' Each card gets Client as its customer, and its U_MG2S_AgenceInt user field is
                ' emptied.
                oCustomerEquipmentCards.CustomerCode = Client
                oCustomerEquipmentCards.UserFields.Fields.Item("U_MG2S_AgenceInt").Value = ""

                If oCustomerEquipmentCards.Update Then
                    SBOcomp.GetLastError(iErr, sErr)
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Gel_Annulation : Impossible de réaffecter un équipement à l'ancien client ! Err#" & iErr.ToString & ":" & sErr, False)
                End If

                SBOTools.AddLog("Gel_Annulation : Traitement de la FE " & iCustomerEquipmentsCardID.ToString & " : Reaffectation à l'ancien client réussie", enSeverity.DEBUG)
            Next

            SBOTools.AddLog("Gel_Annulation : Traitement des Autres CS (affectation à l'ancien client)", enSeverity.INFO)
            ' Contracts that GetByKey cannot load are skipped without error. The freeze's own
            ' contract is loaded again here and receives the same customer code.
            For Each iContractID As Integer In colAutresContrats
                If oServiceContracts.GetByKey(iContractID) Then
                    ' On affecte le contrat à l'ancien client
                    oServiceContracts.CustomerCode = Client
                    ' The Update return code is ignored here; a failure is detected afterwards
                    ' through GetLastErrorCode instead.
                    oServiceContracts.Update()
                    ' On test la présence d'erreur
                    If SBOcomp.GetLastErrorCode <> 0 Then
                        SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                        Throw New ExceptionAnnulation("Gel_Annulation : Impossible de modifier le contrat " & iContractID.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                End If
            Next

            SBOTools.AddLog("Gel_Annulation : Relinkage des FE", enSeverity.INFO)
            ' Remet les liens CS - FE
            For Each iCustomerEquipmentsCardID As Integer In collCustomerEquipmentsCards
                ' A relink failure on any card rolls back everything above, including the
                ' unlinking and the customer changes.
                If Not SBOTools.ReLinkCustomerEquipmentCard(iCustomerEquipmentsCardID) Then
                    SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                    Throw New ExceptionAnnulation("Gel_Annulation : Echec lors du relinkage de la FE " & iCustomerEquipmentsCardID.ToString & " : " & SBOTools.LastErrorString, False)
                End If
            Next

            ' Marquer l'opération comme annulée
            MarkAsUndone()

            ' The commit happens before attachment removal and the next-key correction, so a
            ' failure in those steps no longer reverts the unfreeze; the exception below states
            ' that the freeze was cancelled.
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")

            SBOTools.AddLog("Gel_Validation : Suppression des PJ", enSeverity.DEBUG)
            ' Suppression des PJ
            RemovePJ()

            SBOTools.AddLog("Gel_Validation : Corrige le prochain numéro de contrat de service", enSeverity.DEBUG)
            If Not SBOTools.CorrectServiceContractNextKey() Then
                ' The error is shown in the status bar first, then thrown with the flag True, as
                ' in the service-call check.
                SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Throw New ExceptionAnnulation("Le gel du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
            End If

            SBOTools.AddLog("Gel_Annulation : Gel annulé", enSeverity.INFO)

        End With
    End Sub

    Public Overrides Function ToString() As String
        ' A Nothing field concatenates as an empty string; for example, Client=Nothing gives a
        ' text ending in "client n°".
        Return "Gel du contrat longue durée n°" & Me.ContractID & " appartenant au client n°" & Me.Client
    End Function

#End Region

End Class
