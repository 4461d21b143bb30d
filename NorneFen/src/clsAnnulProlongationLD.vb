Imports NorneFen.modNorneFen
Imports MG2S_SBOClass
Imports SAPbobsCOM

''' <summary>
''' Undo of a contract extension. It terminates the contract the extension created and puts its
''' equipment cards back on the original contract. It also restores the end date, renewal follow-up,
''' frequency and quotations.
''' </summary>
<Serializable()> Friend Class clsAnnulProlongationLD
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

#Region " Propriétés "

    ' No du contrat traité
    Public ContractID As String

    ' No du contrat crée lors de la prolongation
    Public NewContractID As String
    ' Le numéro du devis 
    Public AncienDevis As String
    ' La fréquence du contrat
    Public U_FrequQte As String
    Public U_FrequUnite As String

    ' Date de fin du prolongation
    Public DatedeFin As DateTime

    'Suivi RdV
    Public AncienSuiviRen As String
#End Region

#Region " Implémentation de ISerializable "
    ''' <summary>
    ''' Used when an extension is recorded; it tags the stored operation as an extension.
    ''' </summary>
    Public Sub New()
        Me.TypeOperation = enTypeOperation.ProlongationLD
    End Sub

    ' La méthode GetObjectData est appelée quand l'objet est sérialisé et permet de compléter
    ' les informations géré par .NET
    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' The key names written here must match those read in the deserializing constructor.
        Try
            ' Enregistrement des propriétés de la classe parente
            MyBase.GetObjectData(info, context)
            ' Enregistrement des propriétés propres de l'annullation
            info.AddValue("ContractID", Me.ContractID)
            info.AddValue("NewContractID", Me.NewContractID)
            info.AddValue("AncienDevis", Me.AncienDevis)
            info.AddValue("U_FrequQte", Me.U_FrequQte)
            info.AddValue("U_FrequUnite", Me.U_FrequUnite)
            info.AddValue("DatedeFin", Me.DatedeFin)
            info.AddValue("AncienSuiviRen", Me.AncienSuiviRen)
        Catch e As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        ' AncienSuiviRen is read last, so a record stored without that key loads with an empty
        ' value. If an earlier key is missing, the fields after it stay Nothing and no error is
        ' raised.
        Try
            ' Lecture des propriétés propres de la prolongation
            Me.ContractID = info.GetString("ContractID")
            Me.NewContractID = info.GetString("NewContractID")
            Me.AncienDevis = info.GetString("AncienDevis")
            Me.U_FrequQte = info.GetString("U_FrequQte")
            Me.U_FrequUnite = info.GetString("U_FrequUnite")
            Me.DatedeFin = info.GetDateTime("DatedeFin")
            Me.AncienSuiviRen = info.GetString("AncienSuiviRen")
        Catch e As Exception
            Me.AncienSuiviRen = ""
        End Try
    End Sub
#End Region

#Region " Méthodes "

    ' Lance l'annulation de l'opération
    Public Overrides Sub DoAnnulation()

        Dim rs As SAPbobsCOM.Recordset
        Dim SQL As String = ""
        Dim sQuery As String
        Dim iErr As Integer
        Dim sErr As String = ""

        ' Déclaration des collections 
        Dim colInsID As New Collection

        ' Objets métiers nécessaires
        Dim oServiceContracts As SAPbobsCOM.ServiceContracts


        Dim idxItems As Integer
        Dim NumDevisClotureApresProlongation As String

#Region " Préliminaires "

        SBOTools.AddLog("ProlongationLD_Annulation : Début", MG2S_SBOClass.clsTools.enSeverity.ERR_)
        oServiceContracts = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        rs = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        ' Affectation de la clé primaire de la prolongation
        sQuery = Me.ContractID

        ' Si des appels de service ont été créés, il n'est plus possible d'annuler la prolongation du contrat
        If checkServicesCallsOnCS(sQuery.ToString) Then
            ' Checked before the transaction starts, so nothing has been changed when this throws.
            Throw New ExceptionAnnulation("ProlongationLD_Annulation : Validation impossible, il existe un appel de service sur ce contrat", False)
        End If

#End Region

