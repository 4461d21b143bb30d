' Fills the quote tab of the commissioning assistant for the customer whose code is in tCardCode.
' It first loads and preselects the salesperson, delivery address, payment method and payment term
' combos. Then it builds one matrix row for each equipment number in
' frmAssistantMiseEnService_colListeFE, pricing its Loc, Ent and Rac articles. The module flag
' frmAssistantMiseEnService_DevisPreRempli stops a second fill.
' frmAssistantMiseEnService_TypeDocSource and frmAssistantMiseEnService_Key choose the delivery
' that supplies the market. After the rows are built, the three column totals and the document
' total are recomputed.
Imports System.Resources
Imports MG2S_SBOClass
Imports MG2S_SBOClass.SBOTools
Imports MG2S_ClassLib.Objets

Partial Module frmAssistantMiseEnService

    ''' <summary>
    ''' pFormUID must name an open form that holds every item fetched below; any failure while
    ''' filling ends in the Catch at the bottom.
    ''' </summary>
    Sub frmAssistantMiseEnService_LoadTab4(ByVal pFormUID As String)
        Try
            Dim oItems As SAPbouiCOM.Items = SBOForms.Item(pFormUID).Items
            Dim cMarche As SAPbouiCOM.ComboBox = oItems.Item("cMarche").Specific
            Dim cCommercia As SAPbouiCOM.ComboBox = oItems.Item("cCommercia").Specific
            Dim cAdrLiv As SAPbouiCOM.ComboBox = oItems.Item("cAdrLiv").Specific
            Dim cCdtPay As SAPbouiCOM.ComboBox = oItems.Item("cCdtPay").Specific
            Dim cModPay As SAPbouiCOM.ComboBox = oItems.Item("cModPay").Specific
            Dim cCdtPay2 As SAPbouiCOM.ComboBox = oItems.Item("cCdtPay2").Specific
            Dim cModPay2 As SAPbouiCOM.ComboBox = oItems.Item("cModPay2").Specific
            Dim mDevis As SAPbouiCOM.Matrix = oItems.Item("mDevis").Specific

            ' rs runs the combo queries and the equipment loop, and rs2 runs the price lookups
            ' inside that loop, so pricing an article never moves rs off its current row.
            Dim rs As SAPbobsCOM.Recordset = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim rs2 As SAPbobsCOM.Recordset = SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            Dim Card As String
            ' If the customer row is not found, ListNum stays -1, so the ITM1 lookups below find
            ' no row and fall back to the customer price.
            Dim ListNum As Integer = -1
            Dim sSQL As String
            Dim IsGroup8 As Boolean

            ' The flag is set before any query runs, so this tab is filled at most once while it
            ' stays True. The Catch below clears it, so the tab is loaded again after an error.
            If frmAssistantMiseEnService_DevisPreRempli Then
                Exit Sub
            Else
                frmAssistantMiseEnService_DevisPreRempli = True
            End If

            ' Every customer query below filters on this code.
            Card = oItems.Item("tCardCode").Specific.Value.ToString

            ' Clearing first makes a reload after an error start from an empty list.
            SBOTools.ClearComboBox(cCommercia)

            'Chargement des commerciaux
            rs.DoQuery("SELECT SlpCode, SlpName FROM OSLP WHERE Locked<>'Y' ORDER BY SlpName")
            ' Only unlocked sales employees are listed, sorted by name, with SlpCode as the value
            ' and SlpName as the description.
            While Not rs.EoF
                cCommercia.ValidValues.Add(rs.Fields.Item("SlpCode").Value.ToString(), rs.Fields.Item("SlpName").Value.ToString())
                rs.MoveNext()
            End While

            '-- Sélection du marché
            If frmAssistantMiseEnService_TypeDocSource = "L" Then
                Try
                    ' The market is preselected only when the source document is a delivery. Any
                    ' error here is ignored, so the rest of the tab still loads.
                    cMarche.SelectExclusive(SBOTools.GetSelect("Select U_MARCHE from ODLN where DocEntry = '" & StrClean(frmAssistantMiseEnService_Key) & "'"))
                Catch ex As Exception
                End Try
            End If

            '-- Sélection du personnel ADV
            rs.DoQuery("SELECT SlpCode, OCRD.GroupCode, OCRG.GroupName FROM OCRD LEFT JOIN OCRG ON OCRG.GroupCode=OCRD.GroupCode WHERE CardCode='" & StrClean(Card) & "'")
            If Not rs.EoF Then
                Try
                    cCommercia.Select(rs.Fields.Item("SlpCode").Value.ToString)
                    ' A customer group name beginning with "8 -" shows the label and the second
                    ' pair of payment combos; for every other group they are hidden.
                    IsGroup8 = rs.Fields.Item("GroupName").Value.ToString.StartsWith("8 -")
                    oItems.Item("lCliIntr").Visible = IsGroup8
                    oItems.Item("cCdtPay2").Visible = IsGroup8
                    oItems.Item("cModPay2").Visible = IsGroup8
                Catch ex As Exception
                End Try
            End If

            'Chargement des adresses de livraison
            SBOTools.ClearComboBox(cAdrLiv)

            rs.DoQuery("SELECT Address FROM CRD1 WHERE AdresType='S' AND CardCode='" & StrClean(Card) & "' ORDER BY Address")
            While Not rs.EoF
                cAdrLiv.ValidValues.Add(rs.Fields.Item("Address").Value.ToString(), rs.Fields.Item("Address").Value.ToString())
                rs.MoveNext()
            End While

            '-- Sélection de l'adresse par défaut
            rs.DoQuery("SELECT ShipToDef, ListNum FROM OCRD WHERE CardCode='" & StrClean(Card) & "'")
            If Not rs.EoF Then
                ' This price list number drives every ITM1 list-price lookup in the equipment
                ' loop.
                ListNum = GetStr(rs.Fields.Item("ListNum").Value)
                Try
                    cAdrLiv.Select(rs.Fields.Item("ShipToDef").Value.ToString)
                Catch ex As Exception
                End Try
            End If

            '-- Chargement des modes de paiement (IXVINOR_CntModPay, DfModPay)
            SBOTools.ClearComboBox(cModPay)
            SBOTools.ClearComboBox(cModPay2)

            ' Only payment methods of type 'I' assigned to this customer in CRD2 are offered, and
            ' both method combos receive the same list.
            sSQL = "Select PymCode, Descript from CRD2 Inner Join OPYM on Crd2.PymCode=OPYM.PayMethCod where CardCode='" + StrClean(Card) + "' and Type='I' order by Descript"
            rs.DoQuery(sSQL)
            While Not rs.EoF
                cModPay.ValidValues.Add(rs.Fields.Item("PymCode").Value.ToString(), rs.Fields.Item("Descript").Value.ToString())
                cModPay2.ValidValues.Add(rs.Fields.Item("PymCode").Value.ToString(), rs.Fields.Item("Descript").Value.ToString())
                rs.MoveNext()
            End While

            '-- Sélection du mode de paiement depuis DfModPay
            rs.DoQuery("SELECT 0 as Ordre, U_IXVINOR_CntModPay FROM OCRD WHERE CardCode='" & StrClean(Card) & "' AND ISNULL(U_IXVINOR_CntModPay,'')<>'' UNION ALL SELECT 1 AS Ordre, U_DfModPay FROM [@IXVINOR_NorneFen_Params] ORDER BY Ordre ")
            ' The UNION puts the customer's own method (Ordre 0) first when it is not empty, with
            ' the parameter-table default (Ordre 1) after it. Taking the first row therefore
            ' prefers the customer value. Only cModPay gets a selection; cModPay2 is left
            ' unselected.
            If Not rs.EoF Then
                Try
                    cModPay.Select(rs.Fields.Item(1).Value.ToString())
                Catch ex As Exception
                End Try
            End If

            '-- Chargement des CONDITIONS DE PAIEMENT
            SBOTools.ClearComboBox(cCdtPay)
            SBOTools.ClearComboBox(cCdtPay2)
            ' Only payment terms whose name starts with "Cl" are offered, again filling both
            ' combos alike.
            rs.DoQuery("Select GroupNum, PymntGroup from OCTG WHERE PymntGroup LIKE 'Cl%' order by PymntGroup")
            While Not rs.EoF
                cCdtPay.ValidValues.Add(rs.Fields.Item("GroupNum").Value.ToString(), rs.Fields.Item("PymntGroup").Value.ToString())
                cCdtPay2.ValidValues.Add(rs.Fields.Item("GroupNum").Value.ToString(), rs.Fields.Item("PymntGroup").Value.ToString())
                rs.MoveNext()
            End While

            '-- Sélection de la condition de paiement depuis DfCdtPay
            rs.DoQuery("SELECT 0, U_IXVINOR_CntCdtPay FROM OCRD WHERE CardCode='" & StrClean(Card) & "' and isnull(U_IXVINOR_CntCdtPay,'')<>'' union all select 1, U_DfCdtPay from [@IXVINOR_NorneFen_Params] order by 1 ")
            ' Same precedence as for the method: the customer's U_IXVINOR_CntCdtPay wins, and
            ' U_DfCdtPay from the parameters applies otherwise. Only cCdtPay is selected.
            If Not rs.EoF Then
                Try
                    cCdtPay.Select(rs.Fields.Item(1).Value.ToString())
                Catch ex As Exception
                End Try
            End If

            '-- Ajout des articles
            If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssMESE" Then
                ' On this form type the Loc and Rac columns are hidden, so only the machine and
                ' Ent columns stay visible.
                mDevis.Columns.Item("ArticleLoc").Visible = False
                mDevis.Columns.Item("DesArtLoc").Visible = False
                mDevis.Columns.Item("PrixLoc").Visible = False
                mDevis.Columns.Item("RemiseLoc").Visible = False
                mDevis.Columns.Item("PrixNetLoc").Visible = False
                mDevis.Columns.Item("OptionRac").Visible = False
                mDevis.Columns.Item("ArticleRac").Visible = False
                mDevis.Columns.Item("PrixRac").Visible = False
                mDevis.Columns.Item("RemiseRac").Visible = False
                mDevis.Columns.Item("PrixNetRac").Visible = False
            End If

            ' The matrix is rebuilt from scratch each time the tab is filled.
            mDevis.Clear()

            ' The IN list is built from the selected equipment numbers. For example, 12 and 15
            ' give "IN (12, 15, " before trimming.
            sSQL = "SELECT OITM.ItemCode, InternalSN, U_IXVINOR_ArtLoc, U_IXVINOR_ArtEnt, U_IXVINOR_ArtRac, U_MG2S_ArtMaint FROM OINS INNER JOIN OITM ON OITM.ItemCode=OINS.ItemCode INNER JOIN OITB ON OITB.ItmsGrpCod=OITM.ItmsGrpCod WHERE InsID IN ("
            For Each Numero As Integer In frmAssistantMiseEnService_colListeFE
                sSQL = sSQL & Numero.ToString & ", "
            Next
            ' Left drops the trailing ", " left by the loop, so "IN (12, 15, " becomes "IN (12,
            ' 15)".
            sSQL = Left(sSQL, sSQL.Length - 2) & ")"
            ' Only equipment whose item group name starts with A, IMO or OCC is kept.
            sSQL = sSQL & " AND (OITB.ItmsGrpNam LIKE 'A%' OR OITB.ItmsGrpNam LIKE 'IMO%' OR OITB.ItmsGrpNam LIKE 'OCC%')"

            rs.DoQuery(sSQL)
            ' One row is added before the loop and another only when a further record follows. The
            ' row count therefore equals the record count, except that one empty row remains when
            ' no record matches.
            mDevis.AddRow()
            Dim Article As String
            Dim Remise,PrixNet As Double
            While Not rs.EoF
                ' RowCount is always the row added for the current record, so every cell write
                ' targets it.
                mDevis.Columns.Item("Machine").Cells.Item(mDevis.RowCount).Specific.value = rs.Fields.Item("ItemCode").Value.ToString
                mDevis.Columns.Item("NumSerie").Cells.Item(mDevis.RowCount).Specific.value = rs.Fields.Item("InternalSN").Value.ToString

                Article = rs.Fields.Item("U_IXVINOR_ArtLoc").Value.ToString
                mDevis.Columns.Item("ArticleLoc").Cells.Item(mDevis.RowCount).Specific.value = Article
                If Article <> "" Then 'ARTICLE Location
                    ' PrixNet is the customer price from GetItemPrice. Remise becomes the list
                    ' price from ITM1, or PrixNet when the item is not on that list, so the
                    ' discount is then 0. A special price in OSPP with Discount=0 overrides
                    ' Remise.
                    PrixNet = GetItemPrice(Article, Card, , )
                    rs2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(Article) & "' AND PriceList=" & ListNum.ToString)
                    If rs2.EoF Then
                        Remise = PrixNet
                    Else
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    rs2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(Card) & "' AND ItemCode='" & StrClean(Article) & "' AND Discount=0")
                    If Not rs2.EoF Then
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    mDevis.Columns.Item("PrixLoc").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(Remise)
                    ' Discount percent = (Remise - PrixNet) * 100 / Remise. For example, Remise
                    ' 200 and PrixNet 150 give 25. A zero Remise gives 0 instead of dividing by
                    ' zero.
                    mDevis.Columns.Item("RemiseLoc").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(If(Remise = 0, 0.0, (Remise - PrixNet) * 100 / Remise))
                    mDevis.Columns.Item("DesArtLoc").Cells.Item(mDevis.RowCount).Specific.Value = GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(Article) & "'")

                Else
                    ' With no Loc article, the price and discount show "0" and the description is
                    ' blanked, so values from an earlier fill do not linger.
                    mDevis.Columns.Item("PrixLoc").Cells.Item(mDevis.RowCount).Specific.value = "0"
                    mDevis.Columns.Item("RemiseLoc").Cells.Item(mDevis.RowCount).Specific.value = "0"
                    mDevis.Columns.Item("DesArtLoc").Cells.Item(mDevis.RowCount).Specific.Value = ""
                End If

                ' For the MG2S_FAssMESE form, the maintenance article fills the Ent columns
                ' instead of U_IXVINOR_ArtEnt.
                If SBOforms.Item(pFormUID).TypeEx = "MG2S_FAssMESE" Then
                    Article = rs.Fields.Item("U_MG2S_ArtMaint").Value.ToString
                Else
                    Article = rs.Fields.Item("U_IXVINOR_ArtEnt").Value.ToString
                End If
                mDevis.Columns.Item("ArticleEnt").Cells.Item(mDevis.RowCount).Specific.value = Article
                If Article <> "" Then 'ARTICLE Entretien
                    ' The same three-step pricing as for Loc, applied to the Ent article chosen
                    ' above.
                    PrixNet = GetItemPrice(Article, Card, , )
                    rs2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(Article) & "' AND PriceList=" & ListNum.ToString)
                    If rs2.EoF Then
                        Remise = PrixNet
                    Else
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    rs2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(Card) & "' AND ItemCode='" & StrClean(Article) & "' AND Discount=0")
                    If Not rs2.EoF Then
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    ' Ent results go to the Ent columns, with the same zero guard on the
                    ' percentage.
                    mDevis.Columns.Item("PrixEnt").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(Remise)
                    mDevis.Columns.Item("RemiseEnt").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(If(Remise = 0, 0.0, (Remise - PrixNet) * 100 / Remise))
                    mDevis.Columns.Item("DesArtEnt").Cells.Item(mDevis.RowCount).Specific.Value = GetSelect("SELECT ItemName FROM OITM WHERE ItemCode='" & StrClean(Article) & "'")

                Else
                    mDevis.Columns.Item("PrixEnt").Cells.Item(mDevis.RowCount).Specific.value = "0"
                    mDevis.Columns.Item("RemiseEnt").Cells.Item(mDevis.RowCount).Specific.value = "0"
                    mDevis.Columns.Item("DesArtEnt").Cells.Item(mDevis.RowCount).Specific.Value = ""
                End If

                ' The Rac article is priced the same way; only its price and discount cells are
                ' written.
                Article = rs.Fields.Item("U_IXVINOR_ArtRac").Value.ToString
                mDevis.Columns.Item("ArticleRac").Cells.Item(mDevis.RowCount).Specific.value = Article
                If Article <> "" Then
                    PrixNet = GetItemPrice(Article, Card, , )
                    rs2.DoQuery("SELECT Price FROM ITM1 WHERE ItemCode='" & StrClean(Article) & "' AND PriceList=" & ListNum.ToString)
                    If rs2.EoF Then
                        Remise = PrixNet
                    Else
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    rs2.DoQuery("SELECT Price FROM OSPP WHERE CardCode='" & StrClean(Card) & "' AND ItemCode='" & StrClean(Article) & "' AND Discount=0")
                    If Not rs2.EoF Then
                        Remise = CType(rs2.Fields.Item(0).Value, Double)
                    End If

                    mDevis.Columns.Item("PrixRac").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(Remise)
                    mDevis.Columns.Item("RemiseRac").Cells.Item(mDevis.RowCount).Specific.value = SBOStr(If(Remise = 0, 0.0, (Remise - PrixNet) * 100 / Remise))
                Else
                    mDevis.Columns.Item("PrixRac").Cells.Item(mDevis.RowCount).Specific.value = "0"
                    mDevis.Columns.Item("RemiseRac").Cells.Item(mDevis.RowCount).Specific.value = "0"
                End If

                ' The next row is added only after MoveNext confirms another record exists.
                rs.MoveNext()
                If Not rs.EoF Then
                    mDevis.AddRow()
                End If
            End While

            ' Each net-price column is passed with its matching total field: Loc to tTotalLoc, Ent
            ' to tTotalEnt and Rac to tTotalRA.
            frmAssistantMiseEnService_DoSum(CType(CType(oItems.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetLoc"), SAPbouiCOM.Column), CType(oItems.Item("tTotalLoc").Specific, SAPbouiCOM.EditText))
            frmAssistantMiseEnService_DoSum(CType(CType(oItems.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetEnt"), SAPbouiCOM.Column), CType(oItems.Item("tTotalEnt").Specific, SAPbouiCOM.EditText))
            frmAssistantMiseEnService_DoSum(CType(CType(oItems.Item("mDevis").Specific, SAPbouiCOM.Matrix).Columns.Item("PrixNetRac"), SAPbouiCOM.Column), CType(oItems.Item("tTotalRA").Specific, SAPbouiCOM.EditText))

            ' The document total runs after the three column sums have been written.
            frmAssistantMiseEnService_CalcTotalDoc(oItems)

        Catch ex As Exception
            ' The form is unfrozen so an error does not leave it frozen.
            SBOForms.Item(pFormUID).Freeze(False)
            ' Resetting the flag lets the next call fill the tab again.
            frmAssistantMiseEnService_DevisPreRempli = False
            ' The message includes the stack trace.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_LoadTab4 : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", CType(20, SAPbouiCOM.BoMessageTime), True)
        End Try
    End Sub

End Module
