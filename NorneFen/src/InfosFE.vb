''' <summary>
''' What an undo record keeps of an equipment card before an operation changes it. A value marked
''' "###NO-DATA###" (or -1 for the replacement cards) was not saved and is not restored.
''' </summary>
<Serializable()>
Public Class InfosFE
    Public CustomerCode As String
    Public InstallLocation As String
    Public Street As String
    Public Block As String
    Public County As String
    Public ZipCode As String
    Public City As String
    Public CountryCode As String
    Public StateCode As String
    Public AgenceInt As String
    Public Agence As String
    Public StatusOfSerialNumber As SAPbobsCOM.BoSerialNumberStatus
    Public U_STATUT_FIN As String
    Public HistoChantiers As String
    Public Marche As String = "###NO-DATA###"
    Public Cabine As String = "###NO-DATA###"
    Public Ecoflex As String = "###NO-DATA###"
    Public AutresOptions As String = "###NO-DATA###"
    Public DetailAutresOptions As String = "###NO-DATA###"
    Public TarifsSpecial As String = "###NO-DATA###"
    Public DetailTarifsSpecial As String = "###NO-DATA###"
    Public SansCondSpec As String = "###NO-DATA###"
    Public ReplaceSN As Integer = -1
    Public ReplacedBySN As Integer = -1
    Public DEAL As String = "###NO-DATA###"
    Public RemplacerPar As String = "###NO-DATA###"
    Public MotifPrl As String = "###NO-DATA###"
End Class

''' <summary>
''' What an undo record keeps of a service contract before an operation changes it.
''' </summary>
<Serializable()>
Public Class InfosCS
    Public CustomerCode As String
    Public EndDate As Date
    Public TerminationDate As Date
    Public FinInit As Object
    Public FinCtr As Object
    Public Status As SAPbobsCOM.BoSvcContractStatus
    Public Remarks As String
    Public Histo As String
    Public Description As String
End Class
