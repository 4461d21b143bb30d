''' <summary>Job T1: operations recorded by the wizards are listed and undone.</summary>
Public Class UndoTests

    ''' <summary>
    ''' Card 1 is C001's. Card 2 belongs to the internal customer CLINT, at the depot.
    ''' </summary>
    Private Shared ReadOnly Cards As String = "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction, U_STATUT_FIN) VALUES " &
        "(1,'C001','Dupont SA','GRUE01','Grue à tour','SN-1','A','Chantier A','1'), (2,'CLINT','NorneFen Interne','GRUE01','Grue à tour','SN-2','A','Dépôt','4')"

    ''' <summary>
    ''' Card 1 is bought back on receipt 501 and then destroyed. The undo wizard offers only the
    ''' destruction, as operation 00000002 of type 190. Once that is undone, the buy-back is offered
    ''' and undone in turn.
    ''' </summary>
    <Fact>
    Public Sub UndoingABuyBack_IsOfferedOnceTheLaterOperationOnItsCardIsUndone()
        Using a As New AddOn(Data.With(Cards,
            "INSERT INTO OPDN (DocEntry, DocNum, CardCode, CardName, DocDate) VALUES (1, 501, 'F001', 'Grues & Cie', '20240310')",
            "INSERT INTO PDN1 (DocEntry, LineNum, ItemCode, Quantity, U_IXVINOR_SERIAL) VALUES (1,0,'GRUE01',1,'SN-1')"))
            ' The destruction date is typed as day, month and year with no separators, 14122026.
            a.Run("menu MG2S_NorneFen_AssRach", "click MG2S_FAssRAC gSelection FE 0", "click MG2S_FAssRAC bSuivant",
                  "click MG2S_FAssRAC gSelDoc Numéro 0", "click MG2S_FAssRAC bSuivant", "1",
                  "menu MG2S_NorneFen_pcDes", "set MG2S_FAssDESc numserie SN-1", "click MG2S_FAssDESc bfiltrer", "click MG2S_FAssDESc gSelection FE 0",
                  "click MG2S_FAssDESc bSuivant", "set MG2S_FAssDESc Date 14122026", "click MG2S_FAssDESc bSuivant", "1", "2", "quit")
            ' Each pass opens the undo wizard again and takes row 0, the one operation offered at
            ' that time.
            Dim output As String = a.Run("menu MG2S_NorneFen_Annuler", "show MG2S_FAssANN",
                                         "click MG2S_FAssANN gSelection Type 0", "click MG2S_FAssANN bSuivant", "1",
                                         "menu MG2S_NorneFen_Annuler", "show MG2S_FAssANN",
                                         "click MG2S_FAssANN gSelection Type 0", "click MG2S_FAssANN bSuivant", "1", "quit")
            ' The buy-back is hidden while the destruction of its card stands.
            Assert.Contains("gSelection [grille] 1 ligne(s), sélection : " & vbLf & "    # | Numéro Opération | Type | Date | Heure | Utilisateur | Poste" & vbLf & "    0 | 00000002 | 190", output)
            Assert.Contains("MSGBOX: Confirmez vous l'annulation? / Rachat de la fiche d'équipement 1", output)
            Assert.Equal("1", a.Scalar("SELECT U_STATUT_FIN FROM OINS WHERE insID=1"))
            Assert.Equal("A", a.Scalar("SELECT status FROM OINS WHERE insID=1"))
            ' Both events of card 1, the buy-back and the destruction, are marked as undone.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=1 AND U_Annule='Y'"))
            ' Every recorded operation is marked undone, so none is left to offer.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM [@MG2S_DataAnnulation] WHERE U_Annule<>'Y'"))
        End Using
    End Sub

    ''' <summary>
    ''' Internal card 2 is destroyed with agency AG2, which removes its line from ended contract 5.
    ''' The undo, with a comment, restores the card's status, agency and contract line.
    ''' </summary>
    <Fact>
    Public Sub UndoingACompanyDestruction_GivesTheCardBackItsCustomerAgencyStatusAndContract()
        Using a As New AddOn(Data.With(Cards,
            "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType) VALUES (5, 'CLINT', 'NorneFen Interne', '20200101', '20221231', 'T', 'S', 'R')",
            "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (5, 1, 'GRUE01', 'SN-2', 2)"))
            ' The agency field is the add-on's own: it exists once the add-on has started.
            a.Run("quit")
            ' Scalar also runs statements. AG1 is set before the destruction so the undo can be
            ' checked against the earlier agency.
            a.Scalar("UPDATE OINS SET U_MG2S_AgenceInt='AG1' WHERE insID=2")
            a.Run("menu MG2S_NorneFen_AssDest", "click MG2S_FAssDES gSelection FE 0", "click MG2S_FAssDES bSuivant",
                  "set MG2S_FAssDES Date 15122026", "select MG2S_FAssDES cAgenceInt AG2", "click MG2S_FAssDES bSuivant", "1", "2", "quit")
            ' The destruction takes the card off every contract.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE InsID=2"))
            ' The tComment text is stored on the card's event, in U_AnComm.
            Dim output As String = a.Run("menu MG2S_NorneFen_Annuler", "click MG2S_FAssANN gSelection Type 0", "set MG2S_FAssANN tComment Erreur",
                                         "click MG2S_FAssANN bSuivant", "1", "quit")
            Assert.Contains("MSGBOX: Annulation de l'opération effectuée avec succés.", output)
            Assert.Equal("A", a.Scalar("SELECT status FROM OINS WHERE insID=2"))
            Assert.Equal("AG1", a.Scalar("SELECT U_MG2S_AgenceInt FROM OINS WHERE insID=2"))
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM CTR1 WHERE ContractID=5 AND InsID=2"))
            Assert.Equal("Erreur", a.Scalar("SELECT U_AnComm FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=2"))
        End Using
    End Sub

End Class
