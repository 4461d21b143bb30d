Imports System.IO

''' <summary>
''' A new company database for one test: the ERP's tables (company.sql) and the add-on's
''' (NorneFen.sql), in a temporary file, with the rows the test gives.
''' </summary>
Public Class TestCompany
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "nornefen-" & Guid.NewGuid().ToString("N") & ".db")
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory

    Public Sub New(ParamArray pStatements() As String)
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path & ";Version=3;")
            cn.Open()
            For Each script As String In New String() {IO.Path.Combine(Folder, "company.sql"), IO.Path.Combine(Folder, "NorneFen.sql")}
                If File.Exists(script) Then Run(cn, File.ReadAllText(script))
            Next
            Run(cn, "INSERT INTO OADM (CompnyName) VALUES ('Société test'); INSERT INTO OUSR (USERID, INTERNAL_K, USER_CODE, U_NAME) VALUES (1, 1, 'manager', 'Gestionnaire');")
            For Each s As String In pStatements
                Run(cn, s)
            Next
        End Using
    End Sub

    Private Shared Sub Run(ByVal cn As Mono.Data.Sqlite.SqliteConnection, ByVal sql As String)
        Using cmd = cn.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The company opened through the data API stand-in, as the client hands it over.</summary>
    Public Function Connect() As SAPbobsCOM.Company
        Dim co As New SAPbobsCOM.Company With {.CompanyDB = Path}
        If co.Connect() <> 0 Then Throw New Exception(co.GetLastErrorDescription())
        Return co
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Using cn As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Path & ";Version=3;")
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            File.Delete(Path)
        Catch
        End Try
    End Sub
End Class
