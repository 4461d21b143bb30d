Option Explicit On
Imports System.Xml
Imports System.IO
Imports NorneFen.modNorneFen
Imports MG2S_SBOClass
Imports MG2S_ClassLib.Objets

''' <summary>
''' The module-level fields act as the parameters and shared state of one selection session. Most
''' members read them instead of taking arguments, so a second session started before the first
''' one's Ok replaces the values the first will use.
''' </summary>
Module frmSelectionModeleContrat
    ''' <summary>
    ''' CardCode is the customer code. It is used, through StrClean, in every customer query and in
    ''' each output file name. PrefixDoc starts the file name and also selects a branch: "Av_Ech"
    ''' and "Av_Demande" in bOK_Click, "Av_Destruction" and "Av_TrfDepot" in DoFusion.
    ''' </summary>
    Public CardCode, PrefixDoc As String
    ''' <summary>
    ''' Title given to the selection form just after it is created, replacing the title carried by
    ''' the form definition.
    ''' </summary>
    Public TitreEcrans As String
    ''' <summary>
    ''' Service contract id, where 0 means no contract is known. DoFusion and DoFusionEch may set it
    ''' themselves from an equipment's rental contract line. bOK_Click sets it and restores it
    ''' around each call in its per-equipment loop.
    ''' </summary>
    Public ContractID As Integer
    ''' <summary>
    ''' Passed unchanged as the first argument of clsAnnulation.AddPieceJointes each time an
    ''' attachment is recorded.
    ''' </summary>
    Public Operation As String
    ''' <summary>
    ''' Emptied before each Ok. bOK_Click then sets it to the letter matching the position of the
    ''' current equipment in insID.
    ''' </summary>
    Public SousAvenant As String
    ''' <summary>
    ''' Equipment card ids (OINS insID). bOK_Click skips zero entries. With two or more entries,
    ''' DoFusion can rebuild CTR1 and OINS for all of them, and DoFusionEch reads entries 0 and 1 as
    ''' the two equipments of an exchange.
    ''' </summary>
    Public insID() As Integer
    ''' <summary>
    ''' Kind of document being produced. It selects the template folder in ListeModeles, the form
    ''' UID prefix in Load, and the naming and attaching rules in the fusions.
    ''' </summary>
    Public Enum EnumTypeModele
        Contrat = 0
        Avenant = 1
        AutorisationDePrelevement = 2
    End Enum
    ''' <summary>
    ''' Read by Load, ListeModeles, bOK_Click and the fusions. ResetParam leaves it untouched, so
    ''' each caller sets it before Load.
    ''' </summary>
    Public TypeModele As EnumTypeModele
    ''' <summary>
    ''' chantier and itemCode are read only by DoFusionDemande. They fill the CHANTIER table
    ''' (matched on site name and customer) and the OITM table.
    ''' </summary>
    Public chantier As String
    Public itemCode As String
    ''' <summary>
    ''' Quote forms that must all report Updated before Ok is accepted. Once they all pass, the Ok
    ''' handler sets the collection to Nothing, so a later Ok skips the check.
    ''' </summary>
    Public ListeOfFrmDevisToUpdate As Collection
    ''' <summary>
    ''' Maps an equipment id to its contract id, for use by bOK_Click when no ContractID was given.
    ''' Lookups use Integer keys, so an entry stored under a String or Long key is not found, and
    ''' that equipment falls back to the branch without a mapped contract.
    ''' </summary>
    Public CorrespondanceInsIDContractID As Hashtable
    ''' <summary>
    ''' Set from Load's optional argument. When True, bOK_Click calls EditAuthPrelevSuiteAvenant
    ''' after the fusion and after closing the form.
    ''' </summary>
    Public EditionAutorisationPrelevement As Boolean
    ''' <summary>
    ''' Only ever incremented, and ResetParam does not touch it, so form UIDs stay distinct across
    ''' every session of the running add-on.
    ''' </summary>
    Public IXVINOR_SelModCont_Count As Integer = 0
    ''' <summary>
    ''' When True, DoFusion does not fill OCTR, CTR1 or the amount and payment tables from the
    ''' equipment card, so its ContractID branch fills them from the contract instead. bOK_Click
    ''' sets it only around a call whose contract came from CorrespondanceInsIDContractID.
    ''' </summary>
    Public ForceLectureInfosCS As Boolean = False
    ''' <summary>
    ''' True when the template just opened by DoFusion contains "&lt;FOREACH:". DoFusion then drops
    ''' the serial-number filter on quote lines, and bOK_Click's per-equipment loop stops after that
    ''' fusion. DoFusionEch sets it from its two specific tags instead.
    ''' </summary>
    Public MultiRowsDoc As Boolean = False
    ''' <summary>
    ''' Batch-action XML describing a selection form with an image, a caption, the matrix "Matrix"
    ''' (bound columns NomFic and oldNomFic), the button "bOk" and the item "2", which SAP Business
    ''' One treats as its standard cancel button. frmSelectionModeleContrat_Load builds its form
    ''' from frmSelection.srf under AppPath, not from this string.
    ''' </summary>
    Public STRXML As String = "<?xml version=""1.0"" encoding=""UTF-16"" ?><Application><forms><action type=""add""><form appformnumber=""MG2S_SelModCont"" FormType=""MG2S_SelModCont"" type=""0"" BorderStyle=""0"" uid=""SBOFormEditor_13"" title=""Sélection du modèle à utiliser"" visible=""1"" default_button="""" pane=""0"" color=""0"" left=""440"" top=""113"" width=""514"" height=""246"" client_width=""506"" client_height=""219"" AutoManaged=""0"" SupportedModes=""15"" ObjectType=""""><datasources><dbdatasources><action type=""add""/></dbdatasources><userdatasources><action type=""add""><datasource uid=""dsMatrix"" type=""0"" size=""4""/><datasource uid=""NomFic"" type=""9"" size=""250""/></action></userdatasources></datasources><Menus><action type=""enable""/><action type=""disable""><Menu uid=""5890""/></action></Menus><items><action type=""add""><item uid=""image"" type=""117"" left=""10"" tab_order=""0"" width=""64"" top=""10"" height=""64"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific picture=""F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\winword.jpg""><databind databound=""0"" table="""" alias=""""/></specific></item><item uid=""label1"" type=""8"" left=""110"" tab_order=""0"" width=""310"" top=""26"" height=""14"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Sélectionnez le modèle que vous souhaitez utiliser""/></item><item uid=""Matrix"" type=""127"" left=""84"" tab_order=""0"" width=""414"" top=""49"" height=""130"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific SelectionMode=""1"" layout=""0"" titleHeight=""3"" cellHeight=""16""><columns><action type=""add""><column uid=""NomFic"" type=""16"" title="""" description="""" visible=""1"" AffectsFormMode=""1"" width=""394"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1""><databind databound=""1"" table="""" alias=""NomFic""/><ExtendedObject/></column><column uid=""oldNomFic"" type=""16"" title="""" description="""" visible=""1"" AffectsFormMode=""1"" width=""2"" disp_desc=""0"" editable=""0"" right_just=""0"" val_on=""Y"" val_off=""N"" backcolor=""-1"" forecolor=""-1"" text_style=""0"" font_size=""-1""><databind databound=""1"" table="""" alias=""oldNomFic""/><ExtendedObject/></column></action></columns></specific></item><item uid=""bOk"" type=""4"" left=""350"" tab_order=""0"" width=""65"" top=""192"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""&amp;Ok""/></item><item uid=""2"" type=""4"" left=""420"" tab_order=""0"" width=""65"" top=""192"" height=""19"" visible=""1"" enabled=""1"" from_pane=""0"" to_pane=""0"" disp_desc=""0"" right_just=""0"" description="""" linkto="""" forecolor=""-1"" backcolor=""-1"" text_style=""0"" font_size=""-1"" supp_zeros=""0"" AffectsFormMode=""1""><AutoManagedAttribute/><specific caption=""Interrompre""/></item></action></items><ChooseFromListCollection><action type=""add""><ChooseFromList UniqueID=""-1"" ObjectType=""-1"" MultiSelection=""0"" IsSystem=""1""/></action></ChooseFromListCollection><DataBrowser/><Settings Enabled=""0"" MatrixUID=""Matrix"" EnableRowFormat=""1""/></form></action></forms></Application>"

#Region "Gestion des Evènements"
    ''' <summary>
    ''' Handles events of the selection forms. An Ok click is refused while any quote form in
    ''' ListeOfFrmDevisToUpdate is not updated. A click in the matrix updates the row selection.
    ''' Closing the form saves its settings. pBubbleEvent is never changed, so SAP Business One
    ''' continues with its own handling of every event.
    ''' </summary>
    Sub frmSelectionModeleContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_CLICK
                Select Case pEvent.ItemUID
                    Case "bOk"
                        ' Nothing means no quotes need checking. If any quote is not yet Updated,
                        ' the message is shown and the form stays open, with the collection kept
                        ' so the check runs again on the next Ok.
                        If Not ListeOfFrmDevisToUpdate Is Nothing Then
                            For Each elemdev As frmDevis In ListeOfFrmDevisToUpdate
                                If Not elemdev.Updated Then
                                    SBOapp.MessageBox("Vous devez d'abord modifier les devis modèles avant de lancer la génération des avenants.", 1, "Ok", "", "")
                                    Exit Sub
                                End If
                            Next
                            ' Cleared only after every quote has passed, so a later Ok on this
                            ' form goes straight to the fusion.
                            ListeOfFrmDevisToUpdate = Nothing
                        End If
                        bOK_Click(pFormUID)
                    Case "Matrix"
                        frmSelectionModeleContrat_ItemPressed(pFormUID, pEvent)
                End Select

            ' Settings are saved under the same "NorneFen" key that was passed to
            ' FormXMLLoadSettings when the form was built.
            Case SAPbouiCOM.BoEventTypes.et_FORM_CLOSE
                IXVINOR_SBOClass.SBOTools.FormSaveSettings("NorneFen", pFormUID, True, False, "")
        End Select
    End Sub
#End Region

#Region "Chargement de l'écran"
    'Cahrgement de l'écran de sélection des modèles a utiliser
    Function frmSelectionModeleContrat_Load(Optional ByVal pEditionAutorisationPrelevement As Boolean = False) As String
        ' Returns the new form's UID. It returns Nothing when an existing contract is shown
        ' instead, when TypeModele matches no case, or when anything throws. For a new form the
        ' steps are: read the .srf, point the image at AppPath, give the form a fresh UID, apply
        ' the saved settings, create it, fill the matrix, and set the title from TitreEcrans.
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim newFormUID As String = Nothing
        ' Stored in the module because bOK_Click, not this function, acts on it after the user
        ' confirms.
        EditionAutorisationPrelevement = pEditionAutorisationPrelevement

        Try
            Select Case TypeModele
                Case EnumTypeModele.Contrat
                    ' A contract is generated only once per customer. When the path stored in the
                    ' customer's U_MG2S_ContratC names an existing file, that file is opened
                    ' read-only in Word, no form is created, and the function returns Nothing.
                    Dim vExist As Boolean = False
                    Dim rs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                    'Vérifie la présence d'un fichier existant
                    rs.DoQuery("SELECT U_MG2S_ContratC FROM OCRD WHERE CardCode='" & IXVINOR_ClassLib.Objets.StrClean(CardCode, False) & "'")
                    ' EoF means the customer code was not found in OCRD. A stored path with no
                    ' file behind it fails File.Exists. Both cases lead on to the selection form,
                    ' so the contract can be generated again.
                    If Not rs.EoF AndAlso File.Exists(rs.Fields.Item("U_MG2S_ContratC").Value.ToString) Then
                        vExist = True
                    End If
                    If vExist Then
                        ShowContrat(rs.Fields.Item("U_MG2S_ContratC").Value.ToString)
                    Else
                        ' The UID is read before the counter is incremented, so the first form is
                        ' "IXVINOR_SelModCont0", then 1, and so on. All three prefixes share one
                        ' counter.
                        newFormUID = "MG2S_SelModCont" & frmSelectionModeleContrat.IXVINOR_SelModCont_Count.ToString
                        frmSelectionModeleContrat.IXVINOR_SelModCont_Count = frmSelectionModeleContrat.IXVINOR_SelModCont_Count + 1
                        ' Every kind loads the same frmSelection.srf from AppPath. Only the UID
                        ' prefix, and later the matrix content and the title, differ between them.
                        xmlDoc.Load(AppPath & "frmSelection.srf")
                        ' The picture reference in the .srf carries the designer's folder.
                        ' Replacing that prefix with AppPath makes the image load from the
                        ' add-on's own folder on any machine.
                        xmlDoc.InnerXml = xmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
                        ' The .srf carries a fixed uid. Overwriting it with the counter-based UID
                        ' lets several selection forms be open at once.
                        xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = newFormUID
                        IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", xmlDoc, True, False, "")
                        ' LoadBatchActions creates the form from the XML. A UID already in use
                        ' makes SAP Business One refuse it, and the error ends in the Catch below.
                        SBOapp.LoadBatchActions(xmlDoc.InnerXml)
                    End If

                Case EnumTypeModele.Avenant
                    ' Amendment and direct-debit forms follow the same steps as a new contract
                    ' form, differing only in the UID prefix. There is no shortcut to an existing
                    ' file for them.
                    newFormUID = "IXVINOR_SelModAvt" & frmSelectionModeleContrat.IXVINOR_SelModCont_Count.ToString
                    frmSelectionModeleContrat.IXVINOR_SelModCont_Count = frmSelectionModeleContrat.IXVINOR_SelModCont_Count + 1
                    xmlDoc.Load(AppPath & "frmSelection.srf")
                    xmlDoc.InnerXml = xmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
                    xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = newFormUID
                    IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", xmlDoc, True, False, "")
                    SBOapp.LoadBatchActions(xmlDoc.InnerXml)

                Case EnumTypeModele.AutorisationDePrelevement
                    newFormUID = "IXVINOR_SelModPre" & frmSelectionModeleContrat.IXVINOR_SelModCont_Count.ToString
                    frmSelectionModeleContrat.IXVINOR_SelModCont_Count = frmSelectionModeleContrat.IXVINOR_SelModCont_Count + 1
                    xmlDoc.Load(AppPath & "frmSelection.srf")
                    xmlDoc.InnerXml = xmlDoc.InnerXml.Replace("F:\Valdanor\IXVINOR\Opti-One\Dev_VB.NET\Common Library\Images\", AppPath)
                    xmlDoc.SelectSingleNode("/Application/forms/action/form/@uid").Value = newFormUID
                    IXVINOR_SBOClass.SBOTools.FormXMLLoadSettings("NorneFen", xmlDoc, True, False, "")
                    SBOapp.LoadBatchActions(xmlDoc.InnerXml)
            End Select

            ' newFormUID is still Nothing only when the contract was shown or TypeModele matched
            ' no case. ListeModeles and the title are therefore applied only to a form that was
            ' just created.
            If Not newFormUID Is Nothing Then
                ' Runs after LoadBatchActions because ListeModeles looks the form up by UID in
                ' SBOforms.
                ListeModeles(newFormUID)
                SBOapp.Forms.Item(newFormUID).Title = TitreEcrans

                Return newFormUID

            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Every failure ends here with the message on the status bar, including a missing .srf
            ' or a missing template folder (ListeModeles has no handler of its own). The caller
            ' then gets Nothing, even when the form was already created.
            SBOTools.StatusBarSetText("NorneFen : frmSelectionModeleContrat_Load : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
            Return Nothing
        End Try
    End Function
#End Region

#Region "Selection des éléments"
    ''' <summary>
    ''' Keeps the matrix on a single selected row. A click on the row-header column does nothing, a
    ''' click reported with Row -1 clears the selection, and any other row is selected alone
    ''' (SelectRow with Select True and MultiSelect False). That row is the one bOK_Click later
    ''' reads with GetNextSelectedRow.
    ''' </summary>
    Sub frmSelectionModeleContrat_ItemPressed(ByVal pFormUID As String, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Try
            Dim Matrix_F_Art As SAPbouiCOM.Matrix
            Matrix_F_Art = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            If pEvent.ColUID = "RowsHeader" Then
                Exit Sub
            Else
                If pEvent.Row = -1 Then
                    Matrix_F_Art.ClearSelections()
                Else
                    Matrix_F_Art.SelectRow(pEvent.Row, True, False)
                End If
            End If
        Catch ex As Exception
            ' Errors here are only reported. The form stays open and the selection is left as it
            ' was.
            SBOTools.SetStatusBarMessage("NorneFen : frmSelectionModeleContrat_ItemPressed : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
            Exit Sub
        End Try
    End Sub
#End Region

#Region "Action sur Ok"
    ''' <summary>
    ''' Runs the fusion chosen from TypeModele, PrefixDoc and insID for the template in the selected
    ''' row, then closes the form. Exchange letters need at least two entries in insID. An array
    ''' with several entries goes through the per-equipment loop, a single entry is merged for that
    ''' equipment, and no array at all gives a fusion without any equipment.
    ''' </summary>
    Sub bOK_Click(ByVal pFormUID As String)
        Dim Matrix_Mod_Cont As SAPbouiCOM.Matrix
        Dim rowid As Integer = 0
        ' One letter per position in insID, for SousAvenant. If the loop reaches position 26 with
        ' a non-zero entry, there is no letter for it, alpha throws, and the Catch at the end
        ' reports the error with the form still open.
        Dim alpha() As String = {"a", "b", "c", "d", "e", "f", "g", "h", "i", "j", "k", "l", "m", "n", "o", "p", "q", "r", "s", "t", "u", "v", "w", "x", "y", "z"}
        Try
            Matrix_Mod_Cont = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)
            ' GetNextSelectedRow returns a negative value when no row is selected. Because
            ' ItemPressed selects rows one at a time, the first selected row is the chosen
            ' template.
            rowid = Matrix_Mod_Cont.GetNextSelectedRow()
            If rowid < 0 Then
                'Pas de Ligne Sélectionnée → erreur
                SBOapp.MessageBox("Veuillez selectionner un modèle puis valider")
                Exit Sub
            Else
                'Ligne sélectionnée
                Matrix_Mod_Cont.GetLineData(rowid)

                ' GetLineData just above copies the selected row's values into the bound user data
                ' sources. The "NomFic" data source therefore holds the full path of the chosen
                ' template, which each branch below reads again.
                SBOTools.GetValDataSource(pFormUID, "NomFic", True)
                ' From here on, rowid is reused as the index into insID.
                rowid = 0
                SousAvenant = ""
                ' Amendments prefixed "Av_Ech" and "Av_Demande" go to their own fusions and never
                ' use the per-equipment loop, whatever insID holds.
                If TypeModele = EnumTypeModele.Avenant And PrefixDoc = "Av_Ech" Then
                    '***************************
                    'Fusion Echange
                    '***************************
                    DoFusionEch(SBOTools.GetValDataSource(pFormUID, "NomFic", True))
                ElseIf TypeModele = EnumTypeModele.Avenant And PrefixDoc = "Av_Demande" Then
                    '***************************
                    'Fusion Demande
                    '***************************
                    DoFusionDemande(SBOTools.GetValDataSource(pFormUID, "NomFic", True))
                ElseIf Not insID Is Nothing Then
                    If insID.Length > 1 Then
                        ' The loop stops as soon as MultiRowsDoc turns True. DoFusion sets it when
                        ' the template contains "<FOREACH:". A multi-row template is therefore
                        ' merged once, for the first non-zero equipment, and covers every id of
                        ' insID through the rebuilt CTR1 and OINS tables. A single fusion or an
                        ' exchange letter may have left MultiRowsDoc True, so it is cleared first.
                        MultiRowsDoc = False
                        While rowid < insID.Length AndAlso Not MultiRowsDoc
                            'Ajout boucle si DevisUFA et pas de ContractId passé en entrée
                            If insID(rowid) <> 0 Then
                                SousAvenant = alpha(rowid)
                                ' The mapped contract is used only when no ContractID was given
                                ' and the map has an entry for this equipment. The contract then
                                ' supplies OCTR, CTR1 and the amounts, because ForceLectureInfosCS
                                ' makes DoFusion skip the equipment-based versions of those
                                ' tables.
                                If ContractID = 0 AndAlso Not CorrespondanceInsIDContractID Is Nothing AndAlso Not CorrespondanceInsIDContractID(insID(rowid)) Is Nothing Then
                                    'Exception à la règle habituelle : SI le ContratID n'est pas passé en entrée. 
                                    ForceLectureInfosCS = True
                                    ' Example: ContractID 0 and a map entry 305 → 17 make DoFusion
                                    ' run with ContractID 17 and IdFe 305. Afterwards ContractID
                                    ' goes back to 0, so the next equipment is looked up in the
                                    ' map again.
                                    ContractID = CInt(CorrespondanceInsIDContractID(insID(rowid)))
                                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(rowid))
                                    ContractID = 0
                                    ForceLectureInfosCS = False
                                Else
                                    ' DoFusion may set ContractID itself from the equipment's
                                    ' rental contract line; it gets its value back afterwards, so
                                    ' the next equipment looks up its own contract.
                                    Dim ContractIDEntree As Integer = ContractID
                                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(rowid))
                                    ContractID = ContractIDEntree
                                    ForceLectureInfosCS = False
                                End If
                            End If
                            ' Zero entries still advance the index, so their letter is skipped as
                            ' well. For insID {12, 0, 40}, equipment 12 gets "a" and equipment 40
                            ' gets "c".
                            rowid += 1
                        End While
                        ' Cleared again here; the single-equipment paths leave MultiRowsDoc as
                        ' DoFusion set it.
                        MultiRowsDoc = False

                    Else
                        '***************************
                        'Fusion A l'unité standard
                        '***************************
                        DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True), insID(0))
                    End If
                Else
                    '***************************
                    'Fusion A l'unité standard
                    '***************************
                    DoFusion(SBOTools.GetValDataSource(pFormUID, "NomFic", True))
                End If

                ' The form is closed even when a fusion reported an error, because each fusion
                ' handles its own exceptions and returns normally.
                SBOforms.Item(pFormUID).Close()

                ' This runs only when Load was given True, and only after the selection form is
                ' closed.
                If EditionAutorisationPrelevement Then
                    EditAuthPrelevSuiteAvenant()
                End If
            End If
        Catch ex As Exception
            ' A failure before the Close, such as an unknown form UID or an index beyond alpha,
            ' leaves the form open so the user can try again.
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
            Exit Sub
        End Try
    End Sub
#End Region

#Region "Liste des modèles"
    ''' <summary>
    ''' Fills the matrix with one row per .doc entry of the template folder stored in the parameters
    ''' table: U_DossCont for contracts, and U_DossAven for amendments and direct-debit
    ''' authorisations. It has no error handling, so failures reach the caller.
    ''' </summary>
    Sub ListeModeles(ByVal pFormUID As String)
        Dim Doc_Rep() As String = Nothing
        Dim j As Integer
        Dim Matrix_Mod_Cont As SAPbouiCOM.Matrix
        Matrix_Mod_Cont = CType(SBOforms.Item(pFormUID).Items.Item("Matrix").Specific, SAPbouiCOM.Matrix)

        'Récupération des Variables
        SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").GetByKey("1")
        'Repertoires Des modèles
        Select Case TypeModele
            ' The UserFields values read here come from the parameters record with code "1",
            ' loaded by GetByKey just above.
            Case EnumTypeModele.Contrat
                ' Because the pattern has a three-character extension, GetFileSystemEntries also
                ' matches longer extensions, so "Modele.docx" is listed alongside "Modele.doc".
                ' Entries are full paths from the top level of the folder only. A folder that does
                ' not exist makes the call throw.
                Doc_Rep = IO.Directory.GetFileSystemEntries(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossCont").Value.ToString, "*.doc")
            Case EnumTypeModele.Avenant, EnumTypeModele.AutorisationDePrelevement
                Doc_Rep = IO.Directory.GetFileSystemEntries(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAven").Value.ToString, "*.doc")
        End Select

        ' Doc_Rep stays Nothing only when TypeModele matched no case. An empty folder gives an
        ' empty array and simply no rows.
        If Not Doc_Rep Is Nothing Then
            For j = 0 To Doc_Rep.Length - 1
                ' AddRow copies the current values of the bound user data sources into the new
                ' row, so both values are set before each AddRow.
                SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("NomFic").Value = Doc_Rep(j)
                Select Case TypeModele
                    Case EnumTypeModele.Contrat
                        ' The display name is the path with the folder removed and then every
                        ' backslash removed. Folder "X:\Mod" with entry "X:\Mod\Avenant.doc" gives
                        ' "Avenant.doc".
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Fichier").Value = Doc_Rep(j).Replace(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossCont").Value.ToString, "").Replace("\", "")

                    Case EnumTypeModele.Avenant, EnumTypeModele.AutorisationDePrelevement
                        SBOforms.Item(pFormUID).DataSources.UserDataSources.Item("Fichier").Value = Doc_Rep(j).Replace(SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAven").Value.ToString, "").Replace("\", "")

                End Select
                Matrix_Mod_Cont.AddRow(1)
            Next
        End If
        ' Resized once all rows exist, so the column widths fit the longest name.
        Matrix_Mod_Cont.AutoResizeColumns()
    End Sub

#End Region

#Region "Fusion de documents"
    ''' <summary>
    ''' Merges one template for the customer and, when IdFe is non-zero, for one equipment card. For
    ''' amendments and direct-debit authorisations it then files the result. The steps are: name and
    ''' copy the template, open the copy in a visible Word, detect "&lt;FOREACH:", fill the DataSet,
    ''' adjust the period texts, add the INFOS row, run FusionWord, then save, close and attach. A
    ''' contract copy is left open in Word without being saved here, and its path is stored on the
    ''' customer.
    ''' </summary>
    Public Sub DoFusion(ByVal pCheminFichierWordModele As String, Optional ByVal IdFe As Integer = 0)
        Dim myLib As New MG2S_WordLibrary.MG2S_WordLibrary
        Dim NomFichierSortie As String
        Dim appWord As Microsoft.Office.Interop.Word.Application
        Dim docCourant As Microsoft.Office.Interop.Word.Document
        Dim oBoCardCode As SAPbobsCOM.BusinessPartners
        Dim strErr As String = ""
        Dim lngErrNum As Integer
        Dim myDs As New DataSet

        Dim CntServ As SAPbobsCOM.ServiceContracts

        Dim FeCustEquip As SAPbobsCOM.CustomerEquipmentCards
        Dim oAttachment As SAPbobsCOM.Attachments2
        Dim oAttachmentLines As SAPbobsCOM.Attachments2_Lines

        ' Every output is a .doc copy, so the extension is fixed and the later Open calls rebuild
        ' file names from it.
        Dim ext As String = "doc"
        Dim ocon As SAPbobsCOM.Recordset
        Dim Dos_Avt As String

        Try
            SBOTools.AddLog("DoFusion(" & pCheminFichierWordModele.ToString & ", " & IdFe.ToString & ")", 4)

            Dim NomFichierCopieModele As String
            Select Case TypeModele
                ' Contract and direct-debit names carry only the prefix, the customer and the
                ' time. Prefix "P" and customer "C042" at 14:05 give "P_C042_" followed by
                ' yyyyMMdd and "0205", because "hh" is the 12-hour clock; a run at 02:05 the same
                ' day produces the same name.
                Case EnumTypeModele.Contrat, EnumTypeModele.AutorisationDePrelevement
                    Dos_Avt = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    'Attribution d'un nom d'avenant gérant les reconductions
                    NomFichierCopieModele = PrefixDoc & "_" & CardCode & "_" & Format(Now(), "yyyyMMddhhmm")
                    NomFichierSortie = Dos_Avt & "\" & NomFichierCopieModele & ".doc"

                ' Amendment names add the contract and the equipment when they are known. Prefix
                ' "Av_X", customer "C042", ContractID 17 and IdFe 305 give
                ' "Av_X_C042_Cnt17_FE305_" plus the time stamp, passed through CleanNomChamp. With
                ' both ids at 0, only prefix, customer and time remain. Equipments merged in one
                ' loop therefore get distinct files even within the same minute.
                Case EnumTypeModele.Avenant
                    NomFichierSortie = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    Dos_Avt = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    'Attribution d'un nom d'avenant gérant les reconductions
                    NomFichierCopieModele = PrefixDoc & "_" & CardCode
                    If ContractID <> 0 Then NomFichierCopieModele &= "_Cnt" & ContractID.ToString
                    If IdFe <> 0 Then NomFichierCopieModele &= "_FE" & IdFe.ToString
                    NomFichierCopieModele &= "_" & Format(Now(), "yyyyMMddhhmm")
                    NomFichierCopieModele = CleanNomChamp(NomFichierCopieModele)
                    NomFichierSortie = NomFichierSortie & "\" & NomFichierCopieModele & ".doc"

                ' An unknown kind stops here, before any file is copied or any customer record is
                ' changed.
                Case Else
                    SBOtools.StatusBarSetText("NorneFen : Fusion Word impossible : TypeModele non reconnu", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
                    Exit Sub
            End Select

            ' The path is stored on the customer before the copy exists, so the next Load for this
            ' customer finds it through U_MG2S_ContratC. A failed update stops here, before
            ' copying. A customer code that GetByKey cannot find is skipped and the fusion
            ' continues.
            If TypeModele = EnumTypeModele.Contrat Then
                'Stockage de l'adresse du contrat papier
                oBoCardCode = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
                If oBoCardCode.GetByKey(CardCode) Then
                    oBoCardCode.UserFields.Fields.Item("U_MG2S_ContratC").Value = NomFichierSortie
                    If oBoCardCode.Update() <> 0 Then
                        SBOcomp.GetLastError(lngErrNum, strErr)
                        SBOapp.MessageBox("NorneFen : erreur " & lngErrNum.ToString & " lors de la mise à jour du tiers (" & strErr & ")", 1, "Ok", "", "")
                        SBOTools.StatusBarSetText("NorneFen : " & SBOcomp.GetLastErrorDescription(), CType(5, SAPbouiCOM.BoMessageTime), CType(1, SAPbouiCOM.BoStatusBarMessageType))
                        Exit Sub
                    End If
                End If
            End If
            ' File.Copy does not overwrite, so a second fusion with the same name in the same
            ' minute throws and the Catch reports it.
            File.Copy(pCheminFichierWordModele, NomFichierSortie)

            SBOTools.StatusBarSetText("Chargement de MS Word...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            ' Each fusion starts its own visible Word instance and never quits it, so the user
            ' sees the merged document and any copy opened later from the attachments folder.
            appWord = New Microsoft.Office.Interop.Word.Application
            appWord.Visible = True

            SBOTools.StatusBarSetText("Chargement du modèle de document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            ' The copy is opened for writing and the template itself is never opened, so the
            ' template folder stays untouched by the merge.
            docCourant = appWord.Documents.Open(NomFichierSortie.ToString, [ReadOnly]:=False)

            SBOTools.StatusBarSetText("Fusion du document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))

            'Détection d'un document multi-lignes
            With docCourant.Range().Find
                ' Find.Execute returns True when the text occurs anywhere in the document. Any
                ' "<FOREACH:" tag counts, whatever table it names.
                If .Execute("<FOREACH:") Then
                    MultiRowsDoc = True
                Else
                    MultiRowsDoc = False
                End If
            End With
            docCourant.Range().SetRange(0, docCourant.Characters.Last.End)

            'Fusion fiche société

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ' Fill with a table name creates that DataTable on first use and appends rows when the
            ' table already exists. FusionWord later receives every table under the names used in
            ' these calls.
            ADOda.Fill(myDs, "OADM")

            Dim adm1 As String
            ' Street, Block and City are upper-cased in SQL so that the company address prints in
            ' capitals. The other ADM1 columns are taken as stored.
            adm1 = "SELECT [CurrPeriod]," & _
                       "UPPER([Street]) AS [Street]," & _
                       "[StreetF]," & _
                       "UPPER([Block]) AS [Block]," & _
                       "[BlockF]," & _
                       "UPPER([City]) as [City]," & _
                       "[CityF]," & _
                       "[ZipCode],[ZipCodeF]," & _
                       "[County],[CountyF]," & _
                       "[State],[Country], " & _
                       "[IntrntAdrs],[Code]," & _
                       "[AssType],[CompnyType]," & _
                       "[NatureBiz],[TaxIdNum4]," & _
                       "[TaxIdNum5],[TaxIdNum6]," & _
                       "[LogInstanc],[AddrType],[AddrTypeF], " & _
                       "[StreetNo],[StreetNoF]," & _
                       "[Building],[BuildingF]," & _
                       "[EccNo]," & _
                       "[CERegNo],[CERange]," & _
                       "[CEDivision],[CeComRate]," & _
                       "[MenuCode],[Jurisd], " & _
                       "[STDCode],[STDCodeF]," & _
                       "[CompNature],[EconActT]," & _
                       "[CredCOrig],[IPIPeriod]," & _
                       "[CoopAssocT],[DspIBPDoc]," & _
                       "[DspIITMDoc]" & _
                       "FROM [ADM1] "

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "ADM1")
            ' V_RCS holds the first nine characters of the customer's AddID and is placed before
            ' all the OCRD columns.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & StrClean(CardCode, False) & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OCRD")
            ' The default bill-to address goes into two tables, CRD1 and CRD1B, through two fills
            ' from the same command. CRD1S is the default ship-to address.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='B' and address in (select billtodef from ocrd where cardcode='" & StrClean(CardCode, False) & "')", ADOcnSBO)
            ADOda.Fill(myDs, "CRD1")
            ADOda.Fill(myDs, "CRD1B")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and address in (select shiptodef from ocrd where cardcode='" & StrClean(CardCode, False) & "')", ADOcnSBO)
            ADOda.Fill(myDs, "CRD1S")

            ' Equipment branch, for a non-zero IdFe: the tables come from that card and its rental
            ' (SrvcType 'R') contract lines. Under ForceLectureInfosCS the contract and amount
            ' tables are skipped, and the ContractID branch below fills them instead.
            If IdFe <> 0 Then
                ' OINS is filled even under ForceLectureInfosCS, and the serial filters below read
                ' its first row.
                adm1 = "SELECT * FROM dbo.IXVINOR_fnNorneFen_FusionOINSbyInsID(" & IdFe.ToString & ")"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                ADOda.Fill(myDs, "OINS")

                ' Under ForceLectureInfosCS this command is never run, so OCTR comes from the
                ' ContractID branch.
                adm1 = "SELECT * FROM dbo.IXVINOR_fnNorneFen_FusionOCTRbyFE(" & IdFe.ToString & ")"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                'Forcelecture des infos en provenance du Contrat de Service
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "OCTR")

                ' Here CTR1 joins the card's rental contract lines with their OCTR header. The
                ' ContractID branch's own CTR1 holds only the ctr1 columns.
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R'", ADOcnSBO)
                'Forcelecture des infos en provenance du Contrat de Service
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "CTR1")

                ' CRD1L is the customer's ship-to address whose name equals the equipment's
                ' U_IXVINOR_Agence.
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and Address IN (select U_IXVINOR_Agence from OINS where InsID=" & IdFe.ToString & ")", ADOcnSBO)
                ADOda.Fill(myDs, "CRD1L")

                ' CRD1D is the ship-to address named by the ShipToCode on the quote of each rental
                ' contract of the card. It is filled even under ForceLectureInfosCS, and the
                ' ContractID branch appends to it again without a guard, so it can hold repeated
                ' rows.
                adm1 = "select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and Address IN (select ShipToCode FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code WHERE t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')  )"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                ADOda.Fill(myDs, "CRD1D")

                'Ajout requette contrat service
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select top 1 T1.*, convert(varchar,T1.U_Date1,103) as SmallDate1, convert(varchar,T1.U_Date2,103) as SmallDate2, isnull(T2.Name,'') as 'AncienEntrepot'  from [@IXVINOR_NORNEFEN_EVTFE] T1 left Join [@MG2S_AgencesInt] T2 on T2.Code=T1.U_Libelle1 and T1.U_Nature='14' where T1.U_insID=" & IdFe.ToString & " order by cast(T1.code as int) desc", ADOcnSBO)
                ' Latest event of the card, by numeric code, with AncienEntrepot taken from
                ' [@MG2S_AgencesInt] for nature '14' events only. The next query appends the
                ' latest event again without that column, so EVTFE holds up to two rows, the
                ' joined one first.
                ADOda.Fill(myDs, "EVTFE")

                ' LOY sums the quote lines whose item code starts with "FA", except FA90000, over
                ' the card's rental contracts. Total is the sum of LineTotal and Mens the sum of
                ' LineTotal/Quantity. A line of 24 at 50 with a 10% discount has LineTotal 1080,
                ' giving Total 1080 and Mens 45; LOYBRUT below uses PriceBefDi and gives 1200 and
                ' 50.
                adm1 = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code In (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R') "
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ' The serial filter appended above reads the first OINS row. An OINS table without
                ' rows makes Rows(0) throw, and the fusion ends in the Catch with the copy still
                ' open in Word. Multi-row templates keep every line of the contracts.
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "LOY")

                'Fiche de rattachement à partir de modifs de rattachement
                'Ajout requette contrat service
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2 from [@IXVINOR_NORNEFEN_EVTFE] where U_insID=" & IdFe.ToString & " order by cast(code as int) desc", ADOcnSBO)
                ADOda.Fill(myDs, "EVTFE")

                adm1 = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code In (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R') "
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "LOYBRUT")

                ' SRV and SRVBRUT use the item codes starting with "FE" instead, with the same
                ' Total and Mens arithmetic and no excluded code.
                adm1 = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "SRV")

                adm1 = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID =" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "SRVBRUT")

                ' RA and RABRUT cover only item FA90000 and return text. The result is "Non
                ' Souscrite" when the rounded sum is 0; otherwise it is the amount with a comma as
                ' decimal mark followed by " € H.T.", so 12.50 becomes "12,50 € H.T.".
                adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "RA")

                adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "RABRUT")

                ' 1ER takes every quote line under the fixed label "du 1er au 24ème mois". 2ND
                ' below excludes FA90000 and labels the rest "du 25ème au Nème mois", where N is
                ' the longest contract length in months. DATEDIFF in months from the start to the
                ' day after the end gives 36 for a contract running from the first day of a month
                ' to the last day of its 36th month.
                adm1 = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "1ER")

                adm1 = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "1ERBRUT")
                adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "2ND")

                adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                'Filtre sur l'ID SAP
                If Not MultiRowsDoc Then adm1 &= " AND (U_IXVINOR_SERIAL='" & StrClean(myDs.Tables("OINS").Rows(0).Item("internalSN").ToString, False) & "') "
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "2NDBRUT")

                ' ECH has one row per rental contract quote. NBECH is the length in the frequency
                ' unit (M months, A years, S weeks, J days) divided by U_frequQTE. MNTECH is the
                ' quote total without VAT, MENS is MNTECH / U_frequQTE, AN is MENS × 12, and
                ' TOTECH is MNTECH × NBECH. Example: 36 months, U_frequQTE 3, DocTotal 360 and
                ' VatSum 60 give NBECH 12, MNTECH 300, MENS 100, AN 1200 and TOTECH 3600. Any
                ' other unit gives NULL.
                adm1 = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) AS MENS,CAST(((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE)*12 as Numeric(19,2)) AS AN,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC from [@ixviNor_ContratService] t0 inner join octr on octr.contractid=t0.code inner join oqut on oqut.docnum=t0.U_numdevis AND OQUT.U_IXVINOR_ContractID=T0.Code where t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "ECH")

                ' ECHBRUT repeats ECH with pre-discount totals computed per quote in a subquery.
                ' TotalHTBefDI is the sum of PriceBefDi × Quantity, and TotalTTCBefDI adds each
                ' line's VatPrcnt, so a line worth 100 at 20% counts as 120.
                adm1 = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) AS NBECH,  CAST((oqutbrut.TotalHTBefDI) as Numeric(19,2)) AS MNTECH, CAST((oqutbrut.TotalTTCBefDI) as Numeric(19,2)) AS MNTECHTTC, CAST((oqutbrut.TotalHTBefDI) / U_frequQTE as Numeric(19,2)) AS MENS,CAST(((oqutbrut.TotalHTBefDI) / U_frequQTE)*12 as Numeric(19,2)) AS AN,CAST((oqutbrut.TotalHTBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, CAST((oqutbrut.TotalTTCBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC from [@ixviNor_ContratService] t0 inner join octr on octr.contractid=t0.code inner join (select qut1.docentry, docnum, sum(PriceBefDi*Quantity) as TotalHTBefDI, sum(LineTotal) as TotalHT, sum(PriceBefDi*Quantity*(1+(VatPrcnt/100))) as TotalTTCBefDI, sum(LineTotal*(1+(VatPrcnt/100))) as TotalTTC, oqut.U_IXVINOR_ContractID from qut1 inner join oqut on oqut.docentry=qut1.docentry group by qut1.docentry, docnum, oqut.U_IXVINOR_ContractID) oqutbrut on oqutbrut.docnum=t0.U_numdevis AND OQUTbrut.U_IXVINOR_ContractID=T0.Code where t0.code  in (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & IdFe.ToString & " AND SrvcType='R')"

                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "ECHBRUT")

                ' ModePaiement joins the payment method description with the payment terms name,
                ' stripped of "Cl - " and "Fr - ". ModePaiementAuto uses the alternate method
                ' U_IXVINOR_PCLI_DST with terms U_IXVINOR_CCLI_DST when that method exists, and
                ' otherwise the main one. The INNER JOINs drop quotes without payment terms or
                ' main payment method.
                adm1 = "SELECT PymntGroup, OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' AS ModePaiement, OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' AS ModePaiement2, CASE WHEN OPYM2.Descript IS NULL THEN OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' ELSE OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' END AS ModePaiementAuto, * FROM [@IXVINOR_ContratService] T0 INNER JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN OCTG ON OCTG.GroupNum=OQUT.GroupNum INNER JOIN OPYM ON OPYM.PayMethCod=OQUT.PeyMethod LEFT JOIN OPYM OPYM2 ON OPYM2.PayMethCod=OQUT.U_IXVINOR_PCLI_DST WHERE T0.Code IN (SELECT OCTR.ContractID FROM CTR1 LEFT JOIN OCTR ON OCTR.ContractID=CTR1.ContractID WHERE CTR1.insID=" & IdFe.ToString & " AND SrvcType='R')"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not ForceLectureInfosCS Then ADOda.Fill(myDs, "OQUT")
            End If

            ' ContractID branch: the same kinds of tables, read for the given contract. Each Fill
            ' is guarded by Tables.Contains, so tables already filled from the equipment win. Only
            ' the tables skipped under ForceLectureInfosCS, or those never filled because IdFe is
            ' 0, come from the contract. CRD1D is the exception and is always filled again.
            If ContractID <> 0 Then
                adm1 = "SELECT * FROM dbo.IXVINOR_fnNorneFen_FusionOCTRbyContractID(" & ContractID.ToString & ")"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                ' The contract's OCTR comes from an SQL function keyed by contract id, where the
                ' equipment branch used the function keyed by card.
                If Not myDs.Tables.Contains("OCTR") Then ADOda.Fill(myDs, "OCTR")

                adm1 = "select * from ctr1 where ctr1.contractid=" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("CTR1") Then ADOda.Fill(myDs, "CTR1")

                adm1 = "SELECT * FROM dbo.IXVINOR_fnNorneFen_FusionOINSbyContractID(" & ContractID.ToString & ")"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("OINS") Then ADOda.Fill(myDs, "OINS")

                ' CRD1L here is the ship-to address named by U_IXVINOR_Agence on any equipment of
                ' the contract.
                adm1 = "select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and Address IN (select U_IXVINOR_Agence from OINS left join ctr1 on ctr1.insID=OINS.InsId where ctr1.contractid=" & ContractID.ToString & ")"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("CRD1L") Then ADOda.Fill(myDs, "CRD1L")

                adm1 = "select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and Address IN (select ShipToCode FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code WHERE t0.code =" & ContractID.ToString & " )"
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                ADOda.Fill(myDs, "CRD1D")

                'Ajout requette contrat service
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2 from [@IXVINOR_NORNEFEN_EVTCS] where U_ContractID=" & ContractID.ToString & " order by cast(code as int) desc", ADOcnSBO)
                ' EVTCS, the latest contract event, is filled only in this branch. A fusion for an
                ' equipment alone therefore passes no EVTCS table to FusionWord.
                If Not myDs.Tables.Contains("EVTCS") Then ADOda.Fill(myDs, "EVTCS")

                'Fiche de rattachement à partir de modifs de rattachement
                'Ajout requette contrat service
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select top 1 T1.*, convert(varchar,T1.U_Date1,103) as SmallDate1, convert(varchar,T1.U_Date2,103) as SmallDate2, isnull(T2.Name,'') as 'AncienEntrepot'  from [@IXVINOR_NORNEFEN_EVTFE] T1 left Join [@MG2S_AgencesInt] T2 on T2.Code=T1.U_Libelle1 and T1.U_Nature='14' where T1.U_insID IN (select InsID from ctr1 where contractid=" & ContractID.ToString & ") order by cast(T1.code as int) desc", ADOcnSBO)
                ' Latest event across all the contract's equipments. It is skipped whenever the
                ' equipment branch has already filled EVTFE.
                If Not myDs.Tables.Contains("EVTFE") Then ADOda.Fill(myDs, "EVTFE")

                adm1 = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) AS MENS,CAST(((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE)*12 as Numeric(19,2)) AS AN,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC from [@ixviNor_ContratService] t0 inner join octr on octr.contractid=t0.code inner join oqut on oqut.docnum=t0.U_numdevis AND OQUT.U_IXVINOR_ContractID=T0.Code where t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("ECH") Then ADOda.Fill(myDs, "ECH")

                adm1 = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) AS NBECH,  CAST((oqutbrut.TotalHTBefDI) as Numeric(19,2)) AS MNTECH, CAST((oqutbrut.TotalTTCBefDI) as Numeric(19,2)) AS MNTECHTTC, CAST((oqutbrut.TotalHTBefDI) / U_frequQTE as Numeric(19,2)) AS MENS,CAST(((oqutbrut.TotalHTBefDI) / U_frequQTE)*12 as Numeric(19,2)) AS AN,CAST((oqutbrut.TotalHTBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, CAST((oqutbrut.TotalTTCBefDI) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC from [@ixviNor_ContratService] t0 inner join octr on octr.contractid=t0.code inner join (select qut1.docentry, docnum, sum(PriceBefDi*Quantity) as TotalHTBefDI, sum(LineTotal) as TotalHT, sum(PriceBefDi*Quantity*(1+(VatPrcnt/100))) as TotalTTCBefDI, sum(LineTotal*(1+(VatPrcnt/100))) as TotalTTC, oqut.U_IXVINOR_ContractID from qut1 inner join oqut on oqut.docentry=qut1.docentry group by qut1.docentry, docnum, oqut.U_IXVINOR_ContractID) oqutbrut on oqutbrut.docnum=t0.U_numdevis AND OQUTbrut.U_IXVINOR_ContractID=T0.Code where t0.code  =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)

                'Ajout requette contrat service
                adm1 = "SELECT CAST(SUM(LineTotal) AS Numeric(19,2)) AS Total, CAST(SUM(LineTotal/Quantity) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =" & ContractID.ToString
                ' This branch has no serial filter, so amounts cover every line of the contract's
                ' quote. Unlike the equipment branch, LOY and LOYBRUT here have no COALESCE, so a
                ' contract without matching lines yields NULL rather than 0 in Total and Mens.
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("LOY") Then ADOda.Fill(myDs, "LOY")

                adm1 = "SELECT CAST(SUM(PriceBefDi*Quantity) AS Numeric(19,2)) AS Total, CAST(SUM(PriceBefDi) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("LOYBRUT") Then ADOda.Fill(myDs, "LOYBRUT")

                adm1 = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("SRV") Then ADOda.Fill(myDs, "SRV")

                adm1 = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("SRVBRUT") Then ADOda.Fill(myDs, "SRVBRUT")

                adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("RA") Then ADOda.Fill(myDs, "RA")

                adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("RABRUT") Then ADOda.Fill(myDs, "RABRUT")

                adm1 = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("1ER") Then ADOda.Fill(myDs, "1ER")

                adm1 = "SELECT N'du 1er au 24ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("1ERBRUT") Then ADOda.Fill(myDs, "1ERBRUT")

                adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code =" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("2ND") Then ADOda.Fill(myDs, "2ND")
                adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Total, REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code =" & ContractID.ToString

                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("2NDBRUT") Then ADOda.Fill(myDs, "2NDBRUT")

                adm1 = "SELECT PymntGroup, OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' AS ModePaiement, OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' AS ModePaiement2, CASE WHEN OPYM2.Descript IS NULL THEN OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' ELSE OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' END AS ModePaiementAuto, * FROM [@IXVINOR_ContratService] T0 INNER JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN OCTG ON OCTG.GroupNum=OQUT.GroupNum INNER JOIN OPYM ON OPYM.PayMethCod=OQUT.PeyMethod LEFT JOIN OPYM OPYM2 ON OPYM2.PayMethCod=OQUT.U_IXVINOR_PCLI_DST WHERE T0.Code = " & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("OQUT") Then ADOda.Fill(myDs, "OQUT")
            End If

            'Fusions Multi-Equipements pour les contrats de services
            'Dans le cas des contrats de services standards on relit par ce script le CTR1 correct (sinon il est resté sur un seul InsID)
            If Not insID Is Nothing AndAlso insID.Length > 1 Then
                With docCourant.Range().Find
                    If .Execute("<FOREACH:CTR1>") Then
                        myDs.Tables("CTR1").Clear()
                        ' The rebuilt CTR1 keeps only rental lines of contracts of type 'S'. Clear
                        ' removes the rows but keeps the columns, so the refill lines up with
                        ' them.
                        adm1 = "select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where SrvcType='R' AND OCTR.CntrcType='S' and ctr1.insID in ("
                        For i As Integer = 0 To (insID.Length - 1)
                            adm1 &= insID(i).ToString & ", "
                        Next
                        ' Left trims the final ", ". For insID {12, 0, 40} the query ends with "in
                        ' (12, 0, 40)"; the 0 matches nothing.
                        adm1 = Microsoft.VisualBasic.Left(adm1, adm1.Length - 2) & ")"
                        ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                        ADOda.Fill(myDs, "CTR1")
                    End If
                End With
            End If
            If Not insID Is Nothing AndAlso insID.Length > 1 Then
                With docCourant.Range().Find
                    If .Execute("<FOREACH:OINS>") Then
                        ' OINS is refilled with every card in insID. The serial filters above have
                        ' already run on the single-card OINS, so they are unaffected.
                        myDs.Tables("OINS").Clear()
                        adm1 = "select * from OINS where insID in ("
                        For i As Integer = 0 To (insID.Length - 1)
                            adm1 &= insID(i).ToString & ", "
                        Next
                        adm1 = Microsoft.VisualBasic.Left(adm1, adm1.Length - 2) & ")"
                        ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                        ADOda.Fill(myDs, "OINS")
                    End If
                End With
                'Fusions ; "<FOREACH:CTR1>" et "<FOREACH:OINS>"
            End If

            'Dans le cas d'un contrat reconduit les périodes et les montants HT seront les mêmes
            If myDs.Tables.Contains("1ER") AndAlso myDs.Tables("1ER").Rows(0).Item("Mens").ToString = myDs.Tables("2ND").Rows(0).Item("Mens").ToString AndAlso myDs.Tables("OCTR").Rows.Count > 0 Then
                ' Equal monthly strings for both periods are taken as a renewal at the same price.
                ' 1ER gets the full length from OCTR's NBMOIS, e.g. "du 1er au 36ème mois", and
                ' 2ND is blanked so the template prints a single period. "1ER", "2ND" and "OCTR"
                ' are filled together, from the card or the contract; with neither (a frame
                ' contract) there is no period. The aggregate queries always return one row, so
                ' Rows(0) exists whenever the table does.
                myDs.Tables("1ER").Rows(0).Item("Periode") = "du 1er au " & myDs.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                myDs.Tables("2ND").Rows(0).Item("Periode") = ""
                myDs.Tables("2ND").Rows(0).Item("Mens") = ""
                myDs.Tables("2ND").Rows(0).Item("Total") = ""
            End If

            If myDs.Tables.Contains("1ERBRUT") AndAlso myDs.Tables("1ERBRUT").Rows(0).Item("Mens").ToString = myDs.Tables("2NDBRUT").Rows(0).Item("Mens").ToString AndAlso myDs.Tables("OCTR").Rows.Count > 0 Then
                myDs.Tables("1ERBRUT").Rows(0).Item("Periode") = "du 1er au " & myDs.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                myDs.Tables("2NDBRUT").Rows(0).Item("Periode") = ""
                myDs.Tables("2NDBRUT").Rows(0).Item("Mens") = ""
                myDs.Tables("2NDBRUT").Rows(0).Item("Total") = ""
            End If

            'Correction du marqueur de l'entrée après le renouvellement
            'L'entrée prévue doit se calculer à partir de la date de fin du contrat
            'On vérifie si le contrat est plus à jour (par rapport à la date de création de l'avenant)
            'Dans ce cas il faut proposer la fin de contrat 
            'sinon le motif de la perte du chantier?
            'Maj mise à jour suivant fin de période <=> Motif = perte chantier

            adm1 = "Select 1 as code"

            ' INFOS is built as one constant row starting with code 1. CONTACT comes from CRD1D's
            ' U_CONTACT when it is set, otherwise from the customer's CntctPrsn, with quotes
            ' doubled so that the value stays a valid SQL literal. With neither row present, the
            ' column is left out.
            If myDs.Tables.Contains("CRD1D") AndAlso myDs.Tables("CRD1D").Rows.Count <> 0 AndAlso GetStr(myDs.Tables("CRD1D").Rows(0).Item("U_CONTACT"), False) <> "" Then
                adm1 &= ", '" & myDs.Tables("CRD1D").Rows(0).Item("U_CONTACT").ToString.Replace("'", "''") & "' AS CONTACT"
            ElseIf myDs.Tables("OCRD").Rows.Count <> 0 Then
                adm1 &= ", '" & myDs.Tables("OCRD").Rows(0).Item("CntctPrsn").ToString.Replace("'", "''") & "' AS CONTACT"
            End If

            ' With a contract, Observation is "fin de contrat" when the first OCTR row's EndDate
            ' is already past, and "perte du chantier" otherwise. NBFE counts the CTR1 lines of
            ' that contract, which turns the constant row into a one-row aggregate over ctr1.
            ' Without a contract, both are empty strings and the SELECT has no FROM.
            If myDs.Tables.Contains("OCTR") AndAlso myDs.Tables("OCTR").Rows.Count <> 0 Then
                If myDs.Tables("OCTR").Rows(0).Item("EndDate") < Now Then
                    adm1 &= ", 'fin de contrat' AS Observation"
                Else
                    adm1 &= ", 'perte du chantier' AS Observation"
                End If

                adm1 &= ", count(*) as NBFE  from ctr1 where ctr1.contractId=" & myDs.Tables("OCTR").Rows(0).Item("ContractId").ToString
            Else
                adm1 &= ", '' AS Observation, '' AS NBFE"
            End If
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "INFOS")

            SBOTools.AddLog("NorneFen : DoFusion>Start", 5)
            ' FusionWord receives every table filled above under its name. Clear then empties the
            ' rows, but the tables and their columns stay in myDs.
            MG2S_WordLibrary.MG2S_WordLibrary.FusionWord(docCourant, myDs)
            SBOTools.AddLog("NorneFen : DoFusion>Done", 5)
            myDs.Clear()

            ' Only amendments and direct-debit authorisations are saved and attached here. A
            ' contract copy stays open in Word as merged.
            If TypeModele = EnumTypeModele.Avenant OrElse TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                'Traitement pour vérifier qu'un dossier des avenants spécifique a bien été paramétré
                'La version SBO ne gère pas bien le cas ou les piéces jointes et les avenant sont dans le mëme dossier d'ou les erreurs du SPY en PJ qui viennent suprimer les avenant
                If SBOcomp.AttachMentPath = Dos_Avt Then
                    ' Leaving here skips the Save, so the merged copy stays open and unsaved in
                    ' Word and nothing is attached.
                    SBOTools.SetStatusBarMessage("NorneFen : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", CType(20, SAPbouiCOM.BoMessageTime), True)
                    Exit Sub
                End If
                SBOTools.AddLog("NorneFen : Word>Save&Close&Quit", 5)
                ' Saved and closed before attaching, so the file under Dos_Avt is complete when
                ' Attachments2 picks it up.
                docCourant.Save()
                docCourant.Close()

                oBoCardCode = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
                'Debut version 33
                ocon = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                CntServ = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
                'Fiche Contrat de service ; FicheBip

                If TypeModele = EnumTypeModele.Avenant And (PrefixDoc = "Av_Destruction" Or PrefixDoc = "Av_TrfDepot") Then
                    ' For the "Av_Destruction" and "Av_TrfDepot" amendments, the file is attached
                    ' to the equipment card rather than the contract. With IdFe 0, or a card
                    ' GetByKey cannot load, nothing is attached and no message is shown.
                    FeCustEquip = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oCustomerEquipmentCards), SAPbobsCOM.CustomerEquipmentCards)
                    If IdFe <> 0 AndAlso FeCustEquip.GetByKey(IdFe) Then

                        oAttachment = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2), SAPbobsCOM.Attachments2)
                        ' A card with AttachmentEntry 0 has no attachment record yet. A new record
                        ' is added with this file as its only line, and its key, read through
                        ' GetNewObjectKey, is written back to the card.
                        If FeCustEquip.AttachmentEntry = 0 Then

                            oAttachmentLines = oAttachment.Lines

                            ' On a new Attachments2 the first line is filled directly, without
                            ' Lines.Add.
                            oAttachmentLines.FileName = NomFichierCopieModele
                            oAttachmentLines.FileExtension = ext
                            oAttachmentLines.SourcePath = Dos_Avt
                            ' On failure, GenereMsgBox tells the user which file to attach by
                            ' hand, using the DI API's last error.
                            If oAttachment.Add() <> 0 Then
                                GenereMsgBox("la fiche equipement n°" & IdFe.ToString _
                                                      & "(Code Article : " & FeCustEquip.ItemCode _
                                                      & "; SN : " & FeCustEquip.InternalSerialNum & ")" _
                                                      , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext)
                            Else
                                'Mise a jour de la FicheEquipement des nouveau N° de pièce jointe
                                FeCustEquip.AttachmentEntry = CInt(SBOcomp.GetNewObjectKey())
                                If FeCustEquip.Update <> 0 Then
                                    GenereMsgBox("la fiche equipement n°" & IdFe.ToString _
                               & "(Code Article : " & FeCustEquip.ItemCode _
                               & "; SN : " & FeCustEquip.InternalSerialNum & ")" _
                                                      , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext)

                                Else
                                    'Mise à jour de la table des annulations
                                    clsAnnulation.AddPieceJointes(Operation, IdFe.ToString, clsAnnulation.enTypeElement.FicheEquipement, NomFichierCopieModele)
                                    'Mise a jour  de la table des Documents
                                    docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext)
                                End If

                            End If
                        Else
                            ' With an existing record, a line is appended with Lines.Add and the
                            ' record is updated. A record key that GetByKey cannot load leaves the
                            ' file unattached, with no message.
                            If oAttachment.GetByKey(FeCustEquip.AttachmentEntry) Then
                                oAttachmentLines = oAttachment.Lines
                                'Ajout dans le cas de Rappatriement d'une Pièce Jointe dans un dossier traduit
                                oAttachmentLines.Add()
                                oAttachmentLines.FileName = NomFichierCopieModele
                                oAttachmentLines.FileExtension = ext
                                oAttachmentLines.SourcePath = Dos_Avt
                                If oAttachment.Update <> 0 Then

                                    GenereMsgBox("la fiche equipement n°" & IdFe.ToString _
                                                        & "(Code Article : " & FeCustEquip.ItemCode _
                                                        & "; SN : " & FeCustEquip.InternalSerialNum & ")" _
                                                        , Dos_Avt & "\" & NomFichierCopieModele _
                                                        & "." & ext, FeCustEquip.AttachmentEntry)
                                Else
                                    'Mise à jour de la table des annulations
                                    clsAnnulation.AddPieceJointes(Operation, IdFe.ToString, clsAnnulation.enTypeElement.FicheEquipement, NomFichierCopieModele)
                                    'Mise a jour  de la table des Documents
                                    docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext)
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeModele = EnumTypeModele.Avenant Or TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                    If ContractID = 0 And IdFe <> 0 Then
                        'Recherche du ContractID du dernier contrat associé à la demande d'échange réalisés
                        ocon.DoQuery("select * from octr left join ctr1 on octr.ContractID=ctr1.ContractID where ctr1.InsID=" & IdFe.ToString & " AND SrvcType='R'")
                        ' Takes the first rental (SrvcType 'R') contract line of the equipment;
                        ' the query has no ORDER BY. This writes the module-level ContractID,
                        ' which keeps its value after DoFusion returns; bOK_Click's loop gives it
                        ' back its value before the next equipment.
                        If Not ocon.EoF Then ContractID = Integer.Parse(ocon.Fields.Item("ContractID").Value.ToString)
                    End If

                    ' Attaching to the contract follows the same rule, new record or appended
                    ' line, on the contract's AttachmentEntry.
                    If ContractID <> 0 Then
                        'Debut version 33
                        If CntServ.GetByKey(ContractID) Then
                            oAttachment = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2), SAPbobsCOM.Attachments2)
                            'Traitement dans le cas ou le lien vers les piéces jointes (utilisé dans Opti'One) n'a pas été établi (sur une machine du projet par exemple)
                            If (CntServ.AttachmentEntry = 0) Then

                                oAttachmentLines = oAttachment.Lines

                                oAttachmentLines.FileName = NomFichierCopieModele
                                oAttachmentLines.FileExtension = ext
                                oAttachmentLines.SourcePath = Dos_Avt
                                'Ajout dans le cas de Rappatriement d'une Pièce Jointe dans un dossier traduit
                                If oAttachment.Add() <> 0 Then
                                    GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                  , Dos_Avt & "\" & NomFichierCopieModele _
                                                  & "." & ext)
                                Else
                                    CntServ.AttachmentEntry = CInt(SBOcomp.GetNewObjectKey())

                                    If CntServ.Update <> 0 Then
                                        GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                      , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext)
                                    Else
                                        'Mise à jour de la table des annulations
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, NomFichierCopieModele)
                                        'Mise a jour  de la table des Documents
                                        docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext)
                                    End If
                                End If

                            Else
                                If oAttachment.GetByKey(CntServ.AttachmentEntry) Then
                                    oAttachmentLines = oAttachment.Lines
                                    ' Before appending, each existing line is probed by opening
                                    ' its file under AttachMentPath in append mode and closing it
                                    ' at once. A file that opens gets Override tYES; one that
                                    ' cannot be opened, for example because it is locked, gets
                                    ' tNO. Append mode creates a file that does not exist yet.
                                    For i As Integer = 1 To oAttachmentLines.Count
                                        ' SetCurrentLine is zero-based while the loop counts from
                                        ' 1, hence the i - 1.
                                        oAttachmentLines.SetCurrentLine(i - 1)
                                        Try

                                            Dim err As New StreamWriter(SBOcomp.AttachMentPath & oAttachmentLines.FileName & "." & oAttachmentLines.FileExtension, True)
                                            err.Close()
                                            oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tYES

                                        Catch ex As Exception
                                            oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    Next

                                    ' The appended line carries the new amendment and is marked
                                    ' not to override.
                                    oAttachmentLines.Add()
                                    oAttachmentLines.FileName = NomFichierCopieModele
                                    oAttachmentLines.FileExtension = ext
                                    oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                    oAttachmentLines.SourcePath = Dos_Avt
                                    If oAttachment.Update <> 0 Then

                                        GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                      , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext, CntServ.AttachmentEntry)
                                    Else
                                        'Mise à jour de la table des annulations
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, NomFichierCopieModele)
                                        'Rajout de l'ouverture via Word
                                        If ext.StartsWith("doc") Then docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext, [ReadOnly]:=True)
                                    End If
                                End If
                            End If
                        Else
                            SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", CType(5, SAPbouiCOM.BoMessageTime), True)
                        End If
                        'Fin version 33
                    Else
                        SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", CType(5, SAPbouiCOM.BoMessageTime), True)
                    End If

                    'rajout de la modif pour le chemin des auto de prelevement
                    If TypeModele = EnumTypeModele.AutorisationDePrelevement _
                       AndAlso oBoCardCode.GetByKey(CardCode) AndAlso oBoCardCode.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value <> SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext Then
                        'Mise à jour AuthPel
                        oBoCardCode.UserFields.Fields.Item("U_IXVINOR_AuthPrel").Value = SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext
                        ' This block runs only for direct-debit authorisations, and only when the
                        ' stored value differs. It sets the customer's U_IXVINOR_AuthPrel to the
                        ' copy in AttachMentPath whether or not attaching to the contract
                        ' succeeded.
                        If oBoCardCode.Update <> 0 Then
                            SBOTools.SetStatusBarMessage("NorneFen : DoFusion : " & SBOcomp.GetLastErrorDescription, CType(5, SAPbouiCOM.BoMessageTime), True)
                        Else
                            'Mise à jour de la table des annulations
                            clsAnnulation.AddPieceJointes(Operation, CardCode, clsAnnulation.enTypeElement.FichePartenaire, SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & "." & ext)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' On failure the rows are dropped too. Word stays open with the document in whatever
            ' state it reached.
            myDs.Clear()
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
            Exit Sub
        End Try
    End Sub

    'Génération d'un message d'erreur inquent en cas d'échec dans l'ajout d'une piece jointe 
    Private Sub GenereMsgBox(ByVal pObjectName As String, ByVal pFileName As String, Optional ByVal pAttachementEntry As Integer = -1)
        ' Builds the message shown when attaching fails: the object, the file to attach by hand,
        ' and, when pAttachementEntry is not -1, every path already listed in ATC1 for that
        ' record. GetLastErrorDescription is read last, so callers invoke this right after the DI
        ' API call that failed.
        Dim err As String
        err = "Une erreur s'est produite lors de l'ajout de la pièce jointe sur " & pObjectName & vbNewLine
        err &= "Veuillez ajouter la pièce jointe suivante manuellement : " & vbNewLine
        err &= pFileName & vbNewLine
        If pAttachementEntry <> -1 Then
            Dim Rs As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' trgtPath is cast to nvarchar(max) before concatenation. Each row yields
            ' folder\name.ext, so a line with FileName "Av_X" and FileExt "doc" in folder P gives
            ' "P\Av_X.doc".
            Rs.DoQuery("select cast(trgtPath as nvarchar(max))+'\'+FileName +'.'+FileExt  from ATC1 where AbsEntry = " & pAttachementEntry.ToString)
            Dim ListOfFile As String = ""
            While Not Rs.EoF
                ListOfFile &= Rs.Fields.Item(0).Value.ToString & vbNewLine
                Rs.MoveNext()
            End While
            ' The heading is added only when at least one ATC1 row came back.
            If ListOfFile <> "" Then
                err &= "Liste des pièces jointes inaccessibles : " & vbNewLine
                err &= ListOfFile
            End If
        End If
        err &= vbNewLine
        err &= "Détail de l'erreur : " & SBOcomp.GetLastErrorDescription()
        SBOTools.SetMessageBox(err, "Echec à l'ajout de la pièce jointe")
    End Sub

    ''' <summary>
    ''' Merges an amendment template for a request. It follows DoFusion's copy, open, fill, merge
    ''' and attach sequence, but reads only company, customer, item, site and contract tables, puts
    ''' no equipment id in the name, and attaches only to the contract.
    ''' </summary>
    Public Sub DoFusionDemande(ByVal pCheminFichierWordModele As String)
        Dim myLib As New MG2S_WordLibrary.MG2S_WordLibrary
        Dim NomFichierSortie As String
        Dim appWord As Microsoft.Office.Interop.Word.Application
        Dim docCourant As Microsoft.Office.Interop.Word.Document

        Dim myDs As New DataSet

        Dim CntServ As SAPbobsCOM.ServiceContracts

        Dim oAttachment As SAPbobsCOM.Attachments2
        Dim oAttachmentLines As SAPbobsCOM.Attachments2_Lines

        'Gestion du nom des fichiers
        Dim ext As String = "doc"
        Dim Dos_Avt As String

        Try
            SBOTools.AddLog("DoFusionDemande(" & pCheminFichierWordModele.ToString, 4)

            Dim NomFichierCopieModele As String
            Select Case TypeModele
                ' Without an equipment, the name is the prefix, the customer, an optional "_Cnt"
                ' with the contract id, and the time stamp. Two requests for the same contract in
                ' the same minute collide in File.Copy.
                Case EnumTypeModele.Avenant
                    NomFichierSortie = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    Dos_Avt = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"
                    'Attribution d'un nom d'avenant gérant les reconductions
                    NomFichierCopieModele = PrefixDoc & "_" & CardCode
                    If ContractID <> 0 Then NomFichierCopieModele &= "_Cnt" & ContractID.ToString
                    NomFichierCopieModele &= "_" & Format(Now(), "yyyyMMddhhmm")
                    NomFichierCopieModele = CleanNomChamp(NomFichierCopieModele)
                    NomFichierSortie = NomFichierSortie & "\" & NomFichierCopieModele & ".doc"

                ' Only amendments are accepted, and bOK_Click calls this only with TypeModele
                ' Avenant.
                Case Else
                    SBOtools.StatusBarSetText("NorneFen : Fusion Word impossible : TypeModele non reconnu", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
                    Exit Sub
            End Select

            File.Copy(pCheminFichierWordModele, NomFichierSortie)

            SBOTools.StatusBarSetText("Chargement de MS Word...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            appWord = New Microsoft.Office.Interop.Word.Application
            appWord.Visible = True

            SBOTools.StatusBarSetText("Chargement du modèle de document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            docCourant = appWord.Documents.Open(NomFichierSortie.ToString, [ReadOnly]:=False)

            SBOTools.StatusBarSetText("Fusion du document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))

            'Fusion fiche société

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ADOda.Fill(myDs, "OADM")

            Dim adm1 As String
            adm1 = "SELECT [CurrPeriod]," & _
                       "UPPER([Street]) AS [Street]," & _
                       "[StreetF]," & _
                       "UPPER([Block]) AS [Block]," & _
                       "[BlockF]," & _
                       "UPPER([City]) as [City]," & _
                       "[CityF]," & _
                       "[ZipCode],[ZipCodeF]," & _
                       "[County],[CountyF]," & _
                       "[State],[Country], " & _
                       "[IntrntAdrs],[Code]," & _
                       "[AssType],[CompnyType]," & _
                       "[NatureBiz],[TaxIdNum4]," & _
                       "[TaxIdNum5],[TaxIdNum6]," & _
                       "[LogInstanc],[AddrType],[AddrTypeF], " & _
                       "[StreetNo],[StreetNoF]," & _
                       "[Building],[BuildingF]," & _
                       "[EccNo]," & _
                       "[CERegNo],[CERange]," & _
                       "[CEDivision],[CeComRate]," & _
                       "[MenuCode],[Jurisd], " & _
                       "[STDCode],[STDCodeF]," & _
                       "[CompNature],[EconActT]," & _
                       "[CredCOrig],[IPIPeriod]," & _
                       "[CoopAssocT],[DspIBPDoc]," & _
                       "[DspIITMDoc]" & _
                       "FROM [ADM1] "

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "ADM1")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & StrClean(CardCode, False) & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OCRD")
            ' Unlike DoFusion, CRD1 here is the customer's bill-to address whose Street equals the
            ' Address field of OCRD, and no CRD1B or CRD1S table is built.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='B' and street in (select address from ocrd where cardcode='" & StrClean(CardCode, False) & "')", ADOcnSBO)
            ADOda.Fill(myDs, "CRD1")
            ' itemCode and chantier are set by the caller. ResetParam empties itemCode but not
            ' chantier.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from OITM where ItemCode='" & StrClean(itemCode, False) & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OITM")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from [@IXVINOR_CHANTIERS] where U_Nom='" & StrClean(chantier, False) & "' and U_CodeCli='" & StrClean(CardCode, False) & "'", ADOcnSBO)
            ADOda.Fill(myDs, "CHANTIER")

            If ContractID <> 0 Then
                ' OCTR adds dd/mm/yyyy text (style 103) of the visit dates, the start and end
                ' dates, U_IXVINOR_FININIT and U_IXVINOR_FINCTR, plus NBMOIS as in DoFusion.
                ' Periodicite is derived from U_FrequUnite and U_FrequQTE. M with 1, 2 or 3 gives
                ' "Mensuelle", "Bimestrielle" or "Trimestrielle", and M with 6 gives "6 mois". A,
                ' S and J give "Annuelle", "Hebdomadaire" and "Journalière". Any other value gives
                ' NULL.
                adm1 = "select *, convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4, convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4, convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4, convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR,DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS, CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière'END as Periodicite from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID where octr.contractid=" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("OCTR") Then ADOda.Fill(myDs, "OCTR")

                ' The contract's CTR1 lines are stored under the table name EVTCS here, not CTR1.
                adm1 = "select * from ctr1 where ctr1.contractid=" & ContractID.ToString
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                If Not myDs.Tables.Contains("EVTCS") Then ADOda.Fill(myDs, "EVTCS")

                'Fiche de rattachement à partir de modifs de rattachement
                ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select top 1 *, convert(varchar,U_Date1,103) as SmallDate1, convert(varchar,U_Date2,103) as SmallDate2 from [@IXVINOR_NORNEFEN_EVTFE] where U_InsID IN (select InsID from ctr1 where contractid=" & ContractID.ToString & ") order by cast(code as int) desc", ADOcnSBO)
            End If


            ' With ContractID 0, only the company, customer, item and site tables reach
            ' FusionWord.
            MG2S_WordLibrary.MG2S_WordLibrary.FusionWord(docCourant, myDs)
            myDs.Clear()

            If TypeModele = EnumTypeModele.Avenant Then

                'Traitement pour vérifier qu'un dossier des avenants spécifique a bien été paramétré
                'La version SBO ne gère pas bien le cas ou les piéces jointes et les avenant sont dans le mëme dossier d'ou les erreurs du SPY en PJ qui viennent suprimer les avenant
                If SBOcomp.AttachMentPath = Dos_Avt Then
                    ' The same folder check as in DoFusion. When it fails, the copy stays open and
                    ' unsaved and no attachment is made.
                    SBOTools.SetStatusBarMessage("NorneFen : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", CType(20, SAPbouiCOM.BoMessageTime), True)
                    Exit Sub
                End If
                docCourant.Save()
                docCourant.Close()

                Dim oBoCardCode As SAPbobsCOM.BusinessPartners = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners), SAPbobsCOM.BusinessPartners)
                'Debut version 33
                Dim ocon As SAPbobsCOM.Recordset = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
                'Fiche Contrat de service ; FicheBip

                CntServ = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)

                If TypeModele = EnumTypeModele.Avenant _
                Or TypeModele = EnumTypeModele.AutorisationDePrelevement Then

                    ' Attaching follows DoFusion's contract rules. With ContractID 0 the amendment
                    ' stays in the amendments folder, and only a status bar message says so.
                    If ContractID <> 0 Then
                        'Debut version 33
                        If CntServ.GetByKey(ContractID) Then
                            oAttachment = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2), SAPbobsCOM.Attachments2)
                            'Traitement dans le cas ou le lien vers les piéces jointes (utilisé dans Opti'One) n'a pas été établi (sur une machine du projet par exemple)
                            If (CntServ.AttachmentEntry = 0) Then

                                oAttachmentLines = oAttachment.Lines

                                oAttachmentLines.FileName = NomFichierCopieModele
                                oAttachmentLines.FileExtension = ext
                                oAttachmentLines.SourcePath = Dos_Avt
                                'Ajout dans le cas de Rappatriement d'une Pièce Jointe dans un dossier traduit
                                If oAttachment.Add() <> 0 Then
                                    GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                  , Dos_Avt & "\" & NomFichierCopieModele _
                                                  & "." & ext)
                                Else
                                    CntServ.AttachmentEntry = CInt(SBOcomp.GetNewObjectKey())

                                    If CntServ.Update <> 0 Then
                                        GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                      , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext)
                                    Else
                                        'Mise à jour de la table des annulations
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, NomFichierCopieModele)
                                        'Mise a jour  de la table des Documents
                                        docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & ".doc")
                                    End If
                                End If

                            Else
                                If oAttachment.GetByKey(CntServ.AttachmentEntry) Then
                                    oAttachmentLines = oAttachment.Lines
                                    ' The same probe as in DoFusion: each existing line gets
                                    ' Override tYES if its file under AttachMentPath can be opened
                                    ' for append, and tNO otherwise.
                                    For tmpi As Integer = 1 To oAttachmentLines.Count
                                        oAttachmentLines.SetCurrentLine(tmpi - 1)
                                        Try
                                            Dim err As New StreamWriter(SBOcomp.AttachMentPath & oAttachmentLines.FileName & "." & oAttachmentLines.FileExtension, True)
                                            err.Close()
                                            oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tYES

                                        Catch ex As Exception

                                            oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                        End Try

                                    Next
                                    oAttachmentLines.Add()
                                    oAttachmentLines.FileName = NomFichierCopieModele
                                    oAttachmentLines.FileExtension = ext
                                    oAttachmentLines.Override = SAPbobsCOM.BoYesNoEnum.tNO
                                    oAttachmentLines.SourcePath = Dos_Avt
                                    If oAttachment.Update <> 0 Then

                                        GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                                     , Dos_Avt & "\" & NomFichierCopieModele _
                                                      & "." & ext)
                                        ' On this failure the DI API error is also put on the
                                        ' status bar, after the message box.
                                        SBOTools.SetStatusBarMessage("NorneFen : DoFusion : erreur a l' ajout d'une nouvelle pièce jointe (" & SBOcomp.GetLastErrorDescription() & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                                    Else
                                        'Mise à jour de la table des annulations
                                        clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, NomFichierCopieModele)
                                        'Mise a jour  de la table des Documents
                                        docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & ".doc", [ReadOnly]:=True)
                                    End If

                                End If
                            End If
                        Else
                            SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", CType(5, SAPbouiCOM.BoMessageTime), True)
                        End If
                        'Fin version 33
                    Else
                        SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", CType(5, SAPbouiCOM.BoMessageTime), True)
                    End If
                End If
            End If

        Catch ex As Exception
            myDs.Clear()
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Merges an exchange amendment for two equipments. insID(0) fills OINS1 and insID(1) fills
    ''' OINS2, and every contract table comes from the rental contract of insID(1). insID must hold
    ''' at least two entries, or building the name throws into the Catch before any file is copied.
    ''' The file is attached to that contract and then opened again from AttachMentPath.
    ''' </summary>
    Public Sub DoFusionEch(ByVal pCheminFichierWord As String)

        Dim myLib As New MG2S_WordLibrary.MG2S_WordLibrary
        Dim NomFichierSortie As String
        Dim appWord As Microsoft.Office.Interop.Word.Application
        Dim docCourant As Microsoft.Office.Interop.Word.Document

        Dim myDs As New DataSet

        Dim CntServ As SAPbobsCOM.ServiceContracts

        Dim oAttachment As SAPbobsCOM.Attachments2

        'Gestion du nom des fichiers
        Dim ext As String = "doc"
        Dim oRs As SAPbobsCOM.Recordset
        Dim DossierDestination As String

        Try

            'Attribution d'un nom d'avenant gérant les reconductions
            'Concténation Prefixe,Code Client, Mois/Annee de génération de l'avenant
            DossierDestination = SBOcomp.UserTables.Item("IXVINOR_NorneFen_Params").UserFields.Fields.Item("U_DossAve2").Value.ToString & "\"

            Dim NomFichierCopieModele As String
            NomFichierCopieModele = PrefixDoc & "_" & CardCode
            ' Both ids go into the name. Prefix "Av_Ech", customer "C042" and insID {305, 311}
            ' give "Av_Ech_C042_FE305-311_" plus the time stamp, before CleanNomChamp.
            NomFichierCopieModele = NomFichierCopieModele & "_FE" & insID(0).ToString & "-" & insID(1).ToString
            NomFichierCopieModele = NomFichierCopieModele & "_" & Format(Now(), "yyyyMMddhhmm")
            NomFichierCopieModele = CleanNomChamp(NomFichierCopieModele)

            NomFichierSortie = DossierDestination & "\" & NomFichierCopieModele & ".doc"

            File.Copy(pCheminFichierWord, NomFichierSortie)

            SBOTools.StatusBarSetText("Chargement de MS Word...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            appWord = New Microsoft.Office.Interop.Word.Application
            appWord.Visible = True

            SBOTools.StatusBarSetText("Chargement du modèle de document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
            docCourant = appWord.Documents.Open(NomFichierSortie.ToString, [ReadOnly]:=False)

            SBOTools.StatusBarSetText("Fusion du document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))

            'Fusion fiche société

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from oadm", ADOcnSBO)
            ADOda.Fill(myDs, "OADM")

            Dim adm1 As String
            adm1 = "SELECT [CurrPeriod]," & _
                       "UPPER([Street]) AS [Street]," & _
                       "[StreetF]," & _
                       "UPPER([Block]) AS [Block]," & _
                       "[BlockF]," & _
                       "UPPER([City]) as [City]," & _
                       "[CityF]," & _
                       "[ZipCode],[ZipCodeF]," & _
                       "[County],[CountyF]," & _
                       "[State],[Country], " & _
                       "[IntrntAdrs],[Code]," & _
                       "[AssType],[CompnyType]," & _
                       "[NatureBiz],[TaxIdNum4]," & _
                       "[TaxIdNum5],[TaxIdNum6]," & _
                       "[LogInstanc],[AddrType],[AddrTypeF], " & _
                       "[StreetNo],[StreetNoF]," & _
                       "[Building],[BuildingF]," & _
                       "[EccNo]," & _
                       "[CERegNo],[CERange]," & _
                       "[CEDivision],[CeComRate]," & _
                       "[MenuCode],[Jurisd], " & _
                       "[STDCode],[STDCodeF]," & _
                       "[CompNature],[EconActT]," & _
                       "[CredCOrig],[IPIPeriod]," & _
                       "[CoopAssocT],[DspIBPDoc]," & _
                       "[DspIITMDoc]" & _
                       "FROM [ADM1] "

            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "ADM1")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select LEFT(AddID,9) as V_RCS, * from ocrd where cardcode='" & StrClean(CardCode, False) & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OCRD")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='B' and address in (select billtodef from ocrd where cardcode='" & StrClean(CardCode, False) & "')", ADOcnSBO)
            ADOda.Fill(myDs, "CRD1")
            ADOda.Fill(myDs, "CRD1B")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from crd1 where cardcode='" & StrClean(CardCode, False) & "' and adrestype='S' and address in (select shiptodef from ocrd where cardcode='" & StrClean(CardCode, False) & "')", ADOcnSBO)
            ADOda.Fill(myDs, "CRD1S")
            ' The ids are written as quoted strings here, and SQL Server converts them to the
            ' numeric insID column for the comparison.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from oins oins1 where insID='" & insID(0).ToString & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OINS1")
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select * from oins oins2 where insID='" & insID(1).ToString & "'", ADOcnSBO)
            ADOda.Fill(myDs, "OINS2")

            ' The subquery must return at most one contract id. An equipment with two rental
            ' contract lines makes SQL Server raise an error that ends in the Catch; an equipment
            ' with none leaves the contract tables empty.
            adm1 = "select *,  convert(varchar,U_N_VISITE_1,103) as SmallU_N_VISITE_1, convert(varchar,U_N_VISITE_2,103) as SmallU_N_VISITE_2, convert(varchar,U_N_VISITE_3,103) as SmallU_N_VISITE_3, convert(varchar,U_N_VISITE_4,103) as SmallU_N_VISITE_4, convert(varchar,U_N1_VISITE_1,103) as SmallU_N1_VISITE_1, convert(varchar,U_N1_VISITE_2,103) as SmallU_N1_VISITE_2, convert(varchar,U_N1_VISITE_3,103) as SmallU_N1_VISITE_3, convert(varchar,U_N1_VISITE_4,103) as SmallU_N1_VISITE_4, convert(varchar,U_N2_VISITE_1,103) as SmallU_N2_VISITE_1, convert(varchar,U_N2_VISITE_2,103) as SmallU_N2_VISITE_2, convert(varchar,U_N2_VISITE_3,103) as SmallU_N2_VISITE_3, convert(varchar,U_N2_VISITE_4,103) as SmallU_N2_VISITE_4, convert(varchar,startdate,103) as SmallStartDate, convert(varchar,enddate,103) as SmallEndDate, convert(varchar,U_IXVINOR_FININIT,103) as SmallU_IXVINOR_FININIT, convert(varchar,U_IXVINOR_FINCTR,103) as SmallU_IXVINOR_FINCTR,DATEDIFF(m,startdate,DATEADD(d,1,enddate)) AS NBMOIS, CASE when U_FrequUnite='M' and U_FrequQTE=1 then 'Mensuelle' when U_FrequUnite='M' and U_FrequQTE=2 then 'Bimestrielle' when U_FrequUnite='M' and U_FrequQTE=3 then 'Trimestrielle' when U_FrequUnite='M' and U_FrequQTE>3 then cast(U_FrequQTE as varchar(3))+' mois' when U_FrequUnite='A' then 'Annuelle' when U_FrequUnite='S' then 'Hebdomadaire' when U_FrequUnite='J' then 'Journalière'END as Periodicite from octr LEFT JOIN [@IXVINOR_ContratService] ON [@IXVINOR_ContratService].Code=octr.ContractID where octr.contractid=(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "OCTR")

            ' CTR1 joins the rental lines of insID(1) with their contract header, as in DoFusion's
            ' equipment branch.
            adm1 = "select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R'"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "CTR1")

            'Fiche de rattachement à partir de modifs de rattachement
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand("select convert(varchar,U_date1,103) as Ope from [@IXVINOR_NORNEFEN_EVTFE] where U_Nature=6 and code=(select max(cast(code as integer)) from [@IXVINOR_NORNEFEN_EVTFE] where U_Nature=6)", ADOcnSBO)
            ' DATE holds the operation date, as dd/mm/yyyy text in column Ope, of the latest
            ' nature 6 event across the whole events table, not only for these equipments.
            ADOda.Fill(myDs, "DATE")


            ' Same arithmetic as DoFusion's ECH, but without the AN column, and there is no
            ' ECHBRUT table here.
            adm1 = "select (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) AS NBECH,  CAST((OQUT.DocTotal-OQUT.VatSum) as Numeric(19,2)) AS MNTECH, CAST((OQUT.DocTotal) as Numeric(19,2)) AS MNTECHTTC, CAST((OQUT.DocTotal-OQUT.VatSum) / U_frequQTE as Numeric(19,2)) AS MENS,CAST((OQUT.DocTotal-OQUT.VatSum) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECH, CAST((OQUT.DocTotal) * (case U_FrequUnite when 'M' then datediff(m,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'A' then datediff(yyyy,startdate,DATEADD(d,1,enddate))/U_frequQTE when 'S' then datediff(ww,startdate,DATEADD(d,1,enddate))/U_frequQTE  when 'J' then datediff(d,startdate,DATEADD(d,1,enddate))/U_frequQTE end) as Numeric(19,2)) as TOTECHTTC from [@ixviNor_ContratService] t0 inner join octr on octr.contractid=t0.code inner join oqut on oqut.docnum=t0.U_numdevis AND OQUT.U_IXVINOR_ContractID=T0.Code where t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "ECH")

            'Ajout requette contrat service
            adm1 = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ' Amounts cover every line of the contract, with no serial filter. LOY and LOYBRUT
            ' keep COALESCE, so a contract without FA lines shows 0.00.
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "LOY")

            adm1 = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FA%') AND (ItemCode<>'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "LOYBRUT")

            adm1 = "SELECT CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "SRV")

            adm1 = "SELECT CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) AS Total, CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2)) AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode LIKE 'FE%') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "SRVBRUT")

            adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(LineTotal/Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "RA")

            adm1 = "SELECT CASE WHEN CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Total, CASE WHEN CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2))=0 THEN 'Non Souscrite' ELSE REPLACE(CAST(CAST(COALESCE(SUM(PriceBefDi),0) AS  numeric(19,2)) AS VARCHAR),'.',',')+N' € H.T.' END AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode = 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "RABRUT")

            ' The amounts here keep the decimal point, because they are cast to varchar(15)
            ' without REPLACE. So 45.00 becomes "45.00 € H.T.", where DoFusion writes "45,00 €
            ' H.T.".
            adm1 = "SELECT N'du 1er au 24ème mois' as Periode, cast (CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "1ER")

            adm1 = "SELECT N'du 1er au 24ème mois' as Periode, cast (CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "1ERBRUT")

            adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, cast (CAST(COALESCE(SUM(LineTotal),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(LineTotal/Quantity),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "2ND")

            adm1 = "SELECT N'du 25ème au '+Cast(MAX(DATEDIFF(m,T2.startdate,DATEADD(d,1,T2.enddate))) as varchar(2))+N'ème mois' as Periode, cast (CAST(COALESCE(SUM(PriceBefDi*Quantity),0) AS Numeric(19,2)) as Varchar(15))+N' € H.T.' AS Total, Cast (CAST(COALESCE(SUM(PriceBefDi),0) AS Numeric(19,2))  as Varchar(15))+N' € H.T.' AS Mens FROM [@IXVINOR_ContratService] T0 INNER JOIN OCTR T2 ON t0.code =T2.ContractID LEFT JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN QUT1 ON QUT1.DocEntry=OQUT.DocEntry WHERE (ItemCode <> 'FA90000') AND t0.code =(select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R')"
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            ADOda.Fill(myDs, "2NDBRUT")

            'Traitement pour vérifier dans le contrat d'échange reconduit que les périodes et les montants HT seront les mêmes
            If myDs.Tables("1ER").Rows(0).Item("Mens").ToString = myDs.Tables("2ND").Rows(0).Item("Mens").ToString And myDs.Tables("OCTR").Rows.Count > 0 Then
                myDs.Tables("1ER").Rows(0).Item("Periode") = "du 1er au " & myDs.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                myDs.Tables("2ND").Rows(0).Item("Periode") = ""
                myDs.Tables("2ND").Rows(0).Item("Mens") = ""
                myDs.Tables("2ND").Rows(0).Item("Total") = ""
            End If

            If myDs.Tables("1ERBRUT").Rows(0).Item("Mens").ToString = myDs.Tables("2NDBRUT").Rows(0).Item("Mens").ToString And myDs.Tables("OCTR").Rows.Count > 0 Then
                myDs.Tables("1ERBRUT").Rows(0).Item("Periode") = "du 1er au " & myDs.Tables("OCTR").Rows(0).Item("NBMOIS").ToString & "ème mois"
                myDs.Tables("2NDBRUT").Rows(0).Item("Periode") = ""
                myDs.Tables("2NDBRUT").Rows(0).Item("Mens") = ""
                myDs.Tables("2NDBRUT").Rows(0).Item("Total") = ""
            End If


            adm1 = "SELECT PymntGroup, OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' AS ModePaiement, OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' AS ModePaiement2, CASE WHEN OPYM2.Descript IS NULL THEN OPYM.Descript+' ('+Replace(Replace(PymntGroup,'Cl - ',''),'Fr - ','')+')' ELSE OPYM2.Descript+' ('+Replace(Replace(U_IXVINOR_CCLI_DST,'Cl - ',''),'Fr - ','')+')' END AS ModePaiementAuto, * FROM [@IXVINOR_ContratService] T0 INNER JOIN OQUT ON OQUT.DocNum=T0.U_NumDevis AND OQUT.U_IXVINOR_ContractID=T0.Code INNER JOIN OCTG ON OCTG.GroupNum=OQUT.GroupNum INNER JOIN OPYM ON OPYM.PayMethCod=OQUT.PeyMethod LEFT JOIN OPYM OPYM2 ON OPYM2.PayMethCod=OQUT.U_IXVINOR_PCLI_DST WHERE T0.Code = (select OCTR.ContractID from ctr1 left join octr on octr.ContractID=ctr1.ContractID where ctr1.insID=" & insID(1).ToString & " AND SrvcType='R') "
            ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
            If Not myDs.Tables.Contains("OQUT") Then ADOda.Fill(myDs, "OQUT")

            'Fusions Multi-Equipements pour les contrats de services
            MultiRowsDoc = False
            ' Unlike DoFusion, MultiRowsDoc is set only by the tags "<FOREACH:CTR1>" and
            ' "<FOREACH:OINS>", and only after all the amount tables have been read.
            If Not insID Is Nothing AndAlso insID.Length > 1 Then

                With docCourant.Range().Find
                    If .Execute("<FOREACH:CTR1>") Then
                        MultiRowsDoc = True
                        ' CTR1 becomes the 'S'-type rental lines of every equipment in insID, and
                        ' OINS below becomes all those cards. OINS1 and OINS2 stay as read above.
                        myDs.Tables("CTR1").Clear()
                        adm1 = "select * from ctr1 left join octr on octr.ContractID=ctr1.ContractID where SrvcType='R' AND OCTR.CntrcType='S' and ctr1.insID in ("
                        For i As Integer = 0 To (insID.Length - 1)
                            adm1 &= insID(i).ToString & ", "
                        Next
                        adm1 = Microsoft.VisualBasic.Left(adm1, adm1.Length - 2) & ")"
                        ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                        ADOda.Fill(myDs, "CTR1")
                    End If
                End With
            End If
            If Not insID Is Nothing AndAlso insID.Length > 1 Then

                With docCourant.Range().Find
                    If .Execute("<FOREACH:OINS>") Then
                        MultiRowsDoc = True
                        myDs.Tables("OINS").Clear()
                        adm1 = "select * from OINS where insID in ("
                        For i As Integer = 0 To (insID.Length - 1)
                            adm1 &= insID(i).ToString & ", "
                        Next
                        adm1 = Microsoft.VisualBasic.Left(adm1, adm1.Length - 2) & ")"
                        ADOda.SelectCommand = New StandIn.OleDb.OleDbCommand(adm1, ADOcnSBO)
                        ADOda.Fill(myDs, "OINS")
                    End If
                End With
            End If

            MG2S_WordLibrary.MG2S_WordLibrary.FusionWord(docCourant, myDs)
            myDs.Clear()

            'Traitement pour vérifier qu'un dossier des avenants spécifique a bien été paramétré
            'La version SBO ne gère pas bien le cas ou les piéces jointes et les avenant sont dans le mëme dossier d'ou les erreurs du SPY en PJ qui viennent suprimer les avenant
            If SBOcomp.AttachMentPath = DossierDestination Then
                SBOTools.SetStatusBarMessage("NorneFen : Erreur de paramétrage, le dossier des avenant ne peut etre identique à celui des pièces jointes SBO", CType(20, SAPbouiCOM.BoMessageTime), True)
                Exit Sub
            End If
            docCourant.Save()
            docCourant.Close()

            'Fiche Contrat de service ; FicheBip
            CntServ = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oServiceContracts), SAPbobsCOM.ServiceContracts)
            oRs = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' ContractID is looked up from insID(1) only when none was given. It is not restored
            ' afterwards, so the module keeps the value found until it is set again or ResetParam
            ' clears it.
            If ContractID = 0 And insID(1) <> 0 Then
                'Recherche du ContractID du dernier contrat associé à la demande d'échange réalisés
                oRs.DoQuery("select * from octr left join ctr1 on octr.ContractID=ctr1.ContractID where ctr1.InsID=" & insID(1).ToString & " AND SrvcType='R'")
                If Not oRs.EoF Then ContractID = Integer.Parse(oRs.Fields.Item("ContractID").Value.ToString)
            End If

            If ContractID <> 0 Then
                'Debut version 33
                If CntServ.GetByKey(ContractID) Then
                    oAttachment = CType(SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oAttachments2), SAPbobsCOM.Attachments2)
                    'Traitement dans le cas ou le lien vers les piéces jointes (utilisé dans Opti'One) n'a pas été établi (sur une machine du projet par exemple)
                    If CntServ.AttachmentEntry = 0 Then

                        Dim oAttachmentLines As SAPbobsCOM.Attachments2_Lines
                        oAttachmentLines = oAttachment.Lines

                        'note 5030 rajout identifiant de l'avenant 
                        oAttachmentLines.FileName = NomFichierCopieModele
                        oAttachmentLines.FileExtension = ext
                        oAttachmentLines.SourcePath = DossierDestination
                        'Ajout dans le cas de Rappatriement d'une Pièce Jointe dans un dossier traduit
                        If oAttachment.Add() <> 0 Then
                            ' A failed Add shows the message box and also puts the DI API error on
                            ' the status bar.
                            GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                          , DossierDestination & "\" & NomFichierCopieModele & "." & ext)
                            SBOTools.SetStatusBarMessage("NorneFen : DoFusion : erreur a la création de la pièce jointe (" & SBOcomp.GetLastErrorDescription() & ")", CType(5, SAPbouiCOM.BoMessageTime), True)
                        Else
                            CntServ.AttachmentEntry = CInt(SBOcomp.GetNewObjectKey())

                            If CntServ.Update <> 0 Then
                                GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                          , DossierDestination & "\" & NomFichierCopieModele & "." & ext)
                            End If

                        End If
                    Else
                        ' An existing record gets the new line without the Override probe that
                        ' DoFusion and DoFusionDemande run.
                        If oAttachment.GetByKey(CntServ.AttachmentEntry) Then
                            Dim oAttachmentLines As SAPbobsCOM.Attachments2_Lines
                            oAttachmentLines = oAttachment.Lines

                            'note 5030 rajout identifiant de l'avenant 
                            oAttachmentLines.Add()
                            oAttachmentLines.FileName = NomFichierCopieModele
                            oAttachmentLines.FileExtension = ext
                            oAttachmentLines.SourcePath = DossierDestination
                            If oAttachment.Update <> 0 Then
                                GenereMsgBox("le contrat n°" & CntServ.ContractID.ToString _
                                          , DossierDestination & "\" & NomFichierCopieModele & "." & ext, CntServ.AttachmentEntry)
                            Else
                                'Mise à jour de la table des annulations
                                clsAnnulation.AddPieceJointes(Operation, ContractID.ToString, clsAnnulation.enTypeElement.ContratDeService, NomFichierCopieModele)
                            End If
                        End If
                    End If
                Else
                    SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (id du contrat non valide)", CType(5, SAPbouiCOM.BoMessageTime), True)
                End If
                'Fin version 33
            Else
                SBOTools.SetStatusBarMessage("NorneFen : DoFusion : Impossible d'affecter l'avenant en piece jointe (Pas de contrat concerné)", CType(5, SAPbouiCOM.BoMessageTime), True)
            End If

            'Ouverture du document joint
            docCourant = appWord.Documents.Open(SBOcomp.AttachMentPath & "\" & NomFichierCopieModele & ".doc")

        Catch ex As Exception
            myDs.Clear()
            SBOTools.StatusBarSetText("NorneFen : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", CType(5, SAPbouiCOM.BoMessageTime), CType(2, SAPbouiCOM.BoStatusBarMessageType))
            Exit Sub
        End Try
    End Sub

    '**********************************************************************************************
    ' Affichage du contrat papier
    '**********************************************************************************************
    Public Sub ShowContrat(ByVal pCheminFichierWord As String)
        ' Opens the stored contract read-only in a new visible Word instance. It has no error
        ' handling of its own, so a file that cannot be opened raises into
        ' frmSelectionModeleContrat_Load's Catch.
        Dim appWord As Microsoft.Office.Interop.Word.Application
        SBOTools.StatusBarSetText("Chargement de MS Word...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
        appWord = New Microsoft.Office.Interop.Word.Application
        appWord.Visible = True

        SBOTools.StatusBarSetText("Chargement du document...", CType(5, SAPbouiCOM.BoMessageTime), CType(-1, SAPbouiCOM.BoStatusBarMessageType))
        appWord.Documents.Open(pCheminFichierWord.ToString, [ReadOnly]:=True)

    End Sub
#End Region

#Region "Reset"
    ''' <summary>
    ''' Clears the session fields between uses. ContractID = Nothing sets the Integer to 0.
    ''' TypeModele, chantier, SousAvenant, MultiRowsDoc and the UID counter keep their values, so a
    ''' caller sets TypeModele again before the next Load.
    ''' </summary>
    Public Sub ResetParam()
        CardCode = ""
        itemCode = ""
        PrefixDoc = ""
        TitreEcrans = ""
        ContractID = Nothing
        insID = Nothing
        ListeOfFrmDevisToUpdate = Nothing
        CorrespondanceInsIDContractID = Nothing
        EditionAutorisationPrelevement = False

        ForceLectureInfosCS = False
        Operation = Nothing
    End Sub
#End Region

End Module
