Imports System.Diagnostics
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-on started from its command line on a test company, as README says, driven through
''' the client stand-in's console: each line a command, or the answer to a message box.
''' </summary>
Public Class AddOn
    Implements IDisposable

    Public ReadOnly Company As TestCompany

    Public Sub New(ParamArray pStatements() As String)
        Company = New TestCompany(pStatements)
    End Sub

    ''' <summary>Starts the add-on, types the lines, and returns what the client printed.</summary>
    Public Function Run(ParamArray pLines() As String) As String
        Dim exe As String = Path.Combine(TestCompany.Folder.Replace(Path.DirectorySeparatorChar & "tests" & Path.DirectorySeparatorChar, Path.DirectorySeparatorChar & "src" & Path.DirectorySeparatorChar), "NorneFen.exe")
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & Company.Path & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Using p As Process = Process.Start(psi)
            Dim input As New StreamWriter(p.StandardInput.BaseStream, New System.Text.UTF8Encoding(False))
            input.Write(String.Join(vbLf, pLines) & vbLf)
            input.Close()
            Dim output As String = p.StandardOutput.ReadToEnd()
            Assert.True(p.WaitForExit(120000), "the add-on did not end")
            Return output
        End Using
    End Function

    ''' <summary>The company opened through the data API, for the add-on's own functions.</summary>
    Public Function Connect() As SAPbobsCOM.Company
        NorneFen.modNorneFen.SBOcomp = Company.Connect()
        Return NorneFen.modNorneFen.SBOcomp
    End Function

    Public Function Scalar(ByVal sql As String) As Object
        Return Company.Scalar(sql)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If NorneFen.modNorneFen.SBOcomp IsNot Nothing Then NorneFen.modNorneFen.SBOcomp.Engine.Connection.Close()
        NorneFen.modNorneFen.SBOcomp = Nothing
        Company.Dispose()
    End Sub
End Class
