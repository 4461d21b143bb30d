''' <summary>Jobs W1-W3: commissioning of long-term and spot rentals and maintenance contract creation, and its undo.</summary>
Public Class CommissioningTests

    ' A delivery note n°900 of a 12 m lift (serial NA-1, card 20 at C001), a lift of the company's
    ' fleet (card 21) and one under a warranty contract of C002 (card 22, contract 30); templates for
    ' each mode; rental and maintenance articles priced on list 1.
    Private Shared ReadOnly Company As String() = Data.With(
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode, ShipToDef, ListNum) VALUES ('C002','Martin SARL','C',100,'Siège',1)",
        "UPDATE OCRD SET ShipToDef='Principal', ListNum=1 WHERE CardCode='C001'",
        "INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C001','Principal','S','Nantes'), ('C002','Siège','S','Lyon')",
        "INSERT INTO OCTG (GroupNum, PymntGroup) VALUES (1,'Cl - 30 jours')",
        "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (200,'ALOC')",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt) VALUES ('NACELLE','Nacelle 12m',200,'LOC01','ENT01'), ('LOC01','Location nacelle',100,NULL,NULL), ('ENT01','Entretien nacelle',100,NULL,NULL)",
        "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('LOC01',1,500), ('ENT01',1,80)",
        "INSERT INTO OCTT (TmpltName, Duration, U_TypeLoc, U_MG2S_FQte, U_MG2S_FUnite, U_MG2S_TypeDoc, U_IXVINOR_Souche) VALUES " &
        "('LLD 36 MOIS',36,'L',1,'M','F',30), ('LCD 1 MOIS',1,'C',1,'M','F',30), ('ENTRETIEN 12 MOIS',12,'E',3,'M','F',30)",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A'), ('13', 30, 'FAC-L')",
        "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=10",
        "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Adr1, U_Ville) VALUES ('1','1','C001','Chantier Nord','3 rue du Port','Nantes'), ('2','2','C002','Usine Sud','9 av. Sud','Lyon')",
        "INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, DocDate, BPChCode) VALUES (1, 900, 'C001', 'Dupont SA', '20261201', 'CANAL1')",
        "INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (1,'NACELLE','NA-1')",
        "INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('NACELLE',1,15,1)",
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES " &
        "(20,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-1','A'), (21,'CLINT','NorneFen Interne','NACELLE','Nacelle 12m','NA-2','A'), (22,'C002','Martin SARL','NACELLE','Nacelle 12m','NA-3','A')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType) VALUES (30,'C002','Martin SARL','20250101','20271231','A','S','W')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (30,1,'NACELLE','NA-3',22)")

    ' Panes 2 to 4 of a long-term rental or a maintenance contract, from the selection to the end.
    Private Shared Function Panes(ByVal pForm As String, ByVal pSite As String, ByVal pTemplate As String, ByVal pCustomer As String) As String()
        ' Panes always starts with a Suivant click, so the caller must already have chosen its
        ' grid rows on pane 1; the result is appended after those selection lines.
        Dim lines As New List(Of String) From {"click " & pForm & " bSuivant"}
        ' An empty customer leaves tCardCode untouched, which the delivery-note and
        ' warranty-contract flows rely on since their customer comes with the selection; a company
        ' fleet card needs one typed, as the C002 test does.
        If pCustomer <> "" Then lines.Add("set " & pForm & " tCardCode " & pCustomer)
        ' Pane 2 takes the site, the template and owner 1, pane 3 the generation day 5, and pane 4
        ' the payment terms 1; the bare 1, 2, 2 then answer, in order, the message boxes the last
        ' Suivant raises, and quit ends the run.
        lines.AddRange({"set " & pForm & " tNom " & pSite, "select " & pForm & " cModeleCon " & pTemplate, "select " & pForm & " cOwner 1", "click " & pForm & " bSuivant",
                        "set " & pForm & " tJourGen 5", "click " & pForm & " bSuivant", "select " & pForm & " cCdtPay 1", "click " & pForm & " bSuivant", "1", "2", "2", "quit"})
        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Contract 30 is the only one in the data, so every check below expects the contract this
    ''' wizard creates to be 31.
    ''' </summary>
    <Fact>
    Public Sub CommissioningADeliveryNote_CreatesTheContractItsCardAndModelQuotation_UntilUndone()
        ' Each AddOn builds its own company from the shared statements, so contracts made in one
        ' test never reach another.
        Using a As New AddOn(Company)
            ' Selection type L lists delivery notes, and clicking row 0 of the Clé column picks
            ' note 900, the only one in the data.
            Dim output As String = a.Run({"menu MG2S_NorneFen_AssMES", "select MG2S_FAssMES cTypeSelec L", "click MG2S_FAssMES gSelection Clé 0"}.Concat(Panes("MG2S_FAssMES", "Chantier Nord", "LLD 36 MOIS", "")).ToArray())
            ' The commissioning prompt names the note by its DocNum, 900.
            Assert.Contains("MSGBOX: Confirmez-vous la mise en service du(des) BL numéro 900 ?", output)
            Assert.Contains("MSGBOX: Mise en service effectuée.", output)
            Assert.Equal("C001|A|LLD 36 MOIS|L|Chantier Nord", a.Scalar("SELECT CstmrCode || '|' || Status || '|' || CntrcTmplt || '|' || U_TypeLoc || '|' || Remarks1 FROM OCTR WHERE ContractID=31"))
            ' Card 20 is found from the note: SRI1 links serial 1 (NA-1) to base type 15, entry 1,
            ' which is note 900's DocEntry, and card 20 carries NA-1.
            Assert.Equal(20L, a.Scalar("SELECT InsID FROM CTR1 WHERE ContractID=31"))
            ' The location is the site typed on pane 2, while the city and the agency come from
            ' C001's default ship-to address, Principal in Nantes.
            Assert.Equal("Chantier Nord|Nantes|Principal", a.Scalar("SELECT instLction || '|' || city || '|' || U_IXVINOR_Agence FROM OINS WHERE insID=20"))
            ' The model quotation has a leading line on item '-', followed by the rental and
            ' maintenance articles named on the NACELLE item, LOC01 and ENT01.
            Assert.Equal("-|LOC01|ENT01", a.Scalar("SELECT GROUP_CONCAT(ItemCode, '|') FROM (SELECT ItemCode FROM QUT1 ORDER BY LineNum)"))
            Assert.Equal(31L, a.Scalar("SELECT U_IXVINOR_ContractID FROM OQUT"))
            ' Frequency 1 M and series 30 are copied from the LLD 36 MOIS template, and 5 is the
            ' generation day typed on pane 3.
            Assert.Equal("1|M|5|F|30", a.Scalar("SELECT U_FrequQte || '|' || U_FrequUnite || '|' || U_JourGen || '|' || U_TypeDoc || '|' || U_Souche FROM [@IXVINOR_ContratService] WHERE Code='31'"))
            Assert.Equal("O", a.Scalar("SELECT U_IXVINOR_MES FROM ODLN"))
            ' This commissioning logs exactly one event row of nature 1 for contract 31.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=1 AND U_ContractID=31"))

            output = a.Run(UndoLast)
            ' The undo prompt names the note by DocEntry 1, whereas the commissioning prompt used
            ' its DocNum 900.
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Mise en service n°00000001 : contrat(s) 31 depuis le(s) BL 1", output)
            ' Undo keeps the contract but sets its status to T; it also empties the card's
            ' location, closes the quotation and resets the note's flag to N.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=31"))
            Assert.Equal("", a.Scalar("SELECT IFNULL(instLction, '') FROM OINS WHERE insID=20"))
            Assert.Equal("C", a.Scalar("SELECT DocStatus FROM OQUT"))
            Assert.Equal("N", a.Scalar("SELECT U_IXVINOR_MES FROM ODLN"))
        End Using
    End Sub

    <Fact>
    Public Sub TwoDeliveryNotesChosenWithCtrl_AreCommissionedTogether_UntilUndone()
        ' Note 901 (DocEntry 2) brings serial NA-4 and card 23 through the same SRI1 link as note
        ' 900.
        Using a As New AddOn(Company.Concat({
                "INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, DocDate, BPChCode) VALUES (2, 901, 'C001', 'Dupont SA', '20261202', 'CANAL1')",
                "INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (2,'NACELLE','NA-4')", "INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('NACELLE',2,15,2)",
                "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (23,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-4','A')"}).ToArray())
            ' The ctrl modifier adds row 1 to the selection instead of replacing row 0, so both
            ' notes feed one wizard run.
            Dim output As String = a.Run({"menu MG2S_NorneFen_AssMES", "select MG2S_FAssMES cTypeSelec L", "click MG2S_FAssMES gSelection Clé 0",
                                          "click MG2S_FAssMES gSelection Clé 1 ctrl"}.Concat(Panes("MG2S_FAssMES", "Chantier Nord", "LLD 36 MOIS", "")).ToArray())
            Assert.Contains("MSGBOX: Confirmez-vous la mise en service du(des) BL numéro 900, 901 ?", output)
            ' Both cards, 20 and 23, become lines of the single contract 31; ordering by InsID
            ' keeps the string stable.
            Assert.Equal("20,23", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=31 ORDER BY InsID)"))
            Assert.Equal("O|O", a.Scalar("SELECT GROUP_CONCAT(U_IXVINOR_MES, '|') FROM ODLN"))

            output = a.Run(UndoLast)
            ' The undo prompt lists both notes by DocEntry, 1 and 2, and the undo then resets the
            ' flag on each note.
            Assert.Contains("contrat(s) 31 depuis le(s) BL 1, 2", output)
            Assert.Equal("N|N", a.Scalar("SELECT GROUP_CONCAT(U_IXVINOR_MES, '|') FROM ODLN"))
        End Using
    End Sub

    <Fact>
    Public Sub UndoingTheCommissioningOfASpotRentalRequest_GivesTheRequestBackAsItWas()
        ' Request 31 of C001: a draft contract on the item group of its placeholder line.
        Using a As New AddOn(Company.Concat({
            "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, CntrcTmplt, U_TypeLoc, Remarks1) VALUES (31,'C001','Dupont SA','20270201','20270228','D','G','R','LCD 1 MOIS','C','Chantier : Chantier Nord')",
            "INSERT INTO CTR1 (ContractID, Line, ItemGroup, StartDate, EndDate) VALUES (31,1,900,'20270201','20270228')"}).ToArray())
            ' tDemande loads draft request 31, and row 0 of the card grid is fleet card 21, as the
            ' NA-2 check shows; three Suivant clicks walk the three panes before 1 and 2 answer
            ' the prompts.
            a.Run("menu MG2S_NorneFen_AssMesP", "set MG2S_FAssMESP tDemande 31", "click MG2S_FAssMESP gSelection FE 0", "click MG2S_FAssMESP bSuivant",
                  "select MG2S_FAssMESP cOwner 1", "click MG2S_FAssMESP bSuivant", "click MG2S_FAssMESP bSuivant", "1", "2", "quit")
            ' Commissioning activates the request, cuts Remarks1 down to the bare site name, and
            ' puts the chosen serial on its line.
            Assert.Equal("A|Chantier Nord|NA-2", a.Scalar("SELECT Status || '|' || Remarks1 || '|' || (SELECT InternalSN FROM CTR1 WHERE ContractID=31) FROM OCTR WHERE ContractID=31"))

            Dim output As String = a.Run(UndoLast)
            Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", output)
            ' Undo must restore status D, type G, the full remark and the February dates exactly
            ' as they were inserted.
            Assert.Equal("D|G|Chantier : Chantier Nord|20270201|20270228", a.Scalar("SELECT Status || '|' || CntrcType || '|' || Remarks1 || '|' || StartDate || '|' || EndDate FROM OCTR WHERE ContractID=31"))
            ' The line gets back its empty serial and item group 900.
            Assert.Equal("|900", a.Scalar("SELECT GROUP_CONCAT(IFNULL(InternalSN, '') || '|' || ItemGroup) FROM CTR1 WHERE ContractID=31"))
            ' Card 21 returns to the company's internal customer, CLINT.
            Assert.Equal("CLINT", a.Scalar("SELECT customer FROM OINS WHERE insID=21"))
        End Using
    End Sub

    <Fact>
    Public Sub CommissioningACompanyCard_GivesItToTheChosenCustomer()
        Using a As New AddOn(Company)
            ' Type E lists equipment cards, and row 0 is fleet card 21; C002 is typed because the
            ' card's own customer is the company.
            a.Run({"menu MG2S_NorneFen_AssMES", "select MG2S_FAssMES cTypeSelec E", "click MG2S_FAssMES gSelection FE 0"}.Concat(Panes("MG2S_FAssMES", "Usine Sud", "LLD 36 MOIS", "C002")).ToArray())
            Assert.Equal("C002|LLD 36 MOIS", a.Scalar("SELECT CstmrCode || '|' || CntrcTmplt FROM OCTR WHERE ContractID=31"))
            ' The card itself moves to C002, with the typed site as its location.
            Assert.Equal("C002|Usine Sud", a.Scalar("SELECT customer || '|' || instLction FROM OINS WHERE insID=21"))
        End Using
    End Sub

    <Fact>
    Public Sub ASpotRental_HasThreePanes_NoModelQuotation_AndFixedBilling()
        Using a As New AddOn(Company)
            ' The spot form is driven by hand rather than through Panes, and show prints the form
            ' after the second Suivant so the button caption can be checked.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssMesP", "click MG2S_FAssMESP gSelection FE 0", "click MG2S_FAssMESP bSuivant",
                                         "set MG2S_FAssMESP tCardCode C002", "set MG2S_FAssMESP tNom Usine Sud", "select MG2S_FAssMESP cModeleCon LCD 1 MOIS",
                                         "select MG2S_FAssMESP cOwner 1", "click MG2S_FAssMESP bSuivant", "show MG2S_FAssMESP", "click MG2S_FAssMESP bSuivant", "1", "2", "quit")
            ' On that pane Suivant already reads Terminer, so a spot rental ends after three
            ' panes, where a long-term rental has four.
            Assert.Contains("bSuivant [bouton] ""Terminer""", output)
            Assert.Contains("MSGBOX: Voulez-vous générer le document ""Contrat de location ponctuelle""?", output)
            Assert.Equal("C002|C", a.Scalar("SELECT CstmrCode || '|' || U_TypeLoc FROM OCTR WHERE ContractID=31"))
            ' A spot rental creates no model quotation.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM OQUT"))
            ' The service row holds unit A although the LCD 1 MOIS template's unit is M, so spot
            ' billing does not follow the template's frequency.
            Assert.Equal("A|F", a.Scalar("SELECT U_FrequUnite || '|' || U_TypeDoc FROM [@IXVINOR_ContratService] WHERE Code='31'"))
        End Using
    End Sub

    <Fact>
    Public Sub AMaintenanceContract_FromAWarrantyContract_QuotesOnlyMaintenance()
        Using a As New AddOn(Company)
            ' The maintenance article field is the add-on's own: it exists once the add-on has started.
            a.Run("quit")
            ' The field can be set only after that first run, hence this separate update before
            ' the real wizard run.
            a.Scalar("UPDATE OITM SET U_MG2S_ArtMaint='ENT01' WHERE ItemCode='NACELLE'")
            ' Type G lists warranty contracts, and row 0 is contract 30, whose line holds card 22.
            Dim output As String = a.Run({"menu MG2S_NorneFen_ceMes", "select MG2S_FAssMESE cTypeSelec G", "click MG2S_FAssMESE gSelection Clé 0"}.Concat(Panes("MG2S_FAssMESE", "Usine Sud", "ENTRETIEN 12 MOIS", "")).ToArray())
            Assert.Contains("MSGBOX: Voulez-vous générer le(s) document(s) ""Contrat d'entretien""?", output)
            ' The new contract keeps customer C002 from the warranty contract, is typed E and has
            ' service type R, where contract 30 had W.
            Assert.Equal("C002|E|R", a.Scalar("SELECT CstmrCode || '|' || U_TypeLoc || '|' || SrvcType FROM OCTR WHERE ContractID=31"))
            Assert.Equal(22L, a.Scalar("SELECT InsID FROM CTR1 WHERE ContractID=31"))
            ' Only ENT01 follows the '-' line, because a maintenance contract quotes no rental
            ' article.
            Assert.Equal("-|ENT01", a.Scalar("SELECT GROUP_CONCAT(ItemCode, '|') FROM (SELECT ItemCode FROM QUT1 ORDER BY LineNum)"))
        End Using
    End Sub

    <Fact>
    Public Sub GoingBackToChooseAnotherDeliveryNote_QuotesItsMachine_AndNoRowLeftDisablesSuivant()
        Using a As New AddOn(Company.Concat({
                "INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, DocDate, BPChCode) VALUES (2, 901, 'C001', 'Dupont SA', '20261202', 'CANAL1')",
                "INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (2,'NACELLE','NA-4')", "INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('NACELLE',2,15,2)",
                "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (23,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-4','A')",
                "INSERT INTO OPYM (PayMethCod, Descript, Type) VALUES ('VIR','Virement','I')", "INSERT INTO CRD2 (CardCode, PymCode) VALUES ('C001','VIR')"}).ToArray())
            ' Clicking row 0 again with ctrl drops it, so nothing is selected when show prints the
            ' form; the wizard then runs to pane 4 on note 900, and three bPrecedent clicks return
            ' to pane 1, where row 1 (note 901) replaces it.
            Dim output As String = a.Run({"menu MG2S_NorneFen_AssMES", "select MG2S_FAssMES cTypeSelec L", "click MG2S_FAssMES gSelection Clé 0", "click MG2S_FAssMES gSelection Clé 0 ctrl",
                                          "show MG2S_FAssMES", "click MG2S_FAssMES gSelection Clé 0", "click MG2S_FAssMES bSuivant", "set MG2S_FAssMES tNom Chantier Nord",
                                          "select MG2S_FAssMES cModeleCon LLD 36 MOIS", "select MG2S_FAssMES cOwner 1", "click MG2S_FAssMES bSuivant", "set MG2S_FAssMES tJourGen 5",
                                          "click MG2S_FAssMES bSuivant", "click MG2S_FAssMES bPrecedent", "click MG2S_FAssMES bPrecedent", "click MG2S_FAssMES bPrecedent",
                                          "click MG2S_FAssMES gSelection Clé 1"}.Concat(Panes("MG2S_FAssMES", "Chantier Nord", "LLD 36 MOIS", "")).ToArray())
            ' With no row selected, Suivant is printed as inactive.
            Assert.Contains("bSuivant [bouton] (inactif) ""Suivant""", output)
            Assert.DoesNotContain("LoadTab4", output)
            ' Only note 901 is confirmed, so the earlier pass on note 900 left no selection
            ' behind.
            Assert.Contains("MSGBOX: Confirmez-vous la mise en service du(des) BL numéro 901 ?", output)
            Assert.Equal(23L, a.Scalar("SELECT InsID FROM CTR1 WHERE ContractID=31"))
            ' The quotation lines follow the last choice: the rental and maintenance lines carry
            ' serial NA-4, and the '-' line carries none.
            Assert.Equal("-:|LOC01:NA-4|ENT01:NA-4", a.Scalar("SELECT GROUP_CONCAT(ItemCode || ':' || IFNULL(U_IXVINOR_SERIAL, ''), '|') FROM (SELECT * FROM QUT1 ORDER BY LineNum)"))
        End Using
    End Sub

    <Fact>
    Public Sub AnIncompletePane_KeepsTheWizardOnIt()
        Using a As New AddOn(Company)
            ' On pane 3 the values 0 and then 45 are each refused before 5 is accepted; pane 4 is
            ' then left without payment terms, and the bare 1 answers the resulting prompt.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssMES", "select MG2S_FAssMES cTypeSelec E", "click MG2S_FAssMES gSelection FE 0", "click MG2S_FAssMES bSuivant",
                                         "set MG2S_FAssMES tCardCode C002", "set MG2S_FAssMES tNom Usine Sud", "select MG2S_FAssMES cModeleCon LLD 36 MOIS",
                                         "select MG2S_FAssMES cOwner 1", "click MG2S_FAssMES bSuivant", "set MG2S_FAssMES tJourGen 0", "click MG2S_FAssMES bSuivant",
                                         "set MG2S_FAssMES tJourGen 45", "click MG2S_FAssMES bSuivant", "show MG2S_FAssMES",
                                         "set MG2S_FAssMES tJourGen 5", "click MG2S_FAssMES bSuivant", "click MG2S_FAssMES bSuivant", "1", "show MG2S_FAssMES", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner une information correcte dans le champ Jour de génération", output)
            ' The prompt must appear right after the click that follows typing 0, which shows the
            ' check runs on Suivant.
            Assert.Contains("tJourGen 0" & vbLf & "> click MG2S_FAssMES bSuivant" & vbLf & "MSGBOX: Veuillez renseigner une information correcte dans le champ Jour de génération", output)
            ' The wizard is still on pane 3 after 45, so that value is refused too.
            Assert.Contains("pane=3", output)
            Assert.Contains("MSGBOX: Veuillez renseigner une information dans le champ Conditions de paiement", output)
            ' The wizard stays on pane 4 when the payment terms are missing.
            Assert.Contains("pane=4", output)
            ' Only contract 30 remains, so the refused steps created no contract.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM OCTR"))
        End Using
    End Sub

End Class
