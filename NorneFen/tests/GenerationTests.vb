''' <summary>Job J9: generation of the periodic documents of the contracts, previewed then made.</summary>
Public Class GenerationTests

    ' Contract 20 is invoiced monthly from 01/01/2026 on the 1st, from model quotation n°800 (two
    ' lines), with an alert on 15/02/2026. Contract 21 is delivered quarterly from 15/01/2026 on
    ' the 5th, from quotation n°801.
    Private Shared ReadOnly Contracts As String() = Data.With(
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C002','Martin SARL','C',100)",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('MAINT','Maintenance',100)",
        "INSERT INTO OCTT (TmpltName, Descriptio) VALUES ('LOC','Location'), ('MAINT','Maintenance')",
        "INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('23', 10, 'DEV'), ('13', 30, 'FAC'), ('15', 40, 'BL')",
        "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, CntrcTmplt, Descriptio) VALUES " &
        "(20,'C001','Dupont SA','20260101','20261231','A','C','R','LOC','Location grue'), (21,'C002','Martin SARL','20260115','20271231','A','C','R','MAINT','Maintenance')",
        "INSERT INTO OQUT (DocEntry, DocNum, Series, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID) VALUES " &
        "(1, 800, 10, 'C001', 'Dupont SA', '20251215', 'O', 20), (2, 801, 10, 'C002', 'Martin SARL', '20251215', 'O', 21)",
        "INSERT INTO QUT1 (DocEntry, LineNum, ItemCode, Dscription, Quantity, Price) VALUES (1, 0, 'GRUE01', 'Location grue', 1, 1500), (1, 1, 'MAINT', 'Entretien', 2, 100), (2, 0, 'MAINT', 'Visite', 1, 300)",
        "INSERT INTO [@IXVINOR_ContratService] (Code, Name, U_FrequQte, U_FrequUnite, U_JourGen, U_TypeDoc, U_Souche, U_NumDevis, U_AlerteTxt, U_AlerteDate) VALUES " &
        "('20','20',1,'M',1,'F',30,800,'Réviser le tarif','20260215'), ('21','21',3,'M',5,'L',40,801,NULL,NULL)")

    ''' <summary>Opens the form and sets every criterion the last run may have saved; then the lines given.</summary>
    Private Shared Function Criteria(ByVal pDateAu As String, ByVal pButton As String, ParamArray pThen() As String) As String()
        ' A line such as "set MG2S_GenDoc DateDu" carries no value and so blanks that field.
        ' DateAu is typed as ddMMyyyy, every model and every document kind and frequency is
        ' ticked, and oPre is N. Then come the button, a dump of the form, the caller's extra
        ' lines and a closing quit.
        Return {"menu MG2S_NorneFen_GenereDocuments", "set MG2S_GenDoc DateDu", "set MG2S_GenDoc DateAu " & pDateAu, "set MG2S_GenDoc DateDocDu",
                "set MG2S_GenDoc DateDocAu", "set MG2S_GenDoc ClientDu", "set MG2S_GenDoc ClientAu", "set MG2S_GenDoc ContractID",
                "select MG2S_GenDoc cModeleCon (tous)", "set MG2S_GenDoc cFact Y", "set MG2S_GenDoc cLivr Y", "set MG2S_GenDoc cCdes Y", "set MG2S_GenDoc cMensu Y",
                "set MG2S_GenDoc cTrime Y", "set MG2S_GenDoc oPre N", "click MG2S_GenDoc " & pButton, "show MG2S_GenDoc"}.Concat(pThen).Concat({"quit"}).ToArray()
    End Function

    <Fact>
    Public Sub PreviewListsTheDuePeriods_GenerateMakesTheirDocuments_ThenNothingIsDue()
        Using a As New AddOn(Contracts)
            ' Up to 31/03/2026, contract 20 (monthly from 01/01) has three periods due, January to
            ' March. Contract 21 (every 3 months from 15/01) has one, 15/01 to 14/04. That makes 4
            ' rows.
            Dim output As String = a.Run(Criteria("31032026", "bPrevisu"))
            ' The alert of contract 20 is shown before the preview, with its date written as
            ' dd/MM/yyyy.
            Assert.Contains("MSGBOX: Alertes de génération : Contrat 20 (Dupont SA) : Réviser le tarif (15/02/2026)", output)
            Assert.Contains("Matrix [matrice] 4 ligne(s)", output)
            ' Row 1 ends with an empty last column, so the match includes the line feed. Carriage
            ' returns are stripped first so the check holds whatever line ending the output uses.
            Assert.Contains("    1 | 20 | C001 | Dupont SA |  | Location grue | F | 800 | 20260101 | 20260131 | 20260101 | " & vbLf, output.Replace(vbCr, ""))
            Assert.Contains("    3 | 20 | C001 | Dupont SA |  | Location grue | F | 800 | 20260301 | 20260331 | 20260301 | ", output)
            ' Contract 21's document date is 20260205, the first 5th after its 15/01 start. Its
            ' period ends 14/04, one day short of three months from the start.
            Assert.Contains("    4 | 21 | C002 | Martin SARL |  | Maintenance | L | 801 | 20260115 | 20260414 | 20260205 | ", output)
            ' A preview makes no invoices and no deliveries.
            Assert.Equal(0L, a.Scalar("SELECT (SELECT COUNT(*) FROM OINV) + (SELECT COUNT(*) FROM ODLN)"))

            ' Generation runs on the same criteria, and "show 2058" dumps the form opened after
            ' it.
            output = a.Run(Criteria("31032026", "bGenerer", "show 2058"))
            ' Row 2, contract 20's February period, now ends with status Ok.
            Assert.Contains("    2 | 20 | C001 | Dupont SA |  | Location grue | F | 800 | 20260201 | 20260228 | 20260201 | Ok", output)
            Assert.Contains("MSGBOX: Traitements terminés.", output)
            Assert.DoesNotContain("[Erreur]", output)
            ' That form is preset to object type 13 and series 30, the invoices of contract 20,
            ' and to the date 31/03/2026, the DateAu criterion.
            Assert.Contains("  3 [liste] = 13 -- (Factures clients)", output)
            Assert.Contains("  25 [liste] = 30 (FAC)", output)
            Assert.Contains("  9 [saisie] = 31/03/2026", output)
            ' Three invoices are made for contract 20 in series 30, each dated on the first day of
            ' its period, in period order.
            Assert.Equal("20260101-20260131|20260201-20260228|20260301-20260331", a.Scalar("SELECT GROUP_CONCAT(U_MG2S_DebPer || '-' || U_MG2S_FinPer, '|') FROM (SELECT * FROM OINV WHERE U_IXVINOR_ContractID=20 AND Series=30 AND CardCode='C001' AND DocDate=U_MG2S_DebPer ORDER BY DocEntry)"))
            ' Each invoice copies model quotation 800's two lines, so each line appears three
            ' times: GRUE01 at 1 × 1500 and MAINT at 2 × 100.
            Assert.Equal(3L, a.Scalar("SELECT COUNT(*) FROM INV1 WHERE ItemCode='GRUE01' AND Quantity=1 AND Price=1500"))
            Assert.Equal(3L, a.Scalar("SELECT COUNT(*) FROM INV1 WHERE ItemCode='MAINT' AND Quantity=2 AND Price=100"))
            ' The single delivery of contract 21 is dated 05/02, carries the period 15/01 to 14/04
            ' and totals 300, the one line of quotation 801 (1 × 300).
            Assert.Equal("C002|20260205|20260115|20260414|300", a.Scalar("SELECT CardCode || '|' || DocDate || '|' || U_MG2S_DebPer || '|' || U_MG2S_FinPer || '|' || DocTotal FROM ODLN WHERE U_IXVINOR_ContractID=21 AND Series=40"))

            ' A second generation on the same range finds every period already made and lists
            ' nothing. The total stays at 3 invoices plus 1 delivery.
            output = a.Run(Criteria("31032026", "bGenerer"))
            Assert.Contains("Matrix [matrice] 0 ligne(s)", output)
            Assert.Equal(4L, a.Scalar("SELECT (SELECT COUNT(*) FROM OINV) + (SELECT COUNT(*) FROM ODLN)"))
        End Using
    End Sub

    <Fact>
    Public Sub AGenerationOfOrders_OpensThePrintingFormOnTheOrders()
        ' Both contracts make customer orders on series 71.
        Using a As New AddOn(Contracts.Concat({"INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('17', 71, 'BC'), ('17', 72, 'BC2')",
                                               "UPDATE [@IXVINOR_ContratService] SET U_TypeDoc='C', U_Souche=71"}).ToArray())
            ' Up to 31/01/2026 both contracts have a period starting in range (01/01 and 15/01),
            ' which gives two orders in series 71, though contract 21's document date 05/02 lies
            ' after the end date. A second order series, 72, also exists, so 71 is not the only
            ' one on offer.
            Dim output As String = a.Run(Criteria("31012026", "bGenerer", "show 2058"))
            Assert.DoesNotContain("[Erreur]", output)
            Assert.Contains("  3 [liste] = 17 -- (Commandes clients)", output)
            Assert.Contains("  25 [liste] = 71 (BC)", output)
            Assert.Contains("  9 [saisie] = 31/01/2026", output)
            Assert.Equal(2L, a.Scalar("SELECT COUNT(*) FROM ORDR WHERE Series=71"))
        End Using
    End Sub

    <Fact>
    Public Sub TheFrozenPeriodsOfAContract_AreNotGenerated()
        ' Contract 20 was invoiced for January and February, frozen on 01/03 and unfrozen on 01/05;
        ' contract 21 has been frozen since 01/03.
        Using a As New AddOn(Contracts.Concat({
                "INSERT INTO OINV (DocEntry, DocNum, Series, CardCode, CardName, DocDate, DocStatus, U_IXVINOR_ContractID, U_MG2S_DebPer, U_MG2S_FinPer) VALUES " &
                "(1, 1, 30, 'C001', 'Dupont SA', '20260101', 'O', 20, '20260101', '20260131'), (2, 2, 30, 'C001', 'Dupont SA', '20260201', 'O', 20, '20260201', '20260228')",
                "INSERT INTO INV1 (DocEntry, LineNum, ItemCode, Quantity, Price) VALUES (1, 0, 'GRUE01', 1, 1500), (2, 0, 'GRUE01', 1, 1500)",
                "UPDATE OCTR SET Status='F' WHERE ContractID=21",
                "INSERT INTO [@IXVINOR_NorneFen_EvtCS] (Code, Name, U_ContractID, U_Nature, U_Date1, U_Annule) VALUES " &
                "('1','1',20,3,'20260301','N'), ('2','2',20,4,'20260501','N'), ('3','3',21,3,'20260301','N')"}).ToArray())
            ' Up to 30/06, contract 20 has March to June left after the seeded January and
            ' February. Its freeze from 01/03 to 01/05 removes March and April, leaving May and
            ' June as the 2 rows. Contract 21, frozen and with status F, gives no delivery at all.
            Dim output As String = a.Run(Criteria("30062026", "bGenerer"))
            Assert.Contains("Matrix [matrice] 2 ligne(s)", output)
            ' Contract 20's invoice periods in DocEntry order: the two seeded, then May and June.
            Assert.Equal("20260101|20260201|20260501|20260601", a.Scalar("SELECT GROUP_CONCAT(U_MG2S_DebPer, '|') FROM (SELECT * FROM OINV WHERE U_IXVINOR_ContractID=20 ORDER BY DocEntry)"))
            Assert.Equal(0L, a.Scalar("SELECT COUNT(*) FROM ODLN"))
        End Using
    End Sub

    <Fact>
    Public Sub FromAPeriodOrDocumentDate_OnlyTheContractsRunningPastItAreDue()
        ' Contract 21 was terminated on 28/02/2026; contract 20 runs to the end of 2026.
        Using a As New AddOn(Contracts.Concat({"UPDATE OCTR SET TermDate='20260228' WHERE ContractID=21"}).ToArray())
            ' Each pass sets one from-date to 01/03/2026, either period DateDu or document
            ' DateDocDu, and leaves the other blank.
            For Each critere As String In {"DateDu", "DateDocDu"}
                ' The test compares whole lines, so "set MG2S_GenDoc DateDu" never matches the
                ' DateDocDu line.
                Dim output As String = a.Run(Criteria("31032026", "bPrevisu").Select(Function(l) If(l = "set MG2S_GenDoc " & critere, l & " 01032026", l)).ToArray())
                ' The three rows are contract 20's January to March periods, so a from-date does
                ' not drop earlier periods of a contract still running. Contract 21, terminated on
                ' 28/02, drops out entirely.
                Assert.Contains("Matrix [matrice] 3 ligne(s)", output)
                Assert.Contains("    3 | 20 | C001 | Dupont SA |  | Location grue | F | 800 | 20260301 | 20260331 | 20260301 | ", output)
            Next
        End Using
    End Sub

End Class
