' Shows a top-most, rounded, semi-transparent message bubble that can slide to a target point and
' fade in or out. BackGround_Move, GoAway and GoUp only set targets and flags. Timer1_Tick reads
' those flags on every tick to move the window and change its alpha. Load applies the opacity and
' shape once per open; AlreadyLoaded is reset when the form closes so a new open applies them
' again.
Option Explicit On 
Imports System.Windows.Forms

Public Class frmMessageBulle

    Public AlreadyLoaded As Boolean = False
    Public OpaciteNominale As Integer = 230
    ''' <summary>
    ''' Current alpha as passed to SetLayeredWindowAttributes; the fades step it by 10 per tick.
    ''' </summary>
    Private iOpac As Integer = 230
    Private Sens As Integer = 3
    Private DoMove As Boolean = False
    Private DestinationX, DestinationY As Integer
    Private MoveStep As Integer

    ''' <summary>
    ''' Distance in pixels beyond which the per-tick step grows with the remaining distance.
    ''' </summary>
    Const SpeedZone As Integer = 30
    Public Const DefaultSpeed As Integer = 3
    Public Const MaxSpeed As Integer = 20

    Private GoingAway As Boolean = False
    Private GoingUp As Boolean = False

    Public Sub SetOpacite(ByVal pVal As Integer)
        ' Alpha only takes effect on a layered window, so the extended style is updated before the
        ' alpha is set.
        Dim i As Integer = User32Wrappers.GetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle)
        i = i Or User32Wrappers.WS_EX.Layered Or User32Wrappers.WS_EX.Transparent
        User32Wrappers.SetWindowLong(Me.Handle, User32Wrappers.GWL.ExStyle, i)
        User32Wrappers.SetLayeredWindowAttributes(Me.Handle, 0, pVal, User32Wrappers.LWA.Alpha)
        iOpac = pVal
    End Sub

    Private Sub frmMessageBulle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        AlreadyLoaded = False
    End Sub

    Public Sub frmMessageBulle_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If (Not AlreadyLoaded) Then
            SetOpacite(OpaciteNominale)
            Me.TopMost = True
            Dim r As Long = GDI32Wrappers.CreateRoundRectRgn(0, 0, Me.Width, Me.Height, 25, 25)
            ' On success the window keeps the region handle, so it is deleted here only when
            ' SetWindowRgn returns 0.
            If User32Wrappers.SetWindowRgn(Me.Handle, New IntPtr(r), True) = 0 Then
                GDI32Wrappers.DeleteObject(New IntPtr(r))
            End If
            Me.Timer1.Enabled = True
            AlreadyLoaded = True
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If DoMove Then
            Dim DestX, DestY, CurrentStepX, CurrentStepY As Integer
            DestX = Math.Abs(Me.Left - DestinationX)
            DestY = Math.Abs(Me.Top - DestinationY)
            CurrentStepX = MoveStep
            CurrentStepY = MoveStep
            ' With MoveStep 3, a remaining distance of 90 gives 3*(90/30)=9 pixels; a distance of
            ' 300 gives 30, capped at MaxSpeed 20. Within 30 pixels the step stays at MoveStep.
            If DestX > SpeedZone Then CurrentStepX = Math.Min(CurrentStepX * (DestX / SpeedZone), MaxSpeed)
            If DestY > SpeedZone Then CurrentStepY = Math.Min(CurrentStepY * (DestY / SpeedZone), MaxSpeed)
            If Me.Left < DestinationX Then
                If Me.Left < DestinationX + CurrentStepX Then
                    Me.Left += CurrentStepX
                Else
                    Me.Left = DestinationX
                End If
            End If
            If Me.Left > DestinationX Then
                If Me.Left > DestinationX + CurrentStepX Then
                    Me.Left -= CurrentStepX
                Else
                    Me.Left = DestinationX
                End If
            End If

            If Me.Top < DestinationY Then
                If Me.Top < DestinationY + CurrentStepY Then
                    Me.Top += CurrentStepY
                Else
                    Me.Top = DestinationY
                End If
            End If
            If Me.Top > DestinationY Then
                If Me.Top > DestinationY + CurrentStepY Then
                    Me.Top -= CurrentStepY
                Else
                    Me.Top = DestinationY
                End If
            End If

            ' Movement stops only when both coordinates sit exactly on the destination.
            If Me.Left = DestinationX And Me.Top = DestinationY Then
                DoMove = False
            End If
        End If

        If GoingAway Then
            ' From 230 the fade-out takes 23 ticks before the form closes.
            iOpac -= 10
            If iOpac <= 0 Then
                Me.Close()
            Else
                SetOpacite(iOpac)
            End If
        End If
        If GoingUp Then
            iOpac += 10
            ' Fade-in is clamped to OpaciteNominale and then stops on its own.
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If
            SetOpacite(iOpac)
        End If
    End Sub

    Public Sub SetInfos(ByRef pStr As String)
        Me.Infos.Text = pStr
        ' Refresh and DoEvents repaint the new text at once, even when the caller keeps the UI
        ' thread busy.
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub


    ''' <summary>
    ''' Only records the target; the timer then moves the window there over later ticks.
    ''' </summary>
    Public Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = DefaultSpeed)
        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True
    End Sub

    Public Sub GoAway()
        ' Each fade method clears the other flag, so the two fades never run in opposite
        ' directions on the same tick.
        GoingUp = False
        GoingAway = True
    End Sub

    Public Sub GoUp()
        GoingAway = False
        GoingUp = True
    End Sub
End Class
