' Stand-in for the maker's client/data helper library (MG2S_SBOClass): the links between service
' contracts and equipment cards, and the copies of contracts and quotations.
Namespace MG2S_SBOClass

    Partial Public Class SBOTools

        Public Shared Function UnLinkServiceContract(ByVal pContractID As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReLinkServiceContract(ByVal pContractID As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function UnLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Function ReLinkCustomerEquipmentCard(ByVal pInsID As Object) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Shared Sub CopyInfosOfCS(ByVal pSource As SAPbobsCOM.ServiceContracts, ByVal pTarget As SAPbobsCOM.ServiceContracts)
            Throw New NotImplementedException()
        End Sub

        Public Function CopyServiceContracts(ByVal pSource As SAPbobsCOM.ServiceContracts) As SAPbobsCOM.ServiceContracts
            Throw New NotImplementedException()
        End Function

        Public Shared Function DuplicateClosedQuotations_ByDocEntry(ByVal pDocEntry As Object, ByVal pSeries As Object, ByVal pClose As Boolean) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Function QuotationSuperUpdate_ByDocEntry(ByVal pDocEntry As Object, ByVal pCardCode As Object, ByVal pUpdateCard As Boolean, ByVal pUpdateShipTo As Boolean, ByVal pShipToCode As Object, ByVal pUDFName As String, ByVal pUDFValue As Object, ByVal pSeries As Integer, ByVal pCloseOld As Boolean, ByVal pX As Boolean, ByVal pS1 As String, ByVal pS2 As Object) As String
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>The maker's selection dialog: a client form listing a query's rows.</summary>
    Public Class frmSelect
        Public Event SelectCompleted(ByVal ParentFormUid As String, ByVal Colselected As Collection)
        Public KeyColumn As String = ""
        Public title As String = ""

        Public Sub New(ByVal pParentFormUID As String, ByVal pMultiple As Boolean, ByVal pSuffix As String)
            Throw New NotImplementedException()
        End Sub

        Public WriteOnly Property SQL_Select(ByVal pShow As Boolean, ByVal pParams As Object) As String
            Set(value As String)
                Throw New NotImplementedException()
            End Set
        End Property

        Public Shared Sub ItemEvents(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        End Sub
    End Class

    ''' <summary>Stand-in for the maker's licensing library: its form's events.</summary>
    Public Class LicenseLib
        Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        End Sub
    End Class

End Namespace

Namespace MG2S_WordLibrary

    ''' <summary>The maker's merge of company data into a word-processor document.</summary>
    Public Class MG2S_WordLibrary
        Public Shared Sub FusionWord(ByVal pDocument As Microsoft.Office.Interop.Word.Document, ByVal pData As System.Data.DataSet)
            Throw New NotImplementedException()
        End Sub

        Public Shared Sub FusionWord(ByVal pDocument As Microsoft.Office.Interop.Word.Document, ByVal pData As SAPbobsCOM.Recordset)
            Throw New NotImplementedException()
        End Sub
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
