' Undoes a transfer of a customer equipment card (OINS) in SAP Business One through the DI API,
' using values saved when the transfer was made. The values are persisted through ISerializable:
' GetObjectData writes each field under its own name, and the matching constructor reads them
' back. DoAnnulation checks for service calls first and then opens one transaction. Inside it, it
' removes the contract created by the transfer and gives the other linked contracts back to the
' old customer. It then restores and relinks the card, adds it back to the old contract and, for
' TransfertLD_FE, restores the template quotation. Attachment removal and the next-contract-key
' correction run only after the commit.
Imports MG2S_SBOClass

<Serializable()> _
Friend Class clsAnnulTransfertLD_FE
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable
    ''' <summary>
    ''' Card key kept as text; DoAnnulation converts it with CType to Integer, so a non-numeric
    ''' value throws before the transaction starts.
    ''' </summary>
    Public IdFE As String
    ''' <summary>
    ''' Contract that held the card before the transfer; it receives the card back as a line and has
    ''' its quotation restored.
    ''' </summary>
    Public AncienContractId As String
    ''' <summary>
    ''' Contract created by the transfer, compared numerically with each linked contract; when it is
    ''' Nothing, the card is not re-added to the old contract and no new-contract quotation is
    ''' closed.
    ''' </summary>
    Public NewContractId As String
    ''' <summary>
    ''' Customer code written back onto every linked contract that is kept.
    ''' </summary>
    Public Client As String
    ''' <summary>
    ''' Quotation DocNum before the transfer, matched against OQUT.DocNum and against U_NUMDEVIS of
    ''' contract rows.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' DoAnnulation calls ToString on the CardCode, ShipToCode and U_IXVINOR_Chantier entries, so
    ''' those keys must be present and non-null when the quotation is restored.
    ''' </summary>
    Public InfosDevis As Hashtable

    Public Sub New()
        ' DoAnnulation picks its log label and decides whether to restore the quotation from this
        ' value.
        Me.TypeOperation = enTypeOperation.TransfertLD_FE
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Base state is written first, under the same keys the base deserialization
            ' constructor reads.
            MyBase.GetObjectData(info, context)
            info.AddValue("IdFE", Me.IdFE)
            info.AddValue("AncienContractId", Me.AncienContractId)
            info.AddValue("NewContractId", Me.NewContractId)
            info.AddValue("Client", Me.Client)
            info.AddValue("AncienDevis", Me.AncienDevis)
            info.AddValue("InfosDevis", Me.InfosDevis)
        Catch ex As Exception
            ' Any serialization error is replaced by this generic exception, so the original
            ' message is not carried over.
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Base fields are restored before this class's fields, mirroring the order in
        ' GetObjectData.
        MyBase.New(info, context)
        ' Any exception while reading is caught and dropped, so the field that failed and all
        ' fields after it stay Nothing.
        Try
            Me.IdFE = info.GetString("IdFE")
            Me.AncienContractId = info.GetString("AncienContractId")
            Me.NewContractId = info.GetString("NewContractId")
            Me.Client = info.GetString("Client")
            Me.AncienDevis = info.GetString("AncienDevis")
            ' InfosDevis holds the quotation values restored during the undo: CardCode,
            ' ShipToCode, U_IXVINOR_Chantier, Address2 and U_MARCHE.
            Me.InfosDevis = info.GetValue("InfosDevis", System.Type.GetType("System.Collections.Hashtable"))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Order matters: contracts are unlinked and changed before the card is restored, and relinked
    ''' only after it. Most failures roll back the open transaction before throwing
    ''' ExceptionAnnulation.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Dim recs, recsTemp As SAPbobsCOM.Recordset
        Dim InsID As Integer
        Dim ContratId As Integer
        Dim colContrats As New Collection
        Dim colContratsMAJ As New Collection
        Dim cn As SAPbobsCOM.ServiceContracts
        Dim ContractIdOriginal As Integer
        Dim lg As String

        ' Only the log prefix depends on this check; the service-call error message always uses
        ' the TransfertLD_FE label.
        If Me.TypeOperation = enTypeOperation.TransfertCG_FE Then
            lg = "TransfertCG_FE_Annulation"
        Else
            lg = "TransfertLD_FE_Annulation"
        End If
        SBOTools.AddLog(lg & " : Début", SBOTools.l_Warning)

        recs = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        recsTemp = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        cn = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        InsID = CType(Me.IdFE, Integer)

        ' Runs before StartTransaction, so refusing because of a service call leaves nothing to
        ' roll back.
        If checkServicesCallsOnFE(InsID.ToString) Then
            Throw New ExceptionAnnulation("TransfertLD_FE_Annulation : Validation impossible, un appel de service existe sur cette FE", False)
        End If

        SBOTools.AddLog(lg & " : InsID=" & InsID.ToString, SBOTools.l_Warning)
        SBOTools.StartTransaction("")
        ' Kept as a number for the quotation query on the original contract row near the end.
        ContractIdOriginal = CType(Me.AncienContractId, Integer) 'permet de savoir si l'ID du contrat est inchanger

        ' All contract IDs are gathered first because recs is reused later, and the contracts are
        ' changed in the loop below.
        recs.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & InsID.ToString)
        While Not recs.EoF
            colContrats.Add(recs.Fields.Item("ContractID").Value)
            recs.MoveNext()
        End While

        For Each ContratId In colContrats

            SBOTools.AddLog(lg & " : InsID=" & InsID.ToString & ", ContractID=" & ContratId.ToString, SBOTools.l_DEBUG)
            ' Numeric comparison, e.g. NewContractId "125" and ContratId 125 are equal, so
            ' contract 125 is treated as the one created by the transfer and removed.
            If ContratId = CType(Me.NewContractId, Double) Then
                'annulation_ajout_liaison_equipement
                SBOTools.AddLog(lg & " : Annulation du contrat de location n°" & ContratId.ToString, SBOTools.l_DEBUG)
                If SBOTools.UnLinkServiceContract(ContratId) Then
                    SupprimeCS(ContratId, "", "", True, Date.MinValue, Date.MinValue)
                    ' Drops this contract's entry from the backup collection once it is gone,
                    ' keyed by its ID as text.
                    If SBOTools.colBackupLinkServiceContract.Contains(ContratId.ToString) Then SBOTools.colBackupLinkServiceContract.Remove(ContratId.ToString)
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(lg & " : Impossible de supprimer le contrat créer lors du transfert. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                ' Kept contracts are unlinked, reassigned to Client and queued in colContratsMAJ
                ' so they can be relinked after the card itself is restored.
                SBOTools.AddLog(lg & " : Modification du contrat n°" & ContratId.ToString, SBOTools.l_DEBUG)
                If Not SBOTools.UnLinkServiceContract(ContratId) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(lg & " : Erreur lors du délinkage du contrat " & ContratId.ToString & " : " & SBOTools.LastErrorString, False)
                End If
                ' If the contract cannot be loaded, this throws without calling EndTransaction.
                If cn.GetByKey(ContratId) Then
                    cn.CustomerCode = Me.Client
                    SBOTools.AddLog(lg & " : InsID=" & InsID.ToString & ", ContractID=" & ContratId.ToString & " : Mise à jour du client du contrat (nouveau client=" & cn.CustomerCode & ")", SBOTools.l_DEBUG)
                    If cn.Update = 0 Then
                        SBOTools.AddLog(lg & " : InsID=" & InsID.ToString & ", ContractID=" & ContratId.ToString & " : Mise à jour réussie.", SBOTools.l_DEBUG)
                    Else
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(lg & " : Erreur lors de la modification du contrat " & ContratId & " : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                Else
                    Throw New ExceptionAnnulation(lg & " : Erreur lors de la modification du contrat : contrat " & ContratId.ToString & " inaccessible.", False)
                End If
                colContratsMAJ.Add(ContratId)
            End If
        Next

        ' Restores the card's own data before any relinking; on failure that method rolls back and
        ' throws itself.
        TransfertLD_majFE(InsID)

        SBOTools.AddLog(lg & " : Relinkage de la FE", SBOTools.l_DEBUG)
        'Relinkage de l'équipement au contrat
        recs.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" & InsID.ToString)
        ' The card's ItemCode and InternalSN are needed to re-add it as a contract line; a missing
        ' card rolls back.
        If Not recs.EoF Then
            For Each ContratId In colContratsMAJ
                SBOTools.AddLog(lg & " : Relinkage auto du contrat " & ContratId.ToString, SBOTools.l_DEBUG)
                If Not SBOTools.ReLinkServiceContract(ContratId.ToString) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(lg & " : Le relinkage automatique du contrat " & ContratId.ToString & " a échoué : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Next
            ' The contract from the transfer was deleted above, so the card goes back onto the old
            ' contract as a line.
            If Me.NewContractId IsNot Nothing Then
                SBOTools.AddLog(lg & " : Ajout de la FE transférée au contrat " & Me.AncienContractId.ToString, SBOTools.l_DEBUG)
                If cn.GetByKey(Me.AncienContractId) Then
                    ' Clears the alert text and date of the old contract's row in the user table.
                    recsTemp.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_AlerteTxt='' , U_AlerteDate='' where Code='" & Me.AncienContractId.ToString & "'")

                    ' If the current line already holds an item, a new line is appended; an empty
                    ' current line is filled in place.
                    If cn.Lines.ItemCode <> "" Then cn.Lines.Add()
                    cn.Lines.ItemCode = CType(recs.Fields.Item("ItemCode").Value, String)
                    cn.Lines.InternalSerialNum = CType(recs.Fields.Item("InternalSN").Value, String)
                    If cn.Update <> 0 Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(lg & " : L'ajout de la FE transférée à l'ancien contrat (" & ContratId.ToString & ") a échoué : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                Else
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(lg & " : Impossible d'accéder au contrat" & ContratId.ToString, False)
                End If
            End If
        Else
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation(lg & " : Erreur lors de la modification de la FE " & InsID.ToString & " : FE inaccessible.", False)
        End If

        'Nettoyage de la collection
        SBOTools.AddLog(lg & " : Nettoyage de colBackupLinkCustomerEquipmentCard", SBOTools.l_DEBUG)
        Dim i As Integer
        ' Walks backwards by index so that removing an item does not shift the items still to be
        ' checked; Exit For removes only the highest-index entry for this card.
        For i = SBOTools.colBackupLinkCustomerEquipmentCard.Count To 1 Step -1
            If CType((SBOTools.colBackupLinkCustomerEquipmentCard(i)), SBOTools.structBackupLinkCustomerEquipmentCard).InsID = InsID Then
                SBOTools.colBackupLinkCustomerEquipmentCard.Remove(i)
                Exit For
            End If
        Next

        ' Quotation restoration applies only to the TransfertLD_FE operation.
        If Me.TypeOperation = enTypeOperation.TransfertLD_FE Then
            'Récupération de l'ancien devis
            If Me.NewContractId IsNot Nothing Then
                ' Closes in the UI any quotation on the new contract's row whose number differs
                ' from the old one, e.g. U_NUMDEVIS 512 against AncienDevis 498.
                recs.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & Me.NewContractId.ToString & " and U_NUMDEVIS<>'" & Me.AncienDevis.ToString & "'")
                While Not recs.EoF
                    SBOTools.AddLog(lg & " : Nouveau devis créer : Clôture du devis modèle (UI)", SBOTools.l_Warning)
                    frmDevis.CloseDevis(CType(recs.Fields.Item("U_NUMDEVIS").Value, String), Me.NewContractId, "", -1)
                    recs.MoveNext()
                End While
            End If
            ' Works on the row of the contract that held the card before the transfer, using the
            ' number captured at the start.
            recs.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractIdOriginal.ToString)
            While Not recs.EoF
                If Me.AncienDevis <> recs.Fields.Item("U_NUMDEVIS").Value.ToString Then
                    SBOTools.AddLog(lg & " : Nouveau devis créer : Clôture du devis modèle (UI)", SBOTools.l_Warning)
                    Call frmDevis.CloseDevis(recs.Fields.Item("U_NUMDEVIS").Value.ToString, CStr(ContractIdOriginal), "", -1)
                End If

                'Dupliquer le devis si cloturé
                Dim _AncienDevisOriginal As String = ""
                ' Column 0 is DocEntry and column 1 is DocStatus of the old quotation.
                recsTemp.DoQuery("Select DocEntry, DocStatus from OQUT where DocNum='" & Me.AncienDevis & "'")
                If Not recsTemp.EoF Then ' Si le devis existe, on regarde son état et le traitement à appliquer
                    ' A closed quotation ("C") is duplicated so that it can be edited; an open one
                    ' is updated in place by its DocEntry.
                    If recsTemp.Fields.Item(1).Value.ToString = "C" Then
                        'Si le devis est cloturé, on le dupliche
                        SBOTools.AddLog(lg & " : Ancien devis dupliqué car Cloturé", SBOTools.l_Warning)
                        _AncienDevisOriginal = SBOTools.DuplicateClosedQuotations_ByDocEntry(recsTemp.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                        ' An empty DocEntry from the duplication means failure, so everything
                        ' rolls back.
                        If _AncienDevisOriginal = "" Then
                            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Throw New ExceptionAnnulation(lg & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                        End If
                    Else
                        'Si le devis est ouvert, on le conserve
                        SBOTools.AddLog(lg & " : Ancien devis conservé", SBOTools.l_Warning)
                        _AncienDevisOriginal = recsTemp.Fields.Item(0).Value.ToString
                    End If
                End If

                'Modification du devis
                SBOTools.AddLog(lg & " : modification du devis", SBOTools.l_Warning)
                ' Sends the saved customer, ship-to and site values, and gets back the DocEntry of
                ' the resulting quotation. That DocEntry can differ from the one passed in.
                Dim DocEntryNEW As String = SBOTools.QuotationSuperUpdate_ByDocEntry(_AncienDevisOriginal, Me.InfosDevis.Item("CardCode").ToString, True, True, Me.InfosDevis.Item("ShipToCode").ToString, "U_IXVINOR_Chantier", Me.InfosDevis.Item("U_IXVINOR_Chantier").ToString, GetSoucheDevisModele("U_Souche"), True, False, "", "")
                ' OrElse stops CType from running on an empty DocEntry; a failed line update also
                ' rolls back.
                If DocEntryNEW = "" OrElse Not UpdateQuotationLineChantierByDocEntry(CType(DocEntryNEW, Integer)) Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(lg & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                End If

                'Suppression de l'onglet si devis modifié
                If DocEntryNEW <> _AncienDevisOriginal Then frmDevis.CloseDevis("", "", "", CType(_AncienDevisOriginal, Integer))

                Dim dOldDoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                ' Address2 and U_MARCHE are set in a second update on the resulting document.
                If dOldDoc.GetByKey(DocEntryNEW) Then
                    dOldDoc.Address2 = CType(Me.InfosDevis.Item("Address2"), String)

                    ' An empty U_MARCHE is stored as null rather than as an empty string.
                    If InfosDevis.Item("U_MARCHE") <> "" Then
                        dOldDoc.UserFields.Fields.Item("U_MARCHE").Value = Me.InfosDevis.Item("U_MARCHE")
                    Else
                        dOldDoc.UserFields.Fields.Item("U_MARCHE").SetNullValue()
                    End If

                    If dOldDoc.Update <> 0 Then
                        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(lg & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOcomp.GetLastErrorDescription & ")", False)
                    End If
                End If

                ' Points the contract row at the DocNum of the resulting quotation, read from OQUT
                ' through its DocEntry.
                recsTemp.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & DocEntryNEW & "') WHERE Code=" & recs.Fields.Item("Code").Value.ToString)
                recs.MoveNext()
            End While
        End If


        ' Marked undone before the commit, inside the transaction.
        MarkAsUndone() 'suite suppression onglet LD non mis à jour après annulation du transfert
        'fin de la transaction hors cas ou le délinkage du contrat ne se passe pas bien
        SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog(lg & " : Suppression des PJ", SBOTools.l_DEBUG)
        ' Runs after the commit, so attachment removal is not part of the rolled-back work.
        RemovePJ()

        'Correction du prochain N° de contrat (suite suppression d'un devis ou d'un contrat
        SBOTools.AddLog(lg & " : Corrige le prochain numéro de contrat de service", SBOTools.l_DEBUG)
        ' The undo is already committed here, so this failure only reports the problem, with the
        ' flag set to True unlike the earlier exceptions.
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog(lg & " : transfert annulé", SBOTools.l_Warning)


    End Sub

    Public Overrides Function ToString() As String
        Dim retour As String = "Transfert de la FE n°" & Me.IdFE & " qui appratenais à " & Me.Client
        ' The deletion warning appears only when a new contract exists and differs from the old
        ' one.
        If Me.NewContractId IsNot Nothing AndAlso Me.AncienContractId <> Me.NewContractId Then
            retour = retour & vbCrLf & "Attention : le contrat de service n°" & Me.NewContractId & " sera supprimé, et la FE réintégré au contrat initial (n°" & Me.AncienContractId & ") lors de l'annulation"
        End If
        Return retour
    End Function

    ''' <summary>
    '''Mise à jour de la FE qui a été transféré
    ''' </summary>
    ''' <param name="InsID">Numéro de l'équipement dont on veut la mise à jour</param>
    ''' <remarks>Voir pour utilisation de la méthode RestoreInfoFE()</remarks>
    Private Function TransfertLD_majFE(ByVal InsID As Integer) As Boolean

        Dim cardFE As SAPbobsCOM.CustomerEquipmentCards = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

        SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ")", SBOTools.l_Warning)

        ' Loads the card by key before its saved values are reapplied.
        cardFE.GetByKey(InsID)
        'Restauration des infos de la FE
        RestoreInfoFE(cardFE, InfosFEs.Item(InsID))
        ' Failure rolls back the caller's open transaction and throws, so the function only ever
        ' returns True.
        If cardFE.Update <> 0 Then
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("TransfertLD_majFE(InsID=" & InsID.ToString & ") : La mise à jour a échouée : " & SBOTools.LastErrorString, False)
        End If

        SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ") : Ok", SBOTools.l_DEBUG)

        Return True
    End Function


End Class
