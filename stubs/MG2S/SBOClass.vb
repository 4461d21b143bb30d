' Stand-in for the maker's client/data helper library (MG2S_SBOClass): status bar, form values,
' transactions, log, form settings, saved queries, prices, series, and the links between service
' contracts and equipment cards. Written from the add-on's calls, on the UI and data APIs.
Imports System.Globalization
Imports System.Xml

Namespace MG2S_SBOClass

    Public Module clsTools
        Public Enum enSeverity
            ERR_ = 1
            WARN_ = 2
            INFO = 3
            TRACE = 5
            DEBUG = 6
        End Enum
    End Module

    Public Class SBOTools

        ''' <summary>The client and company the add-on is connected to (set once at start).</summary>
        Public Shared oApplication As SAPbouiCOM.Application
        Public Shared oCompany As SAPbobsCOM.Company

        Public Shared LastErrorString As String = ""
        Public Shared LastErrorSource As String = ""
        Public Shared LastErrorNum As Integer
        ''' <summary>Item group of the line a contract keeps while its cards are unlinked.</summary>
        Public Shared oItemGroupsDeLink As Integer
        Public Shared colBackupLinkServiceContract As New Collection
        Public Shared colBackupLinkCustomerEquipmentCard As New Collection
        ''' <summary>Log levels above this one are not written.</summary>
        Public Shared LogLevelMax As Integer = 6
        Public Shared LogFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NorneFen.log")

        Public ReadOnly l_DEBUG As Integer = 6
        Public ReadOnly l_Warning As Integer = 2

        Public Class MenuStrings
        End Class
        Public Class FormStrings
        End Class

        Public Shared Sub Init(ByVal pApplication As SAPbouiCOM.Application, ByVal pCompany As SAPbobsCOM.Company)
            oApplication = pApplication
            oCompany = pCompany
        End Sub

#Region "Log and status bar"
        ''' <summary>Writes one line to the log: time, level, message.</summary>
        Public Shared Sub AddLog(ByVal pMessage As Object, Optional ByVal pLevel As Object = 3)
            Dim level As Integer = CInt(pLevel)
            If level > LogLevelMax Then Return
            Try
                System.IO.File.AppendAllText(LogFile, Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & " [" & level & "] " & Convert.ToString(pMessage) & Environment.NewLine)
            Catch
            End Try
        End Sub

        Public Shared Sub SetStatusBarMessage(ByVal pText As Object, Optional ByVal pTime As Object = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pIsError As Object = True)
            Dim isError As Boolean
            If TypeOf pIsError Is SAPbouiCOM.BoStatusBarMessageType Then
                isError = CType(pIsError, SAPbouiCOM.BoStatusBarMessageType) = SAPbouiCOM.BoStatusBarMessageType.smt_Error
            Else
                isError = CBool(pIsError)
            End If
            AddLog(pText, If(isError, 1, 3))
            oApplication.SetStatusBarMessage(Convert.ToString(pText), CType(Math.Max(0, Math.Min(2, CInt(pTime))), SAPbouiCOM.BoMessageTime), isError)
        End Sub

        Public Shared Sub StatusBarSetText(ByVal pText As Object, Optional ByVal pTime As Object = SAPbouiCOM.BoMessageTime.bmt_Short, Optional ByVal pType As Object = SAPbouiCOM.BoStatusBarMessageType.smt_None)
            Dim type As Integer = CInt(pType)
            If type < 0 OrElse type > 3 Then type = 0
            AddLog(pText, If(type = SAPbouiCOM.BoStatusBarMessageType.smt_Error, 1, 3))
            oApplication.StatusBar.SetText(Convert.ToString(pText), CType(Math.Max(0, Math.Min(2, CInt(pTime))), SAPbouiCOM.BoMessageTime), CType(type, SAPbouiCOM.BoStatusBarMessageType))
        End Sub

        ''' <summary>A message box with its title, OK only.</summary>
        Public Shared Sub SetMessageBox(ByVal pText As String, ByVal pTitle As String)
            oApplication.MessageBox(pTitle & " : " & pText)
        End Sub
#End Region

#Region "Form values"
        Private Shared Function Form(ByVal pFormUID As String) As SAPbouiCOM.Form
            Return oApplication.Forms.Item(pFormUID)
        End Function

        Public Shared Function GetValEditText(ByVal pFormUID As String, ByVal pItemUID As String) As String
            Return CType(Form(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.EditText).Value
        End Function

        Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pValue As Object, Optional ByVal pNoError As Boolean = False)
            Try
                CType(Form(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.EditText).Value = Convert.ToString(pValue)
            Catch ex As Exception
                If Not pNoError Then Throw
            End Try
        End Sub

        ''' <summary>Writes a cell of a matrix (rows from 1).</summary>
        Public Shared Sub SetValEditText(ByVal pFormUID As String, ByVal pMatrixUID As Object, ByVal pColUID As String, ByVal pRow As Object, ByVal pValue As Object, Optional ByVal pNoError As Boolean = False, Optional ByVal pOffset As Integer = 0)
            Try
                Dim m As SAPbouiCOM.Matrix = Form(pFormUID).Items.Item(CStr(pMatrixUID)).Specific
                CType(m.Columns.Item(pColUID).Cells.Item(CInt(pRow) + pOffset).Specific, SAPbouiCOM.EditText).Value = Convert.ToString(pValue)
            Catch ex As Exception
                If Not pNoError Then Throw
            End Try
        End Sub

        Public Shared Function GetValDataSource(ByVal pFormUID As String, ByVal pUID As String, Optional ByVal pValueEx As Boolean = True) As String
            Dim uds As SAPbouiCOM.UserDataSource = Form(pFormUID).DataSources.UserDataSources.Item(pUID)
            Return If(pValueEx, uds.ValueEx, uds.Value)
        End Function

        Public Shared Sub SetValDataSource(ByVal pFormUID As String, ByVal pUID As String, ByVal pValue As Object, Optional ByVal pValueEx As Boolean = True)
            Dim uds As SAPbouiCOM.UserDataSource = Form(pFormUID).DataSources.UserDataSources.Item(pUID)
            Dim v As String = If(TypeOf pValue Is Date, CDate(pValue).ToString("yyyyMMdd", CultureInfo.InvariantCulture), Convert.ToString(pValue, CultureInfo.InvariantCulture))
            If pValueEx Then uds.ValueEx = v Else uds.Value = v
        End Sub

        Public Shared Function GetValComboBox(ByVal pFormUID As String, ByVal pItemUID As String) As String
            Dim c As SAPbouiCOM.ComboBox = Form(pFormUID).Items.Item(pItemUID).Specific
            If c.Selected Is Nothing Then Return ""
            Return c.Selected.Value
        End Function

        Public Shared Function GetValCheckBox(ByVal pFormUID As String, ByVal pItemUID As String) As Boolean
            Return CType(Form(pFormUID).Items.Item(pItemUID).Specific, SAPbouiCOM.CheckBox).Checked
        End Function

        Public Shared Sub ClearComboBox(ByVal pCombo As Object)
            Dim c As SAPbouiCOM.ComboBox = pCombo
            For i As Integer = c.ValidValues.Count - 1 To 0 Step -1
                c.ValidValues.Remove(i, SAPbouiCOM.BoSearchKey.psk_Index)
            Next
        End Sub

        ''' <summary>Selects the row the event's click is on, alone.</summary>
        ''' <summary>Selects the pressed row alone, or with Ctrl adds it to the selection or takes it out.</summary>
        Public Shared Sub SelectGridRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
            If pEvent.Row < 0 Then Return
            If pEvent.Modifiers <> SAPbouiCOM.BoModifiersEnum.mt_CTRL Then
                pGrid.Rows.SelectedRows.Clear()
            ElseIf pGrid.Rows.IsSelected(pEvent.Row) Then
                pGrid.Rows.SelectedRows.Remove(pEvent.Row)
                Return
            End If
            pGrid.Rows.SelectedRows.Add(pEvent.Row)
        End Sub

        Public Shared Function DBSourceExists(ByVal pFormUID As String, ByVal pTableName As String) As Boolean
            Dim ds As SAPbouiCOM.DBDataSources = Form(pFormUID).DataSources.DBDataSources
            For i As Integer = 0 To ds.Count - 1
                If String.Equals(ds.Item(i).TableName, pTableName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
            For i As Integer = 0 To oApplication.Forms.Count - 1
                If oApplication.Forms.Item(i).UniqueID = pFormUID Then Return True
            Next
            Return False
        End Function

        Public Function FormTypeExists(ByVal pFormType As String) As Boolean
            Return GetLastFormByType(pFormType) IsNot Nothing
        End Function

        Public Function GetLastFormByType(ByVal pFormType As String) As SAPbouiCOM.Form
            For i As Integer = oApplication.Forms.Count - 1 To 0 Step -1
                If oApplication.Forms.Item(i).TypeEx = pFormType Then Return oApplication.Forms.Item(i)
            Next
            Return Nothing
        End Function

        ''' <summary>Waits up to pSeconds for a form of the type to be the active one.</summary>
        Public Shared Function WaitForm(ByVal pFormType As String, ByVal pActive As Boolean, ByVal pSeconds As Integer) As Boolean
            Dim limit As Date = Now.AddSeconds(pSeconds)
            Do
                Try
                    If oApplication.Forms.ActiveForm.TypeEx = pFormType Then Return True
                Catch
                End Try
                If Now > limit Then Return False
                System.Windows.Forms.Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
        End Function

        Public Shared Function SBOStr(ByVal pValue As Double) As String
            Return pValue.ToString("0.######", CultureInfo.InvariantCulture)
        End Function

        Public Function SBOVal(ByVal pValue As Object) As Double
            Return MG2S_ClassLib.Objets.xVal(pValue)
        End Function

        ''' <summary>A date as a form's date fields take it (yyyyMMdd).</summary>
        Public Function Date2Str(ByVal pDate As Date) As String
            Return pDate.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A date read from a form: yyyyMMdd or as shown (dd/MM/yyyy); none when empty.</summary>
        Public Shared Function DStr2Date(ByVal pValue As Object) As Date
            If TypeOf pValue Is Date Then Return CDate(pValue)
            Dim s As String = Convert.ToString(pValue).Trim()
            If s = "" Then Return Nothing
            Dim d As Date
            If Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParseExact(s, New String() {"dd/MM/yyyy", "ddMMyyyy", "dd.MM.yy", "dd.MM.yyyy"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            Return CDate(s)
        End Function
#End Region

#Region "Transactions and queries"
        Public Shared ReadOnly Property InTransaction As Boolean
            Get
                Return oCompany.InTransaction
            End Get
        End Property

        Public Shared Sub StartTransaction(Optional ByVal pSource As String = "")
            LastErrorSource = pSource
            oCompany.StartTransaction()
        End Sub

        ''' <summary>Commits or rolls back the open transaction, if any, and logs the message given.</summary>
        Public Shared Sub EndTransaction(Optional ByVal pOption As SAPbobsCOM.BoWfTransOpt = SAPbobsCOM.BoWfTransOpt.wf_Commit, Optional ByVal pLog As Boolean = False, Optional ByVal pLevel As Object = 3, Optional ByVal pShowMessage As Object = False, Optional ByVal pMessage As String = "")
            If Not oCompany.InTransaction Then Return
            oCompany.EndTransaction(pOption)
            If pLog AndAlso pOption = SAPbobsCOM.BoWfTransOpt.wf_RollBack Then AddLog(pMessage, pLevel)
            If TypeOf pShowMessage Is Boolean AndAlso CBool(pShowMessage) AndAlso pMessage <> "" Then SetStatusBarMessage(pMessage, SAPbouiCOM.BoMessageTime.bmt_Short, pOption = SAPbobsCOM.BoWfTransOpt.wf_RollBack)
        End Sub

        ''' <summary>The first column of the query's first row, as text ("" when there is none; a
        ''' date as the user's culture writes it).</summary>
        Public Shared Function GetSelect(ByVal pSQL As Object) As String
            Dim rs As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery(CStr(pSQL))
            If rs.EoF Then Return ""
            Dim v As Object = rs.Fields.Item(0).Value
            If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
            Return Convert.ToString(v)
        End Function

        ''' <summary>Whether the user field exists on the table (in the fields' metadata).</summary>
        Public Function UDFExists(ByVal pTableName As String, ByVal pFieldName As String) As Boolean
            Return oCompany.Engine.Scalar("SELECT 1 FROM CUFD WHERE TableID=@p0 AND AliasID=@p1", pTableName, pFieldName) IsNot Nothing
        End Function
#End Region

        Public Class DI
            ''' <summary>Hands out business objects of the company and releases them together.</summary>
            Public Class BusinessObjectManager
                Implements IDisposable
                Private ReadOnly Objects As New List(Of Object)

                Public Sub New(ByVal pCompany As SAPbobsCOM.Company)
                End Sub

                Public Function GetBusinessObject(ByVal pType As SAPbobsCOM.BoObjectTypes) As Object
                    Dim o As Object = oCompany.GetBusinessObject(pType)
                    Objects.Add(o)
                    Return o
                End Function

                Public Sub Dispose() Implements IDisposable.Dispose
                    Objects.Clear()
                End Sub
            End Class
        End Class

        Public Class UI
            Public Class ComboBox
                ''' <summary>Fills a form's combo box from a query: first column the value, second the description.</summary>
                ''' <summary>Adds the rows of a query (value, description) to a combo box; with
                ''' pSingleColumn, one column gives both.</summary>
                Public Shared Sub LoadValidValuesByXML(ByVal pFormUID As String, ByVal pItemUID As String, ByVal pSQL As String, Optional ByVal pSingleColumn As Boolean = False)
                    LoadValidValuesByInLine(oApplication.Forms.Item(pFormUID).Items.Item(pItemUID).Specific, pSQL, pSingleColumn)
                End Sub

                Public Shared Sub LoadValidValuesByInLine(ByVal pCombo As Object, ByVal pSQL As Object, Optional ByVal pSingleColumn As Boolean = False)
                    Dim c As SAPbouiCOM.ComboBox = pCombo
                    Dim rs As SAPbobsCOM.Recordset = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                    rs.DoQuery(CStr(pSQL))
                    While Not rs.EoF
                        Dim value As String = Convert.ToString(rs.Fields.Item(0).Value)
                        Dim description As String = If(pSingleColumn OrElse rs.Fields.Count < 2, value, Convert.ToString(rs.Fields.Item(1).Value))
                        Dim exists As Boolean = False
                        For i As Integer = 0 To c.ValidValues.Count - 1
                            If c.ValidValues.Item(i).Value = value Then exists = True
                        Next
                        If Not exists Then c.ValidValues.Add(value, description)
                        rs.MoveNext()
                    End While
                End Sub
            End Class
        End Class

    End Class

End Namespace
