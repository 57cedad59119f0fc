' Shows a borderless, rounded, semi-transparent bubble window that can glide to a target point and
' fade in or out, all driven by a single timer. Callers set a target with BackGround_Move or start
' a fade with GoUp or GoAway, and these only set flags. Timer1_Tick then applies one movement step
' and one opacity step per tick. SetOpacite is the single place that changes the alpha, and it
' records the value in iOpac so that later fades continue from the current level.
Imports System.Windows.Forms
Imports IXVINOR_ClassLib

Public Class frmMessageBulle

    Public AlreadyLoaded As Boolean = False
    Public OpaciteNominale As Integer = 230 '(0..255)
    Private iOpac As Integer = 230 '(0..255)
    ''' <summary>
    ''' Assigned here but not read anywhere in this class.
    ''' </summary>
    Private Sens As Integer = 3            'Sens du fondu

    Private DoMove As Boolean = False
    Private DestinationX As Integer
    Private DestinationY As Integer
    Private MoveStep As Integer

    ''' <summary>
    ''' Distance in pixels beyond which the move step grows with the remaining distance.
    ''' </summary>
    Private Const SpeedZone = 30
    Public Const DefaultSpeed = 3
    Public Const MaxSpeed = 20

    Private GoingAway As Boolean = False
    Private GoingUp As Boolean = False


    ''' <summary>
    ''' Layered style is required before SetLayeredWindowAttributes can apply an alpha, and
    ''' TRANSPARENT lets mouse input pass through the bubble. pVal is the alpha in the 0..255 range.
    ''' </summary>
    Public Sub SetOpacite(ByVal pVal As Integer)

        Dim iStyle As Integer
        'Lecture du style en cours (ajout du besoin de la couche transparente)
        iStyle = Objets.User32Wrappers.GetWindowLong(Me.Handle, Objets.User32Wrappers.GWL.ExStyle)
        iStyle = iStyle Or Objets.User32Wrappers.WS_EX.LAYERED Or Objets.User32Wrappers.WS_EX.TRANSPARENT
        'Mise à jour du style
        Objets.User32Wrappers.SetWindowLong(Me.Handle, Objets.User32Wrappers.GWL.ExStyle, iStyle)
        'Modification de l'opacité
        Objets.User32Wrappers.SetLayeredWindowAttributes(Me.Handle, 0, pVal, Objets.User32Wrappers.LWA.Alpha)
        iOpac = pVal

    End Sub

    Private Sub frmMessageBulle_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        AlreadyLoaded = False
    End Sub

    ''' <summary>
    ''' The AlreadyLoaded guard makes a second Load run do nothing until FormClosed clears the flag.
    ''' This keeps the timer from being restarted and the region from being rebuilt.
    ''' </summary>
    Public Sub frmMessageBulle_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        If AlreadyLoaded = False Then

            SetOpacite(OpaciteNominale)
            Me.TopMost = True

            Dim Hrg As Long
            'Mise en place de contours arrondis
            Hrg = Objets.GDI32Wrappers.CreateRoundRectRgn(0, 0, Me.Width, Me.Height, 25, 25)
            ' Once set, the region belongs to the window, so it is deleted only when it was not set.
            If Objets.User32Wrappers.SetWindowRgn(Me.Handle, Hrg, True) = 0 Then Call Objets.GDI32Wrappers.DeleteObject(Hrg)

            ' Starts the tick loop that carries out every move and fade requested later.
            Timer1.Enabled = True
            AlreadyLoaded = True

        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim Xdist As Integer
        Dim Ydist As Integer
        Dim XStep As Integer
        Dim YStep As Integer


        'Deplacement de l'objet
        If DoMove Then
            'Est-on encore à plus de "SpeedZone" pixels du point de destination ?
            Xdist = Math.Abs(Me.Left - DestinationX)
            Ydist = Math.Abs(Me.Top - DestinationY)

            XStep = MoveStep
            YStep = MoveStep

            ' Example: MoveStep 3 and Xdist 90 gives 3*(90/30)=9 pixels; Xdist 300 gives 30, which
            ' is capped to MaxSpeed 20.
            If Xdist > SpeedZone Then
                XStep = System.Math.Min(XStep * (Xdist / SpeedZone), MaxSpeed)   'Accélérons donc !
            End If

            If Ydist > SpeedZone Then
                YStep = System.Math.Min(YStep * (Ydist / SpeedZone), MaxSpeed)
            End If

            'Mouvement
            If Me.Left < DestinationX Then
                If Me.Left < (DestinationX + XStep) Then
                    Me.Left += XStep
                Else
                    Me.Left = DestinationX
                End If
            End If
            If Me.Left > DestinationX Then
                If Me.Left > (DestinationX + XStep) Then
                    Me.Left -= XStep
                Else
                    Me.Left = DestinationX
                End If
            End If
            If Me.Top < DestinationY Then
                If Me.Top < (DestinationY + YStep) Then
                    Me.Top += YStep
                Else
                    Me.Top = DestinationY
                End If
            End If
            If Me.Top > DestinationY Then
                If Me.Top > (DestinationY + YStep) Then
                    Me.Top -= YStep
                Else
                    Me.Top = DestinationY
                End If
            End If

            'Arrivés ?
            If Me.Left = DestinationX And Me.Top = DestinationY Then
                DoMove = False
            End If

        End If

        'Départ en fondu sortant -----------------------------------------------------
        If GoingAway Then
            ' From the nominal 230, the bubble closes after 23 ticks of 10 each.
            iOpac -= 10
            If iOpac <= 0 Then
                Me.Close()
            Else
                SetOpacite(iOpac)
            End If
        End If

        'Entrée en fondu entrant ----------------------------------------------------
        If GoingUp Then
            iOpac += 10
            ' Caps the fade-in at OpaciteNominale and stops it there.
            If iOpac > OpaciteNominale Then
                iOpac = OpaciteNominale
                GoingUp = False
            End If
            SetOpacite(iOpac)
        End If

    End Sub

    ''' <summary>
    ''' Refresh plus DoEvents repaint the label at once, even when the caller keeps the UI thread
    ''' busy right after.
    ''' </summary>
    Public Sub SetInfos(ByRef pStr As String)
        Infos.Text = pStr
        Me.Refresh()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Only records the target; the actual motion happens in Timer1_Tick.
    ''' </summary>
    Public Sub BackGround_Move(ByVal pNewX As Integer, ByVal pNewY As Integer, Optional ByVal pStep As Integer = DefaultSpeed)
        DestinationX = pNewX
        DestinationY = pNewY
        MoveStep = pStep
        DoMove = True
    End Sub

    ''' <summary>
    ''' The two fade flags are set as a pair so that only one fade direction is active at a time.
    ''' </summary>
    Public Sub GoAway()
        GoingUp = False
        GoingAway = True
    End Sub
    Public Sub GoUp()
        GoingAway = False
        GoingUp = True
    End Sub

End Class
