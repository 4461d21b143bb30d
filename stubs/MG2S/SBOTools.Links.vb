' Stand-in for the maker's client/data helper library (MG2S_SBOClass): the links between service
' contracts and equipment cards, and the copies of contracts and quotations.
Namespace MG2S_SBOClass

    Partial Public Class SBOTools

        Private Shared Function ReadLine(ByVal pCS As SAPbobsCOM.ServiceContracts, ByVal pContractID As Integer) As structBackupLinkServiceContract_Line
            Return New structBackupLinkServiceContract_Line With {.ContractID = pContractID, .ItemCode = pCS.Lines.ItemCode, .InternalSerialNum = pCS.Lines.InternalSerialNum,
                                                                  .StartDate = pCS.Lines.StartDate, .EndDate = pCS.Lines.EndDate, .TerminationDate = pCS.Lines.TerminationDate}
        End Function

        Private Shared Sub WriteLine(ByVal pCS As SAPbobsCOM.ServiceContracts, ByVal pLine As structBackupLinkServiceContract_Line)
            If pCS.Lines.InternalSerialNum <> "" OrElse pCS.Lines.ItemGroup <> 0 Then pCS.Lines.Add()
            pCS.Lines.ItemCode = pLine.ItemCode
            pCS.Lines.InternalSerialNum = pLine.InternalSerialNum
            pCS.Lines.StartDate = pLine.StartDate
            pCS.Lines.EndDate = pLine.EndDate
            If pLine.TerminationDate.Year > 1900 Then pCS.Lines.TerminationDate = pLine.TerminationDate
        End Sub

        Private Shared Function Failed(ByVal pMessage As String) As Boolean
            LastErrorString = pMessage
            AddLog(pMessage, 1)
            Return False
        End Function

        ''' <summary>Detaches a contract from its equipment cards: its lines are kept aside (by
        ''' contract number) and it becomes an item-group contract on oItemGroupsDeLink, so that
        ''' its cards can be changed. A contract already detached stays as it is.</summary>
        Public Shared Function UnLinkServiceContract(ByVal pContractID As Object) As Boolean
            Dim key As String = CStr(pContractID)
            If colBackupLinkServiceContract.Contains(key) Then Return True
            Dim cs As SAPbobsCOM.ServiceContracts = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            If Not cs.GetByKey(CInt(pContractID)) Then Return Failed("Contrat " & key & " introuvable : " & oCompany.GetLastErrorDescription())
            Dim backup As New structBackupLinkServiceContract With {.ContractID = cs.ContractID, .ContractType = cs.ContractType, .ContractLines = New List(Of structBackupLinkServiceContract_Line)}
            If cs.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber Then
                For i As Integer = 0 To cs.Lines.Count - 1
                    cs.Lines.SetCurrentLine(i)
                    If cs.Lines.InternalSerialNum <> "" Then backup.ContractLines.Add(ReadLine(cs, cs.ContractID))
                Next
            End If
            For i As Integer = cs.Lines.Count - 1 To 1 Step -1
                cs.Lines.SetCurrentLine(i)
                cs.Lines.Delete()
            Next
            cs.Lines.SetCurrentLine(0)
            cs.Lines.ItemCode = ""
            cs.Lines.InternalSerialNum = ""
            cs.Lines.ManufacturerSerialNum = ""
            cs.Lines.ItemName = ""
            cs.Lines.ItemGroup = oItemGroupsDeLink
            cs.ContractType = SAPbobsCOM.BoContractTypes.ct_ItemGroup
            If cs.Update() <> 0 Then Return Failed("Délinkage du contrat " & key & " : " & oCompany.GetLastErrorDescription())
            colBackupLinkServiceContract.Add(backup, key)
            Return True
        End Function

        ''' <summary>Gives a contract back the type and lines UnLinkServiceContract kept aside.</summary>
        Public Shared Function ReLinkServiceContract(ByVal pContractID As Object) As Boolean
            Dim key As String = CStr(pContractID)
            If Not colBackupLinkServiceContract.Contains(key) Then Return Failed("Le contrat " & key & " n'est pas délinké")
            Dim backup As structBackupLinkServiceContract = colBackupLinkServiceContract(key)
            Dim cs As SAPbobsCOM.ServiceContracts = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            If Not cs.GetByKey(CInt(pContractID)) Then Return Failed("Contrat " & key & " introuvable : " & oCompany.GetLastErrorDescription())
            cs.ContractType = backup.ContractType
            If backup.ContractType = SAPbobsCOM.BoContractTypes.ct_SerialNumber Then
                cs.Lines.SetCurrentLine(0)
                cs.Lines.ItemGroup = 0
                For Each l As structBackupLinkServiceContract_Line In backup.ContractLines
                    WriteLine(cs, l)
                Next
            End If
            If cs.Update() <> 0 Then Return Failed("Relinkage du contrat " & key & " : " & oCompany.GetLastErrorDescription())
            colBackupLinkServiceContract.Remove(key)
            Return True
        End Function

        ''' <summary>Frees an equipment card: every contract that holds it is unlinked
        ''' (UnLinkServiceContract), and the lines of those contracts are kept aside by card number.</summary>
        Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
            Dim key As String = CStr(pInsID)
            If colBackupLinkCustomerEquipmentCard.Contains(key) Then Return Failed("La fiche d'équipement " & key & " est déjà délinkée")
            Dim backup As New structBackupLinkCustomerEquipmentCard With {.InsID = CInt(pInsID), .ContractLines = New List(Of structBackupLinkServiceContract_Line)}
            For Each r As Object() In oCompany.Engine.Select("SELECT DISTINCT ContractID FROM CTR1 WHERE InsID=@p0", CInt(pInsID)).Rows
                Dim cs As SAPbobsCOM.ServiceContracts = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
                If Not cs.GetByKey(Convert.ToInt32(r(0))) Then Return Failed("Contrat " & r(0).ToString() & " introuvable : " & oCompany.GetLastErrorDescription())
                For i As Integer = 0 To cs.Lines.Count - 1
                    cs.Lines.SetCurrentLine(i)
                    If cs.Lines.InternalSerialNum <> "" Then backup.ContractLines.Add(ReadLine(cs, cs.ContractID))
                Next
                If Not colBackupLinkServiceContract.Contains(CStr(r(0))) AndAlso Not UnLinkServiceContract(r(0)) Then Return False
            Next
            colBackupLinkCustomerEquipmentCard.Add(backup, key)
            Return True
        End Function

        ''' <summary>Links back the contracts that UnLinkCustomerEquipmentCard unlinked and that are
        ''' still unlinked.</summary>
        Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
            Dim key As String = CStr(pInsID)
            If Not colBackupLinkCustomerEquipmentCard.Contains(key) Then Return Failed("La fiche d'équipement " & key & " n'est pas délinkée")
            Dim backup As structBackupLinkCustomerEquipmentCard = colBackupLinkCustomerEquipmentCard(key)
            For Each l As structBackupLinkServiceContract_Line In backup.ContractLines
                If colBackupLinkServiceContract.Contains(CStr(l.ContractID)) AndAlso Not ReLinkServiceContract(l.ContractID) Then Return False
            Next
            colBackupLinkCustomerEquipmentCard.Remove(key)
            Return True
        End Function

        ''' <summary>Gives a new contract the header of another: dates, template, service type,
        ''' status, owner, remarks, description and the user fields that hold a value. Its customer,
        ''' type and lines are the caller's to set.</summary>
        Public Shared Sub CopyInfosOfCS(ByVal pSource As SAPbobsCOM.ServiceContracts, ByVal pTarget As SAPbobsCOM.ServiceContracts)
            pTarget.StartDate = pSource.StartDate
            pTarget.EndDate = pSource.EndDate
            If pSource.TerminationDate.Year > 1900 Then pTarget.TerminationDate = pSource.TerminationDate
            pTarget.ContractTemplate = pSource.ContractTemplate
            pTarget.ServiceType = pSource.ServiceType
            pTarget.Status = pSource.Status
            pTarget.Owner = pSource.Owner
            pTarget.Remarks = pSource.Remarks
            pTarget.Description = pSource.Description
            For i As Integer = 0 To pSource.UserFields.Fields.Count - 1
                Dim v As Object = pSource.UserFields.Fields.Item(i).Value
                If Not (TypeOf v Is String AndAlso CStr(v) = "") AndAlso Not (IsNumeric(v) AndAlso CDbl(v) = 0) Then pTarget.UserFields.Fields.Item(pSource.UserFields.Fields.Item(i).Name).Value = v
            Next
        End Sub

        ''' <summary>A new, unsaved contract with the header of another (CopyInfosOfCS).</summary>
        Public Shared Function CopyServiceContracts(ByVal pSource As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts
            Dim copy As SAPbobsCOM.ServiceContracts = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts)
            CopyInfosOfCS(pSource, copy)
            Return copy
        End Function

        ''' <summary>An open copy (in pSeries) of a model quotation, closed or open: the callers that
        ''' keep an open one test its status first; the original is left as it is. Returns the copy's
        ''' DocEntry, "" on failure.</summary>
        Public Shared Function DuplicateClosedQuotations_ByDocEntry(ByVal pDocEntry As Object, ByVal pSeries As Object, ByVal pCopyUserFields As Boolean) As String
            Dim q As SAPbobsCOM.Documents = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            If Not q.GetByKey(CInt(pDocEntry)) Then Return FailedText("Devis " & CStr(pDocEntry) & " introuvable")
            Dim copy As SAPbobsCOM.Documents = CopyOf(q, CInt(pSeries))
            If Not pCopyUserFields Then
                For i As Integer = 0 To copy.UserFields.Fields.Count - 1
                    copy.UserFields.Fields.Item(i).SetNullValue()
                Next
            End If
            If copy.Add() <> 0 Then Return FailedText("Duplication du devis " & CStr(pDocEntry) & " : " & oCompany.GetLastErrorDescription())
            Return oCompany.GetNewObjectKey()
        End Function

        ''' <summary>Gives a model quotation another customer, ship-to address and user field values:
        ''' in place while it is open and keeps its customer, else in a copy (in pSeries) that keeps
        ''' the user fields when pCopyUserFields; the caller closes the one it replaces. pDuplicate
        ''' asks for the copy in any case. Returns the DocEntry of the quotation that holds the new
        ''' values, "" on failure.</summary>
        Public Shared Function QuotationSuperUpdate_ByDocEntry(ByVal pDocEntry As Object, ByVal pCardCode As Object, ByVal pUpdateCard As Boolean, ByVal pUpdateShipTo As Boolean, ByVal pShipToCode As Object, ByVal pUDFName As String, ByVal pUDFValue As Object, ByVal pSeries As Integer, ByVal pCopyUserFields As Boolean, ByVal pDuplicate As Boolean, ByVal pUDFName2 As String, ByVal pUDFValue2 As Object) As String
            Dim q As SAPbobsCOM.Documents = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            If Not q.GetByKey(CInt(pDocEntry)) Then Return FailedText("Devis " & CStr(pDocEntry) & " introuvable")
            Dim target As SAPbobsCOM.Documents = q
            If pDuplicate OrElse q.DocumentStatus = SAPbobsCOM.BoStatus.bost_Close OrElse (pUpdateCard AndAlso CStr(pCardCode) <> q.CardCode) Then
                target = CopyOf(q, pSeries)
                If Not pCopyUserFields Then
                    For i As Integer = 0 To target.UserFields.Fields.Count - 1
                        target.UserFields.Fields.Item(i).SetNullValue()
                    Next
                End If
            End If
            If pUpdateCard Then target.CardCode = CStr(pCardCode)
            If pUpdateShipTo Then target.ShipToCode = CStr(pShipToCode)
            If pUDFName <> "" Then target.UserFields.Fields.Item(pUDFName).Value = pUDFValue
            If pUDFName2 <> "" Then target.UserFields.Fields.Item(pUDFName2).Value = pUDFValue2
            If target Is q Then
                If q.Update() <> 0 Then Return FailedText("Mise à jour du devis " & CStr(pDocEntry) & " : " & oCompany.GetLastErrorDescription())
                Return CStr(pDocEntry)
            End If
            If target.Add() <> 0 Then Return FailedText("Duplication du devis " & CStr(pDocEntry) & " : " & oCompany.GetLastErrorDescription())
            Return oCompany.GetNewObjectKey()
        End Function

        ' A new quotation holding the header, user fields and lines of another.
        Private Shared Function CopyOf(ByVal pQuotation As SAPbobsCOM.Documents, ByVal pSeries As Integer) As SAPbobsCOM.Documents
            Dim copy As SAPbobsCOM.Documents = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
            copy.Browser.ReadXml(pQuotation.GetAsXML(), 0)
            If pSeries > 0 Then copy.Series = pSeries
            Return copy
        End Function

        Private Shared Function FailedText(ByVal pMessage As String) As String
            Failed(pMessage)
            Return ""
        End Function

    End Class

    ''' <summary>The maker's selection dialog: a client form listing a query's rows; OK raises
    ''' SelectCompleted with the KeyColumn values of the chosen rows.</summary>
    Public Class frmSelect
        Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)
        Public KeyColumn As String = ""
        Public title As String = ""
        Private ReadOnly ParentFormUID As String
        Private ReadOnly Multiple As Boolean
        Private ReadOnly FormUID As String
        Private Shared ReadOnly Opened As New Dictionary(Of String, frmSelect)
        Private Shared Count As Integer

        Public Sub New(ByVal pParentFormUID As String, ByVal pMultiple As Boolean, ByVal pSuffix As String)
            ParentFormUID = pParentFormUID
            Multiple = pMultiple
            FormUID = "MG2S_Select" & pSuffix & Count.ToString()
            Count += 1
        End Sub

        ''' <summary>Opens the dialog on the query's rows.</summary>
        Public WriteOnly Property SQL_Select(ByVal pShow As Boolean, ByVal pParams As Object) As String
            Set(value As String)
                SBOTools.oApplication.LoadBatchActions("<Application><forms><action type=""add""><form FormType=""MG2S_Select"" type=""0"" uid=""" & FormUID & """ title=""" & Security.SecurityElement.Escape(title) & """ width=""420"" height=""320"">" &
                    "<datasources><DataTables><DataTable Uid=""dtSel"" /></DataTables></datasources><items><action type=""add"">" &
                    "<item uid=""gSelect"" type=""128"" left=""5"" top=""5"" width=""400"" height=""250""><specific DataTable=""dtSel"" SelectionMode=""" & If(Multiple, "2", "1") & """ /></item>" &
                    "<item uid=""bOK"" type=""4"" left=""5"" top=""265"" width=""80"" height=""19""><specific caption=""OK"" /></item>" &
                    "<item uid=""2"" type=""4"" left=""95"" top=""265"" width=""80"" height=""19""><specific caption=""Annuler"" /></item>" &
                    "</action></items></form></action></forms></Application>")
                Dim f As SAPbouiCOM.Form = SBOTools.oApplication.Forms.Item(FormUID)
                f.DataSources.DataTables.Item("dtSel").ExecuteQuery(value)
                f.Visible = pShow
                Opened(FormUID) = Me
            End Set
        End Property

        ''' <summary>The add-on hands on every item event; OK on a dialog ends it.</summary>
        Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
            If pEvent.BeforeAction OrElse pEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED OrElse pEvent.ItemUID <> "bOK" OrElse Not Opened.ContainsKey(pFormUID) Then Return
            Dim dialog As frmSelect = Opened(pFormUID)
            Dim f As SAPbouiCOM.Form = SBOTools.oApplication.Forms.Item(pFormUID)
            Dim grid As SAPbouiCOM.Grid = f.Items.Item("gSelect").Specific
            Dim chosen As New Collection
            For i As Integer = 0 To grid.Rows.SelectedRows.Count - 1
                chosen.Add(Convert.ToString(grid.DataTable.GetValue(dialog.KeyColumn, grid.GetDataTableRowIndex(grid.Rows.SelectedRows.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder))), Globalization.CultureInfo.InvariantCulture))
            Next
            Opened.Remove(pFormUID)
            f.Close()
            dialog.Complete(chosen)
        End Sub

        Private Sub Complete(ByVal pChosen As Collection)
            RaiseEvent SelectCompleted(ParentFormUID, pChosen)
        End Sub
    End Class

    ''' <summary>Stand-in for the maker's licensing library: its form's events.</summary>
    Public Class LicenseLib
        Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        End Sub
    End Class

End Namespace

Namespace MG2S_WordLibrary

    ''' <summary>The maker's merge of company data into a word-processor document. A field is
    ''' &lt;TABLE.Column&gt;, filled from the first row of that table of the DataSet; a block
    ''' &lt;FOREACH:TABLE&gt; ... &lt;/FOREACH&gt; is written once for each row of the table, its
    ''' &lt;TABLE.Column&gt; fields taken from that row. From a recordset a field is &lt;Column&gt;.
    ''' A field without data is left empty.</summary>
    Public Class MG2S_WordLibrary
        Private Shared ReadOnly Block As New Text.RegularExpressions.Regex("<FOREACH:(\w+)>(.*?)</FOREACH>", Text.RegularExpressions.RegexOptions.Singleline)
        Private Shared ReadOnly TableField As New Text.RegularExpressions.Regex("<(\w+)\.(\w+)>")
        Private Shared ReadOnly PlainField As New Text.RegularExpressions.Regex("<(\w+)>")

        Public Shared Sub FusionWord(ByVal pDocument As Microsoft.Office.Interop.Word.Document, ByVal pData As System.Data.DataSet)
            Dim text As String = Block.Replace(pDocument.Content.Text,
                Function(b)
                    Dim table As System.Data.DataTable = If(pData.Tables.Contains(b.Groups(1).Value), pData.Tables(b.Groups(1).Value), Nothing)
                    Dim rows As New Text.StringBuilder
                    If table IsNot Nothing Then
                        For Each row As System.Data.DataRow In table.Rows
                            rows.Append(TableField.Replace(b.Groups(2).Value, Function(f) If(String.Equals(f.Groups(1).Value, table.TableName, StringComparison.OrdinalIgnoreCase), ValueOf(row, f.Groups(2).Value), f.Value)))
                        Next
                    End If
                    Return rows.ToString()
                End Function)
            text = TableField.Replace(text,
                Function(f)
                    If Not pData.Tables.Contains(f.Groups(1).Value) OrElse pData.Tables(f.Groups(1).Value).Rows.Count = 0 Then Return ""
                    Return ValueOf(pData.Tables(f.Groups(1).Value).Rows(0), f.Groups(2).Value)
                End Function)
            pDocument.Content.Text = text
        End Sub

        Public Shared Sub FusionWord(ByVal pDocument As Microsoft.Office.Interop.Word.Document, ByVal pData As SAPbobsCOM.Recordset)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To pData.Fields.Count - 1
                If Not values.ContainsKey(pData.Fields.Item(i).Name) Then values(pData.Fields.Item(i).Name) = pData.Fields.Item(i).Value
            Next
            pDocument.Content.Text = PlainField.Replace(pDocument.Content.Text, Function(f) If(values.ContainsKey(f.Groups(1).Value), Format(values(f.Groups(1).Value)), ""))
        End Sub

        Private Shared Function ValueOf(ByVal pRow As System.Data.DataRow, ByVal pColumn As String) As String
            Return If(pRow.Table.Columns.Contains(pColumn), Format(pRow(pColumn)), "")
        End Function

        Private Shared Function Format(ByVal pValue As Object) As String
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
            If TypeOf pValue Is Date Then Return If(CDate(pValue).Year <= 1899, "", CDate(pValue).ToString("dd/MM/yyyy"))
            Return Convert.ToString(pValue, Globalization.CultureInfo.CurrentCulture)
        End Function
    End Class

End Namespace

Namespace IXVINOR_Waiter

    ''' <summary>A small "please wait" window.</summary>
    Public Class frmWaiter
        Inherits System.Windows.Forms.Form
        Friend ReadOnly Message As New System.Windows.Forms.Label With {.Dock = System.Windows.Forms.DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleCenter}

        Public Sub New()
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            ShowInTaskbar = False
            TopMost = True
            Size = New System.Drawing.Size(320, 90)
            Controls.Add(Message)
        End Sub
    End Class

    ''' <summary>Shows the wait window with a message until Close.</summary>
    Public Class clsWaiter
        Private Window As frmWaiter

        Public Sub Show(ByVal pMessage As String, Optional ByVal pPosition As String = "CC")
            If Window Is Nothing OrElse Window.IsDisposed Then Window = New frmWaiter
            Window.Message.Text = pMessage
            Window.Text = pMessage
            Window.Show()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        Public Sub Close()
            If Window IsNot Nothing AndAlso Not Window.IsDisposed Then Window.Close()
            Window = Nothing
        End Sub
    End Class

End Namespace
