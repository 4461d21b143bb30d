''' <summary>Jobs W14-W16: extension of a long-term rental, a maintenance contract and a spot rental, and their undo.</summary>
Public Class ExtensionTests

    ' Contract 12 (long-term rental, cards 5 and 6, model quotation 700 billed monthly) ends on
    ' 31/12/2026, maintenance contract 13 (card 8) on 31/12/2027, spot rental 14 (card 7) on 30/11/2026.
    Private Shared ReadOnly Company As String() = Data.With(
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status) VALUES " &
        "(5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A'), (6,'C001','Dupont SA','GRUE01','Grue à tour','SN-6','A'), " &
        "(7,'C001','Dupont SA','GRUE01','Grue à tour','SN-7','A'), (8,'C001','Dupont SA','GRUE01','Grue à tour','SN-8','A')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES " &
        "(12,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (13,'C001','Dupont SA','20250101','20271231','A','S','R','E'), (14,'C001','Dupont SA','20261101','20261130','A','S','R','C')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID, EndDate) VALUES (12,1,'GRUE01','SN-5',5,'20261231'), (12,2,'GRUE01','SN-6',6,'20261231'), " &
        "(13,1,'GRUE01','SN-8',8,'20271231'), (14,1,'GRUE01','SN-7',7,'20261130')",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A'), ('15', 19, 'BL-A'), ('15', 20, 'BL-P')",
        "INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID) VALUES (1, 700, 10, 'C001', 'Dupont SA', '20250101', 'O', 12)",
        "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'GRUE01', 1, 100), (1, 1, 'GRUE01', 1, 100)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis, U_FrequQte, U_FrequUnite) VALUES ('12','12',700,1,'M')",
        "INSERT INTO [@MG2S_NorneFen_MotPrl] (Code, Name) VALUES ('FIN','Fin de chantier retardée'), ('DEAL36','Engagement 36 mois')",
        "UPDATE [@IXVINOR_NorneFen_Params] SET U_Souche=10, U_SoucheP=20, U_ArtLocP='LOCP'")

    ''' <summary>
    ''' Common start of the three extension wizards: open menu pMenu, pick row 0 of form pForm's
    ''' selection grid, move to the next pane, then append pPane2. Depending on the wizard, the
    ''' asserts show row 0 to be contract 12, 13 or 14.
    ''' </summary>
    Private Shared Function Extend(ByVal pMenu As String, ByVal pForm As String, ParamArray pPane2() As String) As String()
        Return New String() {"menu " & pMenu, "click " & pForm & " gSelection Contrat 0", "click " & pForm & " bSuivant"}.Concat(pPane2).ToArray()
    End Function

    <Fact>
    Public Sub ExtendingALongTermContractBy12Months_MovesItsEndDate_AndWritesTheMotive_UntilUndone()
        Using a As New AddOn(Company)
            ' Shows the pane, sets the new end date and motive FIN (listed in
            ' @MG2S_NorneFen_MotPrl), then confirms.
            Dim output As String = a.Run(Extend("MG2S_NorneFen_AssProl", "MG2S_FAssPRL", "show MG2S_FAssPRL", "set MG2S_FAssPRL Date 31122027", "select MG2S_FAssPRL cMotif FIN",
                                                "click MG2S_FAssPRL bSuivant", "1", "2", "quit"))
            ' The card grid lists card 5 in row 0.
            Assert.Contains("0* | 5 | GRUE01 | Grue à tour | SN-5", output)
            ' The frequency field shows 1, the U_FrequQte from contract 12's
            ' @IXVINOR_ContratService row.
            Assert.Contains("tFreqQte [saisie] = 1", output)
            Assert.Contains("MSGBOX: Prolongation du contrat effectué.", output)
            ' EndDate and U_IXVINOR_FINCTR both take the new date.
            Assert.Equal("20271231|20271231|-", a.Scalar("SELECT EndDate || '|' || U_IXVINOR_FINCTR || '|' || U_IXVINOR_SUIVIREN FROM OCTR WHERE ContractID=12"))
            ' The new date reaches both card lines. The motive FIN reaches both cards and both
            ' lines of quotation 700 (DocEntry 1).
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=12 AND EndDate='20271231'"))
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE U_IXVINOR_MotifPrl='FIN'"))
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM QUT1 WHERE DocEntry=1 AND U_MG2S_NorneFen_MotPr='FIN'"))
            ' The contract event keeps the former end date in U_Date1, the new one in U_Date2 and
            ' the motive code in U_Libelle2.
            Assert.Equal("20261231|20271231|FIN", a.Scalar("SELECT U_Date1 || '|' || U_Date2 || '|' || U_Libelle2 FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=10 AND U_ContractID=12"))

            output = a.Run(UndoLast)
            ' The undo confirmation names the long-term contract.
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Prolongation du contrat longue durée n°12", output)
            ' Both end dates and both card lines go back to the former date.
            Assert.Equal("20261231|20261231", a.Scalar("SELECT EndDate || '|' || U_IXVINOR_FINCTR FROM OCTR WHERE ContractID=12"))
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=12 AND EndDate='20261231'"))
        End Using
    End Sub

    <Fact>
    Public Sub ExtendingOneCardOfATwoCardContract_MovesItToANewContractWithItsOwnQuotation_UntilUndone()
        Using a As New AddOn(Company)
            ' A ctrl-click on row 1 of the card grid leaves card 6 out. The asserts show card 5
            ' extended and card 6 not.
            Dim output As String = a.Run(Extend("MG2S_NorneFen_AssProl", "MG2S_FAssPRL", "click MG2S_FAssPRL gSelFE InsID 1 ctrl", "set MG2S_FAssPRL Date 31122027",
                                                "select MG2S_FAssPRL cMotif FIN", "click MG2S_FAssPRL bSuivant", "1", "2", "quit"))
            Assert.Contains("MSGBOX: ATTENTION : La prolongation du contrat étant partielle, deux devis ont été générés. Vous devez les modifier manuellement.", output)
            ' Contract 12 keeps only card 6 and its former end date.
            Assert.Equal("6|20261231", a.Scalar("SELECT InsID || '|' || (SELECT EndDate FROM OCTR WHERE ContractID=12) FROM CTR1 WHERE ContractID=12"))
            ' Card 5 moves to new contract 15 for the same customer, at the new end date.
            Assert.Equal("5|20271231|C001", a.Scalar("SELECT InsID || '|' || EndDate || '|' || (SELECT CstmrCode FROM OCTR WHERE ContractID=15) FROM CTR1 WHERE ContractID=15"))
            ' Quotation 700 is closed. Contract 12 now points to quotation 701 and contract 15 to
            ' 702.
            Assert.Equal("C|701|702", a.Scalar("SELECT (SELECT DocStatus FROM OQUT WHERE DocNum=700) || '|' || (SELECT U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='12') || '|' || U_NumDevis FROM [@IXVINOR_ContratService] WHERE Code='15'"))
            ' Quotation 702 has two lines with motive FIN, as many as quotation 700 had.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM QUT1 INNER JOIN OQUT ON OQUT.DocEntry=QUT1.DocEntry WHERE DocNum=702 AND U_MG2S_NorneFen_MotPr='FIN'"))

            output = a.Run(UndoLast)
            ' The undo warns that contract 15 will go. Afterwards card 5 is back on contract 12,
            ' and contract 15 is set to T but kept in OCTR.
            Assert.Contains("Attention : le contrat de service n°15 sera supprimé", output)
            Assert.Equal("5,6", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=12 ORDER BY InsID)"))
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=15"))
        End Using
    End Sub

    <Fact>
    Public Sub AnExtensionWithoutCardDateOrTheCardsEngagementAsMotive_IsRefused()
        Using a As New AddOn(Company)
            ' A first session that only quits, after which both cards get engagement DEAL36, a
            ' motive code listed in @MG2S_NorneFen_MotPrl.
            a.Run("quit")
            a.Scalar("UPDATE OINS SET U_IXVINOR_Deal='DEAL36' WHERE insID IN (5,6)")
            ' Three refusals in turn. Ctrl-clicking rows 0 and 1 leaves no card selected. Clicking
            ' row 0 alone with an empty date fails on the date. With a date but no motive chosen,
            ' the motive fails against DEAL36.
            Dim output As String = a.Run(Extend("MG2S_NorneFen_AssProl", "MG2S_FAssPRL", "click MG2S_FAssPRL gSelFE InsID 0 ctrl", "click MG2S_FAssPRL gSelFE InsID 1 ctrl",
                                                "click MG2S_FAssPRL bSuivant", "1", "click MG2S_FAssPRL gSelFE InsID 0", "set MG2S_FAssPRL Date ", "click MG2S_FAssPRL bSuivant", "1",
                                                "set MG2S_FAssPRL Date 31122027", "click MG2S_FAssPRL bSuivant", "1", "quit"))
            Assert.Contains("MSGBOX: Veuillez sélectionner au moins une fiche équipement à prolonger", output)
            Assert.Contains("MSGBOX: Veuillez renseigner la date de l'opération", output)
            Assert.Contains("MSGBOX: Le motif de prolongation  ne correspond pas à l'engagement FE DEAL36", output)
            ' Appending '' turns the value into text, whatever type SQLite stored, so it compares
            ' equal to the string.
            Assert.Equal("20261231", a.Scalar("SELECT EndDate || '' FROM OCTR WHERE ContractID=12"))
        End Using
    End Sub

    <Fact>
    Public Sub ExtendingAMaintenanceContract_MovesItsEndDate_UntilUndone()
        Using a As New AddOn(Company)
            ' The maintenance wizard sets a new end date and confirms.
            a.Run(Extend("MG2S_NorneFen_cePrl", "MG2S_FAssPRLE", "set MG2S_FAssPRLE Date 31122028", "click MG2S_FAssPRLE bSuivant", "1", "2", "quit"))
            ' The end date moves on both the contract and its card line.
            Assert.Equal("20281231|20281231", a.Scalar("SELECT EndDate || '|' || (SELECT EndDate FROM CTR1 WHERE ContractID=13) FROM OCTR WHERE ContractID=13"))
            ' The stored undo record has type 160.
            Assert.Equal("160", a.Scalar("SELECT U_Type FROM [@MG2S_DataAnnulation]"))
            ' instr of zeroblob(1) in the BLOB-cast undo XML is 0, meaning the data holds no zero
            ' byte.
            Assert.Equal(0L, a.Scalar("SELECT instr(CAST(U_DATA_XML AS BLOB), zeroblob(1)) FROM [@MG2S_DataAnnulation]"))

            Dim output As String = a.Run(UndoLast)
            ' The undo confirmation names the maintenance contract.
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Prolongation du contrat d'entretien n°13", output)
            Assert.Equal("20271231", a.Scalar("SELECT EndDate || '' FROM OCTR WHERE ContractID=13"))
        End Using
    End Sub

    <Fact>
    Public Sub ExtendingASpotRental_MovesItsEndDate_AndOffersTheDeliveryNoteOfItsCards()
        Using a As New AddOn(Company)
            ' Extended twice: the first delivery note is closed unsaved, the second one is saved.
            Dim output As String = a.Run(Extend("MG2S_NorneFen_AssPrlC", "MG2S_FAssPRLC", "set MG2S_FAssPRLC Date 15122026", "click MG2S_FAssPRLC bSuivant", "1", "1",
                                                "show 140", "show -140", "close 140").Concat(
                                         Extend("MG2S_NorneFen_AssPrlC", "MG2S_FAssPRLC", "set MG2S_FAssPRLC Date 20122026", "click MG2S_FAssPRLC bSuivant", "1", "1", "click 140 1", "quit")).ToArray())
            ' The second extension's end date is the one kept, on both the contract and the card
            ' line.
            Assert.Equal("20261220|20261220", a.Scalar("SELECT EndDate || '|' || (SELECT EndDate FROM CTR1 WHERE ContractID=14) FROM OCTR WHERE ContractID=14"))
            ' The two nature-10 events chain together: each runs from the previous end date to the
            ' new one, so the second starts where the first ended.
            Assert.Equal("20261130-20261215|20261215-20261220", a.Scalar("SELECT GROUP_CONCAT(U_Date1 || '-' || U_Date2, '|') FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=10 AND U_ContractID=14"))
            ' Delivery-note lines: the rental item LOCP (U_ArtLocP) with serial SN-7, then a text
            ' line '-' naming the card.
            Assert.Contains("    1 | LOCP |  |  | SN-7", output)
            Assert.Contains("    2 | - | Grue à tour n°SN-7 |  | ", output)
            ' The first, unsaved note showed the first extension's date in U_MG2S_FinPer.
            Assert.Contains("U_MG2S_FinPer [saisie] = 15/12/2026", output)
            ' No undo record is written for a spot-rental extension.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM [@MG2S_DataAnnulation]"))
            ' The saved note uses series 20 (U_SoucheP), contract 14 and the second extension's
            ' date.
            Assert.Equal("20|14|20261220", a.Scalar("SELECT Series || '|' || U_IXVINOR_ContractID || '|' || U_MG2S_FinPer FROM ODLN"))
            ' The stored lines, read by LineNum, match what the form showed.
            Assert.Equal("LOCP:SN-7|-:Grue à tour n°SN-7", a.Scalar("SELECT GROUP_CONCAT(ItemCode || ':' || IFNULL(U_IXVINOR_SERIAL, Dscription), '|') FROM (SELECT * FROM DLN1 ORDER BY LineNum)"))
        End Using
    End Sub

End Class
