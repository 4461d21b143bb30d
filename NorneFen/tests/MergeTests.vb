Imports System.IO

''' <summary>Job T5: a wizard's document, chosen among the models, merged and attached.</summary>
Public Class MergeTests

    <Fact>
    Public Sub TheDocumentOfADepotTransfer_IsMergedFromTheChosenModelForEachCardAndAttachedToIt()
        ' A fresh folder under the temp path, named with a GUID in N format, keeps runs apart. The
        ' Finally below deletes it whatever the outcome.
        Dim root As String = Path.Combine(Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N"))
        For Each folder As String In {"modeles", "avenants", "pj"}
            Directory.CreateDirectory(Path.Combine(root, folder))
        Next
        ' This is the only model in the models folder. Each <TABLE.Field> is replaced by the
        ' card's data, and <OCTR.NBMOIS> becomes 24 for contract 11, which runs from 01/01/2025 to
        ' 31/12/2026.
        File.WriteAllText(Path.Combine(root, "modeles", "Transfert.doc"), "Client <OINS.customer>, <OINS.internalSN> : <EVTFE.U_Libelle1> vers <EVTFE.U_Libelle2>, contrat <OCTR.ContractID> (<OCTR.NBMOIS> mois)")
        Try
            ' The settings point the wizard at the models and output folders, and OADP at the
            ' attachment folder. Cards 4 and 5 of C001 are both on contract 11.
            Using a As New AddOn(Data.With(
                "UPDATE [@IXVINOR_NorneFen_Params] SET U_DossAven='" & Path.Combine(root, "modeles") & "/', U_DossAve2='" & Path.Combine(root, "avenants") & "'",
                "INSERT INTO OADP (AttachPath) VALUES ('" & Path.Combine(root, "pj") & "/')",
                "INSERT INTO OINS (insID, customer, itemCode, internalSN, status) VALUES (4, 'C001', 'GRUE01', 'SN-4', 'A'), (5, 'C001', 'GRUE01', 'SN-5', 'A')",
                "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, SrvcType) VALUES (11, 'C001', 'Dupont SA', '20250101', '20261231', 'A', 'R')",
                "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (11, 1, 'GRUE01', 'SN-4', 4), (11, 2, 'GRUE01', 'SN-5', 5)"))
                a.Run("quit")
                ' Both cards are put on agency AG1, the source agency that the merged text shows.
                a.Scalar("UPDATE OINS SET U_MG2S_AgenceInt='AG1'")
                ' Both cards are picked (the second with ctrl) and moved to AG2, and two message
                ' boxes are answered with 1. The first bOk, with no model chosen, draws the
                ' warning; then model row 1 is chosen and validated.
                Dim output As String = a.Run("menu MG2S_NorneFen_deTrf", "click MG2S_FAssTRFDep gSelection FE 0", "click MG2S_FAssTRFDep gSelection FE 1 ctrl", "select MG2S_FAssTRFDep cAgenceNew AG2",
                                             "click MG2S_FAssTRFDep bSuivant", "1", "1", "show MG2S_SelModCont",
                                             "click MG2S_SelModCont bOk", "click MG2S_SelModCont Matrix Fichier 1", "click MG2S_SelModCont bOk", "quit")
                Assert.Contains("1 | Transfert.doc", output)
                Assert.Contains("MSGBOX: Veuillez selectionner un modèle puis valider", output)
                ' One merged file is made per card, its name carrying FE plus the card's insID.
                Dim merged As String() = Directory.GetFiles(Path.Combine(root, "avenants"), "Av_TrfDepot_*_FE4_*.doc")
                Assert.Single(merged)
                ' Libelle1 and Libelle2 of the transfer event hold the old and new agency.
                Assert.Equal("Client C001, SN-4 : AG1 vers AG2, contrat 11 (24 mois)", File.ReadAllText(merged(0)))
                ' The merged file is also copied, under the same name, into the attachment folder.
                Assert.True(File.Exists(Path.Combine(root, "pj", Path.GetFileName(merged(0)))))
                merged = Directory.GetFiles(Path.Combine(root, "avenants"), "Av_TrfDepot_*_FE5_*.doc")
                Assert.Single(merged)
                Assert.Equal("Client C001, SN-5 : AG1 vers AG2, contrat 11 (24 mois)", File.ReadAllText(merged(0)))
                ' Card 4 gets one attachment line with extension doc, and one
                ' [@IXVINOR_PJAnnulation] row refers to it through U_IDElement '4'.
                Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM ATC1 INNER JOIN OINS ON OINS.AtcEntry=ATC1.AbsEntry WHERE OINS.insID=4 AND ATC1.FileExt='doc'"))
                Assert.Equal(1L, a.Scalar("SELECT COUNT(*) FROM [@IXVINOR_PJAnnulation] WHERE U_IDElement='4'"))
            End Using
        Finally
            ' The recursive delete also removes the merged and attached files.
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub AfterAFrameContract_TheDocumentOfAReturnRequest_IsMergedForEachCardAndAttachedToItsOwnContract()
        Dim root As String = Path.Combine(Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N"))
        For Each folder As String In {"cadres", "modeles", "avenants", "pj"}
            Directory.CreateDirectory(Path.Combine(root, folder))
        Next
        ' The frame template repeats the bracketed serial once per contract line; the return
        ' template prints one card's serial.
        File.WriteAllText(Path.Combine(root, "cadres", "Cadre.doc"), "Contrat cadre <OCRD.CardName> <FOREACH:CTR1>[<CTR1.InternalSN>]</FOREACH>")
        File.WriteAllText(Path.Combine(root, "modeles", "Restitution.doc"), "Restitution <OINS.internalSN>")
        Try
            ' Card 5 was rented before on contract 9, ended; contract 12 holds cards 5 and 6.
            Using a As New AddOn(Data.With(
                "UPDATE [@IXVINOR_NorneFen_Params] SET U_DossCont='" & Path.Combine(root, "cadres") & "/', U_DossAven='" & Path.Combine(root, "modeles") & "/', U_DossAve2='" & Path.Combine(root, "avenants") & "'",
                "INSERT INTO OADP (AttachPath) VALUES ('" & Path.Combine(root, "pj") & "/')",
                "INSERT INTO OINS (insID, customer, custmrName, itemCode, internalSN, status) VALUES (5, 'C001', 'Dupont SA', 'GRUE01', 'SN-5', 'A'), (6, 'C001', 'Dupont SA', 'GRUE01', 'SN-6', 'A')",
                "INSERT INTO OCTR (ContractID, CstmrCode, CstmrName, StartDate, EndDate, Status, CntrcType, SrvcType, U_TypeLoc) VALUES (9, 'C001', 'Dupont SA', '20220101', '20241231', 'T', 'S', 'R', 'L'), (12, 'C001', 'Dupont SA', '20250101', '20261231', 'A', 'S', 'R', 'L')",
                "INSERT INTO CTR1 (ContractID, Line, ItemCode, InternalSN, InsID) VALUES (9, 1, 'GRUE01', 'SN-5', 5), (12, 1, 'GRUE01', 'SN-5', 5), (12, 2, 'GRUE01', 'SN-6', 6)"))
                ' The first steps run the frame-contract merge from form 60150 with model row 1,
                ' then close that form. The return wizard then selects by contract (C), picks
                ' contract row 1, answers 1 and merges model row 1.
                a.Run("menu 3591", "menu 1291", "click 60150 MG2S_CtCd", "click MG2S_SelModCont Matrix Fichier 1", "click MG2S_SelModCont bOk", "close 60150",
                      "menu MG2S_NorneFen_AssREST", "select MG2S_FAssRES cTypeSelec C", "click MG2S_FAssRES gSelection Contrat 1", "click MG2S_FAssRES bSuivant", "click MG2S_FAssRES bSuivant", "1",
                      "click MG2S_SelModCont Matrix Fichier 1", "click MG2S_SelModCont bOk", "quit")
                ' Two files are made, one for each of contract 12's cards 5 and 6, both named
                ' after customer C001.
                Assert.Equal(2, Directory.GetFiles(Path.Combine(root, "avenants"), "Av_restitutionContrat_C001_*.doc").Length)
                ' Taking the first 30 characters stops right after FE6 and drops the rest of the
                ' name. The attachment read is contract 12's, not that of ended contract 9, which
                ' also held card 5.
                Assert.Equal("Av_restitutionContrat_C001_FE6", a.Scalar("SELECT SUBSTR(FileName, 1, 30) FROM ATC1 INNER JOIN OCTR ON OCTR.AtcEntry=ATC1.AbsEntry WHERE ContractID=12"))
            End Using
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub FusionWord_WritesAForeachBlockOncePerRow_AndFieldsFromTheFirstRow()
        ' Path.GetTempFileName creates an empty file, which the template then overwrites.
        Dim file As String = Path.GetTempFileName()
        ' Inside the FOREACH block, CTR1 fields come from each row while OCRD.CardCode comes from
        ' OCRD's single row. Outside it, CTR1.InternalSN takes the first row. An unknown column
        ' and an unknown table both become empty, which leaves two trailing spaces.
        IO.File.WriteAllText(file, "<OCRD.CardName> : <FOREACH:CTR1>[<CTR1.InternalSN> <OCRD.CardCode>]</FOREACH> <CTR1.InternalSN> <OCRD.Absent> <NONE.X>")
        Try
            Dim data As New DataSet
            data.Tables.Add("OCRD").Columns.Add("CardName")
            data.Tables("OCRD").Columns.Add("CardCode")
            data.Tables("OCRD").Rows.Add("Dupont SA", "C001")
            data.Tables.Add("CTR1").Columns.Add("InternalSN")
            data.Tables("CTR1").Rows.Add("SN-1")
            data.Tables("CTR1").Rows.Add("SN-3")
            ' The document is opened through Word interop, so this test needs Word on the machine.
            Dim doc As Microsoft.Office.Interop.Word.Document = New Microsoft.Office.Interop.Word.Application().Documents.Open(file)
            MG2S_WordLibrary.MG2S_WordLibrary.FusionWord(doc, data)
            Assert.Equal("Dupont SA : [SN-1 C001][SN-3 C001] SN-1  ", doc.Content.Text)
        Finally
            ' Only the temp file is deleted here.
            IO.File.Delete(file)
        End Try
    End Sub

End Class
