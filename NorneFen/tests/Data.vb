''' <summary>Rows of a small company the job tests start from.</summary>
Public Module Data
    ''' <summary>
    ''' Shared starting rows: the internal customer CLINT named by U_ClientInt, item group 900 as
    ''' U_GrpDelnk, and agencies AG1 and AG2 that the wizards' cAgenceInt combos choose from.
    ''' </summary>
    Public ReadOnly Base As String() = {
        "INSERT INTO OCRG (GroupCode, GroupName, GroupType) VALUES (100,'Clients','C'), (101,'Fournisseurs','S')",
        "INSERT INTO OCRD (CardCode, CardName, CardType, GroupCode) VALUES ('C001','Dupont SA','C',100), ('CLINT','NorneFen Interne','C',100), ('F001','Grues & Cie','S',101)",
        "INSERT INTO OITB (ItmsGrpCod, ItmsGrpNam) VALUES (900,'Délink'), (100,'Grues')",
        "INSERT INTO OITM (ItemCode, ItemName, ItmsGrpCod) VALUES ('GRUE01','Grue à tour',100)",
        "INSERT INTO [@IXVINOR_NorneFen_Params] (Code, Name, U_ClientInt, U_GrpDelnk) VALUES ('1','1','CLINT',900)",
        "INSERT INTO [@MG2S_AgencesInt] (Code, Name) VALUES ('AG1','Agence Nord'), ('AG2','Agence Sud')"}

    ''' <summary>Undoes the last operation through "Annuler une opération", confirmed.</summary>
    Public ReadOnly UndoLast As String() = {"menu MG2S_NorneFen_Annuler", "click MG2S_FAssANN gSelection Type 0", "click MG2S_FAssANN bSuivant", "1", "quit"}

    ''' <summary>
    ''' Returns a new array, Base first and then pMore in the order given, leaving Base unchanged.
    ''' Called with no arguments, it gives a copy of Base.
    ''' </summary>
    Public Function [With](ParamArray pMore As String()) As String()
        Return Base.Concat(pMore).ToArray()
    End Function
End Module
