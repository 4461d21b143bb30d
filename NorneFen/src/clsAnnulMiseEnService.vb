Imports MG2S_SBOClass

''' <summary>
''' Undo record of a commissioning: the contracts it created (ColNewCS), the delivery notes it used
''' (ColBLs), the model quotation it made and the site the quotation had. A commissioning on a
''' request (Demande) changed the request's contract instead of creating one: its former dates
''' and its snapshot (InfosCSs) are kept to put it back.
''' </summary>
<Serializable()>
Public MustInherit Class clsAnnulMiseEnService_generic
    Inherits clsAnnulation
    Implements Runtime.Serialization.ISerializable

    ''' <summary>
    ''' IDs of the contracts to undo, held as strings; each is converted with CInt inside the
    ''' transaction, so a non-numeric entry throws and is rolled back.
    ''' </summary>
    Public ColNewCS As New Collection
    ''' <summary>
    ''' Delivery-note keys whose U_IXVINOR_MES flag DoAnnulation sets back to N.
    ''' </summary>
    Public ColBLs As New Collection
    ''' <summary>
    ''' Quotation key; Nothing or an empty string means DoAnnulation has no model quotation to
    ''' close.
    ''' </summary>
    Public DevisModele As String
    Public Chantier As String
    ''' <summary>
    ''' Chooses which SupprimeCS call SupprimeCScréés makes, the same for every contract in
    ''' ColNewCS.
    ''' </summary>
    Public Demande As Boolean
    ''' <summary>
    ''' These dates are handed to SupprimeCS only when Demande is True; otherwise they are
    ''' serialized but not read.
    ''' </summary>
    Public ancienneDateDebut As Date
    Public ancienneDateFin As Date

    ''' <summary>
    ''' TypeOperation is left unset here; each subclass constructor sets it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' All seven keys must be present; any failure becomes one generic exception, and the record
    ''' does not load.
    ''' </summary>
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        Try
            ColNewCS = info.GetValue("ColNewCS", GetType(Collection))
            ColBLs = info.GetValue("ColBLs", GetType(Collection))
            DevisModele = info.GetString("DevisModele")
            Chantier = info.GetString("Chantier")
            Demande = info.GetBoolean("Demande")
            ancienneDateDebut = info.GetDateTime("ancienneDateDebut")
            ancienneDateFin = info.GetDateTime("ancienneDateFin")
        Catch ex As Exception
            Throw New System.Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the constructor, no Try wraps this, so a serialization error surfaces unchanged. The
    ''' key names must match those read above.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        MyBase.GetObjectData(info, context)
        info.AddValue("ColNewCS", ColNewCS)
        info.AddValue("ColBLs", ColBLs)
        info.AddValue("DevisModele", DevisModele)
        info.AddValue("Chantier", Chantier)
        info.AddValue("Demande", Demande)
        info.AddValue("ancienneDateDebut", ancienneDateDebut)
        info.AddValue("ancienneDateFin", ancienneDateFin)
    End Sub

    ''' <summary>Ends the contracts the commissioning created, or puts the request's contract back
    ''' to draft with its former dates.</summary>
    Public Sub SupprimeCScréés(ByVal pAnnStr As String)
        For Each ContractID As String In ColNewCS
            If Demande Then
                ' A request's contract gets an empty text, False and the saved dates, where a
                ' created contract gets only the cancellation text.
                SupprimeCS(CInt(ContractID), pAnnStr, "", False, ancienneDateDebut, ancienneDateFin)
            Else
                SupprimeCS(CInt(ContractID), pAnnStr, "Annulation de la mise en service")
            End If
        Next
    End Sub

    Public Overrides Function ToString() As String
        ' Each list is built with a trailing ", " and the last two characters are then cut.
        ' Example: contracts 101 and 102 with BL 55 give "... contrat(s) 101, 102 depuis le(s) BL
        ' 55"; with no BLs, the BL part is left out.
        Dim Texte As String = "Mise en service n°" & NumOperation & " : contrat(s) "
        For Each ContractID As String In ColNewCS
            Texte &= ContractID & ", "
        Next
        Texte = Texte.Substring(0, Texte.Length - 2)
        If ColBLs.Count > 0 Then
            Texte &= " depuis le(s) BL "
            For Each BL As String In ColBLs
                Texte &= BL & ", "
            Next
            Texte = Texte.Substring(0, Texte.Length - 2)
        End If
        Return Texte
    End Function

    ''' <summary>Closes the model quotation, ends the created contracts, gives the cards and the
    ''' contracts they were on back what they were, and frees the delivery notes.</summary>
    Public Overrides Sub DoAnnulation()
        Dim FuncName As String = "Annulation Mise en service"
        SBOTools.AddLog(FuncName & " : Début", 3)
        ' The quotation is closed before StartTransaction, so the close lies outside the
        ' transaction that the catch block rolls back; an empty DocNum skips the close.
        If DevisModele IsNot Nothing AndAlso DevisModele <> "" Then
            Dim DocNum As String = GetDocNumDevisModele(CInt(DevisModele))
            If DocNum <> "" Then frmDevis.CloseDevis(DocNum, "", "", CInt(DevisModele))
        End If
        Try
            SBOTools.StartTransaction("")
            ' Contracts are ended before RestaureFEetCS gives the cards and their former contracts
            ' back, all within one transaction.
            SupprimeCScréés(FuncName)
            RestaureFEetCS(FuncName)
            For Each BL As String In ColBLs
                Dim oBL As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oDeliveryNotes)
                ' A missing delivery note aborts the whole undo through the catch block's
                ' rollback.
                If Not oBL.GetByKey(CInt(BL)) Then Throw New ExceptionAnnulation(FuncName & " : BL " & BL & " introuvable", False)
                oBL.UserFields.Fields.Item("U_IXVINOR_MES").Value = "N"
                If oBL.Update() <> 0 Then Throw New ExceptionAnnulation(FuncName & " : Impossible de modifier le BL " & BL & " : " & SBOcomp.GetLastErrorDescription, False)
            Next
            ' Here MarkAsUndone runs before the commit, inside the transaction.
            MarkAsUndone()
            SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        Catch ex As Exception
            If SBOTools.InTransaction Then SBOTools.EndTransaction(SAPbobsCOM.BoWfTransOpt.wf_RollBack, True, 3, False, "Opération annulée")
            ' An ExceptionAnnulation is rethrown as it is, keeping its own second argument; any
            ' other exception is wrapped with False.
            If TypeOf ex Is ExceptionAnnulation Then Throw
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
        ' Attachment removal and the key correction follow the commit; if the correction fails,
        ' the undo stays committed and the exception carries True.
        RemovePJ()
        If Not SBOTools.CorrectServiceContractNextKey() Then
            Throw New ExceptionAnnulation("La mise en service a été annulée, mais la correction des appels de service a échouée. Merci de contacter votre support.", True)
        End If
        SBOTools.AddLog(FuncName & " : Fin", 3)
    End Sub
End Class

''' <summary>
''' Each subclass only sets its TypeOperation; its deserializing constructor passes everything to
''' the base.
''' </summary>
<Serializable()>
Public Class clsAnnulMiseEnServiceLD_BL
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceLD_BL
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceLD_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceLD_FE
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' This class sets MiseEnServiceCD as its operation type.
''' </summary>
<Serializable()>
Public Class clsAnnulMiseEnServiceCD_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCD
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceCE_FE
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_FE
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

<Serializable()>
Public Class clsAnnulMiseEnServiceCE_CS
    Inherits clsAnnulMiseEnService_generic
    Public Sub New()
        TypeOperation = enTypeOperation.MiseEnServiceCE_CS
    End Sub
    Public Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
