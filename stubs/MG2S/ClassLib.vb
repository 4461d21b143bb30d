' Stand-in for the maker's general library (MG2S_ClassLib): value helpers, log level enums and
' small classes, written from the add-on's calls.
Imports System.Globalization

Namespace MG2S_ClassLib

    Public Module Objets

        Public Enum LogLevel
            Force = 0
            [Error] = 1
            Errors = 1
            Notify = 2
            Info = 3
            Infos = 3
            Details = 4
            Trace = 5
            Debug = 6
        End Enum

        Public Enum LogState
            [Error] = 1
            Warning = 2
            Information = 3
            Informations = 3
            Debugging = 5
        End Enum

        Public Enum LogType
            lt_INFO = 3
            lt_VALUE = 4
            lt_VALUE_PLUS = 5
            lt_DEBUG = 6
        End Enum

        Public Enum enuLogType
            logWarning = 2
            logSuccess = 3
            logInfo = 3
            logVerbose = 5
            logDebug = 6
        End Enum

        Public Enum BO_enErrLevel
            EL_Important = 1
            EL_Normal = 3
            EL_Informatif = 4
            EL_Debug = 6
        End Enum

        ''' <summary>A value made safe inside a quoted SQL literal: Nothing gives "", quotes are doubled.</summary>
        Public Function StrClean(ByVal pValue As Object, Optional ByVal pTrim As Boolean = True) As String
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
            Dim s As String = Convert.ToString(pValue, CultureInfo.CurrentCulture)
            If pTrim Then s = s.Trim()
            Return s.Replace("'", "''")
        End Function

        ''' <summary>A number from a text as users or the client write it (point or comma); 0 when none.</summary>
        Public Function xVal(ByVal pValue As Object) As Double
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return 0
            If TypeOf pValue Is Double OrElse TypeOf pValue Is Integer OrElse TypeOf pValue Is Decimal OrElse TypeOf pValue Is Long Then Return CDbl(pValue)
            Dim s As String = Convert.ToString(pValue, CultureInfo.InvariantCulture).Trim().Replace(" ", "").Replace(ChrW(160), "").Replace(",", ".")
            Return Val(s)
        End Function

        ''' <summary>A date as the SQL texts compare it: yyyyMMdd, quoted and with the time on request.</summary>
        Public Function Date2SQL(ByVal pDate As Date, Optional ByVal pQuotes As Boolean = False, Optional ByVal pTime As Boolean = False) As String
            Dim s As String = pDate.ToString(If(pTime, "yyyyMMdd HH:mm:ss", "yyyyMMdd"), CultureInfo.InvariantCulture)
            Return If(pQuotes, "'" & s & "'", s)
        End Function

        ''' <summary>A value as text; Nothing and DBNull give "".</summary>
        Public Function GetStr(ByVal pValue As Object, Optional ByVal pTrim As Boolean = True) As String
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return ""
            Dim s As String = Convert.ToString(pValue, CultureInfo.CurrentCulture)
            Return If(pTrim, s.Trim(), s)
        End Function

        ''' <summary>A value as a date; the default when it is empty or the client's empty date.</summary>
        Public Function GetDate(ByVal pValue As Object, ByVal pDefault As Date) As Date
            If pValue Is Nothing OrElse IsDBNull(pValue) Then Return pDefault
            If TypeOf pValue Is Date Then
                If CDate(pValue).Year < 1901 Then Return pDefault
                Return CDate(pValue)
            End If
            Dim s As String = Convert.ToString(pValue).Trim()
            If s = "" Then Return pDefault
            Dim d As Date
            If Date.TryParseExact(s, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
            If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then Return d
            Return pDefault
        End Function

        ''' <summary>A text usable as a file name: characters a file name cannot hold become "_".</summary>
        Public Function CleanNomChamp(ByVal pNom As String) As String
            Dim sb As New System.Text.StringBuilder()
            For Each c As Char In If(pNom, "")
                If System.IO.Path.GetInvalidFileNameChars().Contains(c) OrElse "\/:*?""<>|".IndexOf(c) >= 0 Then sb.Append("_"c) Else sb.Append(c)
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Adds the items of one collection to another, with their keys when they are strings.</summary>
        Public Sub CopyCol(ByVal pSource As Collection, ByRef pTarget As Collection)
            If pTarget Is Nothing Then pTarget = New Collection
            For Each o As Object In pSource
                pTarget.Add(o)
            Next
        End Sub

        ''' <summary>Gives the memory no longer used back: a full collection.</summary>
        Public Sub MaximizeRam(ByVal pForce As Boolean)
            GC.Collect()
            If pForce Then GC.WaitForPendingFinalizers()
        End Sub

    End Module

    ''' <summary>A list that keeps each value once.</summary>
    Public Class MG2SCollectionArrayList
        Private ReadOnly List As New ArrayList

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal pIndex As Integer) As Object
            Get
                Return List(pIndex)
            End Get
        End Property

        Public Sub AddDistinct(ByVal pValue As Object)
            For Each o As Object In List
                If Object.Equals(o, pValue) OrElse Convert.ToString(o) = Convert.ToString(pValue) Then Return
            Next
            List.Add(pValue)
        End Sub
    End Class

    ''' <summary>A stopwatch; ToString gives the time elapsed.</summary>
    Public Class clsChrono
        Private ReadOnly Watch As New Stopwatch

        Public Sub New(Optional ByVal pStart As Boolean = True, Optional ByVal pMilliseconds As Boolean = True)
            If pStart Then Watch.Start()
        End Sub

        Public Overrides Function ToString() As String
            Return Watch.ElapsedMilliseconds.ToString() & " ms"
        End Function
    End Class

End Namespace
