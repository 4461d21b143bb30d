' Pre-fills the quote tab of the renewal assistant from the service contract. It finds the
' contract's quote number, either from the selected grid row or from the form's data source. It
' fills the salesperson, ship-to address, payment method and payment term combos, and picks
' defaults from that quote, from the customer or from the parameter table. It then fills the
' matrix with one row per equipment in the module list frmAssistantRenouvellement_colListeFE, each
' with its ArticleLoc, ArticleEnt and ArticleRac items, prices and discounts. The module flag
' frmAssistantRenouvellement_DevisPreRempli makes the load run once, and any error clears it and
' goes to the status bar.
Imports MG2S_SBOClass
Imports MG2S_ClassLib

Partial Module frmAssistantRenouvellement

    'Indique si le devis est déjà pré-rempli
    'Contient la liste des fonctions extraites de l'ecran d'affaire


    Public Sub frmAssistantRenouvellement_LoadTab5(ByVal pFormUID As String)

        Dim oItems As SAPbouiCOM.Items
        Dim oCmbCommerc As SAPbouiCOM.ComboBox
        Dim oCmbMarche As SAPbouiCOM.ComboBox
        Dim oCmbAdrLiv As SAPbouiCOM.ComboBox
        Dim oCmbCdtPay As SAPbouiCOM.ComboBox
        Dim oCmbModPay As SAPbouiCOM.ComboBox
        Dim oMatrix As SAPbouiCOM.Matrix
        Dim sFilAff As String
        ' oRecordSet is reused by every step in turn. oRecordSet2 is separate because the price
        ' lookups run while oRecordSet is still walking the equipment rows, and reusing oRecordSet
        ' there would lose the cursor.
        Dim oRecordSet As SAPbobsCOM.Recordset
        Dim oRecordSet2 As SAPbobsCOM.Recordset
        Dim sArticle As String
        Dim sCardCode As String
        Dim iPriceList As Integer
        Dim dPVCata As Double
        Dim dPV As Double
        Dim NumDevis As String

        Try

            oItems = SBOforms.Item(pFormUID).Items
            oCmbCommerc = oItems.Item("cCommercia").Specific
            oCmbMarche = oItems.Item("cMarche").Specific
            oCmbAdrLiv = oItems.Item("cAdrLiv").Specific
            oCmbCdtPay = oItems.Item("cCdtPay").Specific
            oCmbModPay = oItems.Item("cModPay").Specific
            oMatrix = oItems.Item("mDevis").Specific
            oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet2 = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' Stays -1 when the price-list query at 109/112 returns no row, and it is then used
            ' as-is in the ITM1 lookups.
            iPriceList = -1
            ' Nothing marks "no quote on the contract". Every later choice between reading the
            ' quote (OQUT) and reading the customer (OCRD) tests this value.
            NumDevis = Nothing

            ' verif pour ne faire ça qu'une seule fois
            If frmAssistantRenouvellement_DevisPreRempli Then Exit Sub
            ' Set before anything is loaded, so a call made while loading exits at once. The
            ' Catch below clears it, so the tab is loaded again after an error.
            frmAssistantRenouvellement_DevisPreRempli = True

            'IXVINOR030811 : possibilité de renouveler depuis la selection
            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssREND" And CType(SBOforms.Item(pFormUID).Items.Item("cTypeSelec").Specific, SAPbouiCOM.ComboBox).Selected.Value = "C" Then
                Dim oGridCREnd As SAPbouiCOM.Grid = SBOapp.Forms.Item(pFormUID).Items.Item("gSelection").Specific
                ' Reads the contract code from column 0 of the first selected grid row. With no
                ' row selected this throws into the Catch.
                oRecordSet.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & Objets.StrClean(oGridCREnd.DataTable.GetValue(0, oGridCREnd.GetDataTableRowIndex(oGridCREnd.Rows.SelectedRows.Item(0, SAPbouiCOM.BoOrderType.ot_RowOrder))).ToString, False) & "'")
            Else

                'Récupération du devis du contrat
                oRecordSet.DoQuery("Select U_NumDevis from [@IXVINOR_ContratService] where code='" & Objets.StrClean(SBOTools.GetValDataSource(pFormUID, "NumContrat", True), False) & "'")
            End If
            'Recuperation Du devis du contrat de service 
            If oRecordSet.EoF = False AndAlso Val(oRecordSet.Fields.Item(0).Value.ToString) <> 0 Then

                ' A contract without a quote (U_NumDevis empty or 0) leaves NumDevis Nothing, so
                ' the customer's values are read below.
                NumDevis = oRecordSet.Fields.Item(0).Value.ToString

            End If

            ' Customer code taken from the form. Every customer-based query below (salesperson,
            ' addresses, payment methods, defaults, special prices) filters on it.
            sCardCode = oItems.Item("tCardCode").Specific.Value.ToString

            ' Charge liste Comercial
            SBOTools.ClearComboBox(oCmbCommerc)
            ' Only unlocked sales employees, sorted by name. This matters later, because the
            ' Select at 94 can only match codes in this list.
            oRecordSet.DoQuery("SELECT SlpCode, SlpName FROM OSLP WHERE Locked<>'Y'" & " ORDER BY SlpName")
            While oRecordSet.EoF = False
                oCmbCommerc.ValidValues.Add(oRecordSet.Fields.Item("SlpCode").Value.ToString, oRecordSet.Fields.Item("SlpName").Value.ToString)
                oRecordSet.MoveNext()
            End While

            Try
                ' The market is read from the quote. A missing quote or a value not in the combo
                ' makes the call throw, and the empty Catch leaves the combo unchanged.
                oCmbMarche.SelectExclusive(SBOTools.GetSelect("Select U_MARCHE from OQUT where DocNum = '" & Objets.StrClean(NumDevis, False) & "'"), SAPbouiCOM.BoSearchKey.psk_ByValue)
            Catch ex As Exception
                ' valeur non mise à jour!
            End Try

            ' Si pas de devis duplique, on recupere les infos du tiers
            If NumDevis Is Nothing Then
                oRecordSet.DoQuery("SELECT SlpCode FROM OCRD WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "'")
            Else
                oRecordSet.DoQuery("SELECT SlpCode FROM OQUT WHERE DocNum='" & Objets.StrClean(NumDevis, False) & "'")
            End If
            If oRecordSet.EoF = False Then
                Try
                    ' Select by value throws if the code is not among the values loaded at 74, for
                    ' example a locked salesperson. The swallowed exception then leaves the combo
                    ' without a selection.
                    oCmbCommerc.Select(oRecordSet.Fields.Item("SlpCode").Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    ' valeur non mise à jour!
                End Try
            End If

            ' Charge liste Adresse de livraison 
            SBOTools.ClearComboBox(oCmbAdrLiv)
            ' Only ship-to addresses (AdresType 'S') of the customer are loaded, and the address
            ' code serves as both value and description.
            oRecordSet.DoQuery("SELECT Address FROM CRD1 WHERE AdresType='S' AND CardCode='" & Objets.StrClean(sCardCode, False) & "' ORDER BY Address")
            While oRecordSet.EoF = False
                oCmbAdrLiv.ValidValues.Add(oRecordSet.Fields.Item("Address").Value.ToString, oRecordSet.Fields.Item("Address").Value.ToString)
                oRecordSet.MoveNext()
            End While
            ' Si pas de devis duplique, on recupere les infos du tiers
            If NumDevis Is Nothing Then
                ' The empty NumAtCard column keeps both queries at three columns, because the
                ' fields are read by position: 0 = address, 1 = price list, 2 = customer
                ' reference.
                oRecordSet.DoQuery("SELECT ShipToDef, ListNum,'' as NumAtCard FROM OCRD WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "'")
            Else
                ' Devrait etre recupere au niveau du dev. Si customer en modif, on donne ces valeurs
                oRecordSet.DoQuery("SELECT OQUT.ShipToCode, OCRD.ListNum, OQUT.NumAtCard FROM OQUT inner join OCRD on OCRD.CardCode= OQUT.CardCode WHERE DocNum='" & Objets.StrClean(NumDevis, False) & "'")
            End If
            If oRecordSet.EoF = False Then
                ' The price list comes from the customer record in both branches. The quote branch
                ' reaches it through the join on the quote's CardCode.
                iPriceList = Objets.GetStr(oRecordSet.Fields.Item(1).Value, False)
                SBOTools.SetValEditText(pFormUID, "tNumAtCard", oRecordSet.Fields.Item(2).Value, False)
                Try
                    oCmbAdrLiv.Select(oRecordSet.Fields.Item(0).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    ' valeur non mise à jour!
                End Try
            End If

            ' Charge liste Mode de Payement 
            SBOTools.ClearComboBox(oCmbModPay)
            ' Only payment methods attached to this customer in CRD2 are offered, with their OPYM
            ' description.
            oRecordSet.DoQuery("Select PymCode,Descript from CRD2 Inner Join OPYM on Crd2.PymCode=OPYM.PayMethCod where CardCode='" & Objets.StrClean(sCardCode, False) & "' ")
            While oRecordSet.EoF = False
                oCmbModPay.ValidValues.Add(oRecordSet.Fields.Item("PymCode").Value.ToString, oRecordSet.Fields.Item("Descript").Value.ToString)
                oRecordSet.MoveNext()
            End While

            ' Mode de paiement du tiers, sinon valeur par defaut des parametres
            oRecordSet.DoQuery("SELECT 0, U_IXVINOR_CntModPay FROM OCRD WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "' and isnull(U_IXVINOR_CntModPay,'')<>'' union all select 1, U_DfModPay from [@IXVINOR_NorneFen_Params] order by 1 ")


            ' The union query returns the customer's own value tagged 0 (present only when the
            ' field is not empty), then the parameter default tagged 1. Order by 1 puts the
            ' customer row first, and only the first row is read. Example: customer field empty
            ' gives only the key-1 row, so the parameter default is selected.
            If oRecordSet.EoF = False Then
                Try
                    oCmbModPay.Select(oRecordSet.Fields.Item(1).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    ' valeur non mise à jour!
                End Try
            End If

            ' Charge liste Condition de Payement 
            SBOTools.ClearComboBox(oCmbCdtPay)
            ' Every payment term is listed, sorted by its name (column 2).
            oRecordSet.DoQuery("Select GroupNum,PymntGroup from OCTG order by 2")
            While oRecordSet.EoF = False
                oCmbCdtPay.ValidValues.Add(oRecordSet.Fields.Item("GroupNum").Value.ToString, oRecordSet.Fields.Item("PymntGroup").Value.ToString)
                oRecordSet.MoveNext()
            End While

            ' Condition de paiement du tiers, sinon valeur par defaut des parametres
            oRecordSet.DoQuery("SELECT 0, U_IXVINOR_CntCdtPay FROM OCRD WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "' and isnull(U_IXVINOR_CntCdtPay,'')<>'' union all select 1, U_DfCdtPay from [@IXVINOR_NorneFen_Params] order by 1 ")


            ' Same rule as the payment method: the customer's own term if set, otherwise the
            ' default from the parameter table.
            If oRecordSet.EoF = False Then
                Try
                    oCmbCdtPay.Select(oRecordSet.Fields.Item(1).Value.ToString, SAPbouiCOM.BoSearchKey.psk_ByValue)
                Catch ex As Exception
                    ' valeur non mise à jour!
                End Try
            End If

            ' For this form type the rental and ArticleRac columns are hidden, and only the
            ' machine, serial and ArticleEnt columns remain visible. The hidden columns are still
            ' filled below.
            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssRENE" Then
                oMatrix.Columns.Item("ArticleLoc").Visible = False
                oMatrix.Columns.Item("PrixLoc").Visible = False
                oMatrix.Columns.Item("OptionRac").Visible = False
                oMatrix.Columns.Item("ArticleRac").Visible = False
                oMatrix.Columns.Item("PrixRac").Visible = False
            End If
            ' Rows from an earlier fill are removed before the equipment rows are added again.
            oMatrix.Clear()


            ' Reads each equipment record (OINS) with its item and item group. Rows are kept only
            ' when the InsID is in the module list and the group name starts with one of the three
            ' prefixes at 180.
            sFilAff = "SELECT OITM.ItemCode, InternalSN, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt, U_IXVINOR_ArtRac FROM OINS INNER JOIN OITM ON OITM.ItemCode=OINS.ItemCode " _
                    & "INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE InsID IN ("
            For Each i As Integer In frmAssistantRenouvellement_colListeFE
                sFilAff &= i.ToString & ", "
            Next
            ' Cuts the trailing ", " added by the loop, so a list {12, 15} gives "IN (12, 15)".
            ' This assumes the list holds at least one id.
            sFilAff = Left(sFilAff, sFilAff.Length - 2) & ")"
            sFilAff &= " AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')"
            oRecordSet.DoQuery(sFilAff)

            ' The first row is added before the loop and later rows only at 234. So the matrix
            ' never ends with a spare row, but it keeps one blank row when the query returns
            ' nothing.
            oMatrix.AddRow(1, -1)
            While oRecordSet.EoF = False
                ' RowCount is the row just added, so each field of the current record goes into
                ' the last row.
                oMatrix.Columns.Item("Machine").Cells.Item(oMatrix.RowCount).Specific.value = oRecordSet.Fields.Item("ItemCode").Value.ToString
                oMatrix.Columns.Item("NumSerie").Cells.Item(oMatrix.RowCount).Specific.value = oRecordSet.Fields.Item("InternalSN").Value.ToString

                sArticle = oRecordSet.Fields.Item("U_IXVINOR_ArtLoc").Value.ToString
                oMatrix.Columns.Item("ArticleLoc").Cells.Item(oMatrix.RowCount).Specific.value = sArticle
                If sArticle <> "" Then
                    ' Price rule, repeated for each of the three items. Start from the catalogue
                    ' price, replace it with the ITM1 price for the customer's list if one exists,
                    ' then with a customer special price (OSPP, Discount=0) if one exists.
                    dPVCata = SBOTools.GetItemPrice(sArticle, sCardCode, 0, Date.MinValue)
                    oRecordSet2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(sArticle, False) & "' AND PriceList=" & iPriceList.ToString)
                    If oRecordSet2.EoF Then dPV = dPVCata Else dPV = oRecordSet2.Fields.Item(0).Value
                    oRecordSet2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "' AND ItemCode='" & Objets.StrClean(sArticle, False) & "' AND Discount=0")
                    If oRecordSet2.EoF = False Then dPV = oRecordSet2.Fields.Item(0).Value
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPV)
                    ' Discount = (price - catalogue) * 100 / price, with 0 when the price is 0 to
                    ' avoid a division by zero. Example: catalogue 120, special price 100 gives
                    ' (100-120)*100/100 = -20.
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPV = 0, 0.0, (dPV - dPVCata) * 100 / dPV))
                Else
                    ' With no item on the equipment, price and discount show "0" so the cells are
                    ' never left empty.
                    oMatrix.Columns.Item("PrixLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseLoc").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If

                ' Same lookup and discount rule as the ArticleLoc block, applied to
                ' U_IXVINOR_ArtEnt.
                sArticle = oRecordSet.Fields.Item("U_IXVINOR_ArtEnt").Value.ToString
                oMatrix.Columns.Item("ArticleEnt").Cells.Item(oMatrix.RowCount).Specific.value = sArticle
                If sArticle <> "" Then
                    dPVCata = SBOTools.GetItemPrice(sArticle, sCardCode, 0, Date.MinValue)
                    oRecordSet2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(sArticle, False) & "' AND PriceList=" & iPriceList.ToString)
                    If oRecordSet2.EoF Then dPV = dPVCata Else dPV = oRecordSet2.Fields.Item(0).Value
                    oRecordSet2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "' AND ItemCode='" & Objets.StrClean(sArticle, False) & "' AND Discount=0")
                    If oRecordSet2.EoF = False Then dPV = oRecordSet2.Fields.Item(0).Value
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPV)
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPV = 0, 0.0, (dPV - dPVCata) * 100 / dPV))
                Else
                    oMatrix.Columns.Item("PrixEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseEnt").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If

                ' Same lookup and discount rule again, applied to U_IXVINOR_ArtRac.
                sArticle = oRecordSet.Fields.Item("U_IXVINOR_ArtRac").Value.ToString
                oMatrix.Columns.Item("ArticleRac").Cells.Item(oMatrix.RowCount).Specific.value = sArticle
                If sArticle <> "" Then
                    dPVCata = SBOTools.GetItemPrice(sArticle, sCardCode, 0, Date.MinValue)
                    oRecordSet2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & Objets.StrClean(sArticle, False) & "' AND PriceList=" & iPriceList.ToString)
                    If oRecordSet2.EoF Then dPV = dPVCata Else dPV = oRecordSet2.Fields.Item(0).Value
                    oRecordSet2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & Objets.StrClean(sCardCode, False) & "' AND ItemCode='" & Objets.StrClean(sArticle, False) & "' AND Discount=0")
                    If oRecordSet2.EoF = False Then dPV = oRecordSet2.Fields.Item(0).Value
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(dPV)
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = SBOTools.SBOStr(If(dPV = 0, 0.0, (dPV - dPVCata) * 100 / dPV))
                Else
                    oMatrix.Columns.Item("PrixRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                    oMatrix.Columns.Item("RemiseRac").Cells.Item(oMatrix.RowCount).Specific.value = "0"
                End If

                oRecordSet.MoveNext()
                ' A new row is added only when another record follows, which keeps rows and
                ' records one-to-one.
                If oRecordSet.EoF = False Then oMatrix.AddRow(1, -1)
            End While

        Catch ex As Exception
            frmAssistantRenouvellement_DevisPreRempli = False
            ' The error and its stack trace go to the status bar and nothing is rethrown, so the
            ' caller carries on with a partly filled tab.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_LoadTab3 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

End Module
