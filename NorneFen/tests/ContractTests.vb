''' <summary>Jobs W9-W12 and W17: freeze, unfreeze, termination and end of a contract, and their undo.</summary>
Public Class ContractTests

    ' Contract 12 (long-term rental) holds cards 5 and 6 of customer C001; its model quotation is
    ' n°700. Contract 13 is a maintenance contract, contract 14 a spot rental of card 7.
    Private Shared ReadOnly Contracts As String() = Data.With(
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C002','Martin SARL','C',100)",
        "INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C002','Siège','S','Lyon')",
        "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Adr1, U_CP, U_Ville, U_Pays) VALUES ('2','2','C002','Tour Part-Dieu','5 bd Vivier','69003','Lyon','FR')",
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction) VALUES " &
        "(5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A','Chantier D'), (6,'C001','Dupont SA','GRUE01','Grue à tour','SN-6','A','Chantier D'), (7,'C001','Dupont SA','GRUE01','Grue à tour','SN-7','A','Chantier E')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES " &
        "(12,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (13,'C001','Dupont SA','20250101','20271231','A','S','R','E'), (14,'C001','Dupont SA','20261101','20261130','A','S','R','C')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (12,1,'GRUE01','SN-5',5), (12,2,'GRUE01','SN-6',6), (14,1,'GRUE01','SN-7',7)",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'LOC'), ('13', 30, 'FAC'), ('13', 31, 'LOC')",
        "INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID) VALUES (1, 700, 10, 'C001', 'Dupont SA', '20250101', 'O', 12), (2, 710, 10, 'C001', 'Dupont SA', '20250101', 'O', 13)",
        "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'GRUE01', 1, 100), (2, 0, 'GRUE01', 1, 50)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis) VALUES ('12','12',700), ('13','13',710)",
        "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=10, U_SoucheE=10, U_ArtPen='PEN'")

    ''' <summary>
    ''' Freeze wizard script used by three tests. It picks row 0 of the selection grid, which the
    ''' asserts show to be contract 12, and chooses internal agency AG2, the value later read from
    ''' the cards' U_MG2S_AgenceInt.
    ''' </summary>
    Private Shared ReadOnly Freeze As String() = {"menu MG2S_NorneFen_AssGel", "click MG2S_FAssGEL gSelection Contrat 0", "click MG2S_FAssGEL bSuivant",
                                                  "select MG2S_FAssGEL cAgenceInt AG2", "click MG2S_FAssGEL bSuivant", "1", "2", "quit"}
    <Fact>
    Public Sub FreezingAContract_GivesItAndItsCardsToTheInternalCustomer_UntilUndone()
        Using a As New AddOn(Contracts)
            ' Run returns everything the session printed as one string, so the asserts look for
            ' message boxes by their "MSGBOX: " prefix.
            Dim output As String = a.Run(Freeze)
            Assert.Contains("MSGBOX: Gel du contrat effectué.", output)
            ' One concatenated string checks three columns at once: frozen status F, customer
            ' switched to CLINT (the internal customer set as U_ClientInt in Data.Base), and
            ' U_IXVINOR_SUIVIREN read back as '-'.
            Assert.Equal("F|CLINT|-", a.Scalar("SELECT Status || '|' || CstmrCode || '|' || U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=12"))
            ' Cards 5 and 6 pass to CLINT at agency AG2, yet the next line shows they stay on
            ' contract 12's CTR1 lines.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (5,6) AND customer='CLINT' AND U_MG2S_AgenceInt='AG2'"))
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=12 AND InsID IN (5,6)"))
            ' Events are kept at two levels. There are two card events of nature 3, as many as the
            ' contract's cards, and one contract event in EvtCS.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=3 AND U_ContractID=12"))
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=3 AND U_ContractID=12"))

            ' UndoLast is Data.UndoLast, reachable without the module name because it is a VB
            ' module member. It reverses the freeze just done.
            a.Run(UndoLast)
            ' Undo puts back both the contract's status and customer and each card's customer.
            Assert.Equal("A|C001", a.Scalar("SELECT Status || '|' || CstmrCode FROM OCTR WHERE ContractID=12"))
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (5,6) AND customer='C001'"))
        End Using
    End Sub

    <Fact>
    Public Sub UnfreezingAContract_MovesItToTheNewCustomerSiteAndEndDate_UntilUndone()
        Using a As New AddOn(Contracts)
            ' The unfreeze starts from the state this freeze produces.
            a.Run(Freeze)
            ' The first pass types an operation date on the second of the month and is refused.
            ' The script then retypes it as the first of the month, adds a new end date in DateFIN
            ' and confirms. Customer C002, agency "Siège" (C002's CRD1 address) and site name
            ' "Tour Part-Dieu" come from rows added in Contracts.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDGel", "click MG2S_FAssDGEL gSelection Contrat 0", "click MG2S_FAssDGEL bSuivant",
                                         "set MG2S_FAssDGEL tCardCode C002", "select MG2S_FAssDGEL cAgence Siège", "set MG2S_FAssDGEL tNom Tour Part-Dieu",
                                         "set MG2S_FAssDGEL Date 02122026", "click MG2S_FAssDGEL bSuivant", "1",
                                         "set MG2S_FAssDGEL Date 01122026", "set MG2S_FAssDGEL DateFIN 31122027", "click MG2S_FAssDGEL bSuivant", "1", "2", "quit")
            Assert.Contains("MSGBOX: La date de l'opération doit obligatoirement être le 1er du mois", output)
            Assert.Contains("MSGBOX: Degel du contrat effectué.", output)
            ' EndDate takes the DateFIN entry, typed day-month-year and stored year-month-day. The
            ' contract is active again under C002.
            Assert.Equal("A|C002|20271231", a.Scalar("SELECT Status || '|' || CstmrCode || '|' || EndDate FROM OCTR WHERE ContractID=12"))
            ' Each card gets the new customer, site name, city and agency. Lyon is the city of
            ' both C002's address and its site row, so this check does not tell which one feeds
            ' city.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (5,6) AND customer='C002' AND instLction='Tour Part-Dieu' AND city='Lyon' AND U_IXVINOR_Agence='Siège'"))
            ' The model quotation is found through @IXVINOR_ContratService.U_NumDevis (700 for
            ' contract 12). It takes the new customer and the site in U_IXVINOR_Chantier.
            Assert.Equal("C002|Tour Part-Dieu", a.Scalar("SELECT CardCode || '|' || U_IXVINOR_Chantier FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12')"))

            a.Run(UndoLast)
            ' Undoing the unfreeze returns to the frozen state, not the active one: status F,
            ' customer CLINT and the former end date.
            Assert.Equal("F|CLINT|20261231", a.Scalar("SELECT Status || '|' || CstmrCode || '|' || EndDate FROM OCTR WHERE ContractID=12"))
            ' The cards go back to CLINT at their former location.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (5,6) AND customer='CLINT' AND instLction='Chantier D'"))
            ' Quotation 700 is back with C001 and still open.
            Assert.Equal("C001|O", a.Scalar("SELECT CardCode || '|' || DocStatus FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12')"))
        End Using
    End Sub

    <Fact>
    Public Sub FreezingAndUnfreezingAContract_TakeACardOfSeveralLinkedContractsOnce()
        ' The extra lines link the three contracts through shared cards. Card 5 is also on 13,
        ' card 6 also on 14, and card 7 is on both 13 and 14.
        Using a As New AddOn(Contracts.Concat({"INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (13,1,'GRUE01','SN-5',5), (13,2,'GRUE01','SN-7',7), (14,2,'GRUE01','SN-6',6)"}).ToArray())
            Assert.Contains("MSGBOX: Gel du contrat effectué.", a.Run(Freeze))
            ' Card 7 is not on contract 12, yet it gets a freeze event because it is reached
            ' through contracts 13 and 14. The count of 1 shows that a card reached twice is
            ' handled once.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=7 AND U_Nature=3"))

            Dim output As String = a.Run("menu MG2S_NorneFen_AssDGel", "click MG2S_FAssDGEL gSelection Contrat 0", "click MG2S_FAssDGEL bSuivant",
                                         "set MG2S_FAssDGEL tCardCode C002", "select MG2S_FAssDGEL cAgence Siège", "set MG2S_FAssDGEL tNom Tour Part-Dieu",
                                         "set MG2S_FAssDGEL Date 01122026", "click MG2S_FAssDGEL bSuivant", "1", "2", "quit")
            Assert.Contains("MSGBOX: Degel du contrat effectué.", output)
            ' The unfreeze treats card 7 the same way, with one nature-4 event.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=7 AND U_Nature=4"))
        End Using
    End Sub

    <Fact>
    Public Sub AFrozenContractWithAServiceCall_IsNotUnfrozen()
        Using a As New AddOn(Contracts)
            a.Run(Freeze)
            ' Scalar runs any statement, so here it inserts a service call on card 5 of contract
            ' 12 between the freeze and the unfreeze.
            a.Scalar("INSERT INTO OSCL (callID, customer, insID, contractID, status, subject) VALUES (1, 'C001', 5, 12, -3, 'Panne')")
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDGel", "click MG2S_FAssDGEL gSelection Contrat 0", "click MG2S_FAssDGEL bSuivant",
                                         "set MG2S_FAssDGEL tCardCode C002", "set MG2S_FAssDGEL tNom Tour Part-Dieu", "click MG2S_FAssDGEL bSuivant", "1", "quit")
            ' The refusal comes even though this script sets neither date nor agency.
            Assert.Contains("MSGBOX: Validation impossible, un appel de service existe sur ce contrat", output)
            ' The contract stays frozen.
            Assert.Equal("F", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=12"))
        End Using
    End Sub

    <Fact>
    Public Sub TerminatingContracts_EndsThemOnTheDate_OpensThePenaltyInvoice_UntilUndone()
        ' C001 gets price list 1, where item PEN (the U_ArtPen set in Contracts) costs 250. That
        ' is the price expected on the invoice line below.
        Using a As New AddOn(Contracts.Concat({"UPDATE OCRD SET ListNum=1 WHERE CardCode='C001'", "INSERT INTO ITM1 (ItemCode, PriceList, Price) VALUES ('PEN',1,250)"}).ToArray())
            ' Two wizards run in one session. The first bSuivant with an empty date is refused.
            ' The early-termination (chAntRupt) and penalty (chWithPen) boxes are then ticked and
            ' the date set. Form 133 is shown, hidden and its first button clicked. Finally the
            ' maintenance termination menu picks row 0 of its own grid, contract 13.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssRup", "click MG2S_FAssRUPT gSelection Contrat 0", "click MG2S_FAssRUPT bSuivant",
                                         "set MG2S_FAssRUPT Date ", "click MG2S_FAssRUPT bSuivant", "1",
                                         "click MG2S_FAssRUPT chAntRupt", "click MG2S_FAssRUPT chWithPen", "set MG2S_FAssRUPT Date 15122026",
                                         "click MG2S_FAssRUPT bSuivant", "1", "2", "1", "show 133", "show -133", "click 133 1",
                                         "menu MG2S_NorneFen_ceRup", "show MG2S_FAssRUPTE", "click MG2S_FAssRUPTE gSelection Contrat 0", "click MG2S_FAssRUPTE bSuivant",
                                         "click MG2S_FAssRUPTE bSuivant", "1", "2", "2", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner la date de l'opération", output)
            Assert.Contains("    1 | PEN | ", output)
            Assert.Contains("U_IXVINOR_ContractID [saisie] = 12", output)
            ' The stored invoice is in series 31 (named LOC for object 13 in NNM1), tied to
            ' contract 12. Its line is PEN, quantity 1, at the list price of 250.
            Assert.Equal("31|12|PEN|1|250", a.Scalar("SELECT Series || '|' || U_IXVINOR_ContractID || '|' || ItemCode || '|' || Quantity || '|' || Price FROM OINV INNER JOIN INV1 ON INV1.DocEntry=OINV.DocEntry"))
            ' Row 0 of the maintenance grid is contract 13 of C001.
            Assert.Contains("    0 | 13 | C001", output)
            ' Contract 12 ends on the operation date entered, stored year-month-day, with status
            ' T.
            Assert.Equal("T|20261215", a.Scalar("SELECT Status || '|' || EndDate FROM OCTR WHERE ContractID=12"))
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=13"))
            ' GROUP_CONCAT over both quotations, 700 and 710, shows both closed.
            Assert.Equal("C|C", a.Scalar("SELECT GROUP_CONCAT(DocStatus, '|') FROM OQUT"))
            ' Two nature-5 card events carry the early-termination-with-penalties label. That
            ' matches the two cards of contract 12, since contract 13 has no CTR1 rows in this
            ' data.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=5 AND U_Libelle3='Rupture anticipée avec pénalités'"))

            ' UndoLast reverses the latest operation, the termination of contract 13, so the
            ' checks below target 13 and its quotation 710.
            a.Run(UndoLast)
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=13"))
            Assert.Equal("O", a.Scalar("SELECT DocStatus FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='13')"))
        End Using
    End Sub

    <Fact>
    Public Sub EndingASpotRental_ReturnsItsCardsToTheChosenAgency_UntilUndone()
        ' Card 8 is added to contract 14, so the spot rental holds two cards. The asserts then
        ' follow card 7.
        Using a As New AddOn(Contracts.Concat({"INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (8,'C001','Dupont SA','GRUE01','Grue à tour','SN-8','A')",
                                               "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (14,2,'GRUE01','SN-8',8)"}).ToArray())
            ' The first bSuivant runs with an empty date and is refused. The script then picks
            ' agency AG1 and the end date and confirms.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssFinC", "click MG2S_FAssFIN gSelection Contrat 0", "set MG2S_FAssFIN Date ",
                                         "click MG2S_FAssFIN bSuivant", "1", "select MG2S_FAssFIN cAgenceInt AG1", "set MG2S_FAssFIN Date 30112026",
                                         "click MG2S_FAssFIN bSuivant", "1", "2", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner la date de fin de contrat", output)
            Assert.Contains("MSGBOX: Fin de contrat effectuée.", output)
            ' Card 7 goes to the internal customer at the agency chosen in the wizard.
            Assert.Equal("CLINT|AG1", a.Scalar("SELECT customer || '|' || U_MG2S_AgenceInt FROM OINS WHERE insID=7"))
            Assert.Equal("T|20261130", a.Scalar("SELECT Status || '|' || EndDate FROM OCTR WHERE ContractID=14"))
            ' One nature-7 contract event records the end.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=7 AND U_ContractID=14"))

            a.Run(UndoLast)
            ' Undo gives card 7 back to C001, reactivates contract 14 and keeps card 7 on its
            ' lines.
            Assert.Equal("C001", a.Scalar("SELECT customer FROM OINS WHERE insID=7"))
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=14"))
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=14 AND InsID=7"))
        End Using
    End Sub

    <Fact>
    Public Sub UndoingTheEndOfASpotRental_OpensACustomerReturnOfItsDeliveryNote()
        ' Adds two delivery-note series for object 15 and points U_SoucheP at series 50. U_ArtLocP
        ' is set to GRUE01, the item expected on the return's first line.
        Using a As New AddOn(Contracts.Concat({"INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('15', 49, 'BL'), ('15', 50, 'BLLOC')",
                                               "UPDATE [@IXVINOR_NorneFen_Params] SET U_SoucheP=50, U_ArtLocP='GRUE01'"}).ToArray())
            ' One Run holds the end-of-contract wizard with its delivery note saved by "click 140
            ' 1". It is followed by UndoLast without its trailing "quit", so the session goes on
            ' to show and save return form 180 before quitting.
            Dim output As String = a.Run({"menu MG2S_NorneFen_AssFinC", "click MG2S_FAssFIN gSelection Contrat 0", "select MG2S_FAssFIN cAgenceInt AG1",
                                          "set MG2S_FAssFIN Date 30112026", "click MG2S_FAssFIN bSuivant", "1", "1", "click 140 1"}.Concat(
                                         UndoLast.TakeWhile(Function(l) l <> "quit")).Concat({"show 180", "click 180 1", "quit"}).ToArray())
            ' The undo names delivery note 1 from the end-of-contract wizard and reports the
            ' return made for it.
            Assert.Contains("MSGBOX: L'assistant de fin de contrat avait généré le BL 1. / NorneFen a généré un bon de retour correspondant", output)
            ' The checks below search only the output after the "> show 180" echo. If that echo
            ' were missing, IndexOf would give -1 and Substring would throw, failing the test.
            Dim shown As String = output.Substring(output.IndexOf("> show 180"))
            ' The return form shows C001 in field 4, an item line for GRUE01, and a text line '-'
            ' naming the card by serial SN-7.
            Assert.Contains("  4 [saisie] = C001", shown)
            Assert.Contains("    1 | GRUE01 | Grue à tour | 1", shown)
            Assert.Contains("    2 | - | Grue à tour n°SN-7 | 1", shown)
            ' The stored return is for C001, and both its lines point to base type 15, entry 1,
            ' the delivery note.
            Assert.Equal("C001|GRUE01,-|15,15|1,1", a.Scalar("SELECT CardCode || '|' || GROUP_CONCAT(ItemCode) || '|' || GROUP_CONCAT(BaseType) || '|' || GROUP_CONCAT(BaseEntry) FROM ORDN INNER JOIN RDN1 ON RDN1.DocEntry=ORDN.DocEntry"))
            ' Undoing the end also reactivates contract 14.
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=14"))
        End Using
    End Sub

End Class
