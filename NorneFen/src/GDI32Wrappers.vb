' Declares P/Invoke entry points into gdi32.dll for building rectangular and rounded-rectangle
' regions, combining them, selecting GDI objects into a device context and freeing them. Region
' handles come back as Integer, while DeleteObject takes an IntPtr, so a caller must convert a
' handle before freeing it.
Imports System.Runtime.InteropServices

Public Class GDI32Wrappers

    ''' <summary>
    ''' Combine modes passed as nCombineMode to CombineRgn.
    ''' </summary>
    Public Const RGN_AND As Integer = 1
    Public Const RGN_COPY As Integer = 5
    Public Const RGN_OR As Integer = 2
    Public Const RGN_XOR As Integer = 3
    Public Const RGN_DIFF As Integer = 4

    <DllImport("gdi32.dll")> _
    Shared Function CreateRectRgn(ByVal X1 As Integer, ByVal Y1 As Integer, _
    ByVal X2 As Integer, ByVal Y2 As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")> _
    Shared Function CreateRoundRectRgn(ByVal X1 As Integer, ByVal Y1 As Integer, _
    ByVal X2 As Integer, ByVal Y2 As Integer, ByVal EllipseWidth As Integer, ByVal EllipseHeight As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")> _
    Shared Function SelectObject(ByVal hdc As Integer, ByVal hObject As Integer) As Integer
    End Function

    <DllImport("gdi32.dll")> _
    Shared Function DeleteObject(ByVal hObject As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")> _
    Shared Function CombineRgn(ByVal hDestRgn As Integer, ByVal hSrcRgn1 As Integer, ByVal hSrcRgn2 As Integer, ByVal nCombineMode As Integer) As Integer
    End Function

End Class
