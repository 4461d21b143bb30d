''' <summary>The first commit's own code, run on the stand-ins.</summary>
Public Class BuildTests

    <Fact>
    Public Sub GetInfosFE_SummarisesTheCardFromTheCompany()
        Using db As New TestCompany("INSERT INTO OCRD (CardCode, CardName) VALUES ('C001', 'Dupont SA')",
                                    "INSERT INTO OINS (insID, customer, custmrName, itemCode, internalSN, instLction) VALUES (7, 'C001', 'Dupont SA', 'GRUE', 'SN-42', 'Chantier Nord')")
            ' GetInfosFE reads through the module's shared SBOcomp, so that connection must be set
            ' before the first call.
            NorneFen.modNorneFen.SBOcomp = db.Connect()
            Assert.Equal("Client : C001 - Dupont SA" & vbCrLf & "N° de Série : SN-42" & vbCrLf & "Chantier : Chantier Nord", NorneFen.modNorneFen.GetInfosFE(7))
            ' No card has insID 8, so the function returns its not-found text instead of failing.
            Assert.Equal("FICHE D'EQUIPEMENT NON TROUVEE !", NorneFen.modNorneFen.GetInfosFE(8))
        End Using
    End Sub

End Class
