' Two selection handlers for the form identified by pFormUID. Each reads the chosen combo value
' and the card code from the form and runs a query through a DI recordset. It writes the result
' into the form's fields or the RUM data source. Errors go to the status bar instead of being
' thrown, and the recordset is always released.
Imports MG2S_ClassLib
Imports MG2S_SBOClass

Partial Module frmAssistantMiseEnService
    Public Structure TypeMES
        Public Const LLD As String = "MG2S_FAssMES"
        Public Const LCD As String = "MG2S_FAssMESP"
        Public Const Entretien As String = "MG2S_FAssMESE"

        ''' <summary>
        ''' Instance field; the three constants above are shared string values.
        ''' </summary>
        Public EnumNew As String
    End Structure

    Public Sub frmAssistantMiseEnService_cAdrLiv_ComboSelect(ByVal pFormUID As String)
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            Dim Items As SAPbouiCOM.Items = SBOForms.Item(pFormUID).Items
            rs = CType(SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' Both values are put into the SQL as quoted literals after passing through StrClean.
            ' Only the first returned row is copied into the four address fields.
            rs.DoQuery("SELECT Street, Block, ZipCode, City FROM CRD1 WHERE Address='" & Objets.StrClean(SBOTools.GetValComboBox(pFormUID, "cAdrLiv"), False) & "' AND CardCode='" & Objets.StrClean(SBOTools.GetValEditText(pFormUID, "tCardCode"), False) & "'")
            Items.Item("tAdrLiv2").Specific.Value = rs.Fields.Item("Street").Value
            Items.Item("tAdrLiv3").Specific.Value = rs.Fields.Item("Block").Value
            Items.Item("tAdrLivCP").Specific.Value = rs.Fields.Item("ZipCode").Value
            Items.Item("tAdrLivVil").Specific.Value = rs.Fields.Item("City").Value

        Catch ex As Exception
            ' The exception is reported in the status bar, not rethrown, so the caller carries on
            ' normally.
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_cAdrLiv_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            ' Runs on success and failure alike, freeing the COM recordset.
            If rs IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        End Try
    End Sub

    Public Sub frmAssistantMiseEnService_cRIB_ComboSelect(ByVal pFormUID As String)
        Dim rs As SAPbobsCOM.Recordset = Nothing
        Try
            Dim Items As SAPbouiCOM.Items = SBOForms.Item(pFormUID).Items
            rs = CType(SBOComp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset), SAPbobsCOM.Recordset)
            ' The UNION ALL picks the source from the selection. For example, "12" matches the
            ' bank row whose Absentry is 12, and the second branch gives nothing because '12' is
            ' not 'GIE'. "GIE" instead returns the partner's U_GIE_RUM.
            rs.DoQuery("SELECT MandateId FROM OCRB WHERE cast(Absentry as nvarchar(20))='" & Objets.StrClean(SBOTools.GetValComboBox(pFormUID, "cRIB"), False) & "' UNION ALL " &
                       "SELECT U_GIE_RUM FROM OCRD WHERE '" & Objets.StrClean(SBOTools.GetValComboBox(pFormUID, "cRIB"), False) & "'='GIE' and CardCode = '" & Objets.StrClean(SBOTools.GetValEditText(pFormUID, "tCardCode"), False) & "'")
            ' Only the first row is used. With no row, RUM is cleared so an earlier value does not
            ' remain.
            If Not rs.EoF Then
                SBOTools.SetValDataSource(pFormUID, "RUM", rs.Fields.Item(0).Value.ToString, True)
            Else
                SBOTools.SetValDataSource(pFormUID, "RUM", "", True)
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("NorneFen : frmAssistantMiseEnService_cRIB_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            If rs IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rs)
        End Try
    End Sub
End Module
