''' <summary>Job S0: the add-on starts from its command line, and the client's shutdown ends it.</summary>
Public Class StartTests

    <Fact>
    Public Sub StartAddsMenusAndUserFields_QuitEndsTheAddOn()
        ' The add-on starts with no seed data, against the bare test company.
        Using a As New AddOn()
            Dim output As String = a.Run("menus", "quit")
            Assert.Contains("STATUS: NorneFen 4.0.0.0 : add-on connecté à Société test", output)
            Assert.Contains("MENU MG2S_NorneFen_MainMenu ""NorneFen""", output)
            Assert.Contains("MENU MG2S_NorneFen_AssRach ""Rachat d'un matériel""", output)
            Assert.Contains("MENU MG2S_NorneFen_Chantiers ""Chantiers""", output)
            Assert.Contains("STATUS: NorneFen : Fermeture en cours... merci de bien vouloir patienter...", output)
            ' All 16 named user fields must exist after a single start.
            Assert.Equal(16L, a.Scalar("SELECT COUNT(*) FROM CUFD WHERE AliasID IN ('IXVINOR_Agence','MG2S_AgenceInt','IXVINOR_HistoChantier','IXVINOR_DmdRestitu','MG2S_RestDate','MG2S_RestInfos','IXVINOR_Deal','IXVINOR_RemplPar','IXVINOR_MotifPrl','MG2S_EvtGel','MG2S_NbMoisFact','MG2S_NbMoisGel','MG2S_ArtMaint','MG2S_NORNEFEN_OPNUM','MG2S_NORNEFEN_OPTYP','MG2S_NORNEFEN_MOTPR')"))
            ' A second start finds the fields and creates none again.
            Dim fields As Object = a.Scalar("SELECT COUNT(*) FROM CUFD")
            Dim again As String = a.Run("quit")
            Assert.Contains("add-on connecté", again)
            Assert.DoesNotContain("ERREUR FATALE", again)
            ' The row count taken before the second start must be unchanged after it.
            Assert.Equal(fields, a.Scalar("SELECT COUNT(*) FROM CUFD"))
        End Using
    End Sub

End Class
