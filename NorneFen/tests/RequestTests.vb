''' <summary>Jobs W18-W19: return request and spot-rental request, their saved lists, and their undo.</summary>
Public Class RequestTests

    ' Contract 12 (long-term rental) holds cards 5 and 6, contract 13 card 7; the sites of C001;
    ' the spot-rental templates and the company's placeholder card 'NE PAS UTILISER'.
    Private Shared ReadOnly Company As String() = Data.With(
        "UPDATE [@IXVINOR_NorneFen_Params] SET U_DossAven='" & TestCompany.Folder & "'",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('ZTRFLOCA1','Location ponctuelle',100)",
        "INSERT INTO [@IXVINOR_Chantiers] (Code, Name, U_CodeCli, U_Nom, U_Adr1, U_CP, U_Ville) VALUES ('1','1','C001','Gare Nord','1 rue du Nord','59000','Lille'), ('2','2','C001','Port Sud','2 quai Sud','13002','Marseille')",
        "INSERT INTO OINS (insID, customer, custmrName, itemCode, itemName, internalSN, status, instLction) VALUES " &
        "(5,'C001','Dupont SA','GRUE01','Grue à tour','SN-5','A','Chantier D'), (6,'C001','Dupont SA','GRUE01','Grue à tour','SN-6','A','Chantier D'), " &
        "(7,'C001','Dupont SA','GRUE01','Grue à tour','SN-7','A','Chantier E'), (99,'CLINT','NorneFen Interne','ZTRFLOCA1','Location ponctuelle','NE PAS UTILISER','A','')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES " &
        "(12,'C001','Dupont SA','20250101','20261231','A','S','R','L'), (13,'C001','Dupont SA','20250101','20271231','A','S','R','L')",
        "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (12,1,'GRUE01','SN-5',5), (12,2,'GRUE01','SN-6',6), (13,1,'GRUE01','SN-7',7)",
        "INSERT INTO OCTT (TmpltName, Duration, U_TypeLoc) VALUES ('LCD 1 MOIS',1,'C'), ('LLD 36 MOIS',36,'L')")

    ''' <summary>
    ''' Both requests run in one session, so they share the card and contract state, and the single
    ''' undo at the end reverses only the later of the two.
    ''' </summary>
    <Fact>
    Public Sub AReturnRequest_OnACardAndOnPartOfAContract_FlagsTheCards_ListedUntilUndone()
        ' Each test starts the add-on on its own seeded data, and the Using block disposes it at
        ' the end, so no state carries over between tests.
        Using a As New AddOn(Company)
            ' In contract mode the second click on card row 0, made with alt, takes back the first
            ' click. The grid is left with nothing chosen, so bSuivant refuses with the "at least
            ' one card" message.
            Assert.Contains("MSGBOX: Veuillez sélectionner au moins une fiche équipement à restituter", a.Run("menu MG2S_NorneFen_AssREST", "select MG2S_FAssRES cTypeSelec C",
                            "click MG2S_FAssRES gSelection Contrat 0", "click MG2S_FAssRES bSuivant", "click MG2S_FAssRES gSelFe FE 0", "click MG2S_FAssRES gSelFe FE 0 alt",
                            "click MG2S_FAssRES bSuivant", "1", "quit"))
            ' The refused attempt must not leave any contract event behind.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS]"))

            ' The first request goes by card: row 2 is SN-7, and the date typed as ddmmyyyy is
            ' stored as yyyymmdd. The second goes by contract on row 0 (contract 12). There the
            ' clicks go on row 0, then on row 1 with alt, then on row 0 with alt, which leaves
            ' only row 1 (SN-6) chosen. MG2S_SelModCont opens after each confirmation and is
            ' closed unused.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssREST", "click MG2S_FAssRES gSelection FE 2", "set MG2S_FAssRES tRestDate 31012027",
                                         "set MG2S_FAssRES tRestInfos Fin de chantier", "click MG2S_FAssRES bSuivant", "1", "close MG2S_SelModCont",
                                         "menu MG2S_NorneFen_AssREST", "select MG2S_FAssRES cTypeSelec C", "click MG2S_FAssRES gSelection Contrat 0",
                                         "click MG2S_FAssRES bSuivant", "click MG2S_FAssRES gSelFe FE 0", "click MG2S_FAssRES gSelFe FE 1 alt",
                                         "click MG2S_FAssRES gSelFe FE 0 alt", "set MG2S_FAssRES tRestDate 28022027", "click MG2S_FAssRES bSuivant", "1", "close MG2S_SelModCont",
                                         "menu MG2S_NorneFen_LResLD", "show MG2S_UserQuery", "quit")
            ' A request made by card gets the serial-number wording. A request made by contract
            ' names the contract and, when only part of it is chosen, its cards.
            Assert.Contains("MSGBOX: Confirmez-vous la demande de restitution du numero de série SN-7 ?", output)
            Assert.Contains("MSGBOX: Confirmez-vous la demande restitution du contrat de service n° 12 (équipements SN-6 uniquement) ?", output)
            ' The typed date 31012027 comes back as 20270131, next to the free-text information.
            Assert.Equal("Y|20270131|Fin de chantier", a.Scalar("SELECT U_IXVINOR_DmdRestitu || '|' || U_MG2S_RestDate || '|' || U_MG2S_RestInfos FROM OINS WHERE insID=7"))
            ' Card 5 was left out of the partial request, so ordering by insID gives N for 5 and Y
            ' for 6.
            Assert.Equal("N|Y", a.Scalar("SELECT GROUP_CONCAT(U_IXVINOR_DmdRestitu, '|') FROM (SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID IN (5,6) ORDER BY insID)"))
            ' Contract 13 holds only card 7, so the request made on that card counts as total for
            ' 13. Contract 12 keeps card 5 unrequested, so its request is partial.
            Assert.Equal("13:Demande de restitution totale|12:Restitution partielle", a.Scalar("SELECT GROUP_CONCAT(U_ContractID || ':' || U_Libelle1, '|') FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_Nature=12"))
            ' Exactly one card event is written per requested card, for 6 and 7, and none for card
            ' 5.
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_Nature=12 AND U_insID IN (6,7)"))
            ' The list shows dates as dd/mm/yyyy and leaves the information column empty when none
            ' was typed, as in the row for SN-6.
            Assert.Contains("    0 | 7 | GRUE01 | Grue à tour | SN-7 | C001 | Dupont SA | Chantier E | 13 | 31/01/2027 | Fin de chantier", output)
            Assert.Contains("    1 | 6 | GRUE01 | Grue à tour | SN-6 | C001 | Dupont SA | Chantier D | 12 | 28/02/2027 | ", output)

            ' The undo takes back the last operation only, which is the request n°00000002 on card
            ' 6.
            output = a.Run(UndoLast)
            Assert.Contains("Demande de restitution n°00000002 : fiche(s) d'équipement 6", output)
            ' IFNULL turns a cleared date into an empty string, so "N|" matches whether the undo
            ' left NULL or blank.
            Assert.Equal("N|", a.Scalar("SELECT U_IXVINOR_DmdRestitu || '|' || IFNULL(U_MG2S_RestDate, '') FROM OINS WHERE insID=6"))
            Assert.Equal("Y", a.Scalar("SELECT U_IXVINOR_DmdRestitu FROM OINS WHERE insID=7"))
            ' The undo marks the card and contract events as cancelled instead of deleting them.
            ' Each subquery expects a single row.
            Assert.Equal("Y|Y", a.Scalar("SELECT (SELECT U_Annule FROM [@IXVINOR_NorneFen_EvtFE] WHERE U_insID=6) || '|' || (SELECT U_Annule FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=12)"))
        End Using
    End Sub

    ''' <summary>
    ''' Create, update and delete are undone in reverse order, and each undo is checked against the
    ''' contract row.
    ''' </summary>
    <Fact>
    Public Sub ASpotRentalRequest_IsCreatedChangedAndCancelled_PendingUntilThen_EachStepUndone()
        Using a As New AddOn(Company)
            ' The new request takes number 14, the next after the seeded contracts 12 and 13. The
            ' template has a duration of 1, so a start on 01/02/2027 gives an end of 28/02/2027.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tCardCode C001", "set MG2S_FAsDLoc tNom Gare Nord",
                                         "select MG2S_FAsDLoc cModeleCon LCD 1 MOIS", "set MG2S_FAsDLoc tDateDeb 01022027", "set MG2S_FAsDLoc tTypeMat Grue 30 m",
                                         "click MG2S_FAsDLoc bSuivant", "1", "2", "menu MG2S_NorneFen_LDemLP", "show MG2S_UserQuery", "quit")
            Assert.Contains("MSGBOX: Demande de location enregistrée", output)
            Assert.Contains("    0 | 14 | C001 | Dupont SA | Gare Nord | LCD 1 MOIS | 01/02/2027 | 28/02/2027 | Grue 30 m | ", output)
            ' The request is stored as a contract with status D, type G and rental type C (the
            ' type of the chosen template). Remarks1 holds "Chantier : " followed by the site
            ' name.
            Assert.Equal("C001|D|G|C|20270201|20270228|Chantier : Gare Nord", a.Scalar("SELECT CstmrCode || '|' || Status || '|' || CntrcType || '|' || U_TypeLoc || '|' || StartDate || '|' || EndDate || '|' || Remarks1 FROM OCTR WHERE ContractID=14"))
            ' The request's single contract line has no serial number yet, and IFNULL shows that
            ' as empty.
            Assert.Equal("|900", a.Scalar("SELECT IFNULL(InternalSN, '') || '|' || ItemGroup FROM CTR1 WHERE ContractID=14"))
            ' The spot-rental commissioning picks the request up with its site.
            Assert.Contains("  tNom [saisie] = Gare Nord", a.Run("menu MG2S_NorneFen_AssMesP", "set MG2S_FAssMESP tDemande 14", "click MG2S_FAssMESP gSelection FE 0",
                                                              "click MG2S_FAssMESP bSuivant", "show MG2S_FAssMESP", "quit"))

            ' The form is reopened by request number and shown before any change. The site and
            ' start date are then changed and confirmed, and a new session deletes the same
            ' request through bDelete.
            output = a.Run("menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tDemandNum 14", "show MG2S_FAsDLoc", "set MG2S_FAsDLoc tNom Port Sud",
                           "set MG2S_FAsDLoc tDateDeb 01032027", "click MG2S_FAsDLoc bSuivant", "1", "2",
                           "menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tDemandNum 14", "click MG2S_FAsDLoc bDelete", "1", "menu MG2S_NorneFen_LDemLP", "show MG2S_UserQuery", "quit")
            ' The show ran before the edit, so it reports the site saved at creation.
            Assert.Contains("  tNom [saisie] = Gare Nord", output)
            Assert.Contains("MSGBOX: Confirmez-vous la mise à jour de la demande de location ponctuelle ?", output)
            ' Once deleted, the request no longer appears in the pending-request list.
            Assert.Contains("  grid [grille] 0 ligne(s)", output)
            ' The update moved the start to 01/03/2027, so the end is recomputed to 31/03/2027.
            ' The deletion then set status T and gave TermDate the same value as the end date.
            Assert.Equal("T|20270301|20270331|20270331|Chantier : Port Sud", a.Scalar("SELECT Status || '|' || StartDate || '|' || EndDate || '|' || TermDate || '|' || Remarks1 FROM OCTR WHERE ContractID=14"))

            Assert.Contains("Suppression de la demande de location ponctuelle n°14", a.Run(UndoLast))
            ' Undoing the deletion brings status D back and empties TermDate.
            Assert.Equal("D|", a.Scalar("SELECT Status || '|' || IFNULL(TermDate, '') FROM OCTR WHERE ContractID=14"))
            Assert.Contains("Mise à jour de la demande de location ponctuelle n°14", a.Run(UndoLast))
            ' Undoing the update restores both the original dates and the original site remark.
            Assert.Equal("20270201|20270228|Chantier : Gare Nord", a.Scalar("SELECT StartDate || '|' || EndDate || '|' || Remarks1 FROM OCTR WHERE ContractID=14"))
            Assert.Contains("Création de la demande de location ponctuelle n°14", a.Run(UndoLast))
            ' Undoing the creation does not remove contract 14. It sets its status to T, which is
            ' why the row can still be queried.
            Assert.Equal("T", a.Scalar("SELECT Status FROM OCTR WHERE ContractID=14"))
        End Using
    End Sub

    <Fact>
    Public Sub ASpotRentalRequest_WithoutSiteOrStartDate_OrWithoutThePlaceholderCard_IsNotSaved()
        Using a As New AddOn(Company)
            ' The first attempt has no site and no start date. The second sets the site but
            ' explicitly blanks the start date, and both start-date wordings must appear in the
            ' output.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tCardCode C001", "select MG2S_FAsDLoc cModeleCon LCD 1 MOIS",
                                         "set MG2S_FAsDLoc tTypeMat Nacelle", "click MG2S_FAsDLoc bSuivant", "1",
                                         "set MG2S_FAsDLoc tNom Gare Nord", "set MG2S_FAsDLoc tDateDeb ", "click MG2S_FAsDLoc bSuivant", "1", "quit")
            Assert.Contains("MSGBOX: Veuillez renseigner une information correcte dans le champ Nom de chantier", output)
            Assert.Contains("MSGBOX: Veuillez renseigner une valeur dans le champ 'Date de Debut de contrat'", output)
            Assert.Contains("MSGBOX: Veuillez renseigner une information correcte dans le champ Date de Début", output)

            ' The placeholder card is removed straight from the table before the next run, so the
            ' wizard cannot find it.
            a.Scalar("DELETE FROM OINS WHERE insID=99")
            ' Every required field is filled here, so the failure can only come from the missing
            ' placeholder card.
            output = a.Run("menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tCardCode C001", "set MG2S_FAsDLoc tNom Gare Nord", "select MG2S_FAsDLoc cModeleCon LCD 1 MOIS",
                           "set MG2S_FAsDLoc tTypeMat Nacelle", "click MG2S_FAsDLoc bSuivant", "1", "quit")
            Assert.Contains("Numéro de série 'NE PAS UTILISER' introuvable.", output)
            ' None of the attempts may create a contract beyond the seeded 12 and 13.
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM OCTR WHERE ContractID>13"))
        End Using
    End Sub

    <Fact>
    Public Sub ASiteCreatedFromItsMenu_AfterOneOpenedFromASpotRentalRequestIsClosed_StaysOpenAndOutOfTheRequest()
        ' A country row is added to the seed for the site form.
        Using a As New AddOn(Company.Concat({"INSERT INTO OCRY (Code, Name) VALUES ('FR', 'France')"}).ToArray())
            ' The site form opened through bCreerCh is closed. A second site form is then opened
            ' from the Chantiers menu, filled and saved, and the open forms are listed before the
            ' request form is shown.
            Dim output As String = a.Run("menu MG2S_NorneFen_AssDLP", "set MG2S_FAsDLoc tCardCode C001", "click MG2S_FAsDLoc bCreerCh", "close MG2S_Chant",
                                         "menu MG2S_NorneFen_Chantiers", "menu 1282", "set MG2S_Chant tCodeCli C001", "set MG2S_Chant tNomChan Gare Est", "click MG2S_Chant 1",
                                         "forms", "show MG2S_FAsDLoc", "quit")
            Assert.Contains("STATUS: NorneFen : Chantier créé avec succés", output)
            Assert.Contains("FORM MG2S_Chant1 (type MG2S_Chant)", output)
            ' The site saved from the menu form must not be copied into the request's site field.
            Assert.DoesNotContain("tNom [saisie] = Gare Est", output)
        End Using
    End Sub

End Class
