' Undoes a recorded break of a maintenance contract. The object carries the contract, client,
' previous quotation, saved end date and the prior per-equipment values, and keeps them through
' custom serialization. DoAnnulation writes these values back to the company database. It refuses
' to start while a service call is linked to the contract. Inside one transaction it then
' reactivates the contract, restores its end dates, clones the model quotation and rewrites the
' equipment fields. MarkAsUndone, RemovePJ and the service-call key correction run after the
' commit, so a failure there leaves the contract already restored.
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
Friend Class clsAnnulRuptureCE
    Inherits clsAnnulation
    Implements ISerializable

    Public ContractID As String
    Public Client As String
    Public AncienDevis As String
    ''' <summary>
    ''' End date of the contract as it stood before the break; DoAnnulation writes it back to the
    ''' header, to U_IXVINOR_FINCTR and to every line.
    ''' </summary>
    Public DateDeFinDuContrat As Date
    ''' <summary>
    ''' Keyed by equipment card id (used as insid in OINS), holding the U_IXVINOR_MotifPrl value to
    ''' put back on each card.
    ''' </summary>
    Public LastMotifPrl As Hashtable = New Hashtable
    ''' <summary>
    ''' Also keyed by equipment card id, holding the U_MARCHE value to put back; it may be Nothing
    ''' after deserialization, which DoAnnulation checks for.
    ''' </summary>
    Public LastMarche As Hashtable = New Hashtable

    Public Sub New()
        MyBase.New()
        TypeOperation = enTypeOperation.RuptureCE
    End Sub

    ''' <summary>
    ''' Writes the base state first, then the six fields under fixed names that the deserialization
    ''' constructor reads back. Any failure is replaced by a generic exception, so the original
    ''' cause is not passed on.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("DateDeFinDuContrat", DateDeFinDuContrat)
            info.AddValue("LastMotifPrl", LastMotifPrl)
            info.AddValue("LastMarche", LastMarche)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' A missing or mistyped entry among these five fields aborts deserialization with a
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
        ' LastMarche is read in its own Try so that a stream saved without that entry still loads,
        ' leaving the field Nothing instead of failing the whole object.
        Try
            LastMarche = CType(info.GetValue("LastMarche", GetType(System.Collections.Hashtable)), System.Collections.Hashtable)
        Catch ex As Exception
            LastMarche = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The service-call check runs before any transaction is opened, so a refusal changes nothing
    ''' in the database.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim rset As SAPbobsCOM.Recordset
        Dim rset1 As SAPbobsCOM.Recordset
        Dim csCE As SAPbobsCOM.CustomerEquipmentCards
        Dim contratCE As SAPbobsCOM.ServiceContracts
        Dim errCode As Integer
        Dim strerr As String = ""

        'Cette fonction permet d'annuler l'opération de rupture contrat CE
        AddLog("RuptureCE_Annulation : Début", 3)

        rset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        rset1 = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
        csCE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
        contratCE = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)

        With Me
            'vérification qu'aucun appel de service n'est affecté à ce contrat
            If checkServicesCallsOnCS(.ContractID.ToString()) = True Then
                Throw New ExceptionAnnulation("Validation impossible, un appel de service existe sur ce contrat", True)
            End If
            AddLog("RuptureCE_Annulation : mise à jour du status Actif " + _
                                    "et de la date d'expiration du contrat " & _
                                    .ContractID.ToString, 4)
            ' Everything from here to the commit shares one transaction; the contract update and
            ' quotation failures below roll it back before throwing.
            StartTransaction("")
            'rétablir le statut Actif au contrat d'entretien
            ReactiveCS(.ContractID, SAPbobsCOM.BoSvcContractStatus.scs_Approved, Date.MinValue)

            'annuler date de fin du contrat
            If contratCE.GetByKey(.ContractID) = False Then
                Throw New ExceptionAnnulation("RuptureCE_Annulation : Impossible d'accéder au contrat de service numéro " & .ContractID.ToString, False)
            Else
                ' The saved end date goes to both the standard end date and U_IXVINOR_FINCTR. Each
                ' line is then given the header date so that header and lines agree.
                contratCE.EndDate = .DateDeFinDuContrat
                contratCE.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = .DateDeFinDuContrat
                For i As Integer = 0 To contratCE.Lines.Count - 1
                    contratCE.Lines.SetCurrentLine(i)
                    contratCE.Lines.EndDate = contratCE.EndDate
                Next

                ' Update returns 0 on success; any other code is read with GetLastError to build
                ' the message, and the transaction is rolled back before the exception is thrown.
                If contratCE.Update() <> 0 Then
                    SBOcomp.GetLastError(errCode, strerr)
                    EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("RuptureCE_Annulation : Impossible d'annuler la rupture du contrat de service de location ! Err#" & errCode.ToString & ":" & strerr, False)
                Else
                    AddLog("RuptureCE_Annulation : Mise à jour du statut du contrat effectuée", 5)
                End If
            End If

            ' The model quotation found from AncienDevis and the contract is duplicated into the
            ' series returned by GetSoucheDevisModele; the new DocEntry comes back as a string and
            ' is converted with CInt for the check below.
            Dim clonedDocEntry As String
            'dupliquer le devis modèle
            clonedDocEntry = DuplicateClosedQuotations_ByDocEntry(GetDocEntryDevisModele(.AncienDevis, .ContractID, ""), GetSoucheDevisModele("U_SoucheE"), True)
            ' A non-empty DocNum means the copy exists, so the contract record's U_NumDevis is
            ' pointed at that copy's DocNum, looked up in OQUT by its DocEntry. An empty DocNum
            ' rolls everything back instead.
            If modNorneFen.GetDocNumDevisModele(CInt(clonedDocEntry)) <> "" Then
                rset.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis = (Select DocNum from OQUT where docEntry='" & clonedDocEntry & "') where Code='" & .ContractID & "'")
            Else
                EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("L'annulation de la rupture du contrat a échouée. Impossible de dupliquer le devis modèle : " & LastErrorString, True)
            End If

            'rétablir les statuts initiaux des équipements du contrat
            For Each ceCode As Integer In .LastMotifPrl.Keys
                ' Each key is cast to Integer and used as insid; the saved motif is passed through
                ' StrClean before going back into U_IXVINOR_MotifPrl.
                rset.DoQuery("Update OINS SET U_IXVINOR_MotifPrl='" & _
                            StrClean(CStr(.LastMotifPrl(ceCode)), False) & _
                            "' where insid=" & ceCode.ToString)
            Next
            ' NULLIF turns an empty saved value into NULL rather than '', so a saved "" gives NULL
            ' while a saved "M1" gives 'M1'.
            If .LastMarche IsNot Nothing Then
                For Each itemCode As Integer In .LastMarche.Keys
                    rset.DoQuery("Update OINS SET U_MARCHE=NULLIF('" & _
                                StrClean(CStr(.LastMarche(itemCode)), False) & "','')" & _
                                " where insid=" & itemCode.ToString)
                Next
            End If

            ' Commits the contract, quotation and equipment changes together; MarkAsUndone and
            ' RemovePJ run after this point, outside the transaction.
            EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
            .MarkAsUndone()
            AddLog("RuptureCE_Annulation : Suppression des PJ", 5)
            .RemovePJ()

            AddLog("RuptureCE_Annulation : Correction des appels de services", 4)
            ' The correction runs last; if it fails the undo is already committed, so the
            ' exception only reports the failed correction.
            If CorrectServiceContractNextKey() = False Then
                SetStatusBarMessage("NorneFen : " & LastErrorString, BoMessageTime.bmt_Short, True)
                Throw New ExceptionAnnulation("La rupture du contrat a été annulée, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
            End If

            AddLog("RuptureCE_Annulation : Rupture annulée", 4)
        End With
    End Sub

    ''' <summary>
    ''' Names the contract and client, and reminds the user that a credit note for any penalty
    ''' invoice must be created by hand.
    ''' </summary>
    Overrides Function ToString() As String
        With Me
            Return "Rupture du contrat d'entretien n°" & .ContractID & " appartenant au client n°" & .Client & vbCrLf & _
                "Si une facture de pénalité a été éditée, la création de l'avoir devra être effectuée manuellement"
        End With
    End Function

End Class
