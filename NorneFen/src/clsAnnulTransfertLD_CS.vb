Imports MG2S_SBOClass

''' <summary>
''' Undoes a transfer of a rental contract onto service contracts. The state captured by the
''' transfer is carried through GetObjectData and the deserialization constructor.
''' </summary>
<Serializable()> _
Friend Class clsAnnulTransfertLD_CS : Inherits clsAnnulation
    Implements System.Runtime.Serialization.ISerializable
    Public ContractID As String
    ''' <summary>
    ''' Nothing when the transfer created no contract and worked on ContractID itself.
    ''' </summary>
    Public NewContractID As String
    Public Client As String
    Public AncienDevis As String
    ''' <summary>
    ''' Keys read by DoAnnulation are CardCode, ShipToCode, U_IXVINOR_Chantier and Address2, plus
    ''' U_MARCHE when it is present. Nothing selects the branch that duplicates the model quotation.
    ''' </summary>
    Public InfosDevis As Hashtable
    Public ContratsGarantiesScindés As Hashtable

#Region "Constructor"
    Public Sub New()
        Me.TypeOperation = enTypeOperation.TransfertLD_CS
    End Sub
#End Region
#Region "Transfert de contrat de location"
#Region "DoAnnulation"
    Public Overrides Sub DoAnnulation()
        Dim oRSCTR As SAPbobsCOM.Recordset
        Dim oRSCS As SAPbobsCOM.Recordset
        Dim oCS As SAPbobsCOM.ServiceContracts
        Dim intNewCTR As Integer
        Dim strContractCible As String
        Dim collCS As New Collection
        Dim collFE As New Collection
        ' The label only prefixes log lines and most error messages.
        If TypeOperation = enTypeOperation.TransfertCG_CS Then
            strContractCible = "TransfertCG_CS_Annulation"
        Else
            strContractCible = "TransfertLD_CS_Annulation"
        End If
        SBOTools.AddLog(strContractCible & " : Début", 4)

        oRSCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRSCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oCS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        'Nouvelle transtaction d'annulation
        IXVINOR_SBOClass.SBOTools.StartTransaction("")

        'Verification des actions de la procédure de transfert 
        If checkServicesCallsOnCS(ContractID.ToString) Then
            Throw New ExceptionAnnulation(strContractCible & " : Validation impossible, un appel de service existe sur ce contrat", False)
        End If

        'on connait le contrat sur lequel nous avons travaillé, soit celui qui avait été créé, soit l'ancien si aucun contrat n'avait été créé
        If Not NewContractID Is Nothing Then
            ' NewContractID is a string and must be numeric for this conversion.
            intNewCTR = NewContractID
        Else
            intNewCTR = ContractID
        End If

        'On récupère tous les intitulés sur ce contrat
        'On stocke ces infos dans un collection pour traitement ultérieur
        oRSCTR.DoQuery("SELECT  InsID FROM CTR1 WHERE ContractID=" & intNewCTR.ToString & " group by InsID")
        While oRSCTR.EoF = False
            collFE.Add(oRSCTR.Fields.Item("InsID").Value.ToString, oRSCTR.Fields.Item("InsID").Value.ToString)
            'Pour chaque intitulés, on récupère les différents CS
            oRSCS.DoQuery("SELECT ContractID FROM CTR1 WHERE InsID=" & oRSCTR.Fields.Item("InsID").Value.ToString & " group by contractID")
            While oRSCS.EoF = False
                'on ajoute le CS dans la collection des CS si il n'y ai pas encore
                If collCS.Contains(oRSCS.Fields.Item("ContractID").Value) = False Then collCS.Add(oRSCS.Fields.Item("ContractID").Value, oRSCS.Fields.Item("ContractID").Value)
                oRSCS.MoveNext()
            End While
            oRSCTR.MoveNext()
        End While

        'on connait les CS sur lesquels nous avons travaillé, il faut les délinker
        'on délinke tous les CS (les ancients et le nouveau si il existe) (pour repartir a zero)
        SBOTools.AddLog(strContractCible & " : Délinkage", 4)
        ' Order matters: every contract is unlinked, then cards and contracts are restored, and
        ' only then relinked.
        For Each strcontract As String In collCS
            'on délinke tous les CS sur le nouveau contrat
            If SBOTools.UnLinkServiceContract(strcontract) = False Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors du délinkage du contrat " & strcontract.ToString & " : " & SBOTools.LastErrorString, False)
            End If
        Next
        'on commence par remettre le contrat d'origine sur les FE
        'on remet les anciennes infos sur les FE
        SBOTools.AddLog(strContractCible & " : restauration des infos FE", 4)
        For Each strFE As String In collFE
            If TransfertLD_majFE(strFE) = False Then
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(strContractCible & " : Erreur lors de la mise à jour de la FE " & strFE.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        'On remet les anciennes infos sur le CS
        'et on change le bp
        For Each strcontract As String In collCS
            SBOTools.AddLog(strContractCible & " : Restauration des infos du CS " & strcontract, 4)
            ' InfosCSs is keyed by the integer contract ID and must hold a snapshot for every
            ' contract collected above.
            If oCS.GetByKey(strcontract) Then
                oCS.CustomerCode = Client
                RestoreInfoCS(oCS, InfosCSs.Item(CInt(strcontract)))
                If oCS.Update <> 0 Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors de la mise à jour du contrat " & strcontract.ToString & " : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors de la modification du contrat : contrat " & strcontract.ToString & " inaccessible.", False)
            End If
        Next

        'On linke les CS au contrat d'origine
        SBOTools.AddLog(strContractCible & " : Relinkage...", 4)
        For Each strcontract As String In collCS
            'on linke le CS au contrat 
            'si c'est un nouveau contrat, on le traite manuellement
            If Not NewContractID Is Nothing AndAlso strcontract = NewContractID Then
                If oCS.GetByKey(ContractID) Then
                    For Each FE As String In collFE
                        SBOTools.AddLog(strContractCible & " : Relinkage Manuel du CS " & strcontract & " : ajout de la FE " & FE, 4)
                        oRSCS.DoQuery("Select * from OINS where InsId=" & FE.ToString)
                        If oRSCS.EoF = False Then
                            oCS.Lines.Add()
                            oCS.Lines.ItemName = oRSCS.Fields.Item("ItemName").Value.ToString
                            oCS.Lines.ItemCode = oRSCS.Fields.Item("ItemCode").Value.ToString
                            oCS.Lines.ItemGroup = oRSCS.Fields.Item("ItemGroup").Value.ToString
                            oCS.Lines.InternalSerialNum = oRSCS.Fields.Item("InternalSN").Value.ToString
                            oCS.Lines.ManufacturerSerialNum = oRSCS.Fields.Item("manufSN").Value.ToString
                        End If
                    Next
                    'Du fait de la création intempestive du contrat, le script de création a stocker dans le collBackupLinkService le nouveau contrat
                    'on le supprime donc de la colBackupLinkService avant le relinkage du contrat d'origine, ainsi, le relinkage se comportera normalement
                    SBOTools.AddLog(strContractCible & " : nettoyage de colBackupLinkServiceContract pour " & strcontract, 4)
                    If SBOTools.colBackupLinkServiceContract.Contains(NewContractID) Then
                        SBOTools.colBackupLinkServiceContract.Remove(NewContractID.ToString)
                    End If
                    If oCS.Update <> 0 Then
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(strContractCible & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") : " & SBOcomp.GetLastErrorDescription, False)
                    End If
                    'on ne transfert les SN que s'il a été créer un new contrat
                    SupprimeCS(NewContractID, "", "", True, DateTime.MinValue, DateTime.MinValue)
                    SBOTools.AddLog("Réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien (n°" & ContractID & ") effectuée", 5)
                Else
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(strContractCible & " : Erreur lors de la réintégration des FE du nouveau contrat (n°" & NewContractID & ") à l'ancien contrat(n°" & ContractID & ") : contrat inaccessible", False)
                End If
            Else
                SBOTools.AddLog(strContractCible & " : Relinkage automatique du CS " & strcontract, 4)
                If Not SBOTools.ReLinkServiceContract(strcontract) Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("TransfertLD_CS_Annulation : Erreur lors du relinkage du contrat " & strcontract.ToString & " : " & SBOTools.LastErrorString, False)
                End If
            End If
        Next
        'Réintégration des FE dans leur contrats de garantie si un contrat de garantie à été crée
        'Traitement de ContratsGarantiesScindés (key=ContracID du CG créé, Item=ContractID du CG)
        SBOTools.AddLog(strContractCible & " : Réintégration des FE dans leur contrat de garantie initial si de nouveaux contrat ont été créés", 4)
        ' Keys are the warranty contracts created by the transfer and values the originals. Each
        ' created contract's cards go back to its original, then the created contract is deleted.
        ' An empty table skips this step.
        For Each strCG As String In ContratsGarantiesScindés.Keys
            'Relinkage du contrat de garantie créé par la procédure de transfert
            'avec la condition que le contrat est toujours présent dans SBO
            If oCS.GetByKey(ContratsGarantiesScindés(strCG)) Then
                'récuperer la liste des FE maintenant titulaire du cg
                oRSCTR.DoQuery("Select InsID from CTR1 where contractID =" & strCG)
                'réintégrer dans l'ancien contrat.
                While oRSCTR.EoF = False
                    oCS.Lines.Add()
                    SBOTools.AddLog(strContractCible & " : réintégration de la FE " & oRSCTR.Fields.Item(0).Value.ToString & " au contrat " & strCG, 4)
                    oRSCS.DoQuery("Select * from OINS where InsId=" & oRSCTR.Fields.Item(0).Value.ToString)
                    If oRSCS.EoF = False Then
                        oCS.Lines.ItemName = oRSCS.Fields.Item("ItemName").Value.ToString
                        oCS.Lines.ItemCode = oRSCS.Fields.Item("ItemCode").Value.ToString
                        oCS.Lines.ItemGroup = oRSCS.Fields.Item("ItemGroup").Value.ToString
                        oCS.Lines.InternalSerialNum = oRSCS.Fields.Item("InternalSN").Value.ToString
                        oCS.Lines.ManufacturerSerialNum = oRSCS.Fields.Item("manufSN").Value.ToString
                    End If
                    oRSCTR.MoveNext()
                End While
                'mise à jour de CS créé pour accueillir les FE du contrat de garantie créer
                oCS.Update()
                ' Success is read from GetLastErrorCode rather than from the return value of
                ' Update.
                If SBOcomp.GetLastErrorCode = 0 Then
                    SBOTools.AddLog("Réintégration des FE du nouveau contrat de garantie (n°" & strCG & ") à l'ancien (n°" & ContratsGarantiesScindés(strCG).ToString & ")  effectué", 5)
                Else
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(strContractCible & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & strCG & ") à l'ancien contrat(n°" & ContratsGarantiesScindés(strCG).ToString & ") : " & SBOcomp.GetLastErrorDescription, False)
                End If
            Else
                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation(strContractCible & " : Erreur lors de la réintégration des FE du nouveau contrat de garantie (n°" & strCG & ") à l'ancien contrat(n°" & ContratsGarantiesScindés(strCG).ToString & ") : Contrat inaccessible", False)
            End If
            SupprimeCS(strCG, strContractCible, "", True, DateTime.MinValue, DateTime.MinValue)
        Next

        ' ''ANNULE LE DEVISSEMENT
        '************* Supprimer le nouveau devis signé (dup)
        '****************************************
        '************ Suppression du nouveau devis avec les infos du nouveau CS
        Dim collDevis As New Collection
        Dim DocEntryDevisModele As String
        ' Quotations are restored only for TransfertLD_CS. For TransfertCG_CS, collDevis stays
        ' empty.
        If Me.TypeOperation = enTypeOperation.TransfertLD_CS Then
            ' The model quotation is resolved from AncienDevis and the original contract once,
            ' before either branch uses it.
            DocEntryDevisModele = NorneFen.GetDocEntryDevisModele(AncienDevis, ContractID, "")
            'on connait le nouveau contrat, que ce soit sur le transfert partiel ou total
            If Not InfosDevis Is Nothing Then
                oRSCTR.DoQuery("SELECT Code, U_NUMDEVIS FROM [@IXVINOR_CONTRATSERVICE] WHERE Code=" & intNewCTR.ToString)
                While oRSCTR.EoF = False
                    Dim DocEntryDevisRef As String
                    DocEntryDevisRef = NorneFen.GetDocEntryDevisModele(oRSCTR.Fields.Item("U_NUMDEVIS").Value.ToString, intNewCTR, "")
                    'est ce que le nouveau contrat utilise ce devis, sinon 
                    'Si le contrat n'est pas le meme que l'ancien devis, c'est qu'un nouveau devis à été créer
                    'Et Dans ce cas, ce devis (le nouveau) à été clôturé, il faut lé supprimer
                    If Not AncienDevis = oRSCTR.Fields.Item("U_NUMDEVIS").Value.ToString Then
                        SBOTools.AddLog(strContractCible & " : Nouveau devis créer : Clôture du devis modèle (UI)", 4)
                        collDevis.Add(DocEntryDevisRef.ToString)
                    End If
                    'Maintenant on s'occupe de l'ancien devis.
                    'on va voir si il à été dupliqué
                    oRSCS.DoQuery("Select DocEntry, DocStatus from OQUT where DocEntry='" & DocEntryDevisModele & "'")
                    'est ce que le devis du CS d'origine existe encore ?
                    If oRSCS.EoF = False Then
                        'est ce que le devis du CS d'origine est ouvert ?
                        If Not oRSCS.Fields.Item(1).Value.ToString = "C" Then
                            'Ouvert donc ancien devis inchangé, nous pouvons le modifier
                            SBOTools.AddLog(strContractCible & " : Ancien devis conservé", 4)
                            DocEntryDevisRef = oRSCS.Fields.Item(0).Value.ToString
                        Else
                            'devis d'origine fermé, on le redupliqué
                            SBOTools.AddLog(strContractCible & " : Ancien devis dupliqué car Cloturé", 4)
                            ' An empty result means the duplication failed.
                            DocEntryDevisRef = SBOTools.DuplicateClosedQuotations_ByDocEntry(oRSCS.Fields.Item(0).Value.ToString, NorneFen.GetSoucheDevisModele("U_Souche"), True)
                            If DocEntryDevisRef = "" Then
                                IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                                Throw New ExceptionAnnulation(strContractCible & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                            End If
                        End If
                    End If
                    SBOTools.AddLog(strContractCible & " : modification du devis", 4)
                    'ou du duppliqué, ou de l'original
                    Dim strRef As String = SBOTools.QuotationSuperUpdate_ByDocEntry(DocEntryDevisRef, InfosDevis("CardCode").ToString, True, True, InfosDevis("ShipToCode").ToString, "U_IXVINOR_Chantier", InfosDevis("U_IXVINOR_Chantier").ToString, NorneFen.GetSoucheDevisModele("U_Souche"), True, False, "", "")
                    'bug de mise à jour du N° de chantier sur la ligne du devis
                    If strRef = "" OrElse Not NorneFen.UpdateQuotationLineChantierByDocEntry(strRef) Then
                        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation(strContractCible & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                    End If
                    ' The update returned a different DocEntry, so the quotation it replaced is
                    ' closed. When the same DocEntry comes back, nothing is closed.
                    If Not strRef = DocEntryDevisRef Then
                        frmDevis.CloseDevis("", "", "", CInt(DocEntryDevisRef))
                    End If
                    '****************************************
                    'Nécesitera de les lancer seul (desactiver le test de trigger et de perc en config sbo)
                    'Trigger supprimé
                    '****************************************
                    'mettre à jour l'adresse de livraison
                    'Piege sap a traiter
                    'On met à jour l'adresse de livraison
                    'si on passe a Address2 alors ca marche sur le header et sur la line
                    Dim oDocTemp As SAPbobsCOM.Documents = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations), SAPbobsCOM.Documents)
                    ' If the quotation cannot be loaded, the address and U_MARCHE are left
                    ' unchanged without raising an error.
                    If oDocTemp.GetByKey(strRef) Then
                        oDocTemp.Address2 = InfosDevis("Address2")
                        'Mise à jour du champ utilisateur Marché
                        If InfosDevis.ContainsKey("U_MARCHE") Then
                            oDocTemp.UserFields.Fields.Item("U_MARCHE").Value = InfosDevis("U_MARCHE")
                        End If
                        If oDocTemp.Update <> 0 Then
                            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                            Throw New ExceptionAnnulation(strContractCible & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOcomp.GetLastErrorDescription & ")", False)
                        End If
                    End If
                    '****************************************
                    ' Met à jour le N° devis sur le CS (ancien)
                    ' même si le CS a changé de n° le deviss est toujours associé
                    oRSCS.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS=(select DocNum from OQUT where DocEntry='" & strRef & "') WHERE Code=" & oRSCTR.Fields.Item("Code").Value.ToString)
                    oRSCTR.MoveNext()
                End While
            Else
                'ON à eu un New contrat mais un ancien devis signé (cas un peu bizar où le nouveau contrat existe mais ou le devis modèle n'est pas dupliqué)
                If Not NewContractID Is Nothing Then
                    'Mis à jour dans le cas ou un devis modèle à été dupliqué
                    'Le deviss signé doit etre supprimé par contre  (Dans ce cas NewContractID est different d ContractID)
                    'Remise à zero du n° de devis associé et le contrat(new)
                    'Pas de suppression de contenu du contrat, vu que le contenu sera supprimé de toute facon lors du cancel lié au devissage
                    oRSCS.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & NewContractID)
                    ' The new contract's quotation is queued for closing and its number is
                    ' cleared.
                    If oRSCS.EoF = False Then
                        collDevis.Add(NorneFen.GetDocEntryDevisModele(oRSCS.Fields.Item(0).Value.ToString, NewContractID, ""))
                        oRSCS.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='' WHERE Code=" & NewContractID)
                    End If
                End If
                'Il faut supprimer le devis (Dans ce cas NewContractID est different d ContractID)
                'Remise à zero du n° de devis associé et le contrat(old)
                'on sait déja que c'est le même devis donc pas de vérification à  faire
                'par contre on fais la liaison que si on trouve le CS
                'Pas de suppression de contenu du contrat, vu que le contenu sera supprimé de toute facon lors du cancel lié au devissage
                oRSCS.DoQuery("Select U_NUMDEVIS from [@IXVINOR_CONTRATSERVICE] WHERE Code=" & ContractID)
                If oRSCS.EoF = False Then collDevis.Add(NorneFen.GetDocEntryDevisModele(oRSCS.Fields.Item(0).Value.ToString, ContractID, ""))
                'En tout cas, quoi qu'il arrive, on traite l'ancien devis, et ce n'est pas pareil si il est dupliqué ou pas donc dans tous les cas tout ce qui suit !
                Dim strDups As String
                ' In this branch the model quotation is always duplicated, and the original
                ' contract is pointed at the duplicate's DocNum.
                strDups = SBOTools.DuplicateClosedQuotations_ByDocEntry(DocEntryDevisModele, NorneFen.GetSoucheDevisModele("U_Souche"), True)
                If strDups = "" Then
                    IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation(strContractCible & " : Impossible de modifier le devis modèle avec les anciennes valeurs (" & SBOTools.LastErrorString & ")", False)
                End If
                oRSCS.DoQuery("UPDATE [@IXVINOR_CONTRATSERVICE] SET U_NUMDEVIS='" + NorneFen.GetDocNumDevisModele(CInt(strDups)) + "' WHERE Code=" + ContractID)
            End If
        End If
        ' MarkAsUndone is called before the commit, so any throw above leaves the operation not
        ' marked as undone.
        MarkAsUndone()
        ' From here on the undo is committed. Closing the queued quotations, removing attachments
        ' and correcting the contract numbering all run outside the transaction, so a failure in
        ' them cannot roll back what was restored above.
        IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        ' These quotations are closed only after the commit. A closing failure here leaves the
        ' undo committed. Each entry must be a numeric DocEntry for CInt.
        For Each strDevis As String In collDevis
            frmDevis.CloseDevis("", "", "", CInt(strDevis))
        Next

        SBOTools.AddLog(strContractCible & " : Suppression des PJ", 5)
        RemovePJ()

        'Corrige le prochain nombre de CS
        SBOTools.AddLog(strContractCible & " : Corrige le prochain numéro de contrat de service", 5)
        If Not SBOTools.CorrectServiceContractNextKey() Then
            'Même si la mise à jour du prochain numéro des contrats de service échoue, on ne considère pas que l'annulation a réussi
            SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, CType(5, SAPbouiCOM.BoMessageTime), True)
            ' This exception is raised after the commit and after MarkAsUndone, which is why its
            ' second argument is True, unlike every other throw in this method.
            Throw New ExceptionAnnulation("Le transfert du contrat a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog(strContractCible & " : transfert annulé", 4)

    End Sub
#End Region
#Region "Overrides String ToString"
    ''' <summary>
    ''' The text shown for this operation. The partial-transfer note appears only when a contract
    ''' was created.
    ''' </summary>
    Public Overrides Function ToString() As String
        ToString = "Transfert du contrat de location n°" & ContractID & " qui appratenais à " & Client
        If Not Me.NewContractID Is Nothing Then ToString = ToString & vbCrLf & "(Transfert partiel : le contrat créer (n°" & NewContractID & ") va être supprimé)"
    End Function
#End Region
#Region "Mise à jour des infos sur la FE pour le transfert (LD/CD)"
    ''' <summary>
    ''' This either returns True or rolls back the open transaction and throws. InfosFEs must hold a
    ''' snapshot for InsID.
    ''' </summary>
    Private Function TransfertLD_majFE(ByVal InsID As Integer) As Boolean
        Dim oFE As SAPbobsCOM.CustomerEquipmentCards
        Dim oRSFE As SAPbobsCOM.Recordset
        oFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        oRSFE = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ")", 4)
        oFE.GetByKey(InsID)
        RestoreInfoFE(oFE, InfosFEs(InsID))
        If oFE.Update <> 0 Then
            IXVINOR_SBOClass.SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("TransfertLD_majFE(InsID=" & InsID.ToString & ") : La mise à jour a échouée : " & SBOTools.LastErrorString, False)
        End If
        SBOTools.AddLog("TransfertLD_majFE(InsID=" & InsID.ToString & ") : Ok", 5)
        Return True
    End Function
#End Region
#End Region
#Region "Implements System.Runtime.serialization.ISerializable"
    ' Implémentation de la fonction ISerializable.GetObjectData 
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            ' These names must match the ones read back in the deserialization constructor.
            info.AddValue("ContractID", ContractID)
            info.AddValue("NewContractID", NewContractID)
            info.AddValue("Client", Client)
            info.AddValue("AncienDevis", AncienDevis)
            info.AddValue("InfosDevis", InfosDevis)
            info.AddValue("ContratsGarantiesScindés", ContratsGarantiesScindés)
        Catch ex As Exception
            Throw New System.Exception("Impossible de sérialiser l'objet")
        End Try

    End Sub
    ' Le constructeur spécial utilisé pour désérialiser les données 
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' Any failure here leaves the remaining fields Nothing. DoAnnulation then needs
        ' ContratsGarantiesScindés to be non-Nothing, or its loop throws.
        Try
            ContractID = info.GetString("ContractID")
            ' NewContractID is read in its own Try so that a stream without it leaves the field
            ' Nothing, which DoAnnulation treats as a transfer that created no contract.
            Try
                NewContractID = info.GetString("NewContractID")
            Catch ex As Exception
            End Try
            Client = info.GetString("Client")
            AncienDevis = info.GetString("AncienDevis")
            InfosDevis = info.GetValue("InfosDevis", Type.GetType("System.Collections.Hashtable"))
            ContratsGarantiesScindés = info.GetValue("ContratsGarantiesScindés", Type.GetType("System.Collections.Hashtable"))
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
