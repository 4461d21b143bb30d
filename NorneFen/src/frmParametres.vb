' Drives the settings form. frmParametres_Load builds a new form instance from XML under a unique
' UID and fills its combo boxes from SQL queries. It then calls LoadParams, which binds the form
' to settings row "1" and creates that row when absent. frmParametres_ItemEvent routes clicks,
' choose-from-list selections and closing to the methods below. SaveParams copies the values bound
' on the form into that row through the DI UserTable object.
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml

Imports IXVINOR_SBOClass.modSBOClass
Imports IXVINOR_ClassLib.modIXVINOR

''' <summary>
''' Module behind the settings form. It builds the form from frmParams.srf, fills its combo boxes,
''' and reads and writes the single settings row with Code "1" in the user table
''' IXVINOR_NORNEFEN_PARAMS.
''' </summary>
Friend Module frmParametres

    '---------------------------------------------------------------
    ' DEFINITION DES VARIABLES
    '---------------------------------------------------------------

    Public IXVINOR_FParm_Count As Integer

    ' gestion des evenements
    Public Sub frmParametres_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)

        ' pBubbleEvent is never changed, so SBO still runs its own handling of every event routed
        ' here.
        Select Case pEvent.EventType

            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bSelDosCon" : bSelDosCon_Click(pFormUID)
                    Case "bSelDosAv" : bSelDosAv_Click(pFormUID)
                    Case "1" 'bouton Enregistrer
                        ' Item "1" triggers the save; Exit Sub then ends the handler.
                        SaveParams(pFormUID)
                        Exit Sub
                End Select
            Case SAPbouiCOM.BoEventTypes.et_CHOOSE_FROM_LIST
                ' The event object is passed on as a ChooseFromListEvent, whose selection is
                ' written into the field the edit item is bound to.
                frmParametre_ChooseFromList(pFormUID, pEvent)

            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                ' Window settings are stored under "NorneFen", the same key FormXMLLoadSettings
                ' reads when the form is next opened.
                IXVINOR_SBOClass.SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
        End Select

    End Sub

    Public Sub frmParametres_Load()

        Dim Cadre As New XmlDocument
        Dim NewUID As String

        Try
            ' Each opening gets its own UID, e.g. IXVINOR_FParm0, then IXVINOR_FParm1. The uid in
            ' the XML must be replaced before LoadBatchActions, or a second instance would reuse
            ' the first one's UID.
            NewUID = "IXVINOR_FParm" & IXVINOR_FParm_Count.ToString
            ' The counter rises before anything can fail, so even a failed opening uses up its
            ' number, and UIDs never repeat within the session.
            IXVINOR_FParm_Count += 1

            Cadre.Load(modNorneFen.AppPath & "frmParams.srf")
            ' The fixed image folder written in the form definition is swapped for AppPath, so
            ' image references resolve to the application's own folder.
            Cadre.InnerXml = Cadre.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", modNorneFen.AppPath)

            ' Change UniqueID
            Cadre.SelectSingleNode("/Application/forms/action/form/@uid").Value = NewUID

            ' Charge les parametres
            IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", Cadre, True, False, "")

            'Charge le contenu XML du Formulaire dans SBO
            modNorneFen.SBOapp.LoadBatchActions(Cadre.InnerXml)

            ' The chrono starts once the form exists in SBO, so the logged time covers only the
            ' combo fills and LoadParams.
            Dim MyChrono As New IXVINOR_ClassLib.clsChrono(True, True)

            ' On charge la Liste des souches
            LoadSouches(NewUID)
            LoadClients(NewUID)
            LoadClientGroup(NewUID)
            LoadItemsGroup(NewUID)
            LoadPayments(NewUID)
            ' LoadParams runs last, after every combo has its valid values, and loads or creates
            ' row "1" for the form.
            LoadParams(NewUID)

            IXVINOR_SBOClass.SBOTools.AddLog("Chargement de la fenêtre des paramètres : " & MyChrono.ToString, 5)
        Catch ex As Exception
            ' Any failure lands here as one status bar message with the stack trace; the form may
            ' already be partly built.
            IXVINOR_SBOClass.SBOTools.SetStatusBarMessage("NorneFen : frmParametres_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub

    Public Sub frmParametre_ChooseFromList(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ChooseFromListEvent)

        Try

            ' An empty ItemUID means the event is not tied to an item, so there is nothing to
            ' fill.
            If pEvent.ItemUID = "" Then Exit Sub
            ' Only edit items are handled, because the value is written through the data binding
            ' of the EditText.
            If modNorneFen.SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then


                Dim mEdit As SAPbouiCOM.EditText
                Dim mChoose As SAPbouiCOM.ChooseFromListEvent
                mChoose = pEvent
                mEdit = modNorneFen.SBOforms.Item(pFormUID).Items.Item(pEvent.ItemUID).Specific

                ' The first column of the first selected row becomes the value of row 0 of the
                ' bound table field. When no selection comes back, the field is emptied.
                If Not mChoose.SelectedObjects Is Nothing Then
                    modNorneFen.SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(mEdit.DataBind.TableName).SetValue(mEdit.DataBind.Alias, 0, mChoose.SelectedObjects.GetValue(0, 0).ToString)
                Else
                    modNorneFen.SBOforms.Item(pFormUID).DataSources.DBDataSources.Item(mEdit.DataBind.TableName).SetValue(mEdit.DataBind.Alias, 0, "")
                End If

            End If

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : frmAssistantMiseEnService_ChooseFromList : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    ''' <summary>
    ''' Opens a modal folder browser rooted at the desktop; exceptions are caught and shown in the
    ''' status bar.
    ''' </summary>
    Public Sub bSelDosCon_Click(ByVal pFormUID As String)

        Dim FBD As New FolderBrowserDialog

        Try

            FBD.RootFolder = Environment.SpecialFolder.Desktop
            FBD.Description = "Sélection du dossier"
            FBD.ShowDialog()

            If FBD.SelectedPath <> String.Empty Then
            End If

            FBD.Dispose()

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End Try

    End Sub


    ''' <summary>
    ''' Same dialog as bSelDosCon_Click but without a Try, so exceptions reach
    ''' frmParametres_ItemEvent.
    ''' </summary>
    Public Sub bSelDosAv_Click(ByVal pFormUID As String)

        Dim FBD As New FolderBrowserDialog

        FBD.RootFolder = Environment.SpecialFolder.Desktop
        FBD.Description = "Sélection du dossier"
        FBD.ShowDialog()

        If FBD.SelectedPath <> String.Empty Then
        End If

        FBD.Dispose()

    End Sub

    Public Sub LoadSouches(ByVal pFormUID As String)

        ' One Try covers all three fills, so a failure on one combo skips the ones after it.
        Try

            Dim Req As String
            ' NNM1 holds numbering series, filtered by the document object code, which is the enum
            ' value turned into its number. The leading -1/'(toutes)' row offers an "all series"
            ' choice before the real series.
            Req = "SELECT -1, '(toutes)' UNION ALL SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oInvoices).ToString
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSouche", Req, False)

            Req = "SELECT -1, '(toutes)' UNION ALL SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oDeliveryNotes).ToString
            ' cSoucheP lists delivery note series, while cSouche and cSoucheE both list invoice
            ' series.
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSoucheP", Req, False)

            Req = "SELECT -1, '(toutes)' UNION ALL SELECT Series, SeriesName FROM NNM1 WHERE ObjectCode=" & CInt(SAPbobsCOM.BoObjectTypes.oInvoices).ToString
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cSoucheE", Req, False)


        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try

    End Sub

    Public Sub LoadClientGroup(ByVal pFormUID As String)

        Try
            Dim Req As String

            ' GroupType 'C' keeps customer groups only.
            Req = "SELECT GroupCode, GroupName FROM OCRG WHERE GroupType='C'"
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cGrpFin", Req, False)

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : LoadGroupClient : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadItemsGroup(ByVal pFormUID As String)

        Try
            Dim Req As String

            ' Every item group is listed, with no filter.
            Req = "SELECT ItmsGrpCod, ItmsGrpNam FROM OITB"
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cGrpDLink", Req, False)

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : LoadItemsGroup : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadPayments(ByVal pFormUID As String)

        Try
            Dim Req As String

            ' cModPay gets the payment methods and cCdtPay the payment terms; both sit in one Try,
            ' so a failing first query leaves cCdtPay unfilled.
            Req = "SELECT PayMethCod, Descript FROM OPYM"
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cModPay", Req, False)

            Req = "SELECT GroupNum, PymntGroup FROM OCTG"
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "cCdtPay", Req, False)

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : LoadPayment : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub LoadClients(ByVal pFormUID As String)

        Try

            Dim Req As String

            ' CardType 'C' keeps customers only; every customer becomes one combo entry.
            Req = "SELECT CardCode, CardName FROM OCRD WHERE CardType='C'"
            IXVINOR_SBOClass.SBOTools.UI.ComboBox.LoadValidValuesByXML(pFormUID, "ClientInt", Req, False)

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : LoadClients : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub

    Public Sub SaveParams(ByVal pFormUID As String)

        Try
            ' The DI table is named without the @ prefix that the form's data source name carries.
            Dim UsrTbl As SAPbobsCOM.UserTable = modNorneFen.SBOcomp.UserTables.Item("IXVINOR_NORNEFEN_PARAMS")
            Dim DBSource As SAPbouiCOM.DBDataSource = modNorneFen.SBOforms.Item(pFormUID).DataSources.DBDataSources.Item("@IXVINOR_NORNEFEN_PARAMS")

            Dim Mode As String

            ' GetByKey both picks the mode and, when it succeeds, positions UsrTbl on row "1" so
            ' that Update writes to it. LoadParams creates that row when the form opens, so UPDATE
            ' is the usual path.
            If UsrTbl.GetByKey("1") = True Then
                Mode = "UPDATE"
            Else
                Mode = "ADD"
            End If

            ' Each of the 14 user fields is copied from the data source row at its current Offset,
            ' that is, the values the form shows; the field names are the same on both sides.
            UsrTbl.UserFields.Fields.Item("U_Souche").Value = DBSource.GetValue("U_Souche", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_SoucheP").Value = DBSource.GetValue("U_SoucheP", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_SoucheE").Value = DBSource.GetValue("U_SoucheE", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DossCont").Value = DBSource.GetValue("U_DossCont", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DossCon2").Value = DBSource.GetValue("U_DossCon2", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DossAven").Value = DBSource.GetValue("U_DossAven", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DossAve2").Value = DBSource.GetValue("U_DossAve2", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_ClientInt").Value = DBSource.GetValue("U_ClientInt", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_GrpFin").Value = DBSource.GetValue("U_GrpFin", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_ArtPen").Value = DBSource.GetValue("U_ArtPen", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_ArtLocP").Value = DBSource.GetValue("U_ArtLocP", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_GrpDelnk").Value = DBSource.GetValue("U_GrpDelnk", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DfModPay").Value = DBSource.GetValue("U_DfModPay", DBSource.Offset)
            UsrTbl.UserFields.Fields.Item("U_DfCdtPay").Value = DBSource.GetValue("U_DfCdtPay", DBSource.Offset)

            Dim iRes As Integer

            If Mode = "UPDATE" Then
                iRes = UsrTbl.Update()
            Else
                iRes = UsrTbl.Add()
            End If

            ' Add and Update return 0 on success; any other result shows the company's last error
            ' text.
            If iRes <> 0 Then IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & modNorneFen.SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)


        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End Try

    End Sub

    Public Sub LoadParams(ByVal pFormUID As String)

        Dim Form As SAPbouiCOM.Form
        Dim Conds As New SAPbouiCOM.Conditions
        Dim Cond As SAPbouiCOM.Condition

        Try
            Form = modNorneFen.SBOapp.Forms.Item(pFormUID)

            ' When the form has no data source for the settings table, ContratDeService_Load is
            ' called with this form's UID before the query runs.
            If Not IXVINOR_SBOClass.SBOTools.DBSourceExists(pFormUID, "@IXVINOR_NORNEFEN_PARAMS") Then
                frmContratDeService.ContratDeService_Load(pFormUID)
            End If

            'exemple de chargement de la conditions pour DBDataSource
            Cond = Conds.Add
            ' A single bracketed condition, Code = "1", selects the one settings row.
            Cond.BracketOpenNum = 1
            Cond.Alias = "Code"
            Cond.Operation = SAPbouiCOM.BoConditionOperation.co_EQUAL
            Cond.CondVal = "1"
            Cond.BracketCloseNum = 1
            Form.DataSources.DBDataSources.Item("@IXVINOR_NORNEFEN_PARAMS").Query(Conds)

            ' Size 0 means row "1" does not exist yet. One is added with Code and Name "1", and
            ' the query is run again so the form binds to the new row.
            If Form.DataSources.DBDataSources.Item("@IXVINOR_NORNEFEN_PARAMS").Size = 0 Then
                Dim UsrTbl As SAPbobsCOM.UserTable = modNorneFen.SBOcomp.UserTables.Item("IXVINOR_NORNEFEN_PARAMS")

                UsrTbl.Code = "1"
                UsrTbl.Name = "1"

                UsrTbl.Add()

                Form.DataSources.DBDataSources.Item("@IXVINOR_NORNEFEN_PARAMS").Query(Conds)
            End If

        Catch ex As Exception
            IXVINOR_SBOClass.SBOTools.StatusBarSetText("NorneFen : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Success)
        End Try

    End Sub

End Module
