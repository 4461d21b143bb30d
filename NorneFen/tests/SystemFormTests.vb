Imports System.IO

''' <summary>
''' The ERP's own forms as NorneFen extends them: the service contract (its sales and history
''' tabs), the equipment card and the business partner (their frame contract button), and the
''' model quotation a wizard opens for update.
''' </summary>
Public Class SystemFormTests

    ' Contract 12 of C001 runs over the first half of 2025, billed monthly by invoice from model
    ' quotation n°700; two invoices and a delivery were generated from it.
    Private Shared ReadOnly Contract As String() = Data.With(
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType) VALUES (12,'C001','Dupont SA','20250101','20250630','A','S','R')",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('13', 20, 'FAC-A'), ('15', 30, 'BL-A'), ('15', 31, 'BL-B')",
        "INSERT INTO OQUT (DocEntry, DocNum, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID) VALUES (1, 700, 'C001', 'Dupont SA', '20250101', 'O', 12)",
        "INSERT INTO OINV (DocEntry, DocNum, CardCode, CardName, DocDate, DocTotal, U_IXVINOR_ContractID, U_MG2S_DebPer, U_MG2S_FinPer) VALUES " &
        "(1, 900, 'C001', 'Dupont SA', '20250101', 100, 12, '20250101', '20250131'), (2, 901, 'C001', 'Dupont SA', '20250201', 100, 12, '20250201', '20250228')",
        "INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, DocDate, DocTotal, U_IXVINOR_ContractID) VALUES (1, 500, 'C001', 'Dupont SA', '20250105', 0, 12)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_FrequQte, U_FrequUnite, U_TypeDoc, U_Souche, U_NumDevis) VALUES ('12','12',1,'M','F',0,700)")

    <Fact>
    Public Sub AContract_ShowsItsNorneFenFields_SavesThemWithIt_ListsItsDocumentsAndPeriods()
        Using a As New AddOn(Contract)
            ' The contract is opened and its sales tab edited and saved: frequency 3, type L,
            ' series 31. It is then reopened to check the values and preview the periods. Finally
            ' the history tab is shown and its row 2 followed to form 133.
            Dim output As String = a.Run("menu 3585", "menu 1290", "click 60126 IXVINOR_Vtes", "show 60126",
                                         "set 60126 IXVINOR_FQte 3", "select 60126 IXVINOR_TDoc L", "select 60126 IXVINOR_TSou 31", "click 60126 1", "close 60126",
                                         "menu 3585", "menu 1290", "click 60126 IXVINOR_Vtes", "show 60126", "click 60126 IXVINOR_BPrev",
                                         "click 60126 IXVINOR_Hist", "show 60126", "link 60126 IXVINOR_GHis DocNum 2", "show 133", "quit")
            ' Splitting on the echoed "> show 60126" puts each show in its own slot. Slot 1 is the
            ' first visit, slot 2 the reopened contract and slot 3 the history tab.
            Dim shown As String() = output.Split(New String() {"> show 60126"}, StringSplitOptions.None)
            Assert.Contains("IXVINOR_TNDoc [saisie] = 700", shown(1))
            Assert.Contains("IXVINOR_FQte [saisie] = 1", shown(1))
            ' With type F the series list offers the default 0 plus the series seeded for object
            ' code 13. After switching to L it offers the object code 15 series instead.
            Assert.Contains("IXVINOR_TSou [liste] = 0 ((souche par défaut))  {0=(souche par défaut), 20=FAC-A}", shown(1))
            Assert.Equal("3|M|L|31|700", a.Scalar("SELECT U_FrequQte || '|' || U_FrequUnite || '|' || U_TypeDoc || '|' || U_Souche || '|' || U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12'"))
            Assert.Contains("IXVINOR_FQte [saisie] = 3", shown(2))
            Assert.Contains("IXVINOR_TDoc [liste] = L (Bon de livraison)", shown(2))
            Assert.Contains("IXVINOR_TSou [liste] = 31 (BL-B)  {0=(souche par défaut), 30=BL-A, 31=BL-B}", shown(2))
            ' A 3-month frequency over 01/01/2025 to 30/06/2025 splits the contract into two
            ' periods: January to March and April to June.
            Assert.Contains("MSGBOX: Périodes du contrat : / Période 1 : du 01/01/2025 au 31/03/2025 / Période 2 : du 01/04/2025 au 30/06/2025", output)
            ' The history lists the two invoices and the delivery by date (01/01, 05/01, 01/02).
            ' Delivery rows have no period.
            Assert.Contains("IXVINOR_GHis [grille] 3 ligne(s)", shown(3))
            Assert.Contains("0 | Facture | 900 | 01/01/2025 | 01/01/2025 | 31/01/2025 | 100", shown(3))
            Assert.Contains("1 | Bon de livraison | 500 | 05/01/2025 |  |  | 0", shown(3))
            Assert.Contains("(type 133) ""Facture client"" pane=0 mode=OK", output)
            ' Row 2 is invoice 901, dated 01/02/2025. The search starts at "> show 133" so the
            ' date is read from the invoice form only.
            Assert.Contains("10 [saisie] = 01/02/2025", output.Substring(output.IndexOf("> show 133")))
        End Using
    End Sub

    <Fact>
    Public Sub ANewContractSaved_GetsItsNorneFenRow_AndAWarrantyHasNoPeriodPreview()
        Using a As New AddOn(Contract)
            ' The new contract gets service type W. After its sales fields are saved, contract 13
            ' is reached again through menu 1281 and field 10.
            Dim output As String = a.Run("menu 3585", "set 60126 2 C001", "set 60126 StartDate 01072025", "set 60126 EndDate 31122025", "select 60126 107 W",
                                         "click 60126 IXVINOR_Vtes", "show 60126", "set 60126 IXVINOR_FQte 6", "select 60126 IXVINOR_TDoc C",
                                         "set 60126 IXVINOR_AltT Relevé du compteur", "click 60126 1",
                                         "menu 1281", "set 60126 10 13", "click 60126 1", "show 60126", "quit")
            ' A new contract starts with the defaults of menu 1282.
            Assert.Contains("IXVINOR_FUnt [liste] = M (Mois)", output)
            Assert.Contains("IXVINOR_TDoc [liste] = F (Facture)", output)
            ' The new contract takes number 13, the next after the seeded 12.
            Assert.Equal("13|C001|W", a.Scalar("SELECT ContractID || '|' || CstmrCode || '|' || SrvcType FROM OCTR WHERE ContractID=13"))
            ' With no series chosen, 0 is saved, and the alert text is saved alongside the
            ' frequency and type.
            Assert.Equal("6|M|C|0|Relevé du compteur", a.Scalar("SELECT U_FrequQte || '|' || U_FrequUnite || '|' || U_TypeDoc || '|' || U_Souche || '|' || U_AlerteTxt FROM [@IXVINOR_ContratService] WHERE Code='13'"))
            Dim found As String = output.Substring(output.LastIndexOf("> show 60126"))
            Assert.Contains("10 [saisie] = 13", found)
            ' The period-preview button is absent from the last show of contract 13, whose service
            ' type is W.
            Assert.DoesNotContain("IXVINOR_BPrev", found)
        End Using
    End Sub

    <Fact>
    Public Sub ANewQuotationFromAContract_TakesItsCustomerContactAndSeries_AndClosingItLeavesTheContractInFront()
        ' Contract 12 is given contact 2 and a description. Quotation series 10 and 11 are added,
        ' and the parameters select 11.
        Using a As New AddOn(Contract.Concat({
                "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status) VALUES (13,'C001','Dupont SA','20250101','20251231','A')",
                "INSERT INTO OCPR (CntctCode, CardCode, Name) VALUES (1,'C001','M. Dupont'), (2,'C001','Mme Durand'), (3,'C002','M. Martin')",
                "UPDATE OCTR SET CntctCode=2, Descriptio='Grue Nord' WHERE ContractID=12",
                "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A'), ('23', 11, 'DEV-B')", "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=11"}).ToArray())
            ' BNDoc opens a quotation form (149). After it is closed, menu 1288 acts on the
            ' contract form, which now shows contract 13.
            Dim output As String = a.Run("menu 3585", "menu 1290", "click 60126 IXVINOR_Vtes", "click 60126 IXVINOR_BNDoc", "show 149", "close 149", "menu 1288", "show 60126", "quit")
            Assert.Contains("  4 [saisie] = C001", output)
            ' The contact list holds only C001's contacts, so contact 3 of C002 is left out, and
            ' the contract's contact 2 is preselected.
            Assert.Contains("  85 [liste] = 2 (Mme Durand)  {1=M. Dupont, 2=Mme Durand}", output)
            Assert.Contains("  14 [saisie] = Grue Nord", output)
            ' The quotation series defaults to 11, the series set in the parameters, rather than
            ' the first one in the list.
            Assert.Contains("  88 [liste] = 11 (DEV-B)  {10=DEV-A, 11=DEV-B}", output)
            Assert.Contains("  10 [saisie] = 13", output.Substring(output.IndexOf("> show 60126")))
        End Using
    End Sub

    <Fact>
    Public Sub TheModelQuotationPickedOnAContract_IsSavedWithIt()
        Using a As New AddOn(Contract.Concat({"INSERT INTO OQUT (DocEntry, DocNum, CardCode, CardName, DocDate, DocStatus) VALUES (2, 702, 'C001', 'Dupont SA', '20250301', 'O')"}).ToArray())
            ' BSDoc opens a picker for object 23 on IXVINOR_TNDoc, and 702 is chosen before the
            ' contract is saved.
            Dim output As String = a.Run("menu 3585", "menu 1290", "click 60126 IXVINOR_Vtes", "click 60126 IXVINOR_BSDoc", "702", "click 60126 1", "quit")
            Assert.Contains("PICKER: IXVINOR_TNDoc (23)", output)
            Assert.Equal(702L, a.Scalar("SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12'"))
        End Using
    End Sub

    <Fact>
    Public Sub TheFrameContractButtonOfAnEquipmentCard_NeedsItsCustomer_ThenOffersTheModels()
        ' A unique folder under the temp path keeps parallel runs apart. The Finally block removes
        ' it even when an assertion fails.
        Dim models As String = Path.Combine(Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(models)
        ' The model holds a <OCRD.CardName> field, which generation replaces with the customer's
        ' name.
        File.WriteAllText(Path.Combine(models, "Cadre.doc"), "Contrat cadre <OCRD.CardName>")
        Try
            Using a As New AddOn(Data.With(
                "UPDATE [@IXVINOR_NorneFen_Params] SET U_DossCont='" & models & "/', U_DossAve2='" & models & "'",
                "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A'), (6,NULL,NULL,'GRUE01','Grue à tour','SN-6','A')"))
                ' The first card reached has no customer, so the button refuses. The card with
                ' C001 then offers the models, row 1 (Cadre.doc) is chosen, and the open documents
                ' are listed.
                Dim output As String = a.Run("menu 3591", "menu 1291", "show 60150", "click 60150 MG2S_CtCd",
                                             "menu 1289", "show 60150", "click 60150 MG2S_CtCd", "show MG2S_SelModCont",
                                             "click MG2S_SelModCont Matrix Fichier 1", "click MG2S_SelModCont bOk", "docs", "menu 1290", "show 60150", "quit")
                Assert.DoesNotContain("[Erreur]", output)
                Assert.Contains("MSGBOX: Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.", output)
                Assert.Contains("48 [saisie] = C001", output)
                Assert.Contains("MG2S_CtCd [bouton] ""Créer contrat cadre""", output)
                Assert.Contains("""Sélection du modèle de contrat""", output)
                Assert.Contains("1 | Cadre.doc", output)
                ' The frame contract made from the model stays open, unsaved, with the customer's data.
                Assert.Contains(" (non enregistré)" & vbLf & "  Contrat cadre Dupont SA", output.Replace(vbCr, ""))
                ' Only the last show of form 60150 is searched for the "Contrat Cadre" caption,
                ' which differs from the "Créer contrat cadre" caption seen earlier.
                Assert.Contains("MG2S_CtCd [bouton] ""Contrat Cadre""", output.Substring(output.LastIndexOf("> show 60150")))
            End Using
        Finally
            ' The deletion is recursive because the folder still contains Cadre.doc.
            Directory.Delete(models, True)
        End Try
    End Sub

    <Fact>
    Public Sub TheFrameContractButtonOfAnEquipmentCard_ShowsTheCustomersSignedContract()
        Dim signed As String = Path.GetTempFileName()
        File.WriteAllText(signed, "Contrat cadre signé par Dupont SA")
        Try
            ' The customer's frame-contract field points at the temp file, so the card's button
            ' opens that file rather than offering models.
            Using a As New AddOn(Data.With("UPDATE OCRD SET U_MG2S_ContratC='" & signed & "' WHERE CardCode='C001'",
                                           "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A')"))
                Dim output As String = a.Run("menu 3591", "menu 1291", "click 60150 MG2S_CtCd", "docs", "quit")
                Assert.Contains("DOC " & signed & " (lecture seule)" & vbLf & "  Contrat cadre signé par Dupont SA", output.Replace(vbCr, ""))
            End Using
        Finally
            File.Delete(signed)
        End Try
    End Sub

    <Fact>
    Public Sub TheFrameContractButtonOfAPartner_OpensItsSignedContract()
        Dim signed As String = Path.GetTempFileName()
        File.WriteAllText(signed, "Contrat cadre signé")
        Try
            Using a As New AddOn(Data.With("UPDATE OCRD SET U_MG2S_ContratC='" & signed & "' WHERE CardCode='C001'"))
                ' The partner form is set to C001 and saved before its button is clicked. The
                ' forms listing proves that no model selection form opened.
                Dim output As String = a.Run("menu 2561", "set 134 5 C001", "click 134 1", "show 134", "click 134 MG2S_CtCd", "forms", "quit")
                Assert.Contains("MG2S_CtCd [bouton] ""Contrat Cadre""", output)
                Assert.Contains("STATUS: Chargement du document...", output)
                Assert.DoesNotContain("MG2S_SelModCont", output)
            End Using
        Finally
            File.Delete(signed)
        End Try
    End Sub

    <Fact>
    Public Sub AModelQuotationOpenedByAWizard_CannotBeClosedUntilSaved_ThenTheAmendmentGoesOn()
        Dim models As String = Path.Combine(Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(models)
        Try
            ' Contract 12, frozen first, is unfrozen on another market: its model quotation opens for
            ' a price check.
            Using a As New AddOn(Data.With(
                "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=10, U_DossAven='" & models & "/'",
                "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C002','Martin SARL','C',100)",
                "INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C002','Siège','S','Lyon')",
                "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Ville) VALUES ('2','2','C002','Tour Part-Dieu','Lyon')",
                "INSERT INTO [@MARCHE] (Code, Name) VALUES ('BTP','Bâtiment'), ('IND','Industrie')",
                "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, U_MARCHE) VALUES (5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A','BTP')",
                "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES (12,'C001','Dupont SA','20250101','20261231','A','S','R','L')",
                "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (12,1,'GRUE01','SN-5',5)",
                "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A')",
                "INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID, U_MARCHE) VALUES (1, 700, 10, 'C001', 'Dupont SA', '20250101', 'O', 12, 'BTP')",
                "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'GRUE01', 1, 100)",
                "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis) VALUES ('12','12',700)"))
                ' Contract 12 is frozen first with agency AG2, so the unfreeze wizard has a
                ' contract to act on.
                a.Run("menu MG2S_NorneFen_AssGel", "click MG2S_FAssGEL gSelection Contrat 0", "click MG2S_FAssGEL bSuivant",
                      "select MG2S_FAssGEL cAgenceInt AG2", "click MG2S_FAssGEL bSuivant", "1", "2", "quit")
                ' The unfreeze moves the contract to market IND and customer C002. Closing the
                ' quotation before saving it is refused, and so is confirming the model choice.
                ' Once comment field 16 is filled and saved, the quotation closes, and confirming
                ' with no model chosen is refused again.
                Dim output As String = a.Run("menu MG2S_NorneFen_AssDGel", "click MG2S_FAssDGEL gSelection Contrat 0", "select MG2S_FAssDGEL cMarche IND",
                                             "click MG2S_FAssDGEL bSuivant", "set MG2S_FAssDGEL tCardCode C002", "select MG2S_FAssDGEL cAgence Siège",
                                             "set MG2S_FAssDGEL tNom Tour Part-Dieu", "set MG2S_FAssDGEL Date 01122026", "click MG2S_FAssDGEL bSuivant", "1", "1", "1",
                                             "close 149", "click MG2S_SelModCont bOk",
                                             "set 149 16 Prix revus", "click 149 1", "close 149", "click MG2S_SelModCont bOk", "forms", "quit")
                Assert.Contains("MSGBOX: Degel du contrat effectué.", output)
                Assert.Contains("MSGBOX: Vous devez modifier le devis avant de fermer la fenêtre", output)
                Assert.Contains("MSGBOX: Vous devez d'abord modifier les devis modèles avant de lancer la génération des avenants.", output)
                Assert.Contains("MSGBOX: Veuillez selectionner un modèle puis valider", output)
                ' Only the part after the last "> forms" is searched, so an earlier listing that
                ' still shows form 149 cannot match.
                Assert.DoesNotContain("(type 149)", output.Substring(output.LastIndexOf("> forms")))
                ' The contract's model quotation, found through U_NumDevis, now carries market IND
                ' and the saved comment.
                Assert.Equal("IND|Prix revus", a.Scalar("SELECT U_MARCHE || '|' || Comments FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12')"))
            End Using
        Finally
            Directory.Delete(models, True)
        End Try
    End Sub

End Class
