' Undoes a recorded equipment-card exchange on a rental service contract in SAP Business One
' through the DI API. The exchange puts the replaced card back on the rental contract and restores
' each card's warranty contract. Instances are persisted through GetObjectData and the matching
' constructor, so both must use the same keys. DoAnnulation refuses to run if
' checkServicesCallsOnFE returns True for either card. It then reads the warranty contracts and
' their sibling cards before changing anything. Inside one transaction it unlinks contracts and
' cards, restores them from the InfosFEs and InfosCSs snapshots, rebuilds the contract lines and
' relinks the warranties. It marks the operation undone and commits, and the cleanup of
' attachments, link backups and the next contract key runs only after the commit.
Option Strict Off
Option Explicit On
Imports System.Runtime.Serialization
Imports MG2S_SBOClass

''' <summary>
''' Because the class implements ISerializable, the formatter calls GetObjectData to write the
''' object and the (info, context) constructor to read it back, instead of copying fields by itself.
''' </summary>
<Serializable()> _
Friend Class clsAnnulEchangeLD
    Inherits clsAnnulation

    Implements ISerializable

    ''' <summary>
    ''' The rental contract and the two cards of the exchange. InsID_Remplacee is the card that went
    ''' out and is now put back on the rental contract. InsID_Remplacante is the card that came in
    ''' and leaves again.
    ''' </summary>
    Public ContractID_Location, InsID_Remplacee, InsID_Remplacante As Integer
    ''' <summary>
    ''' Warranty contracts of the replaced card before and after the exchange. The relink phase of
    ''' DoAnnulation treats -1 as "no warranty contract" and compares the two values to decide
    ''' whether the contract made during the exchange must be deleted.
    ''' </summary>
    Public AncienContratGarantieFEremplacee, NouveauContratGarantieFEremplacee As Integer
    ''' <summary>
    ''' The same pair of values for the replacing card. When AncienContratGarantieFEremplacante is
    ''' -1, the relink phase skips that card.
    ''' </summary>
    Public AncienContratGarantieFEremplacante, NouveauContratGarantieFEremplacante As Integer

    ''' <summary>
    ''' Records the operation type on the base class so that the journal knows this annulation is an
    ''' exchange.
    ''' </summary>
    Public Sub New()

        'Type de l'opération
        TypeOperation = enTypeOperation.Echange

    End Sub

    'Pour la sérialisation (pour la conserver dans la BD qui sert de journalisation), on définit cette méthode qui doit être surchargée à chaque niveau d'héritage
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        ' The base class writes its own entries first. The keys added below must match exactly the
        ' keys read by the deserialization constructor.
        Try

            ' Each level of inheritance adds its own entries. If this call were left out, the
            ' inherited state would be missing when the object is read back.
            Call MyBase.GetObjectData(info, context)
            info.AddValue("ContractID_Location", ContractID_Location)
            info.AddValue("InsID_Remplacee", InsID_Remplacee)
            info.AddValue("InsID_Remplacante", InsID_Remplacante)
            info.AddValue("AncienContratGarantieFEremplacee", AncienContratGarantieFEremplacee)
            info.AddValue("NouveauContratGarantieFEremplacee", NouveauContratGarantieFEremplacee)
            info.AddValue("AncienContratGarantieFEremplacante", AncienContratGarantieFEremplacante)
            info.AddValue("NouveauContratGarantieFEremplacante", NouveauContratGarantieFEremplacante)

        Catch ex As Exception

            ' Every failure, whatever its cause, reaches the caller only as this generic message.
            Throw New Exception("Impossible de sérialiser l'objet")

        End Try

    End Sub

    'Mais aussi un constructeur spécial pour la désérialisation :
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        ' The base constructor restores the inherited fields before this class reads its own seven
        ' integers from the same SerializationInfo.
        MyBase.New(info, context)

        ' SerializationInfo.GetInt32 throws when a key is absent, so a journal entry written
        ' without one of these fields fails here.
        Try

            ContractID_Location = info.GetInt32("ContractID_Location")
            InsID_Remplacee = info.GetInt32("InsID_Remplacee")
            InsID_Remplacante = info.GetInt32("InsID_Remplacante")
            AncienContratGarantieFEremplacee = info.GetInt32("AncienContratGarantieFEremplacee")
            NouveauContratGarantieFEremplacee = info.GetInt32("NouveauContratGarantieFEremplacee")
            AncienContratGarantieFEremplacante = info.GetInt32("AncienContratGarantieFEremplacante")
            NouveauContratGarantieFEremplacante = info.GetInt32("NouveauContratGarantieFEremplacante")

        Catch ex As Exception

            ' Any missing or badly typed entry ends up as this single message.
            Throw New Exception("Impossible de désérialiser l'objet")

        End Try


    End Sub

    ''' <summary>
    ''' Reverses the exchange as one SAP transaction. It first runs the service-call checks and
    ''' reads the current state, then unlinks everything. It restores cards and warranty contracts
    ''' from the snapshots and rebuilds the rental contract. Finally it relinks the warranty
    ''' contracts, either automatically or by writing their lines again, depending on what the
    ''' exchange had created.
    ''' </summary>
    Public Overrides Sub DoAnnulation()

        ' Put in front of every log entry and error message raised by this method.
        Const PROC_NAME = "Annulation Echange"

        Dim oRS As SAPbobsCOM.Recordset
        Dim nouveauInsID_FE1 As Integer
        Dim ancienInsID_FE2 As Integer

        Dim nouveauContratGarantieFE1 As Integer

        ' Holds the other cards (as id strings) that share FE1's warranty contract. It is set to
        ' Nothing when FE1 has no warranty contract or is alone on it, which is why the manual
        ' relink checks IsNot Nothing.
        Dim colInsId_FE1 As New Collection
        Dim ancienContratGarantieFE2 As Integer

        Dim colInsId_FE2 As New Collection
        Dim LocationcontractID As Integer

        ' Holds the cards on the rental contract other than FE1. They are read before the
        ' unlinking so that they can be written back as lines of the rebuilt contract.
        Dim colOtherInsId_Location As New Collection

        Dim oFE1 As SAPbobsCOM.CustomerEquipmentCards
        Dim oFE2 As SAPbobsCOM.CustomerEquipmentCards
        Dim oCS_FE1 As SAPbobsCOM.ServiceContracts
        Dim oCS_FE2 As SAPbobsCOM.ServiceContracts
        Dim oCTR As SAPbobsCOM.ServiceContracts

        SBOTools.AddLog(PROC_NAME & " : Début", 3)

        ' One recordset is reused for every query. Each DoQuery replaces the previous result, so
        ' values must be read before the next query runs.
        oRS = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        ' Each card and contract has its own business object so it can be loaded, changed and
        ' updated on its own. oCS_FE1 and oCS_FE2 are later reused for other contracts.
        oFE1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)
        oFE2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards)

        oCS_FE1 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
        oCS_FE2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        oCTR = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)

        'On commence par faire quelques vérifications
        'On récupère quelques infos 
        nouveauInsID_FE1 = InsID_Remplacante
        ' The naming is relative to the undo. FE1 is the card that came in with the exchange and
        ' now leaves. FE2 is the card that went out and now comes back.
        ancienInsID_FE2 = InsID_Remplacee
        LocationcontractID = ContractID_Location

        'On vérifie que la FE remplaçante (et à remplacer) n'a pas d'appel de service ouvert
        If checkServicesCallsOnFE(nouveauInsID_FE1.ToString) Then

            Throw New ExceptionAnnulation(PROC_NAME & " : Annulation impossible, un appel de service existe sur la FE " & nouveauInsID_FE1.ToString, False)

        End If

        'On vérifie également pour la FE qu'on va remplacer (c'est sa dernière chance)
        If checkServicesCallsOnFE(ancienInsID_FE2.ToString) Then

            Throw New ExceptionAnnulation(PROC_NAME & " : Annulation impossible, un appel de service existe sur la FE " & ancienInsID_FE2.ToString, True)

        End If

        'On récupère les informations du contrat de garantie (s'il existe) du nouveauInsID_FE1
        oRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & nouveauInsID_FE1.ToString)
        ' No warranty line ('W') for FE1 gives the -1 value that later guards the unlink and
        ' relink calls. Example: if FE1 shares warranty contract 57 with cards 101 and 102, the
        ' result is 57 with {"101","102"}.
        If oRS.EoF Then

            nouveauContratGarantieFE1 = -1
            colInsId_FE1 = Nothing

        Else

            ' Only the first matching contract is used. Its id must be read here, because the next
            ' query on the same recordset discards this result.
            nouveauContratGarantieFE1 = oRS.Fields.Item("ContractID").Value
            Call oRS.DoQuery("SELECT Insid FROM CTR1 where ContractID=" & nouveauContratGarantieFE1.ToString & " and Insid<>" & nouveauInsID_FE1.ToString)
            If oRS.EoF Then

                colInsId_FE1 = Nothing

            Else

                ' The ids are kept as strings because they are later joined straight into the OINS
                ' queries.
                Do While Not oRS.EoF

                    colInsId_FE1.Add(oRS.Fields.Item("insID").Value.ToString)
                    oRS.MoveNext()

                Loop

            End If


        End If

        'Idem pour le contrat de garantie de l'ancienInsID_FE2 (qui est la FE à remplacer)
        oRS.DoQuery("SELECT CTR1.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE SrvcType='W' AND insID=" & ancienInsID_FE2.ToString)
        ' The same capture for the replaced card FE2. It gives ancienContratGarantieFE2 (or -1)
        ' and the sibling cards on that contract.
        If oRS.EoF Then

            ancienContratGarantieFE2 = -1
            colInsId_FE2 = Nothing

        Else

            ancienContratGarantieFE2 = oRS.Fields.Item("ContractID").Value
            Call oRS.DoQuery("SELECT Insid FROM CTR1 where CTR1.ContractID=" & ancienContratGarantieFE2.ToString & " and InsId<>" & ancienInsID_FE2.ToString)
            If oRS.EoF Then

                colInsId_FE2 = Nothing

            Else

                Do While Not oRS.EoF

                    colInsId_FE2.Add(oRS.Fields.Item("insID").Value.ToString)
                    oRS.MoveNext()

                Loop

            End If

        End If

        ' Every data change from here to the commit is inside this transaction. Each failure
        ' branch rolls back before it throws or leaves, so a partial undo is never committed.
        SBOTools.StartTransaction("")

        'Rétablissement de la FE remplacée en ligne dans le contrat de location


        SBOTools.AddLog("Annulation Echange : Sauvegarde des autres FE du contrat de loc.", 4)
        ' FE1 is excluded because it leaves the rental contract. FE2 is appended on its own after
        ' these cards.
        oRS.DoQuery("SELECT ItemCode, InsID FROM CTR1 WHERE ContractID=" & LocationcontractID.ToString & " AND InsID<>" & nouveauInsID_FE1.ToString)
        Do While Not oRS.EoF

            colOtherInsId_Location.Add(oRS.Fields.Item("InsId").Value.ToString)
            oRS.MoveNext()

        Loop

        SBOTools.AddLog("Annulation Echange : Délinkage", 4)

        SBOTools.AddLog("Annulation Echange : a. Délinkage du contrat de location " & LocationcontractID.ToString, 5)
        ' The rental contract is unlinked first, then the two warranty contracts, then the cards.
        ' On any failure the rollback runs and the error text kept by SBOTools is reported.
        If Not SBOTools.UnLinkServiceContract(LocationcontractID) Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

        End If

        SBOTools.AddLog("Annulation Echange : a. Délinkage de ContractIDgarantie_FE1", 5)
        ' AndAlso stops the unlink call from being made with -1 when FE1 has no warranty contract.
        If nouveauContratGarantieFE1 <> -1 AndAlso Not SBOTools.UnLinkServiceContract(nouveauContratGarantieFE1) Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

        End If

        SBOTools.AddLog("Annulation Echange : a. Délinkage de ContractIDgarantie_FE2", 5)
        If ancienContratGarantieFE2 <> -1 AndAlso Not SBOTools.UnLinkServiceContract(ancienContratGarantieFE2) Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

        End If

        SBOTools.AddLog("Annulation Echange : b. Délinkage de insID_FE1", 5)
        ' Cards are unlinked only after every contract that refers to them.
        If Not SBOTools.UnLinkCustomerEquipmentCard(nouveauInsID_FE1) Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

        End If

        SBOTools.AddLog("Annulation Echange : b. Délinkage de insID_FE2", 5)
        If Not SBOTools.UnLinkCustomerEquipmentCard(ancienInsID_FE2) Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

        End If

        SBOTools.AddLog("Annulation Echange : Délinkage effectué", 4)

        'On remet en place la FE à remplacer
        SBOTools.AddLog("Annulation Echange : Mise a jour de la FE remplaçante (et qu'on va remplacer) (" & nouveauInsID_FE1.ToString & ")", 4)
        ' The saved state of the card is taken from InfosFEs, keyed by its id, and copied onto the
        ' loaded card before the update.
        Call oFE1.GetByKey(nouveauInsID_FE1)
        Call RestoreInfoFE(oFE1, InfosFEs.Item(nouveauInsID_FE1))

        ' DI API Update returns 0 on success. Any other value means failure, described by
        ' GetLastErrorDescription.
        If oFE1.Update <> 0 Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

        Else

            SBOTools.AddLog("Annulation Echange : Mise à jour de la FE " & nouveauInsID_FE1.ToString & " effectuée", 5)

        End If

        'Restauration des informations du contrat de garantie de la FE n°1
        If InfosCSs.ContainsKey(nouveauContratGarantieFE1) Then

            ' The warranty contract is restored only when a snapshot of it exists in InfosCSs.
            SBOTools.AddLog("Annulation Echange : Mise à jour du contrat de garantie " & nouveauContratGarantieFE1.ToString, 4)
            Call oCS_FE1.GetByKey(nouveauContratGarantieFE1)
            Call RestoreInfoCS(oCS_FE1, InfosCSs.Item(nouveauContratGarantieFE1))

            If oCS_FE1.Update <> 0 Then

                Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

            Else

                SBOTools.AddLog("Annulation Echange : Mise à jour du contrat " & nouveauContratGarantieFE1.ToString & " effectuée", 5)

            End If

        End If

        'On remet en place la FE remplacante)
        SBOTools.AddLog("Annulation Echange : Mise à jour de la FE remplacée (et qui est maintenant remplaçante) (" & ancienInsID_FE2.ToString & ")", 4)

        ' FE2, the card that comes back, gets the same restore from its snapshot.
        Call oFE2.GetByKey(ancienInsID_FE2)
        Call RestoreInfoFE(oFE2, InfosFEs.Item(ancienInsID_FE2))

        If oFE2.Update <> 0 Then

            ' On this failure the method shows a status-bar message and leaves after the rollback.
            ' It raises no exception.
            Call SBOTools.SetStatusBarMessage("NorneFen : " & PROC_NAME & " : La mise à jour de la fiche équipement de remplacement a échouée : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Long, True)
            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Exit Sub

        Else

            SBOTools.AddLog("Annulation Echange : Mise à jour de la FE " & ancienInsID_FE2.ToString & " effectuée", 5)

        End If

        'Restauration des informations du contrat de garantie de la FE n°2
        If InfosCSs.ContainsKey(ancienContratGarantieFE2) Then

            SBOTools.AddLog("Annulation Echange : Mise à jour du contrat de garantie " & ancienContratGarantieFE2.ToString, 4)
            Call oCS_FE2.GetByKey(ancienContratGarantieFE2)
            Call RestoreInfoCS(oCS_FE2, InfosCSs.Item(ancienContratGarantieFE2))

            If oCS_FE2.Update <> 0 Then

                Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

            Else

                SBOTools.AddLog("Annulation Echange : Mise à jour du contrat " & ancienContratGarantieFE2.ToString & " effectuée", 5)

            End If

        End If

        SBOTools.AddLog("Annulation Echange : Rétablissement du contrat de location", 4)
        ' The rental contract is reloaded. Setting the serial-number contract type lets each line
        ' be given by item code plus internal serial number.
        Call oCTR.GetByKey(LocationcontractID)
        oCTR.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

        'remet InsID_Complementaire2
        Dim other As String
        ' A new line is added only when the current line already holds an item, so an empty
        ' current line is filled instead. Example: if the contract kept card 202 beside FE1, card
        ' 202 is written first and FE2 goes on the next line.
        For Each other In colOtherInsId_Location

            If oCTR.Lines.ItemCode <> "" Then oCTR.Lines.Add()
            Call oRS.DoQuery("select * from OINS where insId=" & other)
            If Not oRS.EoF Then

                oCTR.Lines.ItemCode = oRS.Fields.Item("itemCode").Value
                oCTR.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value

            End If

        Next other

        'remet InsID_Complementaire1 (c'est FE2 qu'on remet car on est en train d'annuler l'echangeJC, FE2 est de retour, et FE1 va repartir)
        If oCTR.Lines.ItemCode <> "" Then oCTR.Lines.Add()
        ' FE2 takes the place of FE1 on the rental contract. Its item code and serial come from
        ' oFE2 as restored above.
        oCTR.Lines.ItemCode = oFE2.ItemCode
        oCTR.Lines.InternalSerialNum = oFE2.InternalSerialNum

        ' A failure here rolls back every card and contract update made earlier in the
        ' transaction.
        If oCTR.Update <> 0 Then

            Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

        Else

            SBOTools.AddLog("Annulation Echange : Mise à jour de " & LocationcontractID.ToString & " effectuée", 5)

        End If

        'En fonction des cas, il faut relinker l'un ou l'autre

        SBOTools.AddLog("Annulation Echange : Relinkage des CS", 4)

        ' Il existe un contrat de garantie pour laFE qu'on a remplacée 
        If AncienContratGarantieFEremplacee <> -1 Then

            'Il existait (avant l'échange) pour cet ctrgar, et il a été créé lors de l'échange de toute pièce...
            '... dans ce cas on relinke auto, et basta....

            If InfosCSs.ContainsKey(ancienContratGarantieFE2) Then

                ' When the current warranty contract of the replaced card has a snapshot, the
                ' automatic relink is enough to restore its links.
                SBOTools.AddLog("Annulation Echange : Relinkage auto du CS " & ancienContratGarantieFE2.ToString, 5)
                If ancienContratGarantieFE2 <> -1 AndAlso Not SBOTools.ReLinkServiceContract(ancienContratGarantieFE2) Then

                    Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

                End If

            Else

                'Soit il existe déjà un contrat de garantie sur la FE qu'on a remplacée, soit elle n'en a pas
                'Si l'échange a nécessité la création d'un contrat de garantie
                'dans les deux cas => Supprimer le ctrgar créé, et y relinker le FE qu'on avait remplacée

                'Si le contrat de garantie créé pour la FE qu'on a remplacée est différent de celui qu'elle avait a l'origine
                'On supprime ce contrat de garantie
                If NouveauContratGarantieFEremplacee <> AncienContratGarantieFEremplacee Then

                    ' Deletion happens only when the exchange moved the replaced card to a
                    ' different warranty contract. When old and new ids are equal, that contract
                    ' is kept.
                    SBOTools.AddLog("Annulation Echange : Suppression du contrat de garantie créé pour la FE remplacée", 4)
                    Call SupprimeCS(NouveauContratGarantieFEremplacee, "", "", True, Date.MinValue, Date.MinValue)

                End If

                'Quoi qu'il en soit (qu'il existait déjà sur la FEr, ou qu'il n'existait pas et a du être créé)
                'on relinke a l'ancien

                SBOTools.AddLog("Annulation Echange : Rétablissement de la FE remplacée dans l'ancien contrat de garantie", 4)

                ' oCS_FE1 is reused to load the original warranty contract of the replaced card.
                ' FE2 is appended to it with the item data read from OINS.
                Call oCS_FE1.GetByKey(AncienContratGarantieFEremplacee)

                oCS_FE1.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                Call oRS.DoQuery("select * from OINS where InsId=" & ancienInsID_FE2.ToString)

                ' The card is appended after the cards that stayed on the contract.
                If oCS_FE1.Lines.ItemCode <> "" Then oCS_FE1.Lines.Add()
                oCS_FE1.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                oCS_FE1.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                oCS_FE1.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                oCS_FE1.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                oCS_FE1.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value

                ' Writes the added FE2 line to the original warranty contract. Any failure rolls
                ' back the whole transaction.
                If oCS_FE1.Update <> 0 Then

                    Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

                End If

                'Et enfin, on doit relinker l'ancien contrat de garantie...
                ' => faut-il un relinkage manuel ?


                'Oui, il faut relinker manuellement quand cest la fe qui a plus son ctr gar avant chgt (cas ou ctr gar avant ou aprés chgt ou en echange JC)

                If nouveauContratGarantieFE1 <> -1 Then

                    ' Rewrites the lines of FE1's warranty contract from the siblings captured
                    ' before the unlink. Example: with two ids and one loaded line, the first id
                    ' fills that line and 1 < 2 adds a line. The second id fills it, and 2 < 2
                    ' stops, so no empty line is left.
                    SBOTools.AddLog("Annulation Echange : Relinkage manuel du CS " & nouveauContratGarantieFE1.ToString, 4)

                    Call oCS_FE1.GetByKey(nouveauContratGarantieFE1)
                    oCS_FE1.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                    If colInsId_FE1 IsNot Nothing Then

                        For Each insId_FE1 As String In colInsId_FE1
                            Call oRS.DoQuery("select * from OINS where Insid=" & insId_FE1)
                            If Not oRS.EoF Then

                                oCS_FE1.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                                oCS_FE1.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                                oCS_FE1.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                                oCS_FE1.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                                oCS_FE1.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value
                                If oCS_FE1.Lines.Count < colInsId_FE1.Count Then oCS_FE1.Lines.Add()

                            End If

                        Next

                    End If

                    ' The rewritten warranty contract of FE1 is saved. Any failure rolls back
                    ' every earlier step.
                    If oCS_FE1.Update <> 0 Then

                        Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                        Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

                    End If

                End If

            End If


        End If


        ' Same choice for the replacing card FE1: an automatic relink if a snapshot exists,
        ' otherwise deletion of the contract made during the exchange and a manual rebuild.
        If AncienContratGarantieFEremplacante <> -1 Then

            If InfosCSs.ContainsKey(nouveauContratGarantieFE1) Then

                ' The automatic relink runs only for a contract that has a snapshot, and never
                ' with -1.
                SBOTools.AddLog("Annulation Echange : Relinkage auto du CS " & nouveauContratGarantieFE1.ToString, 4)
                If nouveauContratGarantieFE1 <> -1 AndAlso Not SBOTools.ReLinkServiceContract(nouveauContratGarantieFE1) Then

                    Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

                End If

            Else

                'Le contrat de garantie créé pour la FE de remplacement lors de l'échange est supprimé

                SBOTools.AddLog("Annulation Echange : Suppression du contrat de garantie créé pour la FE de remplacement", 4)

                ' Deletes the warranty contract that the exchange attached to the replacing card.
                Call SupprimeCS(NouveauContratGarantieFEremplacante, "", "", True, Date.MinValue, Date.MinValue)

                'Quoi qu'il en soit (qu'il existait déjà sur la FEr, ou qu'il n'existait pas et a du être créé)
                'on relinke a l'ancien

                SBOTools.AddLog("Annulation Echange : Rétablissment de la FE remplaçante dans l'ancien contrat de garantie", 4)

                ' A fresh ServiceContracts object replaces the one used earlier for FE2's warranty
                ' contract before the original contract of FE1 is loaded.
                oCS_FE2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)


                ' Loads the warranty contract FE1 had before the exchange. FE1 is appended only if
                ' its OINS row is found.
                Call oCS_FE2.GetByKey(AncienContratGarantieFEremplacante)

                Call oRS.DoQuery("select * from OINS where InsId=" & nouveauInsID_FE1.ToString)
                If Not oRS.EoF Then

                    If oCS_FE2.Lines.ItemCode <> "" Then oCS_FE2.Lines.Add()
                    oCS_FE2.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                    oCS_FE2.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                    oCS_FE2.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                    oCS_FE2.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                    oCS_FE2.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value

                End If

                ' This failure is reported with the error text kept by SBOTools, not with
                ' GetLastErrorDescription.
                If oCS_FE2.Update <> 0 Then

                    Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & SBOTools.LastErrorString & " (source=" & SBOTools.LastErrorSource & ")", False)

                End If

                'Et enfin, on doit relinker manuellement l'ancien contrat de garantie de la FE remplacée
                If ancienContratGarantieFE2 <> -1 Then

                ' Rebuilds FE2's warranty contract from its captured sibling cards, with the same
                ' line-count rule as the FE1 rebuild.
                SBOTools.AddLog("Annulation Echange : Relinkage manuel du CS " & ancienContratGarantieFE2.ToString, 4)

                Call oCS_FE2.GetByKey(ancienContratGarantieFE2)
                oCS_FE2.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber

                If colInsId_FE2 IsNot Nothing Then

                    For Each insId_FE2 As String In colInsId_FE2
                        Call oRS.DoQuery("select * from OINS where Insid=" & insId_FE2)
                        If Not oRS.EoF Then

                            oCS_FE2.Lines.InternalSerialNum = oRS.Fields.Item("InternalSN").Value
                            oCS_FE2.Lines.ItemCode = oRS.Fields.Item("ItemCode").Value
                            oCS_FE2.Lines.ItemName = oRS.Fields.Item("ItemName").Value
                            oCS_FE2.Lines.ItemGroup = oRS.Fields.Item("ItemGroup").Value
                            oCS_FE2.Lines.ManufacturerSerialNum = oRS.Fields.Item("manufSN").Value
                            If oCS_FE2.Lines.Count < colInsId_FE2.Count Then oCS_FE2.Lines.Add()

                        End If

                    Next

                End If

                ' Saves the rebuilt warranty contract of FE2. Any failure rolls back every earlier
                ' step.
                If oCS_FE2.Update <> 0 Then

                    Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
                    Throw New ExceptionAnnulation("NorneFen : " & PROC_NAME & " : " & "Echec : " & SBOcomp.GetLastErrorDescription, False)

                End If

                ' Logged only after a successful update of FE2's warranty contract.
                SBOTools.AddLog("Annulation Echange : Relinkage manuel du CS " & ancienContratGarantieFE2.ToString & " effectué", 5)

                End If

            End If


        End If

        ' Called while the transaction is still open, before the commit.
        Call MarkAsUndone()

        ' From here on the data changes are permanent. Later failures can no longer roll them
        ' back.
        Call SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")

        SBOTools.AddLog("Annulation Echange : Suppression des pièces jointes", 4)
        ' Attachments are removed only after the commit, so they are kept whenever the undo is
        ' rolled back.
        Call RemovePJ()

        ' Drops the saved link state of the rental contract and both cards. These are the same ids
        ' unlinked at the start, keyed as strings.
        Call SBOTools.colBackupLinkServiceContract.Remove(CStr(LocationcontractID))
        Call SBOTools.colBackupLinkCustomerEquipmentCard.Remove(CStr(nouveauInsID_FE1))
        Call SBOTools.colBackupLinkCustomerEquipmentCard.Remove(CStr(ancienInsID_FE2))

        SBOTools.AddLog("Annulation Echange : Corrige le prochain numéro de contrat de service", 4)
        ' Runs after the commit. On failure the undo stays in effect and the exception text says
        ' so.
        If Not SBOTools.CorrectServiceContractNextKey() Then

            Call SBOTools.SetStatusBarMessage("NorneFen : " & SBOTools.LastErrorString, SAPbouiCOM.BoMessageTime.bmt_Long, True)

            ' The True flag here goes with a fully committed undo. Earlier failures that rolled
            ' back pass False.
            Throw New ExceptionAnnulation("L'échange a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)

        End If

        SBOTools.AddLog("Annulation Echange : Annulation de l'échange terminé", 4)

    End Sub

    ''' <summary>
    ''' Builds a one-line French summary from NumOperation and the three ids. Example: operation 4,
    ''' contract 12, cards 5 and 8 give "Echange n°4 sur le contrat de location n°12 : fiche
    ''' d'équipement 5 remplacée par la fiche d'équipement 8".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Echange n°" & NumOperation & " sur le contrat de location n°" & ContractID_Location & " : fiche d'équipement " & InsID_Remplacee & " remplacée par la fiche d'équipement " & InsID_Remplacante
    End Function

End Class
