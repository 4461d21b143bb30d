''' <summary>One spelling for each name: what the settings form saves is what the wizards read.</summary>
Public Class NamesTests

    <Fact>
    Public Sub SettingsSavedByTheSettingsFormAreReadByGetSoucheDevisModele()
        ' Two numbering series are seeded: 7, named FACT7, for object 13, and 8, named BL8, for
        ' object 15.
        Using a As New AddOn("INSERT INTO NNM1 (ObjectCode, Series, SeriesName) VALUES ('13', 7, 'FACT7'), ('15', 8, 'BL8')")
            Dim output As String = a.Run("menu MG2S_NorneFen_Params",
                                         "select MG2S_NorneFen_Params cSouche FACT7",
                                         "select MG2S_NorneFen_Params cSoucheP BL8",
                                         "click MG2S_NorneFen_Params 1",
                                         "quit")
            Assert.DoesNotContain("ERREUR", output)
            ' After the settings are saved with button 1, a direct connection lets the module be
            ' called outside the script. The default column gives series 7, and U_SoucheP gives 8.
            a.Connect()
            Assert.Equal(7, NorneFen.modNorneFen.GetSoucheDevisModele())
            Assert.Equal(8, NorneFen.modNorneFen.GetSoucheDevisModele("U_SoucheP"))
        End Using
    End Sub

End Class
