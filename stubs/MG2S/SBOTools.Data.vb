' Stand-in for the maker's client/data helper library (MG2S_SBOClass): form settings, saved
' queries and formatted searches, prices and series, quotations and the links between service
' contracts and equipment cards.
Imports System.Globalization
Imports System.Xml

Namespace MG2S_SBOClass

    Partial Public Class SBOTools

        Public Structure structBackupLinkServiceContract_Line
            Dim ContractID As Integer
            Dim ItemCode As String
            Dim InternalSerialNum As String
            Dim StartDate As Date
            Dim EndDate As Date
            Dim TerminationDate As Date
        End Structure

        Public Structure structBackupLinkServiceContract
            Dim ContractID As Integer
            Dim ContractType As SAPbobsCOM.BoContractTypes
            Dim ContractLines As List(Of structBackupLinkServiceContract_Line)
        End Structure

        Public Structure structBackupLinkCustomerEquipmentCard
            Dim InsID As Integer
            Dim ContractLines As List(Of structBackupLinkServiceContract_Line)
        End Structure

#Region "Form settings"
        Private Shared Function SettingsFile(ByVal pAppKey As String, ByVal pFormType As String) As String
            Dim folder As String = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), pAppKey)
            Return System.IO.Path.Combine(folder, MG2S_ClassLib.Objets.CleanNomChamp(pFormType) & ".xml")
        End Function

        ''' <summary>Saves the form's size and place under the application's key, by form type.</summary>
        Public Shared Sub FormSaveSettings(ByVal pAppKey As String, ByVal pFormUID As String, Optional ByVal pSize As Boolean = True, Optional ByVal pColumns As Boolean = False, Optional ByVal pSuffix As String = "")
            Try
                Dim f As SAPbouiCOM.Form = oApplication.Forms.Item(pFormUID)
                Dim file As String = SettingsFile(pAppKey, f.TypeEx & pSuffix)
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file))
                Dim x As New XmlDocument
                x.LoadXml("<settings/>")
                x.DocumentElement.SetAttribute("left", f.Left.ToString(CultureInfo.InvariantCulture))
                x.DocumentElement.SetAttribute("top", f.Top.ToString(CultureInfo.InvariantCulture))
                x.DocumentElement.SetAttribute("width", f.Width.ToString(CultureInfo.InvariantCulture))
                x.DocumentElement.SetAttribute("height", f.Height.ToString(CultureInfo.InvariantCulture))
                x.Save(file)
            Catch ex As Exception
                AddLog("FormSaveSettings : " & ex.Message, 2)
            End Try
        End Sub

        ''' <summary>Applies the saved size and place to a form's XML before it is loaded.</summary>
        Public Shared Sub FormXMLLoadSettings(ByVal pAppKey As String, ByVal pXml As XmlDocument, Optional ByVal pSize As Boolean = True, Optional ByVal pColumns As Boolean = False, Optional ByVal pSuffix As String = "")
            Dim form As XmlElement = pXml.SelectSingleNode("/Application/forms/action/form")
            If form Is Nothing Then Return
            Dim file As String = SettingsFile(pAppKey, form.GetAttribute("FormType") & pSuffix)
            If Not System.IO.File.Exists(file) Then Return
            Try
                Dim x As New XmlDocument
                x.Load(file)
                For Each a As String In New String() {"left", "top", "width", "height"}
                    If x.DocumentElement.HasAttribute(a) Then form.SetAttribute(a, x.DocumentElement.GetAttribute(a))
                Next
            Catch ex As Exception
                AddLog("FormXMLLoadSettings : " & ex.Message, 2)
            End Try
        End Sub

        ''' <summary>Loads a form from its XML with its saved settings and returns it.</summary>
        Public Function LoadFormWithSettings(ByVal pAppKey As String, ByVal pXml As XmlDocument, Optional ByVal pSuffix As String = "") As SAPbouiCOM.Form
            FormXMLLoadSettings(pAppKey, pXml, True, False, pSuffix)
            oApplication.LoadBatchActions(pXml.InnerXml)
            Return oApplication.Forms.Item(CType(pXml.SelectSingleNode("/Application/forms/action/form"), XmlElement).GetAttribute("uid"))
        End Function
#End Region

#Region "Saved queries"
        ''' <summary>Creates (or, forced, rebuilds) a saved query of the category and hangs it as a
        ''' formatted search on a form's item. 0 when done, -1 otherwise (LastErrorString).</summary>
        Public Function CheckFormatedSearch(ByVal pCategory As String, ByVal pQueryName As String, ByVal pSQL As String, ByVal pFormID As String, ByVal pItemID As String, ByVal pColID As String, ByVal pRefresh As Object, ByVal pForceRebuild As Boolean) As Integer
            Try
                Dim db As SAPbobsCOM.SqlEngine = oCompany.Engine
                If db.Scalar("SELECT CategoryId FROM OQCN WHERE CatName=@p0", pCategory) Is Nothing Then
                    db.Exec("INSERT INTO OQCN (CategoryId, CatName) SELECT IFNULL(MAX(CategoryId),0)+1, @p0 FROM OQCN", pCategory)
                End If
                Dim category As Integer = CInt(db.Scalar("SELECT CategoryId FROM OQCN WHERE CatName=@p0", pCategory))
                If db.Scalar("SELECT IntrnalKey FROM OUQR WHERE QCategory=@p0 AND QName=@p1", category, pQueryName) Is Nothing Then
                    db.Exec("INSERT INTO OUQR (IntrnalKey, QCategory, QName, QString) SELECT IFNULL(MAX(IntrnalKey),0)+1, @p0, @p1, @p2 FROM OUQR", category, pQueryName, pSQL)
                ElseIf pForceRebuild Then
                    db.Exec("UPDATE OUQR SET QString=@p2 WHERE QCategory=@p0 AND QName=@p1", category, pQueryName, pSQL)
                End If
                Dim queryKey As Integer = CInt(db.Scalar("SELECT IntrnalKey FROM OUQR WHERE QCategory=@p0 AND QName=@p1", category, pQueryName))
                If db.Scalar("SELECT IndexID FROM CSHS WHERE FormID=@p0 AND ItemID=@p1 AND ColID=@p2", pFormID, pItemID, pColID) Is Nothing Then
                    db.Exec("INSERT INTO CSHS (IndexID, FormID, ItemID, ColID, ActionT, QueryId) SELECT IFNULL(MAX(IndexID),0)+1, @p0, @p1, @p2, 2, @p3 FROM CSHS", pFormID, pItemID, pColID, queryKey)
                ElseIf pForceRebuild Then
                    db.Exec("UPDATE CSHS SET QueryId=@p3 WHERE FormID=@p0 AND ItemID=@p1 AND ColID=@p2", pFormID, pItemID, pColID, queryKey)
                End If
                Return 0
            Catch ex As Exception
                LastErrorString = ex.Message
                Return -1
            End Try
        End Function

        ''' <summary>Runs a saved query of the category and shows its rows in a client form.</summary>
        Public Sub ExecuteUserQuery(ByVal pCategory As String, ByVal pQueryName As String)
            Dim sql As Object = oCompany.Engine.Scalar("SELECT T0.QString FROM OUQR T0 INNER JOIN OQCN T1 ON T1.CategoryId=T0.QCategory WHERE T1.CatName=@p0 AND T0.QName=@p1", pCategory, pQueryName)
            If sql Is Nothing Then Throw New Exception("Requête enregistrée introuvable : " & pCategory & " / " & pQueryName)
            Dim uid As String = "MG2S_UQ" & Now.Ticks.ToString()
            Dim x As New XmlDocument
            x.LoadXml("<Application><forms><action type=""add""><form FormType=""MG2S_UserQuery"" uid="""" title="""" pane=""0""><datasources><DataTables><DataTable Uid=""DT""/></DataTables></datasources><items><action type=""add""><item uid=""grid"" type=""128""><specific DataTable=""DT"" SelectionMode=""1""/></item><item uid=""2"" type=""4""><specific caption=""Fermer""/></item></action></items></form></action></forms></Application>")
            Dim f As XmlElement = x.SelectSingleNode("//form")
            f.SetAttribute("uid", uid)
            f.SetAttribute("title", pQueryName)
            oApplication.LoadBatchActions(x.InnerXml)
            oApplication.Forms.Item(uid).DataSources.DataTables.Item("DT").ExecuteQuery(CStr(sql))
        End Sub