#Region " Traitement "

        ' ----------------------------------------------------------------------------------------------------------
        SBOTools.StartTransaction("")
        ' ----------------------------------------------------------------------------------------------------------

        ' On traite les liens de contrat
        If Not Me.NewContractID Is Nothing Then
            ' Card IDs are read from the new contract before UnLinkServiceContract runs, so the
            ' list reflects the lines the extension created.
            rs.DoQuery("select InsID from CTR1 where ContractID='" & Replace(Me.NewContractID, "'", "''") & "'")
            While Not rs.EoF
                colInsID.Add(rs.Fields.Item(0).Value.ToString)
                rs.MoveNext()
            End While

            ' On supprime le nouveau Contrat créé lors de la prolongation
            If SBOTools.UnLinkServiceContract(Me.NewContractID) AndAlso oServiceContracts.GetByKey(CInt(Me.NewContractID)) Then
                ' The new contract is terminated, not deleted.
                oServiceContracts.Status = SAPbobsCOM.BoSvcContractStatus.scs_Terminated
                oServiceContracts.TerminationDate = Now

                ' Si le contrat ne peut pas être annulé, on arrête la procedure, la transaction est annulée
                If oServiceContracts.Update() Then
                    SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                    Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
                Else
                    ' Le contrat a été supprimé, on l'enlève des backup de contrats
                    If SBOTools.colBackupLinkServiceContract.Contains(sQuery) Then
                        SBOTools.colBackupLinkServiceContract.Remove(sQuery.ToString)
                    End If
                End If
            Else
                ' On arrête la procedure tout en annulant la transaction
                SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
                Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible de supprimer le contrat créer lors de la prolongation. Annulation impossible. " & SBOcomp.GetLastErrorDescription, False)
            End If
        End If

        ' ------------------------------------------------
        ' On modifie le Contrat de location
        SBOTools.AddLog("ProlongationLD_Annulation : Mise à jour du contrat de location", enSeverity.INFO)
        ' ------------------------------------------------

        If Not oServiceContracts.GetByKey(CInt(sQuery)) Then
            ' On arrête la procedure tout en annulant la transaction
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible d'accéder au contrat de service numéro " & sQuery.ToString, False)
        End If

        ' Cards that no longer exist in OINS are skipped. Existing lines are kept, and Lines.Add
        ' is only called when the contract already has a line, because an empty contract's first
        ' line is already the current one.
        For Each InsID As String In colInsID
            ' On recherche si la FE existe toujours
            rs.DoQuery("select * from OINS where insid='" & Replace(InsID, "'", "''") & "'")
            If Not rs.EoF Then
                If oServiceContracts.Lines.Count > 0 Then oServiceContracts.Lines.Add()
                oServiceContracts.Lines.InternalSerialNum = rs.Fields.Item("InternalSN").Value
                oServiceContracts.Lines.ItemCode = rs.Fields.Item("ItemCode").Value
                oServiceContracts.Lines.ItemName = rs.Fields.Item("ItemName").Value
                oServiceContracts.Lines.ItemGroup = rs.Fields.Item("ItemGroup").Value
                oServiceContracts.Lines.ManufacturerSerialNum = rs.Fields.Item("manufSN").Value
            End If
            rs.MoveNext()
        Next

        ' The header end date and U_IXVINOR_FINCTR both return to the date stored before the
        ' extension.
        oServiceContracts.EndDate = Me.DatedeFin
        oServiceContracts.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = Me.DatedeFin
        oServiceContracts.UserFields.Fields.Item("U_IXVINOR_SUIVIREN").Value = Me.AncienSuiviRen

        ' Modif des date de fin de contrat pour chaque item
        For idxItems = 0 To oServiceContracts.Lines.Count - 1
            oServiceContracts.Lines.SetCurrentLine(idxItems)
            oServiceContracts.Lines.EndDate = oServiceContracts.EndDate
        Next

        If oServiceContracts.Update <> 0 Then
            SBOcomp.GetLastError(iErr, sErr)
            ' On arrête la procedure tout en annulant la transaction
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
            Throw New ExceptionAnnulation("ProlongationLD_Annulation : Impossible d'annuler la prolongation du contrat de service de location ! Err#" & iErr.ToString & ":" & sErr, False)
        End If

        SBOTools.AddLog("ProlongationLD_Annulation : Mise à jour du contrat de location effectuée", enSeverity.DEBUG)

        ' ----------------------------------------------------------------------------------------------------------
        '       Mise à jour de l'état des devis (insertion manuelle du devis initial avec date de validité depassée)
        ' ----------------------------------------------------------------------------------------------------------

        If Not Me.AncienDevis Is Nothing Then
            SBOTools.AddLog("ProlongationLD_Annulation : Modification des Devis ", enSeverity.INFO)

            ' The quotations of both the original and the new contract are closed before the
            ' initial one is brought back.
            rs.DoQuery("Select U_NumDevis, Code from [@IXVINOR_CONTRATSERVICE] where code in('" & Replace(sQuery, "'", "''") & "','" & Replace(Me.NewContractID, "'", "''") & "')")
            While Not rs.EoF
                SBOTools.AddLog("ProlongationLD_Annulation : Cloture du Devis (UI) " & rs.Fields.Item(0).Value.ToString(), enSeverity.INFO)
                frmDevis.CloseDevis(rs.Fields.Item(0).Value.ToString(), rs.Fields.Item(0).Value.ToString(), "", -1)
                rs.MoveNext()
            End While

            ' On cloture le devis actuel, et ré-ouvre le devis initial (devis créé au démarrage)
            NumDevisClotureApresProlongation = SBOTools.DuplicateClosedQuotations_ByDocEntry(GetDocEntryDevisModele(Me.AncienDevis, Me.ContractID, ""), GetSoucheDevisModele("U_Souche"), True)
            GetDocNumDevisModele(CInt(NumDevisClotureApresProlongation))

            ' Maj de la table @IXVINOR_CONTRATSERVICE
            rs.DoQuery("Update [@IXVINOR_CONTRATSERVICE] set U_NumDevis=(select docnum from OQUT where docEntry='" & Replace(NumDevisClotureApresProlongation, "'", "''") & "') where code='" & Replace(sQuery, "'", "''") & "'")
        End If

        ' ----------------------------------------------------------------------------------------------------------
        ' On met à jour le devis
        ' ----------------------------------------------------------------------------------------------------------
        SBOTools.AddLog("ProlongationLD_Annulation : Modification de l'extention du CS", enSeverity.INFO)

        rs.DoQuery("select * from [@IXVINOR_CONTRATSERVICE] where code='" & Replace(sQuery, "'", "''") & "'")

        ' ----------------------------------------------------------------------------------------------------------
        If Not rs.EoF AndAlso Not (Me.U_FrequUnite Is Nothing And Me.U_FrequQte Is Nothing) Then
            ' When no quotation was restored above, the current quotation is opened for update
            ' instead.
            If Me.AncienDevis Is Nothing Then
                frmDevis.OpenDevisUpdateByDocEntry(GetDocEntryDevisModele(rs.Fields.Item("U_numDevis").Value, sQuery, ""), "")
            End If
            SQL = "Update [@IXVINOR_CONTRATSERVICE] set U_FrequUnite='" & Replace(Me.U_FrequUnite.ToString, "'", "''") & "',  U_FrequQte='" & Replace(Me.U_FrequQte.ToString, "'", "''") & "' where code='" & Replace(sQuery, "'", "''") & "'"
            SBOTools.AddLog("ProlongationLD_Annulation : " & SQL, enSeverity.TRACE)
            rs.DoQuery(SQL)
        End If

