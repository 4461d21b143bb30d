Imports System.IO

''' <summary>Job W13: exchange of a rented unit for another, its amendment and its undo.</summary>
Public Class ExchangeTests

    ' Contract 12 (long-term rental of C001, model quotation 700) holds cards 5 and 6; card 9 is in
    ' stock at the internal customer. Cards 5 and 9 each have a warranty contract of their own.
    Private Shared ReadOnly Company As String() = Data.With(
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction, city) VALUES " &
        "(5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A','Chantier D','Nantes'), (6,'C001','Dupont SA','GRUE01','Grue à tour','SN-6','A','Chantier D','Nantes'), " &
        "(9,'CLINT','NorneFen Interne','GRUE01','Grue à tour','SN-9','A','Dépôt','Angers')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES " &
        "(12,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (20,'C001','Dupont SA','20240101','20281231','A','S','W',NULL), (21,'CLINT','NorneFen Interne','20240101','20281231','A','S','W',NULL)",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (12,1,'GRUE01','SN-5',5), (12,2,'GRUE01','SN-6',6), (20,1,'GRUE01','SN-5',5), (21,1,'GRUE01','SN-9',9)",
        "INSERT INTO OQUT (DocEntry, DocNum, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID, VatSum) VALUES (1, 700, 'C001', 'Dupont SA', '20250101', 'O', 12, 20)",
        "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'GRUE01', 1, 100)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis) VALUES ('12','12',700)")

    ''' <summary>
    ''' Builds the exchange script. It picks row 0 of the first grid (card 5, as the confirmation
    ''' message shows), then filters the second grid on SN-9 so that its row 0 is card 9, then
    ''' appends pEnd. Exchange("quit") gives six lines.
    ''' </summary>
    Private Shared Function Exchange(ParamArray pEnd() As String) As String()
        Return New String() {"menu MG2S_NorneFen_AssEch", "click MG2S_FAssECH gSel1 # 0", "set MG2S_FAssECH tFiltre2 SN-9", "click MG2S_FAssECH bFiltrer2",
                             "click MG2S_FAssECH gSel2 # 0"}.Concat(pEnd).ToArray()
    End Function

    <Fact>
    Public Sub ExchangingARentedUnitForAStockUnit_PutsItOnTheContract_GivesTheOldOneToTheInternalCustomer_WritesTheAmendment_UntilUndone()
        ' A fresh folder per run, named with a GUID, so repeated or parallel runs never share
        ' template or output files.
        Dim root As String = Path.Combine(Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N"))
        For Each folder As String In {"modeles", "avenants", "pj"}
            Directory.CreateDirectory(Path.Combine(root, folder))
        Next
        ' A plain-text template whose <TABLE.field> tags get replaced. The exact merged text is
        ' asserted further down.
        File.WriteAllText(Path.Combine(root, "modeles", "Echange.doc"), "<OCRD.CardName> : <OINS1.internalSN> remplacé par <OINS2.internalSN> le <DATE.Ope>, contrat <OCTR.ContractID>, <ECH.MNTECH> HT <ECH.MNTECHTTC> TTC")
        ' Try/Finally removes the folder even when an assertion fails.
        Try
            ' The template folder is given with a trailing '/' and the output folder without one.
            ' The attachment path goes into OADP.
            Using a As New AddOn(Company.Concat({
                "UPDATE [@IXVINOR_NorneFen_Params] SET U_DossAven='" & Path.Combine(root, "modeles") & "/', U_DossAve2='" & Path.Combine(root, "avenants") & "'",
                "INSERT INTO OADP (AttachPath) VALUES ('" & Path.Combine(root, "pj") & "/')"}).ToArray())
                ' The script sets agency AG1, a comment (later found as U_Libelle1 of the contract
                ' event) and the operation date, then confirms. Form 149 gets a text in field 16
                ' and is saved and closed. The template is then chosen in row 1 of the
                ' model-selection grid.
                Dim output As String = a.Run(Exchange("select MG2S_FAssECH cAgenceInt AG1", "set MG2S_FAssECH Commentair Panne moteur", "set MG2S_FAssECH Date 14122026",
                                                      "click MG2S_FAssECH bSuivant", "1", "1", "set 149 16 SN-9 au lieu de SN-5", "click 149 1", "close 149",
                                                      "click MG2S_SelModCont Matrix Fichier 1", "click MG2S_SelModCont bOk", "quit"))
                ' The confirmation names the outgoing and incoming serials.
                Assert.Contains("MSGBOX: Confirmez-vous l'échange du numero de série SN-5 par le n° SN-9 ?", output)
                Assert.Contains("MSGBOX: Echange effectué.", output)
                ' Read in line order, contract 12 now holds cards 6 and 9. Card 5 is gone from it.
                Assert.Equal("6,9", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=12 ORDER BY Line)"))
                ' The replaced card goes to the internal customer at agency AG1.
                Assert.Equal("CLINT|AG1", a.Scalar("SELECT customer || '|' || U_MG2S_AgenceInt FROM OINS WHERE insID=5"))
                ' Card 9 takes card 5's customer, site and city.
                Assert.Equal("C001|Chantier D|Nantes", a.Scalar("SELECT customer || '|' || instLction || '|' || city FROM OINS WHERE insID=9"))
                ' Warranty contracts follow their cards. Contract 20 (card 5) passes to CLINT and
                ' contract 21 (card 9) to C001.
                Assert.Equal("CLINT|C001", a.Scalar("SELECT GROUP_CONCAT(CstmrCode, '|') FROM (SELECT CstmrCode FROM OCTR WHERE ContractID IN (20,21) ORDER BY ContractID)"))
                ' Two nature-6 card events both carry the old serial, the new serial and the
                ' operation date in year-month-day form.
                Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=6 AND U_Libelle3='SN-5' AND U_Libelle4='SN-9' AND U_Date1='20261214'"))
                Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=6 AND U_ContractID=12 AND U_Libelle1='Panne moteur'"))
                ' The file name is built from the customer code and both card ids, with the
                ' wildcard covering the rest. Assert.Single requires exactly one match.
                Dim merged As String() = Directory.GetFiles(Path.Combine(root, "avenants"), "Av_Ech_C001_FE5-9_*.doc")
                Assert.Single(merged)
                ' Every tag must be replaced. The date is written day/month/year, and amounts have
                ' two decimals with a dot.
                Assert.Equal("Dupont SA : SN-5 remplacé par SN-9 le 14/12/2026, contrat 12, 80.00 HT 100.00 TTC", File.ReadAllText(merged(0)))

                ' Undo of the exchange, confirmed.
                output = a.Run(UndoLast)
                Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", output)
                ' Here the lines are ordered by InsID, so the line order after undo is not
                ' checked.
                Assert.Equal("5,6", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=12 ORDER BY InsID)"))
                ' Card 5 gets its customer and site back.
                Assert.Equal("C001|Chantier D", a.Scalar("SELECT customer || '|' || instLction FROM OINS WHERE insID=5"))
                ' Card 9 goes back to stock at its depot.
                Assert.Equal("CLINT|Dépôt", a.Scalar("SELECT customer || '|' || instLction FROM OINS WHERE insID=9"))
                ' The warranty contracts return to their former customers.
                Assert.Equal("C001|CLINT", a.Scalar("SELECT GROUP_CONCAT(CstmrCode, '|') FROM (SELECT CstmrCode FROM OCTR WHERE ContractID IN (20,21) ORDER BY ContractID)"))
            End Using
        Finally
            ' Recursive delete of the templates, the merged amendment and the attachment folder.
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub UndoingAnExchangeThatSplitTheReplacedUnitsWarranty_GivesItItsWarrantyBack()
        ' Warranty contract 20 also covers card 7: the exchange gives card 5 a contract of its own (22).
        Using a As New AddOn(Company.Concat({
            "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (7,'C001','Dupont SA','GRUE01','Grue à tour','SN-7','A')",
            "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (20,2,'GRUE01','SN-7',7)"}).ToArray())
            ' This script has no template step: it confirms and quits.
            a.Run(Exchange("select MG2S_FAssECH cAgenceInt AG1", "set MG2S_FAssECH Date 14122026", "click MG2S_FAssECH bSuivant", "1", "2", "quit"))
            ' Warranty 20 also covered card 7, so moving card 5 to CLINT split it. New contract 22
            ' holds card 5 for CLINT.
            Assert.Equal("CLINT|5", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=22) FROM OCTR WHERE ContractID=22"))
            Dim output As String = a.Run(UndoLast)
            ' The undo confirmation describes the exchange with its number padded to eight digits
            ' and both card ids.
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Echange n°00000001 sur le contrat de location n°12 : fiche d'équipement 5 remplacée par la fiche d'équipement 9", output)
            Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", output)
            ' Undo puts card 5 back on warranty 20 beside card 7.
            Assert.Equal("5,7", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=20 ORDER BY InsID)"))
            ' Warranty 21 still belongs to CLINT with card 9.
            Assert.Equal("CLINT|9", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=21) FROM OCTR WHERE ContractID=21"))
            ' The split-off contract 22 is terminated (T) but kept in OCTR.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=22"))
            Assert.Equal("C001|CLINT", a.Scalar("SELECT GROUP_CONCAT(customer, '|') FROM (SELECT customer FROM OINS WHERE insID IN (5,9) ORDER BY insID)"))
        End Using
    End Sub

    <Fact>
    Public Sub UndoingAnExchangeThatSplitTheReplacingUnitsWarranty_GivesItItsWarrantyBack()
        ' Warranty contract 21 also covers card 10: the exchange gives card 9 a contract of its own (22).
        Using a As New AddOn(Company.Concat({
            "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES (10,'CLINT','NorneFen Interne','GRUE01','Grue à tour','SN-10','A')",
            "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (21,2,'GRUE01','SN-10',10)"}).ToArray())
            ' Here warranty 21 also covers card 10, so giving card 9 to C001 splits off contract
            ' 22 for C001.
            a.Run(Exchange("select MG2S_FAssECH cAgenceInt AG1", "set MG2S_FAssECH Date 14122026", "click MG2S_FAssECH bSuivant", "1", "2", "quit"))
            Assert.Equal("C001|9", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=22) FROM OCTR WHERE ContractID=22"))
            Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", a.Run(UndoLast))
            Assert.Equal("5,6", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=12 ORDER BY InsID)"))
            Assert.Equal("C001|5", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=20) FROM OCTR WHERE ContractID=20"))
            ' After undo, card 9 is back on warranty 21, placed after card 10 in line order.
            Assert.Equal("CLINT|10,9", a.Scalar("SELECT CstmrCode || '|' || (SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=21 ORDER BY Line)) FROM OCTR WHERE ContractID=21"))
            ' Contract 22 is terminated rather than removed.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=22"))
            Assert.Equal("C001|CLINT", a.Scalar("SELECT GROUP_CONCAT(customer, '|') FROM (SELECT customer FROM OINS WHERE insID IN (5,9) ORDER BY insID)"))
        End Using
    End Sub

    <Fact>
    Public Sub AnExchangeWithoutInternalAgency_OrOnAUnitUnderServiceCall_IsRefused()
        ' A service call on card 5 of contract 12 exists before the wizard runs.
        Using a As New AddOn(Company.Concat({"INSERT INTO OSCL (callID, customer, insID, contractID, status, subject) VALUES (1, 'C001', 5, 12, -3, 'Panne')"}).ToArray())
            ' The first bSuivant, with no agency, is refused. Once AG1 is chosen, the second
            ' bSuivant is refused on the service call.
            Dim output As String = a.Run(Exchange("click MG2S_FAssECH bSuivant", "1", "select MG2S_FAssECH cAgenceInt AG1", "click MG2S_FAssECH bSuivant", "1", "quit"))
            Assert.Contains("MSGBOX: Veuillez renseigner une agence interne", output)
            Assert.Contains("MSGBOX: Validation impossible, un appel de service existe sur cette FE", output)
            ' Nothing changes: card 5 stays with C001, and no undo record is written.
            Assert.Equal("C001", a.Scalar("SELECT customer FROM OINS WHERE insID=5"))
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM [@MG2S_DataAnnulation]"))
        End Using
    End Sub

End Class
