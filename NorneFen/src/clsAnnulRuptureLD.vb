' Undoes a recorded break of a long-term contract, following the same steps as the
' maintenance-contract case. The object holds the contract, client, former quotation, saved end
' date and the prior per-equipment values, and keeps them through custom serialization.
' DoAnnulation first rejects contracts with a linked service call, then opens a transaction. In
' that transaction it reactivates the contract, restores the end dates, clones the model quotation
' and rewrites U_IXVINOR_MotifPrl and U_MARCHE on the equipment cards. It commits, then calls
' MarkAsUndone and RemovePJ, and finally corrects the service-contract key.
Imports System
Imports System.Collections
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Windows.Forms
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports System.Runtime.InteropServices
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets


<Serializable()> _
Friend Class clsAnnulRuptureLD
    Inherits clsAnnulation
    Implements ISerializable

    Public ContractID As String
    Public Client As String
    Public AncienDevis As String
    ''' <summary>
    ''' Contract end date saved before the break; restoring it is what reverses the shortened
    ''' expiry.
    ''' </summary>
    Public DateDeFinDuContrat As Date
    'LastMotifsPrl contient les code des équipements du contrat
    'comme clés et comme valeur, les anciens motifs de prolongation (string ou nothing)
    Public LastMotifPrl As Hashtable = New Hashtable
    ''' <summary>
    ''' Keyed by equipment card id like LastMotifPrl, holding the former U_MARCHE value; it can be
    ''' Nothing after deserialization, and DoAnnulation skips it in that case.
    ''' </summary>
    Public LastMarche As Hashtable = New Hashtable

    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.RuptureLD
    End Sub

    ''' <summary>
    ''' Stores the base state, then the six fields by name; every name here must match what the
    ''' deserialization constructor reads. Any failure becomes a generic serialization exception.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("LastMotifPrl", LastMotifPrl)
            info.AddValue("LastMarche", LastMarche)
            info.AddValue("ContractID", ContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("DateDeFinDuContrat", DateDeFinDuContrat)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Failure to read any of these five entries stops the object from loading and raises a
        ' generic message.
        Try
            ContractID = info.GetString("ContractID")
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            DateDeFinDuContrat = info.GetDateTime("DateDeFinDuContrat")
            LastMotifPrl = CType(info.GetValue("LastMotifPrl", GetType(System.Collections.Hashtable)), System.Collections.Hashtable)
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
        ' Reading LastMarche separately means a stream without that entry still deserializes, with
        ' LastMarche left Nothing.
        Try
            LastMarche = CType(info.GetValue("LastMarche", GetType(System.Collections.Hashtable)), System.Collections.Hashtable)
        Catch ex As Exception
            LastMarche = Nothing
        End Try
    End Sub

    'Fonction d'annulation de la rupture d'un contrat de location
    Public Overrides Sub DoAnnulation()
        Dim rset As SAPbobsCOM.Recordset
        Dim rset1 As SAPbobsCOM.Recordset
        Dim csCE As SAPbobsCOM.CustomerEquipmentCards
        Dim contratCE As SAPbobsCOM.ServiceContracts
        Dim errCode As Integer
        Dim strerr As String = ""

        'Cette fonction permet d'annuler l'opération de rupture contrat LD
        AddLog("RuptureLD_Annulation : Début", 3)

        rset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        rset1 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        csCE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)

        contratCE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)

        With Me
            'vérification qu'aucun appel de service n'est affecté à ce contrat
            If checkServicesCallsOnCS(.ContractID.ToString()) = True Then
                Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
            End If
            ' The contract reactivation, end-date restore, quotation copy and equipment updates
            ' all belong to this transaction until the commit further down.
            StartTransaction("")
            AddLog("RuptureLD_Annulation : mise à jour du status Actif " + _
                                    "et de la date d'expiration du contrat " & _
                                    .ContractID.ToString, 4)
            'rétablir le statut Actif au contrat d'entretien
            ReactiveCS(CStr(.ContractID), SAPbobsCOM.BoSvcContractStatus.scs_Approved, Date.MinValue)

            'annuler date de fin du contrat
            If contratCE.GetByKey(.ContractID) = False Then
                Throw New ExceptionAnnulation("RuptureLD_Annulation : Impossible d'accéder au contrat de service numéro " & .ContractID.ToString, False)
            Else
                ' The saved end date is written to the header, to U_IXVINOR_FINCTR and to every
                ' line, so all three hold the same date.
                contratCE.EndDate = .DateDeFinDuContrat
                contratCE.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = .DateDeFinDuContrat
                ' Lines are walked by index with SetCurrentLine; a contract with no lines skips
                ' the loop and only the header dates change.
                For i As Integer = 0 To contratCE.Lines.Count - 1
                    contratCE.Lines.SetCurrentLine(i)
                    contratCE.Lines.EndDate = .DateDeFinDuContrat
                Next

                ' A non-zero result means the update failed; the error code and text come from
                ' GetLastError, and the rollback happens before the exception so no partial undo
                ' is committed.
                If contratCE.Update() <> 0 Then
                    SBOcomp.GetLastError(errCode, strerr)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("RuptureLD_Annulation : Impossible d'annuler la rupture du contrat de service de location ! Err#" & errCode.ToString & ":" & strerr, False)
                Else
                    AddLog("RuptureLD_Annulation : Mise à jour du statut du contrat effectuée", 5)
                End If
            End If
            'dupliquer le devis modèle
            Dim clonedDocEntry As String
            clonedDocEntry = DuplicateClosedQuotations_ByDocEntry(GetDocEntryDevisModele(.AncienDevis, .ContractID, ""), GetSoucheDevisModele("U_SoucheE"), True)
            ' An empty DocNum for the copy means the duplication failed, so the transaction is
            ' rolled back; otherwise U_NumDevis on the contract record takes the copy's DocNum
            ' from OQUT.
            If modNorneFen.GetDocNumDevisModele(CInt(clonedDocEntry)) <> "" Then
                rset.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & clonedDocEntry & "') where Code='" & .ContractID & "'")
            Else
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("L'annulation de la rupture du contrat a échouée. Impossible de dupliquer le devis modèle : " & LastErrorString, True)
            End If

            'rétablir les statuts initiaux des équipements du contrat
            For Each ceCode As Integer In .LastMotifPrl.Keys
                ' Each equipment card, identified by its Integer key as insid, gets its saved
                ' motif back after StrClean.
                rset.DoQuery("Update OINS SET U_IXVINOR_MotifPrl='" & _
                            StrClean(CStr(.LastMotifPrl(ceCode)), False) & _
                            "' where insid=" & ceCode.ToString)
            Next
            ' An empty saved value is stored as NULL through NULLIF, so "" becomes NULL while a
            ' value such as "M1" is written as is.
            If .LastMarche IsNot Nothing Then
                For Each itemCode As Integer In .LastMarche.Keys
                    rset.DoQuery("Update OINS SET U_MARCHE=NULLIF('" & _
                                StrClean(CStr(.LastMarche(itemCode)), False) & "','')" & _
                                " where insid=" & itemCode.ToString)
                Next
            End If

            ' After the commit, MarkAsUndone and RemovePJ run outside the transaction, so a
            ' failure in them cannot undo the restored contract.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            .MarkAsUndone()
            AddLog("RuptureLD_Annulation : Suppression des PJ", 5)
            .RemovePJ()

            AddLog("RuptureLD_Annulation : Correction des appels de services", 4)
            ' If the key correction fails, the undo has already been committed; the status bar
            ' shows LastErrorString and the exception tells the user to contact support.
            If CorrectServiceContractNextKey() = False Then
                SetStatusBarMessage("NorneFen : " & LastErrorString, BoMessageTime.bmt_Short, True)
                Throw New ExceptionAnnulation("La rupture du contrat a été annulée, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
            End If

            AddLog("RuptureLD_Annulation : Rupture annulée", 4)

        End With
    End Sub

    ''' <summary>
    ''' Describes the operation by contract and client, and warns that any penalty invoice needs a
    ''' credit note created manually.
    ''' </summary>
    Overrides Function ToString() As String
        With Me
            Return "Rupture du contrat longue durée n°" & .ContractID & " appartenant au client n°" & .Client & vbCrLf & _
                "Si une facture de pénalité a été éditée, la création de l'avoir devra être effectuée manuellement"
        End With
    End Function

End Class