#End Region

        ' Marquer l'opération comme annulée
        MarkAsUndone()

        ' The commit comes before attachment removal and key correction. A failure in those steps
        ' leaves the undo committed, as the final message states.
        SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")

        ' Suppression des PJ
        RemovePJ()

        ' Correction des numérots d'appels de service
        SBOTools.AddLog("ProlongationLD_Annulation : Correction des appels de service", enSeverity.INFO)
        If Not SBOTools.CorrectServiceContractNextKey() Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_RollBack, True, MG2S_SBOClass.clsTools.enSeverity.ERR_, False, "Opération annulée")
            Throw New ExceptionAnnulation("La prolongation du contrat de location a été annulé, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If

        SBOTools.AddLog("ProlongationLD_Annulation : prolongation annulé", enSeverity.INFO)

    End Sub

    Public Overrides Function ToString() As String
        Dim sortie As String = "Prolongation du contrat longue durée n°" & Me.ContractID
        ' The warning is added only when the extension created a new contract.
        If Not NewContractID Is Nothing Then
            sortie = sortie & vbCrLf & "Attention : le contrat de service n°" & Me.NewContractID & " sera supprimé, et la(es) FE réintégrée(s) au contrat initial (n°" & Me.ContractID & ") lors de l'annulation"
        End If
        Return sortie
    End Function

#End Region

End Class
