''' <summary>
''' Undoes a transfer of a service contract in SAP Business One, using what was stored when the
''' transfer was made. The parameterless constructor tags the operation type, and the ISerializable
''' members save and reload that data. DoAnnulation replays it inside one transaction: it gathers
''' the equipment cards of the affected contract and every contract sharing them, unlinks those
''' contracts, restores the cards through TransfertCE_majFE and the contracts from the InfosCSs
''' snapshots, then relinks them. It also folds new and split-off contracts back into their source
''' contracts, deletes them and rebuilds the model quotation from InfosDevis. It then commits, and
''' only afterwards closes the queued quotations, removes attachments and corrects the next contract
''' key.
''' </summary>
<Serializable()> Friend Class clsAnnulTransfertCE_CS
    Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable


#Region "Attributs"

    ''' <summary>
    ''' Key of the contract the transfer came from. Every use converts it with CInt, so it must hold
    ''' an integer.
    ''' </summary>
    Public ContractID As String
    ''' <summary>
    ''' Contract created by a partial transfer, or Nothing when the whole contract moved. When set,
    ''' its cards are the ones gathered, its lines are folded back into ContractID, and it is
    ''' deleted.
    ''' </summary>
    Public NewContractID As String
    ''' <summary>
    ''' Customer code written back onto every gathered contract during the restore.
    ''' </summary>
    Public Client As String
    ''' <summary>
    ''' Quotation number the contract had before the transfer. It is compared with the current
    ''' U_NUMDEVIS to tell whether the transfer created a new model quotation.
    ''' </summary>
    Public AncienDevis As String
    ''' <summary>
    ''' Quotation header values (CardCode, ShipToCode, U_IXVINOR_Chantier, Address2 and optionally
    ''' U_MARCHE) used to rebuild the model quotation. When Nothing, DoAnnulation duplicates the old
    ''' model quotation instead.
    ''' </summary>
    Public InfosDevis As Hashtable
    ''' <summary>
    ''' Maps each warranty contract split off by the transfer (key) to the contract it came from
    ''' (value). DoAnnulation enumerates its keys directly, so it must be set, though it may be
    ''' empty.
    ''' </summary>
    Public ContratsGarantiesScindés As Hashtable

#End Region

#Region ":: Interface ISerializable"

    ''' <summary>
    ''' Base data is written first, then the six fields under keys that must match the ones read by
    ''' the deserialization constructor. Any failure is replaced by a plain exception carrying only
    ''' a fixed message.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            MyBase.GetObjectData(info, context)

            info.AddValue("ContractID", ContractID)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("InfosDevis", InfosDevis)
            info.AddValue("ContratsGarantiesScindés", ContratsGarantiesScindés)

        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try

    End Sub

    ''' <summary>
    ''' Fields are read in declaration order inside one Try, so a failed read leaves that field and
    ''' every later one at Nothing. NewContractID has its own Try, so a stream without that entry
    ''' still restores the rest.
    ''' </summary>
    Public Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)

        Try
            ContractID = info.GetString("ContractID")

            Try
                NewContractID = info.GetString("NewContractID")
            Catch ex As Exception
            End Try

            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = info.GetValue("InfosDevis", System.Type.GetType("System.Collections.Hashtable"))
            ContratsGarantiesScindés = info.GetValue("ContratsGarantiesScindés", System.Type.GetType("System.Collections.Hashtable"))

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Fonctions standard"
    ''' <summary>
    ''' Only sets the operation type. The caller fills the public fields.
    ''' </summary>
    Public Sub New()
        TypeOperation = enTypeOperation.TransfertCE_CS
    End Sub

    Public Overrides Sub DoAnnulation()
        ' Contracts to unlink, restore and relink, with one entry added per contract found for
        ' each card. It has no key, so a contract holding two of the cards is listed twice and
        ' handled twice in each later loop.
        Dim Articles_a_transferer As New Collection
        ' Distinct equipment card IDs (InsID), keyed by the ID itself so that Contains can skip
        ' repeats.
        Dim InsIds_à_relinker As New Collection

        Dim rs_InsIds As SAPbobsCOM.Recordset
        Dim rs_Contrats As SAPbobsCOM.Recordset

        Dim sc_Contract As SAPbobsCOM.ServiceContracts

        Dim NCID As Integer
        Dim NomFonction As String

        NomFonction = "TransfertCE_CS_Annulation"

        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Début", 4)

        rs_InsIds = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        rs_Contrats = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        sc_Contract = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        ' The failures below roll back before throwing; the service call check throws and the undo
        ' form rolls back. The only commit is after MarkAsUndone.
        IXVINOR_SBOClass.SBOTools.StartTransaction("")

        'Le contrat cible ne doit pas contenir un appel de service ou une intervention
        If checkServicesCallsOnCS(ContractID.ToString) = True Then
            Throw New ExceptionAnnulation(NomFonction + " : Validation impossible, un appel de service existe sur ce contrat", False)
        End If

        ' Cards are read from the contract created by a partial transfer when there is one,
        ' otherwise from the original contract.
        If NewContractID Is Nothing Then
            NCID = CInt(ContractID)
        Else
            NCID = CInt(NewContractID)
        End If

        rs_InsIds.DoQuery("SELECT InsID FROM CTR1 WHERE ContractID=" & NCID.ToString & " group by InsID")

        ' Example: NCID 120 holds cards 7 and 9, and card 7 is also on contract 85.
        ' InsIds_à_relinker becomes {7, 9}, and Articles_a_transferer becomes {85, 120, 120},
        ' because the inner query runs once per card.
        While rs_InsIds.EoF = False

            If InsIds_à_relinker.Contains(rs_InsIds.Fields.Item("InsID").Value.ToString) = False Then
                InsIds_à_relinker.Add(rs_InsIds.Fields.Item("InsID").Value.ToString, rs_InsIds.Fields.Item("InsID").Value.ToString)
            End If

            rs_Contrats.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & rs_InsIds.Fields.Item("InsID").Value.ToString & " group by contractID")

            While rs_Contrats.EoF = False
                Articles_a_transferer.Add(rs_Contrats.Fields.Item("ContractID").Value)
                rs_Contrats.MoveNext()
            End While

            rs_InsIds.MoveNext()

        End While

        '----------------------------------------------------------------
        '1 ere étape : Délinker tout les FE et sauvegarder la requete de relink
        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Délinkage", 4)
        For Each IdContrat As String In Articles_a_transferer
            ' A failing unlink rolls back the transaction and throws, so no later step runs.
            If IXVINOR_SBOClass.SBOTools.UnLinkServiceContract(IdContrat) = False Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(NomFonction + " : Erreur lors du délinkage du contrat " + IdContrat.ToString + " : " + IXVINOR_SBOClass.SBOTools.LastErrorString, False)
            End If
        Next

        '-----------------------------------------------------------------
        'Restaure les valeurs des FE
        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : restauration des infos FE", 4)
        For Each InsID_FE As String In InsIds_à_relinker

            ' TransfertCE_majFE rolls back and throws by itself when the card update fails.
            If TransfertCE_majFE(CInt(InsID_FE)) = False Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(NomFonction + " : Erreur lors de la mise à jour de la FE " + InsID_FE.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
            End If

        Next

        '-----------------------------------------------------------------
        'restaure les valeur de la distribution des articles dans les contrats et le client
        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Restauration des infos CS", 4)
        For Each IdContrat As String In Articles_a_transferer
            ' Each contract gets the stored customer code and its own snapshot from InfosCSs,
            ' keyed by the contract number. A contract that cannot be loaded or saved rolls
            ' everything back.
            If sc_Contract.GetByKey(CInt(IdContrat)) Then
                'Mise à jour du client à partir des données stockées
                sc_Contract.CustomerCode = Client

                'Restoration des informations sur la distribution des articles dans les contrats
                RestoreInfoCS(sc_Contract, InfosCSs.Item(CInt(IdContrat)))

                If sc_Contract.Update() <> 0 Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(NomFonction + " : Erreur lors de la mise à jour du contrat " + IdContrat.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(NomFonction + " : Erreur lors de la modification du contrat : contrat " + IdContrat.ToString + " inaccessible.", False)
            End If
        Next

        '----------------------------------------------------------------
        '2 eme étape : relinker les FE à leur contrat sauf le contrat spécifié (l'ancien)

        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Relinkage", 4)
        For Each IdContrat As String In Articles_a_transferer
            ' The new contract of a partial transfer is not relinked. Instead its cards are added
            ' as lines to the original contract, and the new contract is deleted.
            If NewContractID IsNot Nothing AndAlso IdContrat = NewContractID Then
                'Réintégration des FE appartenant au nouveau contrat créer dans l'ancien
                'Le relink normal va tenter de re-créer le nouveau contrat avec les FE déjà présentes
                If sc_Contract.GetByKey(CInt(Me.ContractID)) Then
                    For Each InsID_FE As String In InsIds_à_relinker
                        'Réécriture du request

                        rs_Contrats.DoQuery("Select * from OINS where InsId=" & InsID_FE.ToString & " and InsId not in(select InsId from CTR1 where ContractId='" & sc_Contract.ContractID.ToString & "')")
                        If rs_Contrats.EoF = False Then
                            sc_Contract.Lines.Add()

                            sc_Contract.Lines.ItemName = rs_Contrats.Fields.Item("ItemName").Value.ToString
                            sc_Contract.Lines.ItemCode = rs_Contrats.Fields.Item("ItemCode").Value.ToString
                            sc_Contract.Lines.ItemGroup = CInt(rs_Contrats.Fields.Item("ItemGroup").Value.ToString)
                            sc_Contract.Lines.InternalSerialNum = rs_Contrats.Fields.Item("InternalSN").Value.ToString
                            sc_Contract.Lines.ManufacturerSerialNum = rs_Contrats.Fields.Item("manufSN").Value.ToString

                        End If

                    Next

                    ' The relink backup kept for the new contract is dropped, since that contract
                    ' is never relinked and is deleted below.
                    If IXVINOR_SBOClass.SBOTools.colBackupLinkServiceContract.Contains(NewContractID) Then
                        IXVINOR_SBOClass.SBOTools.colBackupLinkServiceContract.Remove(NewContractID.ToString)
                    End If

                    If sc_Contract.Update <> 0 Then
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(NomFonction + " : Erreur lors de la réintégration des FE du nouveau contrat (n°" + NewContractID + ") à l'ancien (n°" + Me.ContractID + ") : " + SBOcomp.GetLastErrorDescription, False)
                    End If

                    ' The new contract is deleted only after the original contract has saved the
                    ' added lines.
                    SupprimeCS(CInt(NewContractID), "", "", True, Date.MinValue, Date.MinValue)
                    IXVINOR_SBOClass.SBOTools.AddLog("Réintégration des FE du nouveau contrat (n°" + NewContractID + ") à l'ancien (n°" + Me.ContractID + ") effectuée", 5)
                Else
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(NomFonction + " : Erreur lors de la réintégration des FE du nouveau contrat (n°" + NewContractID + ") à l'ancien contrat(n°" + Me.ContractID + ") : contrat inaccessible", False)
                End If
            Else
                ' Every other contract is relinked from the backup taken when it was unlinked.
                If IXVINOR_SBOClass.SBOTools.ReLinkServiceContract(IdContrat) = False Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(NomFonction + " : Erreur lors du relinkage du contrat " + Me.ContractID.ToString + " : " + IXVINOR_SBOClass.SBOTools.LastErrorString, False)
                End If
            End If
        Next

        '-----------------------------------------------------------------
        'verification de la réintegration des FE sur le contrat mère. (cas du premier transfert CE_CS avec une scission
        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Réintégration des FE dans leur contrat de garantie initial si de nouveaux contrat ont été créés", 4)
        ' For each split warranty contract, its cards are appended to the contract it came from,
        ' that contract is saved, and the split contract is then deleted.
        For Each ctr_gar As String In ContratsGarantiesScindés.Keys
            'Verification que la réintégration des FE à bien eu lieu dans le contrat mère. 

            If sc_Contract.GetByKey(CInt(ContratsGarantiesScindés.Item(ctr_gar))) Then
                'construction du nouveau relink
                rs_InsIds.DoQuery("Select InsID from CTR1 where contractID =" + ctr_gar)

                While rs_InsIds.EoF = False

                    ' A line is added for every InsID returned, but it is filled only when the
                    ' card row is found in OINS.
                    sc_Contract.Lines.Add()

                    rs_Contrats.DoQuery("Select * from OINS where InsId=" + rs_InsIds.Fields.Item(0).Value.ToString)

                    If rs_Contrats.EoF = False Then
                        sc_Contract.Lines.ItemName = rs_Contrats.Fields.Item("ItemName").Value.ToString
                        sc_Contract.Lines.ItemCode = rs_Contrats.Fields.Item("ItemCode").Value.ToString
                        sc_Contract.Lines.ItemGroup = CInt(rs_Contrats.Fields.Item("ItemGroup").Value.ToString)
                        sc_Contract.Lines.InternalSerialNum = rs_Contrats.Fields.Item("InternalSN").Value.ToString
                        sc_Contract.Lines.ManufacturerSerialNum = rs_Contrats.Fields.Item("manufSN").Value.ToString
                    End If

                    rs_InsIds.MoveNext()
                End While
                ' The Update return value is not tested. Success is judged from GetLastErrorCode
                ' afterwards.
                sc_Contract.Update()
                If SBOcomp.GetLastErrorCode = 0 Then
                    IXVINOR_SBOClass.SBOTools.AddLog("Réintégration des FE du nouveau contrat de garantie (n°" + ctr_gar.ToString + ") à l'ancien (n°" + ContratsGarantiesScindés.Item(ctr_gar).ToString + ")  effectué", 5)
                Else
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw (New ExceptionAnnulation(NomFonction + " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" + ctr_gar.ToString + ") à l'ancien contrat(n°" + ContratsGarantiesScindés.Item(ctr_gar).ToString + ") : " + SBOcomp.GetLastErrorDescription, False))
                End If
            Else
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw (New ExceptionAnnulation(NomFonction + " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" + ctr_gar.ToString + ") à l'ancien contrat(n°" + ContratsGarantiesScindés.Item(ctr_gar).ToString + ") : Contrat inaccessible", False))
            End If

            'supprimer le nouveau contrat de garantie
            SupprimeCS(CInt(ctr_gar), NomFonction, "", True, Date.MinValue, Date.MinValue)

        Next

        Dim Devis_à_fermer As New Collection
        ' DocEntry of the model quotation behind the pre-transfer quote number and the original
        ' contract. Both branches below start from it.
        Dim DocEntryDevisModele As String = CStr(GetDocEntryDevisModele(AncienDevis, CInt(ContractID), ""))
        Dim DocEntryNewDevis As String
        Dim DocEntryReopenedDevis As String

        If Me.TypeOperation = enTypeOperation.TransfertCE_CS Then
            If InfosDevis IsNot Nothing Then
                'Le nouveau contrat créer à été supprimé, il faut fermé le nouveau devis créé lors du transfert 
                rs_InsIds.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" + NCID.ToString)
                While rs_InsIds.EoF = False
                    'Recuperation du docentry du devis modèle ayant permis la créateion de ce devis
                    DocEntryReopenedDevis = CStr(GetDocEntryDevisModele(rs_InsIds.Fields.Item("U_NUMDEVIS").Value.ToString, NCID, ""))
                    ' A current number different from AncienDevis means the transfer made a new
                    ' model quotation. That quotation is queued for closing after the commit.
                    If AncienDevis <> rs_InsIds.Fields.Item("U_NUMDEVIS").Value.ToString Then
                        'Fermer le devis modèle qui a été créer
                        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Nouveau devis créer : Clôture du devis modèle (UI)", 4)
                        Devis_à_fermer.Add(DocEntryReopenedDevis.ToString)
                    End If

                    'On traite l'ancien DevisModele (maj des valeurs)
                    rs_Contrats.DoQuery("Select DocEntry, DocStatus from OQUT where DocEntry='" + DocEntryDevisModele + "'")
                    If rs_Contrats.EoF = False Then
                        'Si il est fermé , on le duplique, sinon on le conserve
                        If rs_Contrats.Fields.Item(1).Value.ToString = "C" Then
                            IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Ancien devis dupliqué car Cloturé", 4)
                            DocEntryReopenedDevis = IXVINOR_SBOClass.SBOTools.DuplicateClosedQuotations_ByDocEntry(rs_Contrats.Fields.Item(0).Value.ToString, GetSoucheDevisModele("U_Souche"), True)
                            If DocEntryReopenedDevis = "" Then
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Throw New ExceptionAnnulation(NomFonction + " : Impossible de modifier le devis modèle avec les anciennes valeurs (" + IXVINOR_SBOClass.SBOTools.LastErrorString + ")", False)
                            End If
                        Else
                            IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Ancien devis conservé", 4)
                            DocEntryReopenedDevis = rs_Contrats.Fields.Item(0).Value.ToString
                        End If
                    End If

                    IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : modification du devis", 4)

                    ' Rewrites the quotation with the stored customer, ship-to and site values,
                    ' and an empty result means failure. The returned DocEntry may differ from the
                    ' one passed in; in that case the one passed in is closed right away, inside
                    ' the transaction.
                    DocEntryNewDevis = IXVINOR_SBOClass.SBOTools.QuotationSuperUpdate_ByDocEntry(DocEntryReopenedDevis, InfosDevis.Item("CardCode").ToString, True, True, InfosDevis.Item("ShipToCode").ToString, "U_IXVINOR_Chantier", InfosDevis.Item("U_IXVINOR_Chantier").ToString, GetSoucheDevisModele("U_Souche"), True, False, "", "")
                    If DocEntryNewDevis = "" OrElse Not UpdateQuotationLineChantierByDocEntry(CInt(DocEntryNewDevis)) Then
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(NomFonction + " : Impossible de modifier le devis modèle avec les anciennes valeurs (" + IXVINOR_SBOClass.SBOTools.LastErrorString + ")", False)
                    End If

                    If Not DocEntryNewDevis = DocEntryReopenedDevis Then
                        frmDevis.CloseDevis("", "", "", CInt(DocEntryReopenedDevis))
                    End If

                    'Remplissage de l'adresse et du marché
                    Dim docModele As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
                    If docModele.GetByKey(CInt(DocEntryNewDevis)) Then
                        docModele.Address2 = CStr(InfosDevis.Item("Address2"))

                        ' A missing U_MARCHE key leaves the field unchanged, and an empty value
                        ' sets it to null.
                        If InfosDevis.ContainsKey("U_MARCHE") Then
                            If InfosDevis.Item("U_MARCHE") <> "" Then
                                docModele.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis.Item("U_MARCHE")
                            Else
                                docModele.UserFields.Fields.Item("U_MARCHE").SetNullValue()
                            End If
                        End If

                        If docModele.Update() <> 0 Then
                            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Throw New ExceptionAnnulation(NomFonction + " : Impossible de modifier le devis modèle avec les anciennes valeurs (" + SBOcomp.GetLastErrorDescription + ")", False)
                        End If
                    End If

                    'Mise à jour du documment dans la base de location
                    rs_Contrats.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" + DocEntryNewDevis + "') WHERE Code=" + rs_InsIds.Fields.Item("Code").Value.ToString)

                    rs_InsIds.MoveNext()
                End While

            Else
                'Fermer l'ancien devis créer pour le nouveau contrat créer.
                If NewContractID IsNot Nothing Then
                    ' Without stored quote data, the new contract's quotation is queued for
                    ' closing and its reference cleared. The original contract's current quotation
                    ' is queued too, and a copy of the old model quotation becomes its quotation.
                    rs_Contrats.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" + NewContractID)
                    If Not rs_Contrats.EoF Then
                        Devis_à_fermer.Add(GetDocEntryDevisModele(rs_Contrats.Fields.Item(0).Value.ToString, CInt(NewContractID), ""))
                        rs_Contrats.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='' WHERE Code=" + NewContractID)
                    End If
                End If

                rs_Contrats.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" + ContractID)
                If rs_Contrats.EoF = False Then
                    Devis_à_fermer.Add(GetDocEntryDevisModele(rs_Contrats.Fields.Item(0).Value.ToString, CInt(ContractID), ""))
                End If

                'On traite l'ancien DevisModele (maj des valeurs)
                DocEntryReopenedDevis = IXVINOR_SBOClass.SBOTools.DuplicateClosedQuotations_ByDocEntry(DocEntryDevisModele, GetSoucheDevisModele("U_Souche"), True)
                If DocEntryReopenedDevis = "" Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(NomFonction + " : Impossible de modifier le devis modèle avec les anciennes valeurs (" + IXVINOR_SBOClass.SBOTools.LastErrorString + ")", False)
                End If
                rs_Contrats.DoQuery(CStr("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='" + GetDocNumDevisModele(CInt(DocEntryReopenedDevis)) + "' WHERE Code=" + ContractID))

            End If

        End If

        ' Anything thrown before this point leaves the operation unmarked, because MarkAsUndone
        ' runs just before the only commit.
        MarkAsUndone()

        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        '=============================================================================================================
        'Suppression du devis modèle :
        '-------------------------------------------------------------------------------------------------------------

        For Each docid As String In Devis_à_fermer
            ' Queued quotations are closed only after the commit, outside the transaction, so a
            ' failure here cannot undo the restore.
            frmDevis.CloseDevis("", "", "", CInt(docid))
        Next

        '=============================================================================================================
        'Suppression des PJ créées avecl'opération 
        '-------------------------------------------------------------------------------------------------------------
        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Suppression des PJ", 5)
        RemovePJ()

        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : Corrige le prochain numéro de contrat de service", 5)
        ' This exception is raised with its flag set to True, after the undo has already been
        ' committed, as the message tells the user.
        If Not IXVINOR_SBOClass.SBOTools.CorrectServiceContractNextKey() Then
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : " + IXVINOR_SBOClass.SBOTools.LastErrorString, CType(5, SAPbouiCOM.BoMessageTime), True)
            Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        IXVINOR_SBOClass.SBOTools.AddLog(NomFonction + " : transfert annulé", 4)

    End Sub

    ''' <summary>
    ''' The new contract is mentioned only for a partial transfer, where it will be deleted.
    ''' </summary>
    Public Overrides Function ToString() As String

        If NewContractID Is Nothing Then

            Return "Transfert du contrat de location n°" + ContractID + " qui appartenait à " + Client

        Else

            Return "Transfert du contrat de location n°" + ContractID + " qui appartenait à " + Client + vbCrLf + _
            "(Transfert partiel : le contrat créé (n°" + NewContractID + ") va être supprimé)"

        End If

    End Function

    ''' <summary>
    ''' Overwrites one equipment card with its snapshot from InfosFEs, keyed by InsID. On a failed
    ''' update it rolls back the transaction and throws itself, so it only ever returns True.
    ''' </summary>
    Private Function TransfertCE_majFE(ByVal InsID As Integer) As Boolean
        Dim cec_FE As SAPbobsCOM.CustomerEquipmentCards
        Dim rs_AR As SAPbobsCOM.Recordset

        cec_FE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        rs_AR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        IXVINOR_SBOClass.SBOTools.AddLog("TransfertCE_majFE(InsID=" + InsID.ToString + ")", 4)

        cec_FE.GetByKey(InsID)

        RestoreInfoFE(cec_FE, InfosFEs.Item(InsID))

        If cec_FE.Update <> 0 Then
            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("TransfertCE_majFE(InsID=" + InsID.ToString + ") : La mise à jour a échouée : " + IXVINOR_SBOClass.SBOTools.LastErrorString, False)
        End If

        IXVINOR_SBOClass.SBOTools.AddLog("TransfertCE_majFE(InsID=" + InsID.ToString + ") : Ok", 5)

        Return True
    End Function


#End Region

End Class
