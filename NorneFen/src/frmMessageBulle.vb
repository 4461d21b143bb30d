' Shows an always-on-top, rounded, semi-transparent bubble whose text is set through SetInfos.
' BackGround_Move, GoAway and GoUp only store targets and flags. Timer1_Tick does the work on each
' tick: it steps the position toward DestinationX/DestinationY and fades iOpac by 10 through
' SetOpacite. Nothing moves or fades until Load has enabled the timer. A finished fade-out closes
' the form, and FormClosed then clears AlreadyLoaded.
Imports System.Threading.Thread
Imports System.Runtime.InteropServices

Public Class frmMessageBulle

    Public AlreadyLoaded As Boolean = False
    Public OpaciteNominale As Integer = 230
    ''' <summary>
    ''' Field initializers run in declaration order, so this starts at 230; later changes to
    ''' OpaciteNominale do not carry over to it.
    ''' </summary>
    Dim iOpac As Integer = OpaciteNominale
    Dim Sens As Integer = 3

    Dim DoMove As Boolean = False
    Dim DestinationX As Integer
    Dim DestinationY As Integer
    Dim MoveStep As Integer
    ''' <summary>
    ''' Gap in pixels beyond which the step grows in proportion to the distance (see Timer1_Tick).
    ''' </summary>
    Const SpeedZone As Integer = 30
    Public Const DefaultSpeed As Integer = 3
    Public Const MaxSpeed As Integer = 20

    Dim GoingAway As Boolean = False
    Dim GoingUp As Boolean = False

    Public Sub SetOpacite(ByVal pVal As Integer)

        ' Draw BackGround
        Dim exstyle As Integer = User32Wrappers.GetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle)
        ' The style bits are ORed in again on every call, which changes nothing after the first
        ' call; they are set before the alpha is applied.
        exstyle = exstyle Or &H80000 Or &H20
        User32Wrappers.SetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle, exstyle)
        User32Wrappers.SetLayeredWindowAttributes(Me.Handle, 0, pVal, User32Wrappers.LWA.Alpha)
        ' iOpac keeps the last applied value so the fades in Timer1_Tick step from it.
        iOpac = pVal
    End Sub


    Private Sub frmMessageBulle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        AlreadyLoaded = False
    End Sub

    Public Sub frmMessageBulle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Load is Public and can be called directly; the flag makes any second call do nothing
        ' until FormClosed resets it.
        If AlreadyLoaded Then Exit Sub


        SetOpacite(OpaciteNominale)

        TopMost = True

        ' Draw here Corner
        Dim rgn As Long = GDI32Wrappers.CreateRoundRectRgn(0, 0, Width, Height, 25, 25)
        ' The region uses the size at load time with 25-pixel corner ellipses, so a later resize
        ' keeps the old outline.
        Dim rgnSet As Integer = User32Wrappers.SetWindowRgn(Me.Handle, rgn, True)

        ' Clean only if the window did not take the region; once set, the system owns it
        If rgnSet = 0 Then GDI32Wrappers.DeleteObject(rgn)

        ' Active Tick
        Timer1.Enabled = True

        AlreadyLoaded = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        If DoMove Then
            Dim DiffX As Integer = Math.Abs(Left - DestinationX)
            Dim DiffY As Integer = Math.Abs(Top - DestinationY)

            ' Each axis gets its own step. Beyond SpeedZone the step is MoveStep times
            ' distance/30, capped at MaxSpeed, and the Double is rounded on assignment. With
            ' MoveStep 3, a 90-pixel gap gives 9, 45 gives 4.5 rounded to 4, and 300 gives 20.
            ' Within 30 pixels the plain MoveStep is used.
            Dim MStepX As Integer = MoveStep
            Dim MStepY As Integer = MoveStep

            ' Adapt depend to distance
            If DiffX > SpeedZone Then MStepX = Math.Min(MStepX * (DiffX / SpeedZone), MaxSpeed)
            If DiffY > SpeedZone Then MStepY = Math.Min(MStepY * (DiffY / SpeedZone), MaxSpeed)

            If (Left < DestinationX) Then
                ' When the gap is one step or less the form snaps to the target instead of
                ' overshooting; after the snap the opposite test below is false, so only one
                ' branch acts per axis.
                If Left < DestinationX - MStepX Then
                    Left += MStepX
                Else
                    Left = DestinationX
                End If
            End If
            If (Left > DestinationX) Then
                If Left > DestinationX + MStepX Then
                    Left -= MStepX
                Else
                    Left = DestinationX
                End If
            End If

            If Top < DestinationY Then
                If Top < DestinationY - MStepY Then
                    Top += MStepY
                Else
                    Top = DestinationY
                End If
            End If
            If (Top > DestinationY) Then
                If Top > DestinationY + MStepY Then
                    Top -= MStepY
                Else
                    Top = DestinationY
                End If
            End If

            ' The move ends only when both axes have reached their targets.
            If (Left = DestinationX) And (Top = DestinationY) Then
                DoMove = False
            End If
        End If

        If GoingAway Then
            ' Starting at 230, 23 ticks bring iOpac to 0 and close the form; the 22 ticks before
            ' that apply 220 down to 10.
            iOpac -= 10
            If iOpac <= 0 Then
                Close()
            Else
                SetOpacite(iOpac)
            End If
        End If

        If GoingUp Then
            iOpac += 10
            ' Clamped so the fade-in ends exactly at OpaciteNominale: from 225 the next tick gives
            ' 235, which is set back to 230.
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If
            SetOpacite(iOpac)
        End If
    End Sub

    Public Sub SetInfos(ByRef pStr As String)
        Infos.Text = pStr
        ' Refresh plus DoEvents let the new text paint at once, even when the caller keeps the UI
        ' thread busy.
        Me.Refresh()
        Application.DoEvents()
    End Sub

    Public Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = DefaultSpeed)
        ' Only the target is stored and the timer ticks perform the move; calling again retargets
        ' a move already under way.
        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True
    End Sub

    Public Sub GoAway()
        ' Each fade clears the other flag, so a later call reverses a running fade instead of both
        ' applying in the same tick.
        GoingUp = False
        GoingAway = True
    End Sub

    Public Sub GoUp()
        GoingAway = False
        GoingUp = True
    End Sub

End Class