#End Region

#Region "Prices and series"
        ''' <summary>The price of an item for a partner: the partner's special price, else its price
        ''' list's, else the item's first price.</summary>
        Public Shared Function GetItemPrice(ByVal pItemCode As Object, ByVal pCardCode As Object, Optional ByVal pQuantity As Object = 0, Optional ByVal pDate As Date = Nothing) As Double
            Dim db As SAPbobsCOM.SqlEngine = oCompany.Engine
            Dim price As Object = db.Scalar("SELECT Price FROM OSPP WHERE ItemCode=@p0 AND CardCode=@p1", CStr(pItemCode), CStr(pCardCode))
            If price Is Nothing Then price = db.Scalar("SELECT T1.Price FROM OCRD T0 INNER JOIN ITM1 T1 ON T1.PriceList=T0.ListNum WHERE T0.CardCode=@p1 AND T1.ItemCode=@p0", CStr(pItemCode), CStr(pCardCode))
            If price Is Nothing Then price = db.Scalar("SELECT Price FROM ITM1 WHERE ItemCode=@p0 ORDER BY PriceList", CStr(pItemCode))
            If price Is Nothing OrElse IsDBNull(price) Then Return 0
            Return Convert.ToDouble(price, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetIntituleSerie(ByVal pSeries As Object, ByVal pObjectType As SAPbobsCOM.BoObjectTypes) As String
            Return Convert.ToString(oCompany.Engine.Scalar("SELECT SeriesName FROM NNM1 WHERE ObjectCode=@p0 AND Series=@p1", CInt(pObjectType).ToString(), CInt(pSeries)))
        End Function

        ''' <summary>The default series of a document type (the one marked so, else the first).</summary>
        Public Shared Function GetDefaultSerie(ByVal pObjectType As SAPbobsCOM.BoObjectTypes) As Integer
            Dim s As Object = oCompany.Engine.Scalar("SELECT Series FROM NNM1 WHERE ObjectCode=@p0 ORDER BY CASE WHEN IsDefault='Y' THEN 0 ELSE 1 END, Series", CInt(pObjectType).ToString())
            Return If(s Is Nothing, 0, CInt(s))
        End Function

        ''' <summary>The installation place of the first card on a contract.</summary>
        Public Function GetInstallLocationContrat(ByVal pContractID As Integer) As String
            Return Convert.ToString(oCompany.Engine.Scalar("SELECT T1.instLction FROM CTR1 T0 INNER JOIN OINS T1 ON T1.insID=T0.InsID WHERE T0.ContractID=@p0 ORDER BY T0.Line", pContractID))
        End Function

        ''' <summary>Sets the next service contract number back to just after the last one.</summary>
        Public Shared Function CorrectServiceContractNextKey() As Boolean
            Try
                oCompany.Engine.Exec("UPDATE ONNM SET AutoKey=(SELECT IFNULL(MAX(ContractID),0)+1 FROM OCTR) WHERE ObjectCode='190'")
                Return True
            Catch ex As Exception
                LastErrorString = ex.Message
                Return False
            End Try
        End Function
#End Region

    End Class

End Namespace
