Imports SAPbobsCOM
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.IO
Imports System.Text
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

''' <summary>
''' Base of all undo records. A subclass constructor sets TypeOperation. SaveInfoFE and SaveInfoCS
''' snapshot the first state of each equipment card and service contract the operation touches,
''' AddLastEvtFE and AddLastEvtCS pick up its events, and AddPieceJointes records its attachments.
''' Save then numbers the record, stores the object as SOAP XML and lists the touched elements;
''' snapshots taken after Save are not in the stored XML. FromXML later rebuilds the concrete
''' subclass, whose DoAnnulation uses helpers here such as RestaureFEetCS, RemovePJ and
''' MarkAsUndone, all keyed by NumOperation.
''' </summary>
<Serializable()> _
Public MustInherit Class clsAnnulation
    Implements System.Runtime.Serialization.ISerializable

#Region "Enumerations"

    ''' <summary>
    ''' Save stores CInt of this value as text in U_Type, so a member's number must not change once
    ''' records exist. RestoreInfoFE picks which optional card fields to restore from it.
    ''' </summary>
    Public Enum enTypeOperation
        MiseEnServiceCD = 10
        MiseEnServiceLD_BL = 20
        MiseEnServiceLD_FE = 30
        MiseEnServiceCE_FE = 40
        MiseEnServiceCE_CS = 50
        TransfertLD_CS = 60
        TransfertCE_CS = 65
        TransfertLD_FE = 70
        TransfertCG_CS = 80
        TransfertCG_FE = 90
        Echange = 100
        Gel = 110
        Degel = 120
        RuptureLD = 130
        RuptureCE = 140
        ProlongationLD = 150
        ProlongationCE = 160
        ReintegrationCS = 170
        ReintegrationFE = 180
        Destruction = 190
        Rachat = 200
        FinContratCD = 210
        DemandeLocP = 220
        RenouvellementLD_BL = 230
        RenouvellementLD_FE = 240
        RenouvellementLD_CS = 245
        DemandeRestitution = 250
        Transfert_Depot = 260
    End Enum

    Public Enum enTypeElement
        ContratDeService = 1
        FicheEquipement = 2
        FichePartenaire = 3
    End Enum
#End Region


    ''' <summary>
    ''' Text copied into U_AnComm of each event that RemoveEvt marks undone. GetObjectData does not
    ''' write it, so after FromXML it is back to "" and must be set on the rebuilt object before
    ''' MarkAsUndone.
    ''' </summary>
    Public AnnulationComment As String = ""
    ''' <summary>
    ''' Eight-digit, zero-padded record number given by Save, e.g. "00000042". Rollback, RemovePJ,
    ''' MarkAsUndone and RemoveOperationFromActivity all select their rows by it, so it must be set
    ''' by Save or by deserialization before any of them runs.
    ''' </summary>
    Public NumOperation As String
    ''' <summary>
    ''' Set by each subclass constructor and serialized with the record; RestoreInfoFE uses it to
    ''' choose which optional card fields to write back.
    ''' </summary>
    Protected TypeOperation As enTypeOperation

    Protected ColCS As New Collection
    Protected ColFE As New Collection

    ''' <summary>
    ''' Snapshots keyed by card insid and by contract id. Only the first snapshot per key is kept,
    ''' so each one holds the state from before the first change.
    ''' </summary>
    Protected InfosFEs As New Hashtable
    Protected InfosCSs As New Hashtable

    ''' <summary>
    ''' Codes of event rows, held as strings. AddLastEvtFE and AddLastEvtCS capture them and
    ''' RemoveEvt flags them as undone.
    ''' </summary>
    Protected ColEvtFE As New Collection
    Protected ColEvtCS As New Collection

    Private ContractID_Annulation As String

    ''' <summary>
    ''' Performs the undo of the stored operation. clsAnnulRuptureLD and clsAnnulTransfertDepot make
    ''' their database changes inside a transaction and raise ExceptionAnnulation on failure.
    ''' </summary>
    Public MustOverride Sub DoAnnulation()

    Public MustOverride Overrides Function ToString() As String

    ''' <summary>
    ''' The SoapFormatter walks the object through the GetObjectData overrides, so the XML holds
    ''' exactly the values they add. The bytes are read back as UTF-8 text, which Save stores in
    ''' U_DATA_XML.
    ''' </summary>
    Public Function ToXML() As String
        Dim ms As New MemoryStream
        Dim sf As New SoapFormatter
        sf.Serialize(ms, Me)
        Return System.Text.Encoding.UTF8.GetString(ms.ToArray)
    End Function

    ''' <summary>
    ''' Rebuilds an undo record from the text Save stored. The formatter creates the concrete
    ''' subclass named in the XML and runs its deserialization constructor, which reads the same
    ''' names its GetObjectData wrote.
    ''' </summary>
    Public Shared Function FromXML(ByVal sXML As String) As clsAnnulation

        Dim bf As New SoapFormatter
        ' Mono's SOAP reader cannot read back the dates of an undo record: those it types as
        ' dates are read as text (and converted back where the record reads them), the others
        ' go through DateSurrogate.
        sXML = sXML.Replace("xsi:type=""xsd:dateTime""", "xsi:type=""xsd:string""")
        ' VB sizes the array by its upper bound, so it holds Length*2+1 bytes. The stream spans
        ' the whole array, including any zero bytes left after the encoded text.
        Dim buffer(sXML.Length * 2) As Byte
        Encoding.UTF8.GetBytes(sXML, 0, sXML.Length, buffer, 0)
        Dim ms As New MemoryStream(buffer)

        bf.TypeFormat = Formatters.FormatterTypeStyle.XsdString
        ' The selector is asked for a surrogate for each type read. DateSurrogate answers only for
        ' Date, so every other type goes through normal deserialization.
        bf.SurrogateSelector = New DateSurrogate

        ' If the root object is not a clsAnnulation, DirectCast throws InvalidCastException.
        Return DirectCast(bf.Deserialize(ms), clsAnnulation)
    End Function

    ''' <summary>Mono's object manager rebuilds the dates of the objects a collection holds through
    ''' a constructor that fails without data: for it, the date already read is kept.</summary>
    Private Class DateSurrogate
        Implements ISerializationSurrogate, ISurrogateSelector

        ''' <summary>
        ''' Returns itself only when the requested type is Date and some frame of the current call
        ''' stack belongs to ObjectManager, which limits the surrogate to the object-manager rebuild
        ''' described above. Every other request gets Nothing. The stack is walked on each Date
        ''' request.
        ''' </summary>
        Public Function GetSurrogate(ByVal type As Type, ByVal context As StreamingContext, ByRef selector As ISurrogateSelector) As ISerializationSurrogate Implements ISurrogateSelector.GetSurrogate
            selector = Me
            If type Is GetType(Date) AndAlso New Diagnostics.StackTrace().GetFrames().Any(Function(f) f.GetMethod().DeclaringType Is GetType(ObjectManager)) Then Return Me
            Return Nothing
        End Function

        ''' <summary>
        ''' Chaining is ignored and GetNextSelector returns Nothing, so no other selector is
        ''' consulted after this one.
        ''' </summary>
        Public Sub ChainSelector(ByVal selector As ISurrogateSelector) Implements ISurrogateSelector.ChainSelector
        End Sub

        Public Function GetNextSelector() As ISurrogateSelector Implements ISurrogateSelector.GetNextSelector
            Return Nothing
        End Function

        Public Sub GetObjectData(ByVal obj As Object, ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializationSurrogate.GetObjectData
            info.AddValue("Ticks", CDate(obj).Ticks)
        End Sub

        ''' <summary>
        ''' Hands back the boxed date it was given and ignores info, so the value already parsed
        ''' from the XML stays as it is.
        ''' </summary>
        Public Function SetObjectData(ByVal obj As Object, ByVal info As SerializationInfo, ByVal context As StreamingContext, ByVal selector As ISurrogateSelector) As Object Implements ISerializationSurrogate.SetObjectData
            Return obj
        End Function
    End Class

#Region "Ajout des nouveaux elements qui ne sont pas serialisés"

    ''' <summary>
    ''' Each value is added under a name that the deserialization constructor reads back; subclasses
    ''' call this first and then add their own fields. An exception here is swallowed, so the values
    ''' after a failing AddValue are missing from the XML and only show up as an error when the
    ''' record is loaded. AnnulationComment is not written.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            info.AddValue("NumOperation", Me.NumOperation)
            info.AddValue("TypeOperation", Me.TypeOperation)
            info.AddValue("ColCS", Me.ColCS)
            info.AddValue("ColFE", Me.ColFE)
            info.AddValue("InfosFEs", Me.InfosFEs)
            info.AddValue("InfosCSs", Me.InfosCSs)
            info.AddValue("ColEvtFE", Me.ColEvtFE)
            info.AddValue("ColEvtCS", Me.ColEvtCS)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The first group of values is required: if any is missing, the constructor rethrows the
    ''' original exception. The event collections are read separately, so a record stored without
    ''' them still loads and keeps the empty collections created by the field initializers.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New()
        Try
            Dim myEnum As SerializationInfoEnumerator = info.GetEnumerator
            Do While (myEnum.MoveNext = True)
            Loop

            Me.NumOperation = info.GetString("NumOperation")
            ' The stored value is read as text and parsed against the field's enum type, so it
            ' must name or number a member of enTypeOperation.
            Me.TypeOperation = System.Enum.Parse(Me.TypeOperation.GetType, info.GetString("TypeOperation"))
            ' The target types come from the instances created by the field initializers, and the
            ' stored collections then replace those instances.
            Me.ColCS = info.GetValue("ColCS", ColCS.GetType)
            Me.ColFE = info.GetValue("ColFE", ColFE.GetType)
            Me.InfosFEs = info.GetValue("InfosFEs", Type.GetType("System.Collections.Hashtable"))
            Me.InfosCSs = info.GetValue("InfosCSs", Type.GetType("System.Collections.Hashtable"))
        Catch ex As Exception
            Throw
        End Try
        Try
            Me.ColEvtCS = info.GetValue("ColEvtCS", ColEvtCS.GetType)
            Me.ColEvtFE = info.GetValue("ColEvtFE", ColEvtFE.GetType)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Used by subclass constructors for a new record. The collections start empty and NumOperation
    ''' stays Nothing until Save.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Save - Rollback - RestaureLignes"

    ''' <summary>
    ''' Stores this record and returns its number. When a transaction is already open, the rows join
    ''' it and the caller ends it; otherwise Save opens one and commits it. The Integer result is
    ''' NumOperation converted, e.g. "00000042" returns 42.
    ''' </summary>
    Public Function Save() As Integer
        Dim res As Recordset
        Dim xmlOperation As String
        Dim IDElement As Integer
        Dim dejaEnTransaction As Boolean = SBOTools.InTransaction

        SBOTools.AddLog("Sauvegarde des infos d'annulation", 4)

        If (dejaEnTransaction = False) Then
            SBOTools.StartTransaction("")
        End If
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        ' The new number is the highest stored U_IdOperation plus one, padded by Format to eight
        ' digits: a highest value of 41 gives "00000042".
        res.DoQuery("Select Max(Cast(U_IdOperation as integer)) from [@MG2S_DataAnnulation]")
        If res.EoF = False Then
            NumOperation = Format(res.Fields.Item(0).Value + 1, "00000000")
        Else
            NumOperation = "00000001"
        End If

        ' The object is serialized only after NumOperation is set, so the stored XML carries its
        ' own number and the rebuilt object can find its rows.
        xmlOperation = ToXML()
        Dim objAnnulation As UserTable
        objAnnulation = SBOcomp.UserTables.Item("MG2S_DataAnnulation")

        ' Code, Name and U_IdOperation all receive the same number. Rollback and MarkAsUndone
        ' later match the row through U_IdOperation.
        objAnnulation.Code = NumOperation
        objAnnulation.Name = NumOperation

        objAnnulation.UserFields.Fields.Item("U_IdOperation").Value = NumOperation
        objAnnulation.UserFields.Fields.Item("U_Type").Value = CInt(Me.TypeOperation).ToString
        objAnnulation.UserFields.Fields.Item("U_DateOperation").Value = Now()
        objAnnulation.UserFields.Fields.Item("U_HeureOperation").Value = Now
        objAnnulation.UserFields.Fields.Item("U_User").Value = SBOcomp.UserName
        objAnnulation.UserFields.Fields.Item("U_Poste").Value = System.Environment.MachineName
        objAnnulation.UserFields.Fields.Item("U_Version_XML").Value = "4.0.0.0"
        objAnnulation.UserFields.Fields.Item("U_DATA_XML").Value = xmlOperation
        ' A failed insert raises a plain Exception with the DI API error text.
        If objAnnulation.Add <> 0 Then
            Throw New Exception("SaveData (Infos annulations) : " + SBOcomp.GetLastErrorDescription)
        End If

        ' Element rows get codes that continue from the highest existing code, one per row: with a
        ' highest code of 120, two cards and one contract take 121, 122 and 123.
        res.DoQuery("select max(cast(code as integer)) from [@MG2S_ElementsAnnule]")
        If res.EoF = False Then
            IDElement = res.Fields.Item(0).Value + 1
        Else
            IDElement = 1
        End If

        'Sauvegarde des FE et CS traites (lignes ajoutées dans la table "ElementAnnule")
        For Each ff As Object In ColFE
            ' Single quotes in the id are doubled for the SQL literal. Card rows carry U_Type '2'
            ' and the contract rows below carry '1', and both are linked to the record by
            ' NumOperation.
            res.DoQuery("Insert Into [@MG2S_ElementsAnnule] (Code,Name,U_IdOperation,U_Type,U_IDElement) values('" + IDElement.ToString + "', '" + IDElement.ToString + "','" + NumOperation + "','" + CInt(enTypeElement.FicheEquipement).ToString + "',  '" + Replace(ff.ToString, "'", "''") + "'  )")
            IDElement += 1
        Next
        For Each sc As Object In ColCS
            res.DoQuery("Insert Into [@MG2S_ElementsAnnule] (Code,Name,U_IdOperation,U_Type,U_IDElement) values('" + IDElement.ToString + "', '" + IDElement.ToString + "','" + NumOperation + "','" + CInt(enTypeElement.ContratDeService).ToString + "',  '" + Replace(sc.ToString, "'", "''") + "'  )")
            IDElement += 1
        Next

        'Validation de la transaction
        If dejaEnTransaction = False Then
            SBOTools.EndTransaction(BoWfTransOpt.wf_Commit, True, 3, False, "Opération annulée")
        End If

        Return NumOperation
    End Function

    ''' <summary>
    ''' Deletes the record row and its element rows by NumOperation. It leaves attachment rows,
    ''' events and any business data as they are.
    ''' </summary>
    Public Sub Rollback()
        'Rollback des informations creent lors de la fonction "Save()"
        Dim res As Recordset
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        res.DoQuery("Delete From [@MG2S_DataAnnulation] where U_IdOperation='" + Replace(Me.NumOperation, "'", "''") + "'")
        res.DoQuery("Delete From [@MG2S_ElementsAnnule] where U_IdOperation='" + Replace(Me.NumOperation, "'", "''") + "'")

    End Sub

    ''' <summary>
    ''' Adds an id to ColCS or ColFE once. A repeated id is ignored, and FichePartenaire ids are not
    ''' collected.
    ''' </summary>
    Public Sub AddElements(ByVal id As String, ByVal type As enTypeElement)

        Select Case type
            Case enTypeElement.ContratDeService
                If Not Me.ColCS.Contains(id) Then
                    Me.ColCS.Add(id, id)
                End If
            Case enTypeElement.FicheEquipement
                If Not Me.ColFE.Contains(id) Then
                    Me.ColFE.Add(id, id)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Records the highest event code written from this workstation (host_name()) by the current
    ''' user. If there is none, it falls back to the highest code in the table, or 0 when the table
    ''' is empty. Because it takes the highest code at call time, the event is captured only if its
    ''' row already exists. Example: with codes 55 and 57 for this user and workstation, "57" is
    ''' added.
    ''' </summary>
    Public Sub AddLastEvtFE()
        Dim res As Recordset
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        res.DoQuery("select isnull(max(cast(code as integer)),-1) from [@IXVINOR_NorneFen_EvtFE] where u_computer=host_name() and u_user='" & StrClean(SBOcomp.UserName, False) & "'")
        If res.EoF OrElse res.Fields.Item(0).Value = -1 Then
            res.DoQuery("select isnull(max(cast(code as integer)),0) from [@IXVINOR_NorneFen_EvtFE]")
        End If

        If res.EoF = False Then
            Me.ColEvtFE.Add(res.Fields.Item(0).Value.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Same selection as AddLastEvtFE, applied to the contract event table.
    ''' </summary>
    Public Sub AddLastEvtCS()

        Dim rst As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rst.DoQuery("select isnull(max(cast(code as integer)),-1) from [@IXVINOR_NorneFen_EvtCS] where u_computer=host_name() and u_user='" & StrClean(SBOcomp.UserName, False) & "'")
        If rst.EoF OrElse rst.Fields.Item(0).Value = -1 Then
            rst.DoQuery("select isnull(max(cast(code as integer)),0) from [@IXVINOR_NorneFen_EvtCS]")
        End If

        If Not rst.EoF Then
            Me.ColEvtCS.Add(rst.Fields.Item(0).Value.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Events are not deleted: each recorded row gets U_Annule='Y' and the cleaned
    ''' AnnulationComment. MarkAsUndone calls this.
    ''' </summary>
    Protected Sub RemoveEvt()
        Dim rst As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        For Each EvtFE As String In Me.ColEvtFE
            rst.DoQuery("Update [@IXVINOR_NorneFen_EvtFE] set U_Annule='Y', U_AnComm='" & StrClean(AnnulationComment, False) & "' where code='" & EvtFE & "'")
        Next
        For Each EvtCS As String In Me.ColEvtCS
            rst.DoQuery("Update [@IXVINOR_NorneFen_EvtCS] set U_Annule='Y', U_AnComm='" & StrClean(AnnulationComment, False) & "' where code='" & EvtCS & "'")
        Next
    End Sub

#End Region

#Region "PJ"
    ''' <summary>
    ''' Records that file pFileName was attached to an element for operation pOperation, so RemovePJ
    ''' can take it off again. With pOperation Nothing, nothing is written. Codes continue from the
    ''' highest existing one.
    ''' </summary>
    Public Shared Sub AddPieceJointes(ByVal pOperation As String, ByVal pIdElement As String, ByVal pTypeElement As enTypeElement, ByVal pFileName As String)

        Dim res As Recordset
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        If pOperation IsNot Nothing Then
            Dim IDElement As Integer
            res.DoQuery("select max(cast(code as integer)) from [@IXVINOR_PJAnnulation]")
            If Not res.EoF Then
                IDElement = res.Fields.Item(0).Value + 1
            Else
                IDElement = 1
            End If

            res.DoQuery("Insert Into [@IXVINOR_PJAnnulation] (Code,Name,U_IdOperation,U_Type,U_FileName,U_IdElement) values('" + IDElement.ToString + "', '" + IDElement.ToString + "','" + Replace(pOperation, "'", "''") + "','" + CInt(pTypeElement).ToString + "',  '" & StrClean(pFileName, False) & "' , '" & StrClean(pIdElement, False) & "'  )")

        End If
    End Sub

    ''' <summary>
    ''' Takes off every attachment recorded for NumOperation. For a contract or card, a new
    ''' attachment entry is built from every line of the current one except those named like the
    ''' recorded file, whose files are deleted from the attachment folder; the object is then
    ''' pointed to the new entry, and the old entry is not deleted. For a partner,
    ''' U_IXVINOR_AuthPrel is cleared when it still holds the recorded name. Any failed Add or
    ''' Update throws, leaving earlier rows already processed.
    ''' </summary>
    Protected Sub RemovePJ()
        Dim res As Recordset
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim objCS As ServiceContracts
        Dim objFE As CustomerEquipmentCards
        Dim objAttOR As Attachments2
        Dim objAttNew As Attachments2
        Dim objLigAttOR As Attachments2_Lines
        Dim objLigAttNew As Attachments2_Lines
        Dim objBp As BusinessPartners

        res.DoQuery("Select * from [@IXVINOR_PJANNULATION] where U_IDOperation='" & Replace(Me.NumOperation, "'", "''") & "' order by U_type desc")

        While Not res.EoF

            Select Case CType(res.Fields.Item("U_Type").Value, clsAnnulation.enTypeElement)
                Case enTypeElement.ContratDeService
                    objCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
                    If objCS.GetByKey(res.Fields.Item("U_IDELEMENT").Value) Then
                        objAttNew = SBOcomp.GetBusinessObject(BoObjectTypes.oAttachments2)
                        objAttOR = SBOcomp.GetBusinessObject(BoObjectTypes.oAttachments2)
                        objLigAttNew = objAttNew.Lines
                        ' An object with no attachment entry (0), or whose entry cannot be read,
                        ' is left as it is.
                        If objCS.AttachmentEntry <> 0 Then
                            If objAttOR.GetByKey(objCS.AttachmentEntry) Then
                                objLigAttOR = objAttOR.Lines
                                Dim InsertCounter As Integer = 0
                                For i As Integer = 0 To objLigAttOR.Count - 1
                                    objLigAttOR.SetCurrentLine(i)

                                    ' Lines are compared by FileName only, without the extension.
                                    If objLigAttOR.FileName <> res.Fields.Item("U_FileName").Value Then


                                        ' The new entry starts with one empty line, so the first
                                        ' kept line fills it and each later line calls Add first:
                                        ' three kept lines cause two Add calls. The Integer
                                        ' counter is read as a Boolean, with zero meaning False.
                                        If InsertCounter Then
                                            objLigAttNew.Add()
                                        End If
                                        InsertCounter += 1
                                        objLigAttNew.FileName = objLigAttOR.FileName
                                        objLigAttNew.FileExtension = objLigAttOR.FileExtension
                                        objLigAttNew.SourcePath = objLigAttOR.SourcePath
                                        Try
                                            Dim sw As System.IO.StreamWriter
                                            ' Opening the target in append mode creates it when it
                                            ' is missing. Override is set to tYES when the
                                            ' attachment folder accepts the write, and to tNO when
                                            ' the write throws.
                                            sw = New System.IO.StreamWriter(SBOcomp.AttachMentPath + objLigAttNew.FileName + "." + objLigAttNew.FileExtension, True)
                                            sw.Close()
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    Else
                                        Try
                                            ' Removes the file of the dropped line; a failure to
                                            ' delete is ignored.
                                            System.IO.File.Delete(SBOcomp.AttachMentPath + objLigAttOR.FileName + "." + objLigAttOR.FileExtension)
                                        Catch
                                        End Try

                                    End If
                                Next
                                ' When every line was dropped, the new entry gets a placeholder
                                ' line annulationCS<ContractID>.txt so it still has one line. If
                                ' the placeholder is not yet in the attachment folder, an empty
                                ' one is created in the user's temp folder and used as the source;
                                ' otherwise the existing file in the attachment folder is reused
                                ' with Override.
                                If InsertCounter = 0 Then
                                    If Not System.IO.File.Exists(SBOcomp.AttachMentPath & "\annulationCS" & objCS.ContractID.ToString & ".txt") Then
                                        System.IO.File.Create(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationCS" & objCS.ContractID.ToString & ".txt").Close()
                                        objLigAttNew.FileName = "annulationCS" & objCS.ContractID.ToString
                                        objLigAttNew.FileExtension = "txt"
                                        objLigAttNew.SourcePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                                    Else
                                        objLigAttNew.FileName = "annulationCS" & objCS.ContractID.ToString
                                        objLigAttNew.FileExtension = "txt"
                                        Try
                                            Dim sw As System.IO.StreamWriter
                                            sw = New System.IO.StreamWriter(SBOcomp.AttachMentPath + objLigAttNew.FileName + "." + objLigAttNew.FileExtension, True)
                                            sw.Close()
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                        objLigAttNew.SourcePath = SBOcomp.AttachMentPath
                                        Try
                                            Dim sw As System.IO.StreamWriter
                                            sw = New System.IO.StreamWriter(SBOcomp.AttachMentPath + objLigAttNew.FileName + "." + objLigAttNew.FileExtension, True)
                                            sw.Close()
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    End If
                                End If
                                ' The key of the new entry comes from GetNewObjectKey and becomes
                                ' the contract's AttachmentEntry. If adding the entry or updating
                                ' the contract fails, a plain Exception with the DI API error text
                                ' is raised.
                                If objAttNew.Add = 0 Then
                                    objCS.AttachmentEntry = SBOcomp.GetNewObjectKey
                                    If objCS.Update <> 0 Then
                                        Throw New Exception("Erreur a la suppression de la pièce jointe (" + SBOcomp.GetLastErrorDescription & ")")
                                    End If
                                Else
                                    Throw New Exception("Erreur a la suppression de la pièce jointe (" + SBOcomp.GetLastErrorDescription & ")")
                                End If
                            End If
                        End If
                    End If
                ' The same rebuild as for contracts, applied to the equipment card. Its
                ' placeholder is named annulationFE followed by the stored U_IdElement.
                Case enTypeElement.FicheEquipement
                    objFE = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
                    If objFE.GetByKey(res.Fields.Item("U_IDELEMENT").Value) Then
                        objAttNew = SBOcomp.GetBusinessObject(BoObjectTypes.oAttachments2)
                        objAttOR = SBOcomp.GetBusinessObject(BoObjectTypes.oAttachments2)
                        objLigAttNew = objAttNew.Lines
                        If objFE.AttachmentEntry <> 0 Then
                            If objAttOR.GetByKey(objFE.AttachmentEntry) Then
                                objLigAttOR = objAttOR.Lines
                                Dim InsertCounter As Integer = 0
                                For i As Integer = 0 To objLigAttOR.Count - 1
                                    objLigAttOR.SetCurrentLine(i)

                                    If objLigAttOR.FileName <> res.Fields.Item("U_FileName").Value Then

                                        If InsertCounter Then
                                            objLigAttNew.Add()
                                        End If
                                        InsertCounter += 1
                                        objLigAttNew.FileName = objLigAttOR.FileName
                                        objLigAttNew.FileExtension = objLigAttOR.FileExtension
                                        objLigAttNew.SourcePath = objLigAttOR.SourcePath
                                        Try
                                            Dim sw As System.IO.StreamWriter
                                            sw = New System.IO.StreamWriter(SBOcomp.AttachMentPath + objLigAttNew.FileName + "." + objLigAttNew.FileExtension, True)
                                            sw.Close()
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    Else
                                        Try
                                            System.IO.File.Delete(SBOcomp.AttachMentPath + objLigAttOR.FileName + "." + objLigAttOR.FileExtension)
                                        Catch
                                        End Try

                                    End If
                                Next
                                If InsertCounter = 0 Then
                                    If Not System.IO.File.Exists(SBOcomp.AttachMentPath & "/annulationFE" & res.Fields.Item("U_IdElement").Value.ToString + ".txt") Then
                                        System.IO.File.Create(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationFE" & res.Fields.Item("U_IdElement").Value.ToString + ".txt").Close()
                                        objLigAttNew.FileName = "annulationFE" & res.Fields.Item("U_IdElement").Value.ToString
                                        objLigAttNew.FileExtension = "txt"
                                        objLigAttNew.SourcePath = My.Computer.FileSystem.SpecialDirectories.Temp & "\"
                                    Else
                                        objLigAttNew.FileName = "annulationFE" & res.Fields.Item("U_IdElement").Value.ToString
                                        objLigAttNew.FileExtension = "txt"
                                        Try
                                            Dim sw As System.IO.StreamWriter
                                            sw = New System.IO.StreamWriter(SBOcomp.AttachMentPath + objLigAttNew.FileName + "." + objLigAttNew.FileExtension, True)
                                            sw.Close()
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tYES
                                        Catch ex As Exception
                                            objLigAttNew.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try
                                        objLigAttNew.SourcePath = SBOcomp.AttachMentPath
                                    End If
                                End If
                                If objAttNew.Add = 0 Then
                                    objFE.AttachmentEntry = SBOcomp.GetNewObjectKey
                                    If objFE.Update <> 0 Then
                                        Throw New Exception("Erreur a la suppression de la pièce jointe (" + SBOcomp.GetLastErrorDescription & ")")
                                    End If
                                Else
                                    Throw New Exception("Erreur a la suppression de la pièce jointe (" + SBOcomp.GetLastErrorDescription & ")")
                                End If
                            End If
                        End If
                    End If
                Case enTypeElement.FichePartenaire
                    objBp = SBOcomp.GetBusinessObject(BoObjectTypes.oBusinessPartners)

                    ' The partner is read using the stored U_IdElement as its code.
                    If objBp.GetByKey(res.Fields.Item("U_IdElement").Value.ToString) Then
                        If (CType(objBp.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value.ToString, String) = res.Fields.Item("U_FileName").Value.ToString) Then
                            objBp.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value = ""
                            If objBp.Update() <> 0 Then
                                Throw New Exception("Erreur a la suppression de la pièce jointe (" + SBOcomp.GetLastErrorDescription & ")")
                            End If
                        End If

                    End If
            End Select
            ' Whatever the element type, the temp placeholders named after this row's U_IdElement
            ' are deleted, so files created above for contracts and cards do not remain.
            If System.IO.File.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationFE" & res.Fields.Item("U_IdElement").Value.ToString + ".txt") Then
                System.IO.File.Delete(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationFE" & res.Fields.Item("U_IdElement").Value.ToString + ".txt")

            End If
            If System.IO.File.Exists(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationCS" & res.Fields.Item("U_IdElement").Value.ToString + ".txt") Then
                System.IO.File.Delete(My.Computer.FileSystem.SpecialDirectories.Temp & "\annulationCS" & res.Fields.Item("U_IdElement").Value.ToString + ".txt")
            End If
            res.MoveNext()

        End While
    End Sub

#End Region

#Region "RestauratioO Infos FE et CS"

    ''' <summary>
    ''' Copies the card's address, customer, agency, status, replacement links and user fields into
    ''' an InfosFE. SaveInfoFE stores the result, and RestoreInfoFE writes the values back.
    ''' </summary>
    Public Function GetInfoFE(ByVal pFE As CustomerEquipmentCards) As InfosFE
        Dim res As New InfosFE

        With pFE

            res.CustomerCode = .CustomerCode
            res.InstallLocation = .InstallLocation
            res.Street = .Street
            res.Block = .Block
            res.County = .County
            res.ZipCode = .ZipCode
            res.City = .City
            res.CountryCode = .CountryCode
            res.StateCode = .StateCode
            res.AgenceInt = .UserFields.Fields.Item("U_MG2S_AgenceInt").Value
            res.Agence = .UserFields.Fields.Item("U_IXVINOR_Agence").Value

            res.StatusOfSerialNumber = .StatusOfSerialNumber
            res.U_STATUT_FIN = .UserFields.Fields.Item("U_STATUT_FIN").Value

            res.HistoChantiers = .UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value
            res.Marche = .UserFields.Fields.Item("U_MARCHE").Value
            res.Cabine = .UserFields.Fields.Item("U_CABINE").Value
            res.Ecoflex = .UserFields.Fields.Item("U_ECOFLEX").Value
            res.AutresOptions = .UserFields.Fields.Item("U_AUTRES_OPTIONS").Value
            res.DetailAutresOptions = .UserFields.Fields.Item("U_AUTRES_OPT_TXT").Value
            res.TarifsSpecial = .UserFields.Fields.Item("U_TARIF_SPECIAL").Value
            res.DetailTarifsSpecial = .UserFields.Fields.Item("U_TARIF_SPEC_TXT").Value

            res.SansCondSpec = .UserFields.Fields.Item("U_SANS_COND_SPEC").Value

            res.ReplaceSN = .ReplaceSN
            res.ReplacedBySN = .ReplacedBySN
            res.DEAL = .UserFields.Fields.Item("U_IXVINOR_Deal").Value
            res.RemplacerPar = .UserFields.Fields.Item("U_IXVINOR_RemplPar").Value
            res.MotifPrl = .UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value
        End With
        Return res
    End Function

    ''' <summary>
    ''' Writes a snapshot back onto the card object without saving it; RestaureFEetCS calls Update
    ''' afterwards. Customer, address, agency, status, history and market are restored for every
    ''' operation type. Option fields are restored only for the MiseEnService types, and deal,
    ''' extension reason and replacement links only for the Renouvellement types. A field holding
    ''' "###NO-DATA###" is left as it is.
    ''' </summary>
    Public Sub RestoreInfoFE(ByVal pFE As CustomerEquipmentCards, ByVal pInfosFE As InfosFE)

        With pFE
            .CustomerCode = pInfosFE.CustomerCode
            .InstallLocation = pInfosFE.InstallLocation
            .Street = pInfosFE.Street
            .Block = pInfosFE.Block
            .County = pInfosFE.County
            .ZipCode = pInfosFE.ZipCode
            .City = pInfosFE.City
            .CountryCode = pInfosFE.CountryCode
            .StateCode = pInfosFE.StateCode
            .UserFields.Fields.Item("U_MG2S_AgenceInt").Value = pInfosFE.AgenceInt
            .UserFields.Fields.Item("U_IXVINOR_Agence").Value = pInfosFE.Agence

            .StatusOfSerialNumber = pInfosFE.StatusOfSerialNumber
            .UserFields.Fields.Item("U_STATUT_FIN").Value = pInfosFE.U_STATUT_FIN
            .UserFields.Fields.Item("U_IXVINOR_HistoChantier").Value = pInfosFE.HistoChantiers
            ' An empty saved market is written as NULL rather than as an empty string.
            If pInfosFE.Marche <> "###NO-DATA###" Then
                If pInfosFE.Marche <> "" Then
                    .UserFields.Fields.Item("U_MARCHE").Value = pInfosFE.Marche
                Else
                    .UserFields.Fields.Item("U_MARCHE").SetNullValue()
                End If
            End If

            ' Operation types not listed below restore only the common fields above.
            Select Case Me.TypeOperation

                Case enTypeOperation.MiseEnServiceCD,
                     enTypeOperation.MiseEnServiceLD_BL,
                     enTypeOperation.MiseEnServiceLD_FE,
                     enTypeOperation.MiseEnServiceCE_FE,
                     enTypeOperation.MiseEnServiceCE_CS
                    If pInfosFE.Cabine <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_CABINE").Value = pInfosFE.Cabine
                    End If
                    If pInfosFE.Ecoflex <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_ECOFLEX").Value = pInfosFE.Ecoflex
                    End If
                    If pInfosFE.AutresOptions <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_AUTRES_OPTIONS").Value = pInfosFE.AutresOptions
                    End If
                    If pInfosFE.DetailAutresOptions <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_AUTRES_OPT_TXT").Value = pInfosFE.DetailAutresOptions
                    End If
                    If pInfosFE.TarifsSpecial <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_TARIF_SPECIAL").Value = pInfosFE.TarifsSpecial
                    End If
                    If pInfosFE.DetailTarifsSpecial <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_TARIF_SPEC_TXT").Value = pInfosFE.DetailTarifsSpecial
                    End If


                    If pInfosFE.SansCondSpec <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_SANS_COND_SPEC").Value = pInfosFE.SansCondSpec
                    End If

                Case enTypeOperation.RenouvellementLD_BL,
                     enTypeOperation.RenouvellementLD_FE,
                     enTypeOperation.RenouvellementLD_CS

                    If pInfosFE.DEAL <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_IXVINOR_Deal").Value = pInfosFE.DEAL
                    End If

                    If pInfosFE.MotifPrl <> "###NO-DATA###" Then
                        .UserFields.Fields.Item("U_IXVINOR_MotifPrl").Value = pInfosFE.MotifPrl
                    End If

                    If pInfosFE.RemplacerPar <> "###NO-DATA###" Then
                        ' A saved 0 sets U_IXVINOR_Remplpar to NULL instead of storing 0.
                        If pInfosFE.RemplacerPar <> 0 Then
                            .UserFields.Fields.Item("U_IXVINOR_Remplpar").Value = pInfosFE.RemplacerPar
                        Else
                            .UserFields.Fields.Item("U_IXVINOR_Remplpar").SetNullValue()
                        End If
                    End If

                    'Si la valeur enregistree est <> 0, cela signifie que cette FE avait un remplacement
                    If pInfosFE.ReplacedBySN <> -1 Then
                        ' A saved 0 while the card now has a replacement does not write 0 but the
                        ' id of the '-' card from GetEmptyFE; any other differing value is written
                        ' as it is. Saved 0 with current 812 gives the '-' card; saved 640 with
                        ' current 812 gives 640; equal values are not rewritten.
                        If pInfosFE.ReplacedBySN = 0 AndAlso .ReplacedBySN <> 0 Then
                            .ReplacedBySN = GetEmptyFE()
                        ElseIf pInfosFE.ReplacedBySN <> .ReplacedBySN Then
                            .ReplacedBySN = pInfosFE.ReplacedBySN
                        End If
                    End If

                    'Gestion du champ "ReplaceSN", prealablement sauvegarde a la valeur "-1" 
                    If pInfosFE.ReplaceSN <> -1 Then
                        ' Same rule as for ReplacedBySN: a saved 0 over a current link becomes the
                        ' '-' card, and another saved value replaces a differing current one.
                        If pInfosFE.ReplaceSN = 0 AndAlso .ReplaceSN <> 0 Then
                            .ReplaceSN = GetEmptyFE()
                        ElseIf pInfosFE.ReplaceSN <> .ReplaceSN Then
                            .ReplaceSN = pInfosFE.ReplaceSN
                        End If
                    End If

            End Select
        End With
    End Sub

    ''' <summary>
    ''' Returns the insid of the equipment card with ItemCode '-' and InternalSN '-'. When none
    ''' exists, it creates that card as terminated, for the client read from U_ClientInt of the
    ''' parameters table. The result is cached in a Static local, which in a VB instance method
    ''' lasts as long as this object, so after one success the lookup is not repeated for this
    ''' record. It uses its own BusinessObjectManager, which is disposed in Finally.
    ''' </summary>
    Private Function GetEmptyFE() As Integer
        Static ID As Integer = -1

        If ID = -1 Then
            Dim objDI As New IXVINOR_SBOClass.SBOTools.DI.BusinessObjectManager(Nothing)
            Try
                Dim rst As Recordset = objDI.GetBusinessObject(BoObjectTypes.BoRecordset)
                rst.DoQuery("SELECT InsID from OINS where ItemCode = '-' and InternalSN='-'")
                If rst.EoF Then
                    'Creer une nouvelle entree, si elle n est pas trouvé dans la base.
                    Dim objFE As CustomerEquipmentCards
                    objFE = objDI.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
                    objFE.ItemCode = "-"
                    objFE.ItemDescription = "NE PAS UTILISER"
                    objFE.InternalSerialNum = "-"
                    objFE.StatusOfSerialNumber = SAPbobsCOM.BoSerialNumberStatus.sns_Terminated
                    objFE.CustomerCode = SBOTools.GetSelect("SELECT U_ClientInt from [@IXVINOR_NORNEFEN_PARAMS]")
                    If (objFE.Add() <> 0) Then
                        Throw New Exception("Impossible de créer la fiche équipement '-' : " & SBOcomp.GetLastErrorDescription)
                    End If
                    ID = SBOcomp.GetNewObjectKey
                Else

                    ID = rst.Fields.Item(0).Value
                End If
            Finally
                If objDI IsNot Nothing Then
                    objDI.Dispose()
                End If
            End Try

        End If

        Return ID
    End Function

    ''' <summary>
    ''' Snapshot of the contract header only: customer, dates, status, remarks, description and two
    ''' user fields. Line dates are not kept; RestoreInfoCS sets each line from the header dates.
    ''' </summary>
    Public Function GetInfoCS(ByVal pCS As ServiceContracts) As InfosCS

        Return New InfosCS With {.CustomerCode = pCS.CustomerCode,
                                  .EndDate = pCS.EndDate,
                                  .TerminationDate = pCS.TerminationDate,
                                  .FinInit = pCS.UserFields.Fields.Item("U_IXVINOR_FININIT").Value,
                                  .FinCtr = pCS.UserFields.Fields.Item("U_IXVINOR_FINCTR").Value,
                                  .Status = pCS.Status,
                                  .Remarks = pCS.Remarks,
                                  .Histo = pCS.UserFields.Fields.Item("U_MG2S_HISTO").Value,
                                  .Description = pCS.Description
                                }
    End Function

    ''' <summary>
    ''' A Nothing snapshot leaves the contract untouched. Remarks, history and description are
    ''' restored only when the snapshot holds them, so Nothing keeps the current value. Update is
    ''' left to the caller.
    ''' </summary>
    Public Sub RestoreInfoCS(ByVal pCS As ServiceContracts, ByVal pInfosCS As InfosCS)
        If pInfosCS IsNot Nothing Then
            With pCS
                .CustomerCode = pInfosCS.CustomerCode
                .EndDate = pInfosCS.EndDate
                .TerminationDate = pInfosCS.TerminationDate
                'Pour eviter un blocage par centralisation, si un CS centralisatuer contient des intervention antérieure a la nouvelle date de fin.
                For i As Integer = 0 To pCS.Lines.Count - 1
                    pCS.Lines.SetCurrentLine(i)
                    pCS.Lines.EndDate = pInfosCS.EndDate
                    pCS.Lines.TerminationDate = pInfosCS.TerminationDate
                Next

                .UserFields.Fields.Item("U_IXVINOR_FININIT").Value = pInfosCS.FinInit
                .UserFields.Fields.Item("U_IXVINOR_FINCTR").Value = pInfosCS.FinCtr
                .Status = pInfosCS.Status
                If pInfosCS.Remarks IsNot Nothing Then
                    .Remarks = pInfosCS.Remarks
                End If
                If pInfosCS.Histo IsNot Nothing Then
                    .UserFields.Fields.Item("U_MG2S_HISTO").Value = pInfosCS.Histo
                End If
                If pInfosCS.Description IsNot Nothing Then
                    .Description = pInfosCS.Description
                End If
            End With

        End If
    End Sub

#End Region

#Region "Gestion des infos FE"

    ''' <summary>
    ''' Call it before changing the card, because the snapshot must hold the prior state, and Save
    ''' only stores snapshots taken before it serializes. The insid also goes into ColFE as text, so
    ''' Save lists the card.
    ''' </summary>
    Public Sub SaveInfoFE(ByVal pInsID As Integer, ByVal pFE As CustomerEquipmentCards)

        'Seule la première modif sera conservée.
        If Not InfosFEs.ContainsKey(pInsID) Then
            InfosFEs.Add(pInsID, GetInfoFE(pFE))
            AddElements(pInsID, enTypeElement.FicheEquipement)
        End If

    End Sub

#End Region

#Region "Gestion des infos CS"

    ''' <summary>
    ''' Same rule for contracts, keyed by ContractID; the id also goes into ColCS.
    ''' </summary>
    Public Sub SaveInfoCS(ByVal pCS As ServiceContracts)

        'Seule la première modif sera conservée.
        If Not InfosCSs.ContainsKey(pCS.ContractID) Then
            InfosCSs.Add(pCS.ContractID, GetInfoCS(pCS))
            AddElements(pCS.ContractID, enTypeElement.ContratDeService)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Undoes the field changes on every snapshotted card and contract in a fixed order. It unlinks
    ''' all cards, then unlinks the contracts not held in colBackupLinkServiceContract. It then
    ''' writes back and updates the cards, then the contracts, and finally relinks only what this
    ''' call unlinked, cards before contracts. The first failure raises ExceptionAnnulation without
    ''' relinking; clsAnnulTransfertDepot runs it inside a transaction that it rolls back on error.
    ''' pAnnStr only prefixes the log lines.
    ''' </summary>
    Public Sub RestaureFEetCS(Optional ByVal pAnnStr As String = "Annulation Mise en service")
        Dim UnlinkedFEs As New Collection
        Dim UnLinkedCSs As New Collection
        Dim EntryFE As DictionaryEntry
        Dim objFE As CustomerEquipmentCards
        Dim objCS As ServiceContracts
        Dim FEInsID As Integer
        Dim ContractID As Integer


        Dim logTracer As String = pAnnStr & " : Restauration des FE et CS"

        SBOTools.AddLog(logTracer & " : Restauration des FE et CS", 4)

        'Delink des FE
        SBOTools.AddLog(logTracer & " : Délinkage des FE", 4)
        For Each EntryFE In InfosFEs
            FEInsID = CInt(EntryFE.Key)
            SBOTools.AddLog(logTracer & " : Délinkage de la FE " + FEInsID.ToString, 5)
            If Not SBOTools.UnLinkCustomerEquipmentCard(FEInsID) Then
                Throw New ExceptionAnnulation("Erreur lors du délinkage de la FE " + FEInsID.ToString + " : " + SBOTools.LastErrorString, False)
            Else
                UnlinkedFEs.Add(FEInsID)
            End If
        Next

        'Delink des CS
        SBOTools.AddLog(logTracer & " : Délinkage des CS encore linkés", 4)
        Dim EntryCS As DictionaryEntry
        For Each EntryCS In InfosCSs
            ContractID = CInt(EntryCS.Key)
            ' Contracts whose id is in colBackupLinkServiceContract are neither unlinked nor
            ' relinked here; only their fields are restored.
            If Not SBOTools.colBackupLinkServiceContract.Contains(ContractID) Then
                SBOTools.AddLog(logTracer & " : Délinkage du CS " + ContractID.ToString, 5)
                If Not SBOTools.UnLinkServiceContract(ContractID) Then
                    Throw New ExceptionAnnulation("Erreur lors du délinkage du CS " + ContractID.ToString + " : " + SBOTools.LastErrorString, False)
                Else
                    UnLinkedCSs.Add(ContractID)
                End If
            End If
        Next

        'Restauration des infos FE.
        SBOTools.AddLog(logTracer & " : Restauration des FE", 4)
        For Each EntryFE In InfosFEs
            FEInsID = CInt(EntryFE.Key)
            SBOTools.AddLog(logTracer & " : Restauration de la FE " + FEInsID.ToString, 5)
            objFE = SBOcomp.GetBusinessObject(BoObjectTypes.oCustomerEquipmentCards)
            objFE.GetByKey(FEInsID)
            RestoreInfoFE(objFE, EntryFE.Value)
            If objFE.Update() <> 0 Then
                Throw New ExceptionAnnulation("Erreur lors de la restauration des informations de la FE " + FEInsID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        'Restauration des info de Cs enregistres
        SBOTools.AddLog(logTracer & " : Restauration des CS", 4)
        For Each EntryCS In InfosCSs
            ContractID = CInt(EntryCS.Key)
            SBOTools.AddLog(logTracer & " : Restauration du CS " + ContractID.ToString, 5)
            objCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
            objCS.GetByKey(ContractID)
            RestoreInfoCS(objCS, EntryCS.Value)
            If objCS.Update() <> 0 Then
                Throw New ExceptionAnnulation("Erreur lors de la restauration des informations du CS " + ContractID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
            End If
        Next

        'reintegration des FE
        SBOTools.AddLog(logTracer & " : Relinkage des FE", 4)
        For Each FEInsID In UnlinkedFEs
            SBOTools.AddLog(logTracer & " : Relinkage de la FE " + FEInsID.ToString, 5)
            If Not SBOTools.ReLinkCustomerEquipmentCard(FEInsID) Then
                Throw New ExceptionAnnulation("Erreur lors du relinkage de la FE " + FEInsID.ToString + " : " + SBOTools.LastErrorString, False)
            End If
        Next

        'Relinkage des CS
        SBOTools.AddLog(logTracer & " : Relinkage des CS", 4)
        For Each ContractID In UnLinkedCSs
            SBOTools.AddLog(logTracer & " : Relinkage du CS " + ContractID.ToString, 5)
            If Not SBOTools.ReLinkServiceContract(ContractID) Then
                Throw New ExceptionAnnulation("Erreur lors du relinkage du CS " + ContractID.ToString + " : " + SBOTools.LastErrorString, False)
            End If
        Next

    End Sub

    Protected Sub MarkAsUndone()
        Dim rst As Recordset = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)
        rst.DoQuery("Update [@MG2S_DataAnnulation] set U_Annule='Y' where U_IdOperation='" + Replace(Me.NumOperation, "'", "''") + "'")
        Me.RemoveEvt()
    End Sub

#Region "SupprimeCS"
    ''' <summary>
    ''' Unlinks the contract, then either terminates it (Term True) with now as end and termination
    ''' date plus pRemarks, or returns it to draft with exDateDeb and exDateFin and no termination
    ''' date. Every line takes the header dates. After the update it reads OCTR again and throws
    ''' unless the status is 'T' or 'D' as expected.
    ''' </summary>
    Public Sub SupprimeCS(ByVal pContractID As Integer, Optional ByVal pAnnStr As String = "", Optional ByVal pRemarks As String = "", Optional ByVal Term As Boolean = True, Optional ByVal exDateDeb As Date = Nothing, Optional ByVal exDateFin As Date = Nothing)

        Dim objCS As ServiceContracts
        objCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)
        Dim res As Recordset
        res = SBOcomp.GetBusinessObject(BoObjectTypes.BoRecordset)

        If Not SBOTools.UnLinkServiceContract(pContractID) Then
            Throw New ExceptionAnnulation(pAnnStr & " : Suppression du CS " & pContractID.ToString + " : Une erreur s'est produite lors du délinkage du CS " + pContractID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
        End If

        ' Removing the id means a later RestaureFEetCS unlinks and relinks this contract itself
        ' instead of skipping it.
        If SBOTools.colBackupLinkServiceContract.Contains(pContractID) Then SBOTools.colBackupLinkServiceContract.Remove(CStr(pContractID))

        objCS.GetByKey(pContractID)

        If (Term = True) Then
            objCS.Status = BoSvcContractStatus.scs_Terminated
            objCS.TerminationDate = Now
            objCS.EndDate = Now
            objCS.Remarks = pRemarks
            ' A start date later than now is pulled back to the end date: a contract starting
            ' tomorrow and terminated now gets start = end = now.
            If objCS.EndDate < objCS.StartDate Then
                objCS.StartDate = objCS.EndDate
            End If
        Else
            objCS.Status = BoSvcContractStatus.scs_Draft
            objCS.StartDate = exDateDeb
            objCS.EndDate = exDateFin
            objCS.TerminationDate = Nothing
        End If
        For i As Integer = 0 To objCS.Lines.Count - 1
            objCS.Lines.SetCurrentLine(i)
            objCS.Lines.EndDate = objCS.EndDate
            objCS.Lines.TerminationDate = objCS.TerminationDate
            objCS.Lines.StartDate = objCS.StartDate
        Next

        If objCS.Update <> 0 Then
            Throw New ExceptionAnnulation(pAnnStr + " : " + "Une erreur s'est produite lors de la clôture du CS " + pContractID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
        End If

        If Term = True Then
            res.DoQuery("Select 1 from OCTR where ContractID=" & pContractID.ToString & " and Status='T'")
            If res.EoF Then
                Throw New ExceptionAnnulation("Une erreur s'est produite lors de la clôture du CS " + pContractID.ToString + " : le CS n'a pas été clôturé", False)
            End If
        Else
            res.DoQuery("Select 1 from OCTR where ContractID=" & pContractID.ToString & " and Status='D'")
            If res.EoF Then
                Throw New ExceptionAnnulation("Une erreur s'est produite lors de la clôture du CS " + pContractID.ToString + " : le CS n'a pas été clôturé", False)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Sets the given status and termination date on the header and on every line, updates the
    ''' contract, then reads it back to check both values. Status defaults to the enum's zero value
    ''' and TermDate to Date.MinValue. clsAnnulRuptureLD passes scs_Approved and Date.MinValue, so
    ''' the termination date is left empty.
    ''' </summary>
    Public Sub ReactiveCS(ByVal pContractID As Integer, Optional ByVal status As BoSvcContractStatus = Nothing, Optional ByVal TermDate As Date = Nothing)
        Dim objCS As ServiceContracts
        objCS = SBOcomp.GetBusinessObject(BoObjectTypes.oServiceContracts)

        objCS.GetByKey(pContractID)
        objCS.Status = status
        objCS.TerminationDate = TermDate
        For i As Integer = 0 To objCS.Lines.Count - 1
            objCS.Lines.SetCurrentLine(i)
            objCS.Lines.TerminationDate = TermDate
        Next

        If objCS.Update <> 0 Then
            Throw New ExceptionAnnulation("Une erreur s'est produite lors de la réactivation du CS " + pContractID.ToString + " : " + SBOcomp.GetLastErrorDescription, False)
        End If

        objCS.GetByKey(pContractID)
        ' An empty date (Date.MinValue) reads back as 30/12/1899: only a given date is compared.
        If objCS.Status <> status OrElse (TermDate <> Date.MinValue AndAlso objCS.TerminationDate <> TermDate) Then
            Throw New ExceptionAnnulation("Une erreur s'est produite lors de la réactivation du CS " + pContractID.ToString + " : le CS n'a pas été réactivé", False)
        End If
    End Sub

    ''' <summary>
    ''' Detaches this operation from activities: every OCLG row tagged with NumOperation gets its
    ''' operation number and type fields emptied. The number goes into the query unquoted, so
    ''' "00000042" is compared as the number 42. A failed update throws, and the activities before
    ''' it stay changed.
    ''' </summary>
    Public Sub RemoveOperationFromActivity()
        Dim objActivite As Contacts
        Dim res As Recordset
        objActivite = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oContacts)
        res = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

        res.DoQuery("SELECT ClgCode FROM OCLG WHERE U_MG2S_NORNEFEN_OPNUM=" & Me.NumOperation.ToString)
        While Not res.EoF

            Dim ClgCode As Integer = res.Fields.Item(0).Value
            If objActivite.GetByKey(ClgCode) Then
                objActivite.UserFields.Fields.Item("U_MG2S_NORNEFEN_OPNUM").Value = ""
                objActivite.UserFields.Fields.Item("U_MG2S_NORNEFEN_OPTYP").Value = ""
                If objActivite.Update <> 0 Then
                    Throw New Exception("RemoveOperationFromActivity : Echec de la mise à jour de l'activité N°" & ClgCode & " : " & SBOcomp.GetLastErrorDescription)
                End If
            End If
            res.MoveNext()
        End While
        If Runtime.InteropServices.Marshal.IsComObject(res) Then Runtime.InteropServices.Marshal.ReleaseComObject(res)
    End Sub
End Class
