' Undoes an end-of-contract operation on a serial-number service contract, and saves or reloads
' its state through .NET serialization. DoAnnulation reads the contract's start and termination
' dates first. Inside one transaction it calls RestaureFEetCS and then RelinkFEs to put the stored
' FEs back on the contract. After the commit it removes attachments, marks the operation undone,
' and only then has AnnulBLfromCS look for a matching delivery and drive the client UI to open it.
' GetObjectData and the serialization constructor must use the same key names.
Imports System.Runtime.Serialization
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets

<Serializable()> Friend Class clsAnnulFinContratCD
    Inherits clsAnnulation
    Implements ISerializable

    Public ContractID As String
    ''' <summary>
    ''' Holds InsID values as strings. RelinkFEs converts each one with CInt, so an entry that is
    ''' not a number throws there.
    ''' </summary>
    Public ColFEs As New Collection
    Public Client As String
    Public DateDeFin As Date
    ''' <summary>
    ''' Starts every log line and error message, and is serialized, so a reloaded object keeps the
    ''' text it was saved with.
    ''' </summary>
    Public AnnStr As String = "Annulation Fin de Contrat"

    Public Sub New()
        Me.TypeOperation = enTypeOperation.FinContratCD
    End Sub

    ''' <summary>
    ''' Writes the base state first, then five keys that the serialization constructor reads back by
    ''' the same names. Any failure is replaced by a generic exception, and the original message is
    ''' lost.
    ''' </summary>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try
            MyBase.GetObjectData(info, context)
            info.AddValue("ContractID", ContractID)
            info.AddValue("ColFEs", ColFEs)
            info.AddValue("Client", Client)
            info.AddValue("DateDeFin", DateDeFin)
            info.AddValue("AnnStr", AnnStr)
        Catch ex As Exception
            Throw New Exception("Impossible de sérialiser l'objet")
        End Try
    End Sub

    ''' <summary>
    ''' A missing or mistyped key aborts the whole load with a generic exception. No field gets a
    ''' fallback value.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Try
            ContractID = info.GetString("ContractID")
            ' The requested type is taken from the Collection already created by the field
            ' initializer.
            ColFEs = CType(info.GetValue("ColFEs", ColFEs.GetType), Collection)
            Client = info.GetString("Client")
            DateDeFin = info.GetDateTime("DateDeFin")
            AnnStr = info.GetString("AnnStr")
        Catch ex As Exception
            Throw New Exception("Impossible de désérialiser l'objet")
        End Try
    End Sub
    ''' <summary>
    ''' Adds one serial-number line per stored FE to the contract and saves it. It runs inside the
    ''' transaction that DoAnnulation opens, and if the update fails it rolls that transaction back
    ''' itself before throwing.
    ''' </summary>
    Public Sub RelinkFEs()
        Dim vCS As ServiceContracts
        Dim vRS As Recordset

        vCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        vRS = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        vCS.GetByKey(ContractID)
        vCS.ContractType = BoContractTypes.ct_SerialNumber

        For Each vFe As String In ColFEs
            vRS.DoQuery("SELECT ItemCode, InternalSN FROM OINS WHERE InsID=" & CInt(vFe).ToString)
            If vCS.Lines.ItemCode <> "" Then vCS.Lines.Add()
            vCS.Lines.ItemCode = vRS.Fields.Item("ItemCode").Value
            vCS.Lines.InternalSerialNum = vRS.Fields.Item("InternalSN").Value

        Next

        If vCS.Update() <> 0 Then
            EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
            Throw New ExceptionAnnulation(AnnStr & " : La réintégration des FE du contrat " & ContractID.ToString & " a échouée : " & SBOcomp.GetLastErrorDescription, False)
        End If
    End Sub

    ''' <summary>
    ''' The dates are read before the transaction so that, after the commit, AnnulBLfromCS can match
    ''' the delivery on the same period.
    ''' </summary>
    Public Overrides Sub DoAnnulation()
        Try
            Dim RS As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
            AddLog(AnnStr & " : Début", LogLevel.Error)
            RS.DoQuery("SELECT StartDate, TermDate FROM OCTR WHERE ContractID=" & CInt(ContractID).ToString)
            Dim vdStart As Date = RS.Fields.Item("StartDate").Value
            Dim vdEnd As Date = RS.Fields.Item("TermDate").Value

            StartTransaction("")
            RestaureFEetCS(AnnStr)
            RelinkFEs()
            EndTransaction(BoWfTransOpt.wf_Commit, True, LogLevel.Error, False, "Opération annulée")
            RemovePJ()
            Me.MarkAsUndone()
            ' ContractID is a String passed to an Integer parameter, so it is converted
            ' implicitly.
            AnnulBLfromCS(ContractID, vdStart, vdEnd)
            AddLog(AnnStr & " : Fin", LogLevel.Force)

        Catch ex As Exception
            ' Rolls back only while a transaction is still open. Every error is rethrown as
            ' ExceptionAnnulation carrying just the original message.
            If InTransaction Then EndTransaction(BoWfTransOpt.wf_RollBack, True, LogLevel.Error, False, "Opération annulée")
            Throw New ExceptionAnnulation(ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Looks for the delivery linked to the contract whose period fields equal the given dates and
    ''' whose series is the one in the parameters table. It opens that document through menus and
    ''' form items. An open document gets "Retour client" selected and a message asking the user to
    ''' check and validate. A closed one only gets a message asking for a manual credit note.
    ''' </summary>
    Public Sub AnnulBLfromCS(pContractID As Integer, pStartDate As Date, pTermDate As Date)
        Dim RS As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        AddLog(AnnStr & " : Annulation du BL créé le cas échéant", LogLevel.Force)
        ' Only the first parameter row is used. The series name is needed later to pick the series
        ' in the form by its description.
        RS.DoQuery("SELECT U_SOUCHEP, seriesName FROM [@IXVINOR_NorneFen_Params] LEFT JOIN NNM1 ON NNM1.Series=[@IXVINOR_NorneFen_Params].U_SOUCHEP")
        Dim vNumSerieBL As Integer = RS.Fields.Item("U_SOUCHEP").Value
        Dim vSeriesName As String = RS.Fields.Item("seriesName").Value

        Dim vItems As SAPbouiCOM.Items

        Dim sql As String = "SELECT DocNum, DocStatus FROM ODLN WHERE U_IXVINOR_ContractID=" & pContractID.ToString & " AND U_MG2S_DebPer='" & Date2SQL(pStartDate, False, False) & "' AND U_MG2S_FinPer='" & Date2SQL(pTermDate, False, False) & "' AND Series=" & vNumSerieBL.ToString
        AddLog(sql, LogLevel.Notify)
        RS.DoQuery(sql)


        ' With no match, nothing is opened and the method just logs.
        If RS.EoF Then
            AddLog(AnnStr & " : Aucun BL trouvé correspondant", LogLevel.Info)
            Exit Sub
        End If


        ' The two menus are activated in this order, and the form that is active afterwards is
        ' filled with the series and the document number before item 1 is clicked.
        SBOapp.Menus.Item("2051").Activate()
        SBOapp.Menus.Item("1281").Activate()
        vItems = SBOforms.ActiveForm.Items

        ' An error while selecting the series is ignored, so the search goes on with whatever
        ' series the form already shows.
        Try
            DirectCast(vItems.Item("88").Specific, SAPbouiCOM.ComboBox).Select(vSeriesName.Trim, BoSearchKey.psk_ByDescription)
        Catch
        End Try
        ' Only the first matching row is used, even if the query returns several.
        DirectCast(vItems.Item("8").Specific, SAPbouiCOM.EditText).Value = RS.Fields.Item("DocNum").Value
        vItems.Item("1").Click(BoCellClickType.ct_Regular)



        If RS.Fields.Item("DocStatus").Value <> "C" Then
            DirectCast(vItems.Item("10000329").Specific, SAPbouiCOM.ComboBox).Select("Retour client", BoSearchKey.psk_ByValue)
            SBOapp.MessageBox("L'assistant de fin de contrat avait généré le BL " & RS.Fields.Item("DocNum").Value.ToString & "." & vbLf & "NorneFen a généré un bon de retour correspondant qu'il vous reste à valider apres l'avoir vérifié.", 1, "Ok", "", "")

        Else
            SBOapp.MessageBox("Le BL généré par l'assistant de fin de contrat (" & RS.Fields.Item("DocNum").Value & ") est cloturé ; vous devrez générer manuellement un avoir pour la ou les facture générées depuis ce BL", 1, "Ok", "", "")
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "Fin du contrat " & ContractID & " qui apartenait au client " & Client
    End Function

End Class
