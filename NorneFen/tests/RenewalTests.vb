''' <summary>Jobs W4 and W5: renewal of a long-term rental, and of engaged equipment, and their undo.</summary>
Public Class RenewalTests

    ' Contract 40 of C001 has ended (card 20, model quotation 500); BL 900 delivered card 23 to C001.
    ' Contract 41 of C002 runs on card 22 with 20 months billed under a 24 + 12 months engagement;
    ' contract 42 of C002 runs on the new card 24.
    Private Shared ReadOnly Company As String() = Data.With(
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode, ShipToDef, ListNum) VALUES ('C002','Martin SARL','C',100,'Siège',1)",
        "UPDATE OCRD SET ShipToDef='Principal', ListNum=1 WHERE CardCode='C001'",
        "INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C001','Principal','S','Nantes'), ('C002','Siège','S','Lyon')",
        "INSERT INTO OCTG (GroupNum, PymntGroup) VALUES (1,'Cl - 30 jours')",
        "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (200,'ALOC')",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod, U_IXVINOR_ArtLoc) VALUES ('NACELLE','Nacelle 12m',200,'FA001'), ('FA001','Location nacelle',100,NULL)",
        "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('FA001',1,500)",
        "INSERT INTO OCTT (TmpltName, Duration, U_TypeLoc, U_MG2S_FQte, U_MG2S_FUnite, U_MG2S_TypeDoc, U_IXVINOR_Souche) VALUES ('LLD 36 MOIS',36,'L',1,'M','F',30)",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A'), ('13', 30, 'FAC-L')",
        "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=10",
        "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Ville) VALUES ('1','1','C001','Chantier Nord','Nantes'), ('2','2','C002','Usine Sud','Lyon')",
        "INSERT INTO [@MG2S_DealFE] (Code, Name, U_DureeInitiale, U_DureeTotale) VALUES ('D36','Engagement 36 mois',24,36)",
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (20,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-1','A'), " &
        "(23,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-4','A'), (22,'C002','Martin SARL','NACELLE','Nacelle 12m','NA-3','A'), (24,'C002','Martin SARL','NACELLE','Nacelle 12m','NA-5','A')",
        "INSERT INTO ODLN (DocEntry, DocNum, CardCode, CardName, DocDate, BPChCode) VALUES (1, 900, 'C001', 'Dupont SA', '20261201', 'CANAL1')",
        "INSERT INTO OSRI (SysSerial, ItemCode, IntrSerial) VALUES (4,'NACELLE','NA-4')",
        "INSERT INTO SRI1 (ItemCode, SysSerial, BaseType, BaseEntry) VALUES ('NACELLE',4,15,1)",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, TermDate, Status, CntrcType, SrvcType, CntrcTmplt, U_TypeLoc, Remarks2) VALUES " &
        "(40,'C001','Dupont SA','20240101','20261231','20261231','T','S','R','LLD 36 MOIS','L','Client fidèle'), (41,'C002','Martin SARL','20250101','20271231',NULL,'A','S','R','LLD 36 MOIS','L',''), " &
        "(42,'C002','Martin SARL','20261201','20291130',NULL,'A','S','R','LLD 36 MOIS','L','')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (40,1,'NACELLE','NA-1',20), (41,1,'NACELLE','NA-3',22), (42,1,'NACELLE','NA-5',24)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis, U_FrequQte, U_FrequUnite, U_JourGen, U_TypeDoc, U_Souche) VALUES ('40','40',500,1,'M',5,'F',30), ('41','41',501,1,'M',5,'F',30), ('42','42',502,1,'M',5,'F',30)",
        "INSERT INTO OQUT (DocEntry, DocNum, CardCode, CardName, ShipToCode, U_IXVINOR_Chantier, U_IXVINOR_ContractID, DocStatus) VALUES " &
        "(5,500,'C001','Dupont SA','Principal','Chantier Nord',40,'O'), (6,501,'C002','Martin SARL','Siège','Usine Sud',41,'O'), (7,502,'C002','Martin SARL','Siège','Usine Sud',42,'O')",
        "INSERT INTO OINV (DocEntry, DocNum, CardCode, DocDate) VALUES (1, 1, 'C002', '20260801')",
        "INSERT INTO INV1 (DocEntry, LineNum, ItemCode, Quantity, U_IXVINOR_SERIAL) VALUES (1, 0, 'FA001', 20, 'NA-3')")

    ' From the contract list to the quotation pane of the renewal wizard.
    Private Shared Function Renew(ByVal pForm As String, ByVal pMenu As String, ByVal pSource As String, ByVal pColumn As String, ByVal pRow As Integer, ParamArray pMapping() As String) As String()
        ' Contract row 0 is picked first. pSource sets cTypeSelec, and pColumn and pRow pick the
        ' row that feeds the renewal. The caller's mapping lines then run on the next pane.
        Dim lines As New List(Of String) From {"menu " & pMenu, "click " & pForm & " gSelCTR Contrat 0", "click " & pForm & " bSuivant",
                                               "select " & pForm & " cTypeSelec " & pSource, "click " & pForm & " gSelection " & pColumn & " " & pRow, "click " & pForm & " bSuivant"}
        lines.AddRange(pMapping)
        ' Payment terms 1 match the single group seeded in OCTG. Without them the wizard stays on
        ' the quotation pane, as a later test shows.
        lines.AddRange({"click " & pForm & " bSuivant", "select " & pForm & " cCdtPay 1", "click " & pForm & " bSuivant"})
        Return lines.ToArray()
    End Function

    <Fact>
    Public Sub RenewingFromADeliveryNote_CreatesTheNewContractAndItsQuotation_AndPointsTheOldOneToIt()
        Using a As New AddOn(Company)
            ' Source L picks BL 900 by its Clé column. The 1, 2, 2 answer the confirmation and the
            ' message boxes after it.
            Dim output As String = a.Run(Renew("MG2S_FAssREN", "MG2S_NorneFen_AssRen", "L", "Clé", 0).Concat({"1", "2", "2", "quit"}).ToArray())
            Assert.Contains("MSGBOX: Confirmez-vous le renouvellement du contrat numéro 40 a partir du(des) BL 900 ?", output)
            Assert.Contains("MSGBOX: Renouvellement effectuée.", output)
            ' The new contract is number 43, after the seeded 40 to 42. It starts 01/01/2027, the
            ' day after contract 40 ends, and runs the 36 months of template LLD 36 MOIS to
            ' 31/12/2029. It holds card 23, whose serial NA-4 (system serial 4) was delivered by
            ' BL 900.
            Assert.Equal("C001|A|20270101|20291231|23", a.Scalar("SELECT CstmrCode || '|' || Status || '|' || StartDate || '|' || EndDate || '|' || (SELECT InsID FROM CTR1 WHERE ContractID=43) FROM OCTR WHERE ContractID=43"))
            ' The old contract points to 43, and its follow-up field is set to '-'.
            Assert.Equal("43|-", a.Scalar("SELECT U_IXVINOR_CTRREN || '|' || U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=40"))
            Assert.Equal("Principal|43|FA001", a.Scalar("SELECT ShipToCode || '|' || U_IXVINOR_ContractID || '|' || (SELECT ItemCode FROM QUT1 WHERE DocEntry=OQUT.DocEntry AND LineNum=1) FROM OQUT WHERE DocEntry=8"))
            ' The source delivery note gets U_IXVINOR_MES 'O'.
            Assert.Equal("O", a.Scalar("SELECT U_IXVINOR_MES FROM ODLN"))
            Assert.Equal(11L, a.Scalar("SELECT U_Nature FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=43"))
        End Using
    End Sub

    <Fact>
    Public Sub RenewingFromItsCard_PutsTheCardOnTheNewContract()
        Using a As New AddOn(Company)
            ' Source E picks card 20, contract 40's own card, which moves to the new contract 43
            ' of C001.
            a.Run(Renew("MG2S_FAssREN", "MG2S_NorneFen_AssRen", "E", "FE", 0).Concat({"1", "2", "2", "quit"}).ToArray())
            Assert.Equal("20|C001", a.Scalar("SELECT InsID || '|' || (SELECT CstmrCode FROM OCTR WHERE ContractID=43) FROM CTR1 WHERE ContractID=43"))
            Assert.Equal(43L, a.Scalar("SELECT U_IXVINOR_CTRREN FROM OCTR WHERE ContractID=40"))
        End Using
    End Sub

    <Fact>
    Public Sub RenewingAContractWithoutQuotation_QuotesTheCustomersDeliveryAddress()
        ' With no model quotation on contract 40, the ship-to comes from C001's default delivery
        ' address, Principal. The site name is typed in tNom instead.
        Using a As New AddOn(Company.Concat({"UPDATE [@IXVINOR_ContratService] SET U_NumDevis=NULL WHERE Code='40'"}).ToArray())
            a.Run(Renew("MG2S_FAssREN", "MG2S_NorneFen_AssRen", "E", "FE", 0, "set MG2S_FAssREN tNom Chantier Nord").Concat({"1", "2", "2", "quit"}).ToArray())
            Assert.Equal("Principal|43", a.Scalar("SELECT ShipToCode || '|' || U_IXVINOR_ContractID FROM OQUT WHERE DocEntry=8"))
        End Using
    End Sub

    <Fact>
    Public Sub AQuotationPaneWithoutPaymentTerms_KeepsTheWizardOnIt()
        Using a As New AddOn(Company)
            ' The last two Suivant clicks are made with cCdtPay still empty. The message is
            ' answered with 1, and the form dump checks the pane.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssRen", "click MG2S_FAssREN gSelCTR Contrat 0", "click MG2S_FAssREN bSuivant", "select MG2S_FAssREN cTypeSelec E",
                                         "click MG2S_FAssREN gSelection FE 0", "click MG2S_FAssREN bSuivant", "click MG2S_FAssREN bSuivant", "click MG2S_FAssREN bSuivant", "1", "show MG2S_FAssREN", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner une information dans le champ Conditions de paiement", output)
            ' The wizard stays on pane 5, and no contract above 42 is created.
            Assert.Contains("pane=5", output)
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM OCTR WHERE ContractID>42"))
        End Using
    End Sub

    <Fact>
    Public Sub RenewingEngagedEquipment_MapsEachOldCardToItsNewOne_TerminatesTheOldContract_UntilUndone()
        Using a As New AddOn(Company)
            ' Source C renews from contract 42, the newer contract. The first Suivant on the
            ' mapping pane, with no old card set, draws the message for NA-5 (card 24). Old card
            ' 22 is then entered in the gSelFE grid and accepted, and the final 1 confirms.
            Dim output As String = a.Run(Renew("MG2S_FAssREND", "MG2S_NorneFen_AssRenDEAL", "C", "Clé", 0, "click MG2S_FAssREND bSuivant", "set MG2S_FAssREND gSelFE 1 0 22",
                                                "click MG2S_FAssREND bSuivant", "show MG2S_FAssREND").Concat({"1", "quit"}).ToArray())
            Assert.Contains("MSGBOX: Veuillez sélectionner l'ancien équipement pour le numéro de série NA-5 de l'article NACELLE", output)
            ' The 20 months billed come from the invoice line of FA001, quantity 20, on serial
            ' NA-3, which is card 22.
            Assert.Contains("lDeal2 [texte] ""mois (Ancien contrat : 20 mois facturés)""", output)
            Assert.Contains("MSGBOX: Confirmez-vous le renouvellement du contrat numéro 41 a partir du contrat n°42 ?", output)
            ' Contract 41 ends on 30/11/2026, the day before contract 42 starts, with status T and
            ' renewal pointer 42.
            Assert.Equal("T|20261130|42", a.Scalar("SELECT Status || '|' || TermDate || '|' || U_IXVINOR_CTRREN FROM OCTR WHERE ContractID=41"))
            ' 40 months from 01/12/2026 end on 31/03/2030, four months past the old 30/11/2029.
            ' With 20 of deal D36's 24 initial months billed, 24 − 20 = 4 and 36 − 20 = 16, the
            ' months asserted here.
            Assert.Equal("20300331|Location full service 40 mois dont 16 mois fermes (Renouvellement)", a.Scalar("SELECT EndDate || '|' || Descriptio FROM OCTR WHERE ContractID=42"))
            ' New card 24 records 22 as the serial it replaces, and old card 22 records contract
            ' 42.
            Assert.Equal("22|42", a.Scalar("SELECT (SELECT ReplaceSN FROM OINS WHERE insID=24) || '|' || U_IXVINOR_RemplPar FROM OINS WHERE insID=22"))
            ' The old quotation 501 is closed, and contract 42 now refers to a new quotation, 503.
            Assert.Equal("C|503", a.Scalar("SELECT (SELECT DocStatus FROM OQUT WHERE DocNum=501) || '|' || U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='42'"))

            ' Undoing the last operation asks for a confirmation that names the renewal of
            ' contract 41 and the update of contract 42.
            output = a.Run(UndoLast)
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Renouvellement du contrat 41 : Mise à jour du contrats de location 42", output)
            ' Contract 41 gets back status A, its 31/12/2027 end and an empty renewal pointer.
            Assert.Equal("A|20271231|", a.Scalar("SELECT Status || '|' || EndDate || '|' || IFNULL(U_IXVINOR_CTRREN, '') FROM OCTR WHERE ContractID=41"))
            Assert.Equal("20291130|502", a.Scalar("SELECT EndDate || '|' || (SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='42') FROM OCTR WHERE ContractID=42"))
            ' Quotation 501 of contract 41 is open again.
            Assert.Equal("O", a.Scalar("SELECT DocStatus FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='41')"))
        End Using
    End Sub

End Class
