''' <summary>Jobs W20 and W24: return to stock and depot transfer, and their undo.</summary>
Public Class ReturnTests

    ' Contract 10 holds cards 1 and 3, contract 11 card 4, contract 12 cards 5 and 6: all long-term
    ' rentals of customer C001.
    Private Shared ReadOnly Fleet As String() = Data.With(
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction) VALUES " &
        "(1,'C001','Dupont SA','GRUE01','Grue à tour','SN-1','A','Chantier A'), (3,'C001','Dupont SA','GRUE01','Grue à tour','SN-3','A','Chantier B'), " &
        "(4,'C001','Dupont SA','GRUE01','Grue à tour','SN-4','A','Chantier C'), (5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A','Chantier D'), " &
        "(6,'C001','Dupont SA','GRUE01','Grue à tour','SN-6','A','Chantier D')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES " &
        "(10,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (11,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (12,'C001','Dupont SA','20250101','20261231','A','S','R','L')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES " &
        "(10,1,'GRUE01','SN-1',1), (10,2,'GRUE01','SN-3',3), (11,1,'GRUE01','SN-4',4), (12,1,'GRUE01','SN-5',5), (12,2,'GRUE01','SN-6',6)")

    <Fact>
    Public Sub ReturningAWholeContract_GivesItsCardsToTheInternalCustomerAndEndsIt_UntilUndone()
        ' Contract row 0 is contract 10, as the confirmation shows. Its two cards 1 and 3 are
        ' returned to agency AG2 with a comment.
        Using a As New AddOn(Fleet)
            Dim output As String = a.Run("menu MG2S_NorneFen_AssReint", "click MG2S_FAssRIN gSelection Contrat 0", "select MG2S_FAssRIN cAgenceInt AG2",
                                         "set MG2S_FAssRIN Commentair Fin de chantier", "click MG2S_FAssRIN bSuivant", "1", "2", "quit")
            Assert.Contains("MSGBOX: Confirmez-vous la réintégration en stock des articles du contrat n°10 ?", output)
            Assert.Contains("MSGBOX: Réintégration effectuée.", output)
            ' Both cards pass to the internal customer CLINT with agency AG2, and their
            ' return-request flag reads N.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (1,3) AND customer='CLINT' AND U_MG2S_AgenceInt='AG2' AND U_IXVINOR_DmdRestitu='N'"))
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=10"))
            ' The contract keeps its lines, but none of them stays linked to a card.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=10 AND InsID IS NOT NULL"))
            ' One card event per returned card is written, with the comment as its label, plus one
            ' contract event.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=7 AND U_ContractID=10 AND U_Libelle1='Fin de chantier'"))
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=7 AND U_ContractID=10"))

            ' The undo gives the cards back to C001, reactivates contract 10 and relinks its
            ' lines. ORDER BY makes the concatenation read "1,3".
            a.Run(UndoLast)
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (1,3) AND customer='C001'"))
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=10"))
            Assert.Equal("1,3", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=10 ORDER BY InsID)"))
        End Using
    End Sub

    <Fact>
    Public Sub ReturningSomeCards_EndsTheContractLeftEmptyAndRewritesTheOther_UntilUndone()
        Using a As New AddOn(Fleet)
            ' In card mode the grid lists all 5 fleet cards. Rows 2 and 3 are SN-4 and SN-5, and
            ' two plain clicks leave both rows chosen.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssReint", "select MG2S_FAssRIN cTypeObjet FE", "show MG2S_FAssRIN",
                                         "click MG2S_FAssRIN gSelection FE 2", "click MG2S_FAssRIN gSelection FE 3", "select MG2S_FAssRIN cAgenceInt AG1",
                                         "click MG2S_FAssRIN bSuivant", "1", "2", "quit")
            Assert.Contains("gSelection [grille] 5 ligne(s)", output)
            Assert.Contains("MSGBOX: Confirmez-vous la réintégration en stock des n° de série SN-4, SN-5 ?", output)
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (4,5) AND customer='CLINT'"))
            ' Card 6 shares contract 12 with card 5 but was not chosen, so it stays with C001.
            Assert.Equal("C001", a.Scalar("SELECT customer FROM OINS WHERE insID=6"))
            ' Contract 11 loses its only card and ends. Contract 12 still holds card 6, so it
            ' stays active with only card 6 linked.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=11"))
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=12"))
            Assert.Equal("6", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=12").ToString())
            ' Only one contract event is written, although two contracts are touched.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=7"))

            a.Run(UndoLast)
            ' The undo returns the cards to C001 and relinks card 4 to contract 11 and cards 5 and
            ' 6 to contract 12.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE insID IN (4,5) AND customer='C001'"))
            Assert.Equal("A", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=11"))
            Assert.Equal("4", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM CTR1 WHERE ContractID=11").ToString())
            Assert.Equal("5,6", a.Scalar("SELECT GROUP_CONCAT(InsID) FROM (SELECT InsID FROM CTR1 WHERE ContractID=12 ORDER BY InsID)"))
        End Using
    End Sub

    <Fact>
    Public Sub ReturnToStock_IsRefused_WithoutDate_OnAServiceCall_OrWithoutTheDelinkGroup()
        ' The added service call concerns card 4 on contract 11.
        Using a As New AddOn(Fleet.Concat({"INSERT INTO OSCL (callID, customer, insID, contractID, status, subject) VALUES (1,'C001',4,11,-3,'Panne')"}).ToArray())
            ' The first attempt blanks the date and is refused. The second fills agency and date
            ' and picks contract row 1, which is refused because of the service call.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssReint", "set MG2S_FAssRIN Date ", "click MG2S_FAssRIN gSelection Contrat 0",
                                         "click MG2S_FAssRIN bSuivant", "1", "select MG2S_FAssRIN cAgenceInt AG1",
                                         "set MG2S_FAssRIN Date 15122026", "click MG2S_FAssRIN gSelection Contrat 1", "click MG2S_FAssRIN bSuivant", "1", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner la date de l'opération", output)
            Assert.Contains("MSGBOX: Validation impossible, un appel de service existe sur ce contrat", output)
            ' Neither refused attempt moves any card to CLINT.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE customer='CLINT'"))

            ' With the delink group set to 0, the wizard stops at its parameter check. The "forms"
            ' listing shows its form was never opened.
            a.Scalar("UPDATE [@IXVINOR_NorneFen_Params] SET U_GrpDelnk=0")
            output = a.Run("menu MG2S_NorneFen_AssReint", "forms", "quit")
            Assert.Contains("MSGBOX: Le paramètre obligatoire ""Groupe utilisé pour delink"" n'est pas renseigné. Exécution de l'assistant impossible.", output)
            Assert.DoesNotContain("MG2S_FAssRIN", output)
        End Using
    End Sub

    <Fact>
    Public Sub DepotTransfer_MovesEveryChosenCardOnceDated_UntilUndone()
        Using a As New AddOn(Fleet)
            ' A start-and-quit runs the add-on's start before the agency field is written
            ' directly. StartTests shows that start registers MG2S_AgenceInt among its user
            ' fields.
            a.Run("quit")
            a.Scalar("UPDATE OINS SET U_MG2S_AgenceInt='AG1' WHERE insID IN (4,5,6)")
            ' The AG1 filter keeps cards 4, 5 and 6. Row 0 plus row 2 with ctrl chooses cards 4
            ' and 6. The blank transfer date is refused first, then 14/12/2026 is accepted.
            Dim output As String = a.Run("menu MG2S_NorneFen_deTrf", "select MG2S_FAssTRFDep cAgenceAct AG1", "click MG2S_FAssTRFDep bfiltrer", "show MG2S_FAssTRFDep",
                                         "click MG2S_FAssTRFDep gSelection FE 0", "click MG2S_FAssTRFDep gSelection FE 2 ctrl", "select MG2S_FAssTRFDep cAgenceNew AG2",
                                         "set MG2S_FAssTRFDep tDateTrf ", "click MG2S_FAssTRFDep bSuivant", "1",
                                         "set MG2S_FAssTRFDep tDateTrf 14122026", "click MG2S_FAssTRFDep bSuivant", "1", "2", "quit")
            Assert.Contains("gSelection [grille] 3 ligne(s)", output)
            Assert.Contains("MSGBOX: Veuillez renseigner la date du transfert", output)
            Assert.Contains("MSGBOX: Transfert effectué.", output)
            Assert.Equal("4,6", a.Scalar("SELECT GROUP_CONCAT(insID) FROM (SELECT insID FROM OINS WHERE U_MG2S_AgenceInt='AG2' ORDER BY insID)"))
            ' Each moved card gets one event that records the old and new agency and the date as
            ' yyyymmdd.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=14 AND U_Libelle1='AG1' AND U_Libelle2='AG2' AND U_Date1='20261214'"))
            ' Card 4 belongs to contract 11 and card 6 to contract 12, so each of those contracts
            ' gets one event.
            Assert.Equal("11,12", a.Scalar("SELECT GROUP_CONCAT(U_ContractID) FROM (SELECT U_ContractID FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=14 ORDER BY U_ContractID)"))

            a.Run(UndoLast)
            ' The undo puts all three cards back on AG1.
            Assert.Equal(3L, a.Scalar("SELECT COUNT(*) FROM OINS WHERE U_MG2S_AgenceInt='AG1'"))
            ' All 5 seeded contract lines keep their card links, so the transfer does not touch
            ' contract lines.
            Assert.Equal(5L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE InsID IS NOT NULL"))
        End Using
    End Sub

End Class
