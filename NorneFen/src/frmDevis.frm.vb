' Tracks quotation windows opened from code so that none can be closed until the user has saved a
' change to it. The two open functions find the quotation's DocEntry, open the standard quotation
' window through the private constructor, add the instance to the shared colFormsDevis list and
' start the shared timer. The form-data handler sets _Updated when this window saves this
' document, and the item handler uses that flag to refuse the close. Every 5 seconds the timer
' drops updated instances from the list and stops once none are left. CloseDevis closes a
' quotation document directly, without opening a window.
Imports MG2S_SBOClass
Imports MG2S_ClassLib
Imports MG2S_ClassLib.MG

Imports SAPbobsCOM
Imports SAPbouiCOM


Public Class frmDevis

    ''' <summary>
    ''' Instances still waiting for a save. timer_Tick replaces this collection rather than removing
    ''' items from it.
    ''' </summary>
    Public Shared colFormsDevis As Collection = New Collection
    ''' <summary>
    ''' Unique ID of the window opened by the constructor; the event handlers ignore events from any
    ''' other window.
    ''' </summary>
    Private FormUID As String
    Public ReadOnly Property Updated As Boolean
        Get
            Return _Updated
        End Get
    End Property

    Private _Updated As Boolean = False
    Private DocEntry As String

    ''' <summary>
    ''' Maps a quotation number to its DocEntry through OQUT and opens that quotation. It returns
    ''' Nothing when no row matches, or when DocNum is not numeric, because CLng throws and the
    ''' Catch handles it.
    ''' </summary>
    Public Shared Function OpenDevisUpdateByDocNum(DocNum As String, Optional titre As String = "") As frmDevis
        Try

            Dim rs As SAPbobsCOM.Recordset
            rs = sboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            rs.DoQuery("select docentry from OQUT where docnum=" & CLng(DocNum))

            If Not rs.EoF Then
                Return OpenDevisUpdateByDocEntry(rs.Fields.Item("DocEntry").Value, titre)
            End If

            Return Nothing

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", 5, True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The timer is only given its 5000 ms interval and started when it is idle, so opening a
    ''' second window does not reset a tick already in progress. Because the constructor catches its
    ''' own errors, the instance is still added to the list if opening the window fails.
    ''' </summary>
    Public Shared Function OpenDevisUpdateByDocEntry(DocEntry As String, Optional titre As String = "") As frmDevis
        Dim frm As frmDevis = Nothing
        Try
            frm = New frmDevis(DocEntry, titre)
            colFormsDevis.Add(frm)
            If Not timer.Enabled Then
                timer.Interval = 5000
                timer.Start()
            End If

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try

        Return frm

    End Function


    ''' <summary>
    ''' With the default pDocEntry of -1, the entry is found from DocNum, the contract and the card
    ''' code; then pContractID must convert with CInt. An entry of zero or less, an unknown key or
    ''' an already closed document does nothing. If Close fails, the exception skips the reset of
    ''' DevisClosing.
    ''' </summary>
    Public Shared Sub CloseDevis(DocNum As String, pContractID As String, Optional pCardCode As String = "", Optional pDocEntry As Integer = -1)
        Dim oDoc As SAPbobsCOM.Documents = sboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        Dim rs As SAPbobsCOM.Recordset = sboComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        Dim DocEntry As Integer = pDocEntry
        If DocEntry < 0 Then
            DocEntry = GetDocEntryDevisModele(DocNum, CInt(pContractID), pCardCode)
        End If
        If DocEntry > 0 Then
            If oDoc.GetByKey(DocEntry) Then
                If oDoc.DocumentStatus <> SAPbobsCOM.BoStatus.bost_Close Then
                    If oDoc.Close <> 0 Then Throw New Exception(sboComp.GetLastErrorDescription)
                End If
            End If
        End If

        DevisClosing = False
    End Sub

    Public Shared DevisClosing As Boolean = False

    Private Sub New(DocEntry As String, Optional titre As String = "")

        Try
            Me.DocEntry = DocEntry
            SBOTools.AddLog("NorneFen : Ouverture du devis DocEntry=" & DocEntry, 4)
            ' Opens the quotation window in update mode on this DocEntry and keeps its UID for the
            ' event filters.
            FormUID = sboapp.OpenForm(SAPbouiCOM.BoFormObjectEnum.fo_Quotation, "", DocEntry).UniqueID
            If titre <> "" Then
                SBOForms.Item(FormUID).Title = "Devis Modèle " & titre
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("Ouverture du devis " & DocEntry & " : " & ex.Message, 5, True)
        End Try
    End Sub

    Public Sub frmDevis_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.InnerXml = BusinessObjectInfo.ObjectKey

            ' Only the save (update) of this quotation form (type 149), on this window and this
            ' DocEntry, marks it updated; DocEntry is compared as text with the key in the event's
            ' XML.
            If BusinessObjectInfo.FormTypeEx = "149" AndAlso BusinessObjectInfo.FormUID = FormUID AndAlso xmlDoc.SelectSingleNode("//DocumentParams//DocEntry").InnerText = DocEntry AndAlso BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE Then
                _Updated = True
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : sboappDevis_FormDataEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub

    Public Sub frmDevis_ItemEvent(pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pFormUID = FormUID Then
                ' Cancelling BubbleEvent in the before-action phase stops the window from closing
                ' until _Updated is set.
                If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE And pEvent.BeforeAction Then
                    If Not _Updated Then
                        sboapp.MessageBox("Vous devez modifier le devis avant de fermer la fenêtre")
                        BubbleEvent = False
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : sboappDevis_ItemEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub
    Private Shared WithEvents timer As New System.Windows.Forms.Timer

    Private Shared Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        Dim newCol As Collection

        Try
            newCol = New Collection
            ' The timer is disabled while the list is rebuilt. If an error occurs, it stays off,
            ' as the message says.
            timer.Enabled = False
            For Each fd As frmDevis In colFormsDevis
                If Not fd._Updated Then
                    newCol.Add(fd)
                End If
            Next
            ' For example, with three tracked windows of which one was saved, two are kept and the
            ' timer is restarted. With none left, it stays stopped until the next open.
            colFormsDevis = newCol
            If colFormsDevis.Count > 0 Then
                timer.Enabled = True
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : Une erreur s'est produite dans l'évènement Tick du Timer associé au devis. Le timer a été désactivé. " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", 5, True)
        End Try
    End Sub

End Class
