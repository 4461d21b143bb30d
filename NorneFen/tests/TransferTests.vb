''' <summary>Jobs W6-W8: transfer of rented, maintained and warranty equipment to another customer, and its undo.</summary>
Public Class TransferTests

    ' C001 rents cards 30 and 31 on contract 50 (quotation 700) and card 32 on contract 51 (701);
    ' card 33 is on maintenance contract 52 (702), card 34 under warranty contract 53.
    Private Shared ReadOnly Company As String() = Data.With(
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C002','Martin SARL','C',100)",
        "INSERT INTO CRD1 (CardCode, Address, AdresType, City) VALUES ('C001','Principal','S','Nantes'), ('C002','Siège','S','Lyon')",
        "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (200,'ALOC')",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('NACELLE','Nacelle 12m',200), ('FA001','Location nacelle',100), ('ZTRFLOCA1','Transfert',100)",
        "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Ville) VALUES ('1','1','C001','Chantier Nord','Nantes'), ('2','2','C002','Usine Sud','Lyon')",
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction) VALUES (30,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-10','A','Chantier Nord'), " &
        "(31,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-11','A','Chantier Nord'), (32,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-12','A','Chantier Nord'), " &
        "(33,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-13','A','Chantier Nord'), (34,'C001','Dupont SA','NACELLE','Nacelle 12m','NA-14','A','Chantier Nord'), " &
        "(99,'CLINT','NorneFen Interne','ZTRFLOCA1','Transfert','NE PAS UTILISER','A','')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES (50,'C001','Dupont SA','20260101','20281231','A','S','R','L'), " &
        "(51,'C001','Dupont SA','20260101','20281231','A','S','R','L'), (52,'C001','Dupont SA','20260101','20261231','A','S','R','E'), (53,'C001','Dupont SA','20260101','20271231','A','S','W','')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (50,1,'NACELLE','NA-10',30), (50,2,'NACELLE','NA-11',31), (51,1,'NACELLE','NA-12',32), (52,1,'NACELLE','NA-13',33), (53,1,'NACELLE','NA-14',34)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis) VALUES ('50','50',700), ('51','51',701), ('52','52',702)",
        "INSERT INTO OQUT (DocEntry, DocNum, CardCode, CardName, ShipToCode, U_IXVINOR_Chantier, U_IXVINOR_ContractID, U_DEP_LIV, DocStatus) VALUES " &
        "(10,700,'C001','Dupont SA','Principal','Chantier Nord',50,'44','O'), (11,701,'C001','Dupont SA','Principal','Chantier Nord',51,'44','O'), (12,702,'C001','Dupont SA','Principal','Chantier Nord',52,'44','O')",
        "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price, U_IXVINOR_SERIAL) VALUES (10,0,'FA001',1,500,'NA-10'), (10,1,'FA001',1,500,'NA-11'), (11,0,'FA001',1,450,'NA-12'), (12,0,'FA001',1,80,'NA-13')")

    ' From the menu to the confirmation: the row chosen, pane 2 when given, then the new customer and site.
    Private Shared Function Transfer(ByVal pMenu As String, ByVal pForm As String, ByVal pType As String, ByVal pColumn As String, ByVal pRow As Integer, ParamArray pMore() As String) As String()
        ' Each built script starts from a menu and ends on the confirming bSuivant. The
        ' message-box answers are appended by each test.
        Dim lines As New List(Of String) From {"menu " & pMenu}
        ' With an empty type, the combo is left at the form's own default, and row 0 of the FE
        ' column picks card NA-10.
        If pType <> "" Then lines.Add("select " & pForm & " cTypeSelec " & pType)
        ' The grid click takes a column title and a zero-based row. On the rental wizard, Contrat
        ' rows 0 and 1 are contracts 50 and 51.
        lines.AddRange({"click " & pForm & " gSelection " & pColumn & " " & pRow, "click " & pForm & " bSuivant"})
        ' The extra steps run on the second pane, before the customer step: choosing cards, a
        ' delivery department or a start date.
        lines.AddRange(pMore)
        ' The new customer is always C002 with site "Usine Sud", the site seeded for C002 in Lyon.
        lines.AddRange({"set " & pForm & " cardCode C002", "set " & pForm & " Nom Usine Sud", "click " & pForm & " bSuivant"})
        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Contract 51 holds only card 32, so the whole contract moves. Remarks1 takes the site's name,
    ''' and the card takes the site's name and city.
    ''' </summary>
    <Fact>
    Public Sub TransferringAContract_GivesItsCardsQuotationAndEvents_ToTheNewCustomer()
        Using a As New AddOn(Company)
            Dim output As String = a.Run(Transfer("MG2S_NorneFen_AssTrf", "MG2S_FAssTRF", "C", "Contrat", 1).Concat({"1", "1", "2", "quit"}).ToArray())
            Assert.Contains("MSGBOX: Confirmez-vous le transfert du contrat de service n° 51 ?", output)
            Assert.Contains("MSGBOX: Transfert terminé.", output)
            Assert.Equal("C002|Usine Sud", a.Scalar("SELECT CstmrCode || '|' || Remarks1 FROM OCTR WHERE ContractID=51"))
            Assert.Equal("C002|Usine Sud|Lyon", a.Scalar("SELECT customer || '|' || instLction || '|' || City FROM OINS WHERE insID=32"))
            ' The contract's U_NumDevis is read after the transfer. It must name an open quotation
            ' for C002 that keeps the site's name and delivery department 44, while quotation 701
            ' itself is closed.
            Assert.Equal("C002|Usine Sud|44|O", a.Scalar("SELECT CardCode || '|' || U_IXVINOR_Chantier || '|' || U_DEP_LIV || '|' || DocStatus FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='51')"))
            Assert.Equal("C", a.Scalar("SELECT DocStatus FROM OQUT WHERE DocNum=701"))
            ' The card's event of nature 2 keeps the old customer in U_Libelle3 and the new one in
            ' U_Libelle4.
            Assert.Equal("C001|C002", a.Scalar("SELECT U_Libelle3 || '|' || U_Libelle4 FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=32 AND U_Nature=2"))
        End Using
    End Sub

    ''' <summary>
    ''' Contract 50 holds cards 30 and 31, and moving only card 30 splits it off to a new contract
    ''' 54 for C002. Both contracts keep an open quotation.
    ''' </summary>
    <Fact>
    Public Sub TransferringOneCardOfATwoCardContract_SplitsTheContract_UntilUndone()
        Using a As New AddOn(Company)
            ' The ctrl-click on card row 1 leaves only NA-10 chosen, as the confirmation text
            ' shows.
            Dim output As String = a.Run(Transfer("MG2S_NorneFen_AssTrf", "MG2S_FAssTRF", "C", "Contrat", 0, "click MG2S_FAssTRF gSelFe FE 1 ctrl", "click MG2S_FAssTRF bSuivant").Concat({"1", "1", "2", "quit"}).ToArray())
            Assert.Contains("MSGBOX: Confirmez-vous le transfert du contrat de service n° 50 (équipements NA-10 uniquement) ?", output)
            Assert.Equal("C001|31", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=50) FROM OCTR WHERE ContractID=50"))
            Assert.Equal("C002|30", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=54) FROM OCTR WHERE ContractID=54"))
            Assert.Equal("O|O", a.Scalar("SELECT GROUP_CONCAT(DocStatus, '|') FROM OQUT WHERE DocNum IN (SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code IN ('50','54'))"))

            ' After the undo, card 30 is back on contract 50 next to card 31.
            a.Run(UndoLast)
            Assert.Equal("30,31", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=50 ORDER BY InsID)"))
            ' Contract 50 keeps an open model quotation of its customer and site, with both cards.
            Assert.Equal("O|C001|Principal|Chantier Nord|NA-10,NA-11", a.Scalar("SELECT DocStatus || '|' || CardCode || '|' || ShipToCode || '|' || U_IXVINOR_Chantier || '|' || (SELECT GROUP_CONCAT(U_IXVINOR_SERIAL) FROM QUT1 WHERE QUT1.DocEntry=OQUT.DocEntry) FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='50')"))
        End Using
    End Sub

    ''' <summary>
    ''' A single card picked from the FE column, with no type selected, belongs to contract 50,
    ''' which it shares with card 31. Contract 50 is therefore copied to contract 54 for that card
    ''' alone.
    ''' </summary>
    <Fact>
    Public Sub TransferringACardOfASharedContract_CopiesTheContractForIt_UntilUndone()
        Using a As New AddOn(Company)
            Dim output As String = a.Run(Transfer("MG2S_NorneFen_AssTrf", "MG2S_FAssTRF", "", "FE", 0).Concat({"1", "1", "2", "quit"}).ToArray())
            Assert.Contains("MSGBOX: Confirmez-vous le transfert du numero de série NA-10 ?", output)
            Assert.Equal("C002|30", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=54) FROM OCTR WHERE ContractID=54"))
            Assert.Equal("31", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=50"))

            ' The undo warns that the copy goes and the card returns to contract 50.
            output = a.Run(UndoLast)
            Assert.Contains("Attention : le contrat de service n°54 sera supprimé, et la FE réintégré au contrat initial (n°50)", output)
            ' The copied contract is not deleted: it ends with status T.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=54"))
            Assert.Equal("30,31", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=50 ORDER BY InsID)"))
            Assert.Equal("C001|Chantier Nord", a.Scalar("SELECT customer || '|' || instLction FROM OINS WHERE insID=30"))
        End Using
    End Sub

    ''' <summary>
    ''' Row 0 of the maintenance wizard's grid is contract 52, as the check after the run shows.
    ''' </summary>
    <Fact>
    Public Sub AMaintenanceContractTransfer_OnceUndone_HasItsCustomersQuotationAgain()
        Using a As New AddOn(Company)
            a.Run(Transfer("MG2S_NorneFen_ceTrf", "MG2S_FAssTRFE", "", "Contrat", 0).Concat({"1", "1", "2", "quit"}).ToArray())
            Assert.Equal("C002", a.Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=52"))
            a.Run(UndoLast)
            Assert.Equal("C001", a.Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=52"))
            ' After the undo, the quotation named by U_NumDevis is again C001's and open.
            Assert.Equal("C001|O", a.Scalar("SELECT CardCode || '|' || DocStatus FROM OQUT WHERE DocNum=(SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='52')"))
        End Using
    End Sub

    ''' <summary>
    ''' Warranty contract 53 keeps its length in days. From 20260101 to 20271231 is 729 days, and
    ''' 20270301 plus 729 days gives 20290227 because 2028 is a leap year.
    ''' </summary>
    <Fact>
    Public Sub AWarrantyTransfer_MovesTheContractToTheNewStartDate_UntilUndone()
        Using a As New AddOn(Company)
            ' The warranty wizard asks for a single answer, "1", after the customer step.
            a.Run(Transfer("MG2S_NorneFen_cgTrf", "MG2S_FAssTRFW", "", "FE", 0, "set MG2S_FAssTRFW DepLiv 69", "set MG2S_FAssTRFW tDateDeb 01/03/2027").Concat({"1", "quit"}).ToArray())
            Assert.Equal("C002|20270301|20290227", a.Scalar("SELECT CstmrCode || '|' || StartDate || '|' || EndDate FROM OCTR WHERE ContractID=53"))
            a.Run(UndoLast)
            Assert.Equal("C001|20260101|20271231", a.Scalar("SELECT CstmrCode || '|' || StartDate || '|' || EndDate FROM OCTR WHERE ContractID=53"))
        End Using
    End Sub

    ''' <summary>
    ''' Here contract 53 is picked from the contract-type grid instead of through its card. The undo
    ''' restores its customer and dates, and card 34 stays on it.
    ''' </summary>
    <Fact>
    Public Sub AWarrantyContractTransfer_OnceUndone_IsItsCustomersAgain_WithItsDates()
        Using a As New AddOn(Company)
            a.Run(Transfer("MG2S_NorneFen_cgTrf", "MG2S_FAssTRFW", "C", "Contrat", 0, "set MG2S_FAssTRFW DepLiv 69", "set MG2S_FAssTRFW tDateDeb 01/03/2027").Concat({"1", "quit"}).ToArray())
            Assert.Equal("C002|20270301", a.Scalar("SELECT CstmrCode || '|' || StartDate FROM OCTR WHERE ContractID=53"))
            Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", a.Run(UndoLast))
            Assert.Equal("C001|20260101|20271231|34", a.Scalar("SELECT CstmrCode || '|' || StartDate || '|' || EndDate || '|' || (SELECT InsID FROM CTR1 WHERE ContractID=53) FROM OCTR WHERE ContractID=53"))
            Assert.Equal("C001", a.Scalar("SELECT customer FROM OINS WHERE insID=34"))
        End Using
    End Sub

    ''' <summary>
    ''' The customer step is left without a site name, so the last bSuivant refuses, and the "1"
    ''' only acknowledges the message.
    ''' </summary>
    <Fact>
    Public Sub ATransferWithoutSite_IsRefused()
        Using a As New AddOn(Company)
            ' C002 has no site of that name: the site is emptied.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssTrf", "select MG2S_FAssTRF cTypeSelec C", "click MG2S_FAssTRF gSelection Contrat 1", "click MG2S_FAssTRF bSuivant",
                                         "set MG2S_FAssTRF cardCode C002", "click MG2S_FAssTRF bSuivant", "1", "quit")
            Assert.Contains("MSGBOX: Le chantier et/ou le client n'est pas renseigné. Validation Impossible", output)
            ' Contract 51 keeps customer C001.
            Assert.Equal("C001", a.Scalar("SELECT CstmrCode FROM OCTR WHERE ContractID=51"))
        End Using
    End Sub

    ''' <summary>
    ''' France is seeded because a site created on the customer step records its country.
    ''' </summary>
    <Fact>
    Public Sub ASiteCreatedFromATransfer_IsTheSiteTheContractGoesTo()
        Using a As New AddOn(Company.Concat({"INSERT INTO OCRY (Code, Name) VALUES ('FR', 'France')"}).ToArray())
            ' bCreerCh opens the site form for customer C002. The site saved there, "Atelier
            ' Ouest", becomes the site the transfer uses.
            a.Run("menu MG2S_NorneFen_AssTrf", "select MG2S_FAssTRF cTypeSelec C", "click MG2S_FAssTRF gSelection Contrat 1", "click MG2S_FAssTRF bSuivant",
                  "set MG2S_FAssTRF cardCode C002", "click MG2S_FAssTRF bCreerCh", "set MG2S_Chant tNomChan Atelier Ouest", "click MG2S_Chant 1",
                  "click MG2S_FAssTRF bSuivant", "1", "2", "quit")
            Assert.Equal("C002|Atelier Ouest", a.Scalar("SELECT CstmrCode || '|' || IFNULL(Remarks1, '') FROM OCTR WHERE ContractID=51"))
        End Using
    End Sub

End Class
