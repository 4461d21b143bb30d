''' <summary>Jobs T2, T3, T6 and M6: contract series, price refresh, menu 2053 and sites.</summary>
Public Class ToolsTests

    ''' <summary>
    ''' Contracts 10 and 11 are on series 10 and contract 12 is on series 12. The starting-series
    ''' combo offers only 10 and 12, the series that hold contracts, yet series 11 can still be the
    ''' target. After OK, only the contracts of the starting series change.
    ''' </summary>
    <Fact>
    Public Sub ChangingASeries_MovesEveryContractOnItAndNoOther()
        Using a As New AddOn(Data.With(
            "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV-A'), ('23', 11, 'DEV-B'), ('23', 12, 'DEV-C')",
            "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_Souche) VALUES ('10','10',10), ('11','11',10), ('12','12',12)"))
            ' The form is shown before anything is selected, so the dump records cSoucheIni at its
            ' default value, 10, along with its full list of choices.
            Dim output As String = a.Run("menu MG2S_NorneFen_RenumSouches", "show MG2S_RemplSouche", "select MG2S_RemplSouche cSoucheFin 11", "click MG2S_RemplSouche bOK", "quit")
            Assert.Contains("cSoucheIni [liste] = 10 (DEV-A (oQuotations))  {10=DEV-A (oQuotations), 12=DEV-C (oQuotations)}", output)
            Assert.Contains("STATUS: NorneFen : Mise à jour des contrats de service terminée.", output)
            ' The inner ORDER BY Code fixes the order GROUP_CONCAT follows, so the text can be
            ' compared exactly: contracts 10 and 11 end on series 11, and 12 stays on 12.
            Assert.Equal("10:11,11:11,12:12", a.Scalar("SELECT GROUP_CONCAT(Code || ':' || U_Souche) FROM (SELECT * FROM [@IXVINOR_ContratService] ORDER BY Code)"))
        End Using
    End Sub

    ''' <summary>
    ''' The wizard runs twice. The first pass leaves cRecalc unset and only reports that there is
    ''' nothing to do. The second pass sets cRecalc and factor 1.1, lists contract 10 with quotation
    ''' 700, and rewrites that quotation.
    ''' </summary>
    <Fact>
    Public Sub RefreshingPrices_ScalesAndRoundsTheModelQuotationLines_AndNeedsAnOption()
        Using a As New AddOn(Data.With(
            "INSERT INTO NNM1 (ObjectCode, Series, SeriesName, Indicator) VALUES ('23', 10, 'DEV-A', '2026')",
            "INSERT INTO OFPR (AbsEntry, Code, Indicator, F_RefDate) VALUES (1, '2026-02', '2026', '20260201'), (2, '2026-01', '2026', '20260101')",
            "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status) VALUES (10, 'C001', 'Dupont SA', '20250101', '20261231', 'A')",
            "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_NumDevis) VALUES ('10', '10', 700)",
            "INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, CardName, DocDate) VALUES (1, 700, 10, 'C001', 'Dupont SA', '20250101')",
            "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Quantity, Price, VatGroup) VALUES (1, 0, 'GRUE01', 1, 100, 'C6'), (1, 1, 'GRUE01', 2, 12.345, 'C6')"))
            ' The final "1" answers the confirmation. The "show" before the last bSuivant prints
            ' the grid row that is checked below.
            Dim output As String = a.Run("menu MG2S_NorneFen_ActuTarifs", "select MG2S_FAssATR cSelGrpCli (tous)", "click MG2S_FAssATR bSuivant", "click MG2S_FAssATR bSuivant",
                                         "menu MG2S_NorneFen_ActuTarifs", "select MG2S_FAssATR cSelGrpCli (tous)", "set MG2S_FAssATR cRecalc Y", "set MG2S_FAssATR tFacteur 1.1",
                                         "click MG2S_FAssATR bSuivant", "show MG2S_FAssATR", "click MG2S_FAssATR bSuivant", "1", "quit")
            Assert.Contains("MSGBOX: Rien à effectuer.", output)
            Assert.Contains("0 | 10 | C001 | Dupont SA |  | 01/01/2025 | 700", output)
            Assert.Contains("MSGBOX: Traitement terminé sans erreur.", output)
            ' Each price is multiplied by the factor and rounded to cents: 100 × 1.1 = 110, and
            ' 12.345 × 1.1 = 13.5795, which becomes 13.58.
            Assert.Equal("110|13.58", a.Scalar("SELECT GROUP_CONCAT(Price, '|') FROM (SELECT Price FROM QUT1 ORDER BY LineNum)"))
            ' The quotation date ends as 20260101, the earlier of the two reference dates of the
            ' periods with indicator 2026.
            Assert.Equal("20260101", a.Scalar("SELECT CAST(DocDate AS TEXT) FROM OQUT"))
            ' "1%" in the LIKE pattern matches the factor whether it was written "1.1" or "1,1".
            Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_NorneFen_EvtCS] WHERE U_ContractID=10 AND U_Nature=15 AND U_Libelle1 LIKE 'Facteur=1%, Base=OQUT, Arrondi=CP'"))
        End Using
    End Sub

    ''' <summary>
    ''' Menu 2053 is opened twice, so the user-fields entry faces being added a second time. The
    ''' listing of menu 43524 must show entry 6913 checked.
    ''' </summary>
    <Fact>
    Public Sub Menu2053_ShowsTheUserFieldsOnce()
        Using a As New AddOn()
            Dim output As String = a.Run("menu 2053", "menu 2053", "menus 43524", "quit")
            Assert.Contains("MENU 6913 ""Champs utilisateur"" [coché]", output)
        End Using
    End Sub

    ''' <summary>
    ''' A site is added for C001, found again, and its address edited. Adding the same customer and
    ''' name a second time is refused.
    ''' </summary>
    <Fact>
    Public Sub ASite_IsCreatedFoundAndChanged_WithItsCards_ButNotTwice()
        Using a As New AddOn(Data.With(
            "INSERT INTO OCRY (Code, Name) VALUES ('FR', 'France')",
            "INSERT INTO OINS (insID, customer, itemCode, internalSN, instLction) VALUES (5, 'C001', 'GRUE01', 'SN-5', 'Chantier D'), (6, 'C001', 'GRUE01', 'SN-6', 'Dépôt')"))
            ' Menu 1282 opens the form for a new site, and menu 1281 searches with the values the
            ' form holds. The "0" answers the message that follows the search.
            Dim output As String = a.Run("menu MG2S_NorneFen_Chantiers", "menu 1282", "set MG2S_Chant tCodeCli C001", "set MG2S_Chant tNomChan Chantier D",
                                         "set MG2S_Chant tVille Nantes", "click MG2S_Chant 1",
                                         "menu 1281", "click MG2S_Chant 1", "0", "show MG2S_Chant", "set MG2S_Chant tAdr1Chan 3 quai Est", "click MG2S_Chant 1",
                                         "menu 1281", "menu 1282", "set MG2S_Chant tCodeCli C001", "set MG2S_Chant tNomChan Chantier D", "click MG2S_Chant 1", "quit")
            Assert.Contains("STATUS: NorneFen : Chantier créé avec succés", output)
            ' Once found, the site shows the customer's name in a field that cannot be edited.
            Assert.Contains("tCardName [saisie] (inactif) = Dupont SA", output)
            Assert.Contains("MSGBOX: Ce Chantier existe déja", output)
            ' Code 0 is the code given to this first site, and FR is the only country seeded.
            Assert.Equal("0|C001|Chantier D|3 quai Est|Nantes|FR", a.Scalar("SELECT Code || '|' || U_CodeCli || '|' || U_Nom || '|' || U_Adr1 || '|' || U_Ville || '|' || U_Pays FROM [@IXVINOR_Chantiers]"))
            ' Card 5, whose location is "Chantier D", takes the site's edited street and city.
            Assert.Equal("3 quai Est|Nantes", a.Scalar("SELECT street || '|' || city FROM OINS WHERE insID=5"))
            ' Card 6 is at another location, so its street stays empty.
            Assert.Equal("", a.Scalar("SELECT IFNULL(street, '') FROM OINS WHERE insID=6"))
        End Using
    End Sub

End Class
