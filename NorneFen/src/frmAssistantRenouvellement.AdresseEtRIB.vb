' Fills the renewal wizard's delivery-address and mandate fields when the user picks an entry in
' its address or bank-account combo box. Each handler reads the selection and the customer code
' from the form, runs one SQL query through the company object, writes the result back into the
' form, reports any exception on the status bar, and releases the recordset in Finally.
Imports MG2S_ClassLib
Imports MG2S_SBOClass.SBOTools

Partial Module frmAssistantRenouvellement
    Public Structure TypeREN
        Const LLD As String = "MG2S_FAssREN"
        Const LCD As String = "MG2S_FAssRENP"
        Const Entretien As String = "MG2S_FAssRENE"
        Const DEAL As String = "MG2S_FAssREND"
        Dim EnumNew As String
    End Structure
    Public Sub frmAssistantRenouvellement_cAdrLiv_ComboSelect(ByVal pFormUID As String)
        Dim rst As SAPbobsCOM.Recordset = Nothing
        Try
            Dim oItems As SAPbouiCOM.Items
            oItems = SBOforms.Item(pFormUID).Items

            rst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The row is matched on both the chosen address name and the customer code, and each
            ' value goes through StrClean before being joined into the SQL; the first row returned
            ' fills the four fields.
            rst.DoQuery("SELECT Street, Block, ZipCode, City FROM CRD1 WHERE Address='" & Objets.StrClean(GetValComboBox(pFormUID, "cAdrLiv"), False) & "' AND CardCode='" & Objets.StrClean(GetValEditText(pFormUID, "tCardCode"), False) & "'")

            oItems.Item("tAdrLiv2").Specific.Value = rst.Fields.Item("Street").Value
            oItems.Item("tAdrLiv3").Specific.Value = rst.Fields.Item("Block").Value
            oItems.Item("tAdrLivCP").Specific.Value = rst.Fields.Item("ZipCode").Value
            oItems.Item("tAdrLivVil").Specific.Value = rst.Fields.Item("City").Value

        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_cAdrLiv_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            ' Runs in Finally so the COM recordset is released even when the query or a field
            ' assignment throws.
            If rst IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rst) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rst)
        End Try
    End Sub
    Public Sub frmAssistantRenouvellement_cRIB_ComboSelect(ByVal pFormUID As String)
        Dim rst As SAPbobsCOM.Recordset = Nothing
        Try
            Dim oItems As SAPbouiCOM.Items
            oItems = SBOforms.Item(pFormUID).Items

            rst = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)

            ' The first branch compares the selection with the bank record's entry number as text;
            ' the second returns the customer's U_GIE_RUM only when the selection is exactly
            ' 'GIE'. Choosing "12" makes '12'='GIE' false, so only the bank record can match.
            rst.DoQuery("SELECT MandateId FROM OCRB WHERE cast(Absentry as nvarchar(20))='" & Objets.StrClean(GetValComboBox(pFormUID, "cRIB"), False) & "' UNION ALL SELECT U_GIE_RUM FROM OCRD WHERE '" & Objets.StrClean(GetValComboBox(pFormUID, "cRIB"), False) & "'='GIE' and CardCode = '" & Objets.StrClean(GetValEditText(pFormUID, "tCardCode"), False) & "'")
            If Not rst.EoF Then
                SetValDataSource(pFormUID, "RUM", rst.Fields.Item(0).Value.ToString(), True)
            Else
                SetValDataSource(pFormUID, "RUM", "", True)
            End If


        Catch ex As Exception
            SetStatusBarMessage("NorneFen : frmAssistantRenouvellement_cRIB_ComboSelect : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
        Finally
            If rst IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(rst) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rst)
        End Try
    End Sub
End Module
