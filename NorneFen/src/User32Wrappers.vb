Imports System.Runtime.InteropServices

''' <summary>
''' user32.dll calls for the layered, rounded message window, beside GDI32Wrappers.
''' </summary>
Public Class User32Wrappers

    ''' <summary>
    ''' Index for GetWindowLong and SetWindowLong: -20 selects the window's extended style instead
    ''' of an offset into its extra memory.
    ''' </summary>
    Public Enum GWL As Integer
        ExStyle = -20
    End Enum

    ''' <summary>
    ''' Flags for SetLayeredWindowAttributes: ColorKey makes pixels of the crKey colour transparent,
    ''' Alpha applies the alpha byte to the whole window; both can be combined with Or.
    ''' </summary>
    Public Enum LWA As Integer
        ColorKey = 1
        Alpha = 2
    End Enum

    <DllImport("user32.dll", EntryPoint:="GetWindowLong")>
    Public Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Public Shared Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As GWL, ByVal dwNewLong As Integer) As Integer
    End Function

    ''' <summary>
    ''' crKey is a COLORREF packed into an Integer, and alpha runs from 0 (invisible) to 255
    ''' (opaque).
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetLayeredWindowAttributes")>
    Public Shared Function SetLayeredWindowAttributes(ByVal hWnd As IntPtr, ByVal crKey As Integer, ByVal alpha As Byte, ByVal dwFlags As LWA) As Boolean
    End Function

    ''' <summary>
    ''' Once the call succeeds, the system owns the region handle, so the caller must not delete it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowRgn")>
    Public Shared Function SetWindowRgn(ByVal hWnd As IntPtr, ByVal hRgn As IntPtr, ByVal bRedraw As Boolean) As Integer
    End Function

End Class
