' Draws a round button in its own Paint handler: a diagonal gradient inside an ellipse, a border
' over a one-pixel-offset shadow, an optional centered image, and, while hovered, a translucent
' overlay whose alpha pulses up and down. Mouse handlers set the hover and pressed flags and
' invalidate; the animation timer repaints only while hovered, and each repaint steps the pulse.
' Pressing shifts the fill, overlay, image and border by one pixel while the shadow stays put. The
' gradient brush and ellipse paths are cached; Resize and the back-color setters dispose them, and
' the next Paint rebuilds them from the current size and colors.
Imports System.Drawing.Drawing2D

Public Class ctrlFlatButton

    Enum AnimateDirection_ENUM
        Up
        Down
    End Enum

    Private BorderPen As New Pen(Color.DarkGray, 2)
    Private BorderPenShadow As New Pen(Color.Black, 2)
    Private HLBorderPen As New Pen(Color.SkyBlue, 2)
    ''' <summary>
    ''' The alpha of this brush is the pulse state; MouseEnter resets it and each hovered Paint
    ''' moves it by 2.
    ''' </summary>
    Private HighlightFXBrush As New SolidBrush(Color.FromArgb(50, Color.SkyBlue))
    Private HighlightRect As New Rectangle
    ''' <summary>
    ''' The alpha moves up by 2 until it passes 100, then down until it drops below 20; starting at
    ''' 20 it climbs to 102, turns, and falls to 18 before climbing again.
    ''' </summary>
    Private Const MinAlpha As Integer = 20
    Private Const MaxAlpha As Integer = 100

    Private pvBackColor1 As Color = Color.White
    Private pvBackColor2 As Color = Color.WhiteSmoke
    Private backBrush As LinearGradientBrush
    Private borderPath As GraphicsPath
    ''' <summary>
    ''' A copy of borderPath shifted one pixel right and down; it is created and disposed together
    ''' with borderPath.
    ''' </summary>
    Private borderShadowPath As GraphicsPath

    Private imageAddX As Integer
    Private imageAddY As Integer

    Private MouseDownActive As Boolean
    Private MouseOver As Boolean
    ''' <summary>
    ''' Defaults to Up, the first enum value; it keeps its last value between hovers.
    ''' </summary>
    Private AnimateDirection As AnimateDirection_ENUM

    Private wImage As Bitmap

    Public Event Clicked(ByVal Sender As Object)

    Public Property ImageX() As Integer
        Get
            Return imageAddX
        End Get
        Set(ByVal value As Integer)
            imageAddX = value
            Invalidate()
        End Set
    End Property

    Public Property ImageY() As Integer
        Get
            Return imageAddY
        End Get
        Set(ByVal value As Integer)
            imageAddY = value
            Invalidate()
        End Set
    End Property

    Public Property Image() As Bitmap
        Get
            Return wImage
        End Get
        Set(ByVal value As Bitmap)
            wImage = value
            Invalidate()
        End Set
    End Property

    Public Property BorderWidth() As Integer
        Get
            Return CInt(BorderPen.Width)
        End Get
        Set(ByVal value As Integer)
            ' All three pens get the same width, and the getter reads it back from BorderPen.
            HLBorderPen.Width = value
            BorderPen.Width = value
            BorderPenShadow.Width = value
            Invalidate()
        End Set
    End Property

    Public Property HighlightBorderColor() As Color
        Get
            Return HLBorderPen.Color
        End Get
        Set(ByVal value As Color)
            ' There is no Invalidate here, so the new color appears at the next repaint, which
            ' happens while the mouse is over the button.
            HLBorderPen.Color = value
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return BorderPen.Color
        End Get
        Set(ByVal value As Color)
            BorderPen.Color = value

            ' Each channel is darkened by 40 and clamped at 0, with alpha 230; DarkGray
            ' (169,169,169) gives a shadow of (129,129,129).
            BorderPenShadow.Color = Color.FromArgb(230, _
                                                   UTIL_FixBound(value.R - 40, 0, 255), _
                                                   UTIL_FixBound(value.G - 40, 0, 255), _
                                                   UTIL_FixBound(value.B - 40, 0, 255))

            Invalidate()
        End Set
    End Property

    Public Property BackColor1() As Color
        Get
            Return pvBackColor1
        End Get
        Set(ByVal value As Color)
            pvBackColor1 = value
            ' Clearing the brush makes Paint build a new gradient with both current colors.
            If backBrush IsNot Nothing Then backBrush.Dispose()
            backBrush = Nothing
            Invalidate()
        End Set
    End Property

    Public Property BackColor2() As Color
        Get
            Return pvBackColor2
        End Get
        Set(ByVal value As Color)
            pvBackColor2 = value
            If backBrush IsNot Nothing Then backBrush.Dispose()
            backBrush = Nothing
            Invalidate()
        End Set
    End Property

    Private Sub ctrlFlatButton_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        With HighlightFXBrush
            ' Keeps the RGB and restarts the pulse at its faint end; no Invalidate here, since the
            ' timer repaints once MouseOver is set.
            .Color = Color.FromArgb(MinAlpha, .Color)
        End With

        MouseOver = True
    End Sub

    Private Sub ctrlFlatButton_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
        MouseOver = False
        Invalidate()
    End Sub

    Private Sub ctrlFlatButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        ' Only the left button sets the pressed look; any other button clears it.
        MouseDownActive = False

        If e.Button = Windows.Forms.MouseButtons.Left Then
            MouseDownActive = True
            Invalidate()
        End If
    End Sub

    Private Sub ctrlFlatButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        MouseDownActive = False
        Invalidate()

        ' Clicked is raised for a release inside the client area whichever button was used and
        ' whether or not the press began here.
        If ClientRectangle.Contains(e.X, e.Y) Then
            RaiseEvent Clicked(Me)
        End If
    End Sub

    Private Sub ctrlFlatButton_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        If backBrush Is Nothing Then
            backBrush = New LinearGradientBrush(ClientRectangle, pvBackColor1, pvBackColor2, LinearGradientMode.ForwardDiagonal)
        End If

        If borderPath Is Nothing Then
            borderPath = New GraphicsPath
            ' The inset of 2 and size minus 5 leave room for the 2-pixel pen and the one-pixel
            ' shadow shift: a 40x40 control gets an ellipse at (2,2) of 35x35, and a shadow
            ' reaching 38.
            borderPath.AddEllipse(2, 2, ClientRectangle.Width - 5, ClientRectangle.Height - 5)
            Dim m As Matrix = New Matrix(1, 0, 0, 1, 1, 1)
            borderShadowPath = CType(borderPath.Clone, GraphicsPath)
            borderShadowPath.Transform(m)
        End If

        With e.Graphics

            ' While pressed, the fill, overlay and image are drawn through a (1,1) translation
            ' that is undone before the shadow, so only the shadow stays in place.
            If MouseDownActive Then
                .TranslateTransform(1, 1)
                .FillPath(Brushes.LightCyan, borderPath)
            Else
                .FillPath(backBrush, borderPath)
            End If

            If MouseOver Then
                ' background fx
                With HighlightFXBrush

                    If .Color.A > MaxAlpha Then
                        AnimateDirection = AnimateDirection_ENUM.Down
                    ElseIf .Color.A < MinAlpha Then
                        AnimateDirection = AnimateDirection_ENUM.Up
                    End If

                    Select Case AnimateDirection
                        Case AnimateDirection_ENUM.Down
                            .Color = Color.FromArgb(.Color.A - 2, .Color)
                        Case AnimateDirection_ENUM.Up
                            .Color = Color.FromArgb(.Color.A + 2, .Color)
                    End Select

                End With

                .FillEllipse(HighlightFXBrush, HighlightRect)
            End If

            If wImage IsNot Nothing Then
                ' draw the image
                Dim wRect As Rectangle = ClientRectangle
                ' The / operator divides as Double and the result is rounded to Integer: a 40-wide
                ' control with a 16-wide image gives 20 - 8 = 12.
                Dim centerX As Integer = wRect.Width / 2 - wImage.Width / 2
                Dim centerY As Integer = wRect.Height / 2 - wImage.Height / 2

                .DrawImage(wImage, centerX + imageAddX, centerY + imageAddY, wImage.Width, wImage.Height)
            End If

            If MouseDownActive Then .ResetTransform()

            .DrawPath(BorderPenShadow, borderShadowPath)

            If MouseDownActive Then
                ' The border is shifted again, so a pressed border moves onto the spot of its
                ' shadow.
                .TranslateTransform(1, 1)
            End If

            If MouseOver Then
                .DrawPath(HLBorderPen, borderPath)
            Else
                .DrawPath(BorderPen, borderPath)
            End If

            If MouseDownActive Then .ResetTransform()

        End With
    End Sub

    Private Sub ctrlFlatButton_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' The shadow path is always created along with borderPath, so it is disposed under the
        ' same check.
        If borderPath IsNot Nothing Then borderPath.Dispose() : borderShadowPath.Dispose()
        If backBrush IsNot Nothing Then backBrush.Dispose()
        borderPath = Nothing
        backBrush = Nothing

        ' The overlay rectangle matches the ellipse bounds, (2,2) with width and height reduced by
        ' 5.
        HighlightRect = ClientRectangle
        HighlightRect.X = 2 : HighlightRect.Y = 2
        HighlightRect.Width -= 5
        HighlightRect.Height -= 5
    End Sub

    Public Sub New()

        InitializeComponent()
        ' Assigning the property to itself runs the setter, which derives the shadow pen color
        ' from the initial border color.
        BorderColor = BorderColor
    End Sub

    Private Sub tmrAnimation_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrAnimation.Tick
        ' Each tick repaints only while hovered, and every repaint steps the alpha by 2.
        If MouseOver Then Invalidate()
    End Sub

    ''' <summary>
    ''' Clamps Value into MinValue..MaxValue: 30 - 40 = -10 becomes 0, and a value above 255 becomes
    ''' 255.
    ''' </summary>
    Private Function UTIL_FixBound(ByVal Value As Integer, ByVal MinValue As Integer, ByVal MaxValue As Integer) As Integer
        Dim rVal As Integer = Value

        If rVal < MinValue Then rVal = MinValue
        If rVal > MaxValue Then rVal = MaxValue

        Return rVal
    End Function
End Class
