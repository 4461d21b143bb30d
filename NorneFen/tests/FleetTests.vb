''' <summary>Jobs W21-W23: buy-back and destruction of equipment cards.</summary>
Public Class FleetTests

    ''' <summary>
    ''' Three cards, one per test: card 1 (C001, U_STATUT_FIN '1') for the buy-back, card 2 of the
    ''' internal customer CLINT ('4') and card 3 (C001, empty U_STATUT_FIN) for the two
    ''' destructions; all three start with status A.
    ''' </summary>
    Private Shared ReadOnly Cards As String = "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction, U_STATUT_FIN) VALUES " &
        "(1,'C001','Dupont SA','GRUE01','Grue à tour','SN-1','A','Chantier A','1'), (2,'CLINT','NorneFen Interne','GRUE01','Grue à tour','SN-2','A','Dépôt','4'), " &
        "(3,'C001','Dupont SA','GRUE01','Grue à tour','SN-3','A','Chantier B','')"

    <Fact>
    Public Sub BuyBack_MarksTheCardBoughtBack_OnlyWithADocumentOfItsSerial()
        ' Two receipts for GRUE01: DocNum 501, whose line carries SN-1 (card 1's serial), and
        ' DocNum 502, whose line carries SN-9, so only 501 matches the card.
        Using a As New AddOn(Data.With(Cards,
            "INSERT INTO OPDN (DocEntry, DocNum, CardCode, CardName, DocDate) VALUES (1, 501, 'F001', 'Grues & Cie', '20240310'), (2, 502, 'F001', 'Grues & Cie', '20240415')",
            "INSERT INTO PDN1 (DocEntry, LineNum, ItemCode, Quantity, U_IXVINOR_SERIAL) VALUES (1,0,'GRUE01',1,'SN-1'), (2,0,'GRUE01',1,'SN-9')"))
            ' The document grid is picked twice. One pick draws the serial mismatch warning,
            ' answered with 1. After the other pick, the closing 1 answers the wizard's last
            ' message box. The event checked below records DocNum 501.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssRach", "show MG2S_FAssRAC",
                                         "click MG2S_FAssRAC gSelection FE 0", "click MG2S_FAssRAC bSuivant",
                                         "click MG2S_FAssRAC gSelDoc Numéro 1", "click MG2S_FAssRAC bSuivant", "1",
                                         "click MG2S_FAssRAC bSuivant", "click MG2S_FAssRAC gSelDoc Numéro 0", "click MG2S_FAssRAC bSuivant", "1", "quit")
            ' Only the card with U_STATUT_FIN 1 and a purchase trace is listed, and nothing can go on
            ' before one is chosen.
            Assert.Contains("gSelection [grille] 1 ligne(s)", output)
            Assert.Contains("bSuivant [bouton] (inactif) ""Suivant""", output)
            ' The mismatch warning must still be in the output, even though the buy-back ends on
            ' the receipt whose serial matches.
            Assert.Contains("MSGBOX: Attention, les numéros de série de la équipement, et du documents sont différents.", output)
            Assert.Contains("MSGBOX: Rachat effectué.", output)
            ' The buy-back moves U_STATUT_FIN from '1' to '4', the value card 2 already carries.
            Assert.Equal("4", a.Scalar("SELECT U_STATUT_FIN FROM OINS WHERE insID=1"))
            ' Exactly one event of nature 9 is written for card 1, holding the chosen receipt's
            ' DocNum 501 in U_Libelle3 rather than 502.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=1 AND U_Nature=9 AND U_Libelle3='501'"))
            ' One row is left in [@MG2S_DataAnnulation], with U_Type 200, read back as text.
            Assert.Equal("200", a.Scalar("SELECT CAST(U_Type AS TEXT) FROM [@MG2S_DataAnnulation]"))
        End Using
    End Sub

    <Fact>
    Public Sub DestroyingACompanyCard_NeedsADate_ThenEndsItAtTheInternalCustomer()
        Using a As New AddOn(Data.With(Cards,
            "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType) VALUES (12,'CLINT','NorneFen Interne','20250101','20261231','A','S','R')",
            "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (12,1,'GRUE01','SN-2',2)"))
            ' The first Suivant on the details pane has no date yet, so the date message appears
            ' and is answered with 1. The date 15122026 is typed as ddMMyyyy and stored as
            ' 20261215. Agency AG2 and a comment are then set, and the final 1 and 2 answer the
            ' closing message boxes in turn.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDest", "click MG2S_FAssDES gSelection FE 0", "click MG2S_FAssDES bSuivant",
                                         "click MG2S_FAssDES bSuivant", "1",
                                         "set MG2S_FAssDES Date 15122026", "select MG2S_FAssDES cAgenceInt AG2", "set MG2S_FAssDES Commentair Hors d'usage",
                                         "click MG2S_FAssDES bSuivant", "1", "2", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner la date de l'opération", output)
            Assert.Contains("MSGBOX: Destruction effectuée.", output)
            ' The card ends with status T but stays with CLINT; only its internal agency changes,
            ' to AG2 from the combo.
            Assert.Equal("T", a.Scalar("SELECT status FROM OINS WHERE insID=2"))
            Assert.Equal("CLINT", a.Scalar("SELECT customer FROM OINS WHERE insID=2"))
            Assert.Equal("AG2", a.Scalar("SELECT U_MG2S_AgenceInt FROM OINS WHERE insID=2"))
            ' The contract's line is left on the settings' delink group.
            Assert.Equal("|900", a.Scalar("SELECT IFNULL(InsID, '') || '|' || ItemGroup FROM CTR1 WHERE ContractID=12"))
            ' The nature 8 event carries the typed date and the comment; the doubled quote in
            ' 'Hors d''usage' is SQL escaping of its single apostrophe.
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=2 AND U_Nature=8 AND U_Date1='20261215' AND U_Libelle1='Hors d''usage'"))
        End Using
    End Sub

    <Fact>
    Public Sub DestroyingACustomerCard_EndsItWhereItIs()
        Using a As New AddOn(Data.With(Cards))
            ' Card 3 is found by filtering on serial SN-3, so the grid holds exactly one row
            ' before it is picked.
            Dim output As String = a.Run("menu MG2S_NorneFen_pcDes", "set MG2S_FAssDESc numserie SN-3", "click MG2S_FAssDESc bfiltrer", "show MG2S_FAssDESc",
                                         "click MG2S_FAssDESc gSelection FE 0", "click MG2S_FAssDESc bSuivant",
                                         "set MG2S_FAssDESc Date 14122026", "click MG2S_FAssDESc bSuivant", "1", "2", "quit")
            Assert.Contains("gSelection [grille] 1 ligne(s)", output)
            Assert.Contains("MSGBOX: Destruction effectuée.", output)
            Assert.Equal("T", a.Scalar("SELECT status FROM OINS WHERE insID=3"))
            ' Unlike card 2, card 3 keeps its customer C001, and its event has nature 13 rather
            ' than 8.
            Assert.Equal("C001", a.Scalar("SELECT customer FROM OINS WHERE insID=3"))
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=3 AND U_Nature=13"))
        End Using
    End Sub

End Class
