Imports System.Drawing.Drawing2D
Imports quameVik.CoreFoundation
Imports quameVik.CoreReses

Namespace Global.quameVik.Components

    Public Enum ImageState
        Normal
        Hover
        Down
        MouseDown
        Selected
    End Enum

    Public Enum tbIconPlaceText
        LeftCenter
        BottomCenter
    End Enum

    Friend Module tbPaint
        ''' <summary>
        ''' Centres text both ways on a single line inside the given rectangle. Buttons and progress
        ''' bars use it for their text.
        ''' </summary>
        Friend Const CenterText As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine

        ''' <summary>
        ''' Draws img over rect, its borders ("left,top,right,bottom" in split) kept and its middle stretched.
        ''' </summary>
        Friend Sub DrawSplit(ByVal g As Graphics, ByVal img As Image, ByVal rect As Rectangle, ByVal strSplit As String)
            ' With no image nothing is drawn, so the control shows only its base painting.
            If img Is Nothing Then Return
            Dim border() As Integer = {0, 0, 0, 0}
            ' Appending "" lets a Nothing split into one empty part. Missing or unparsable parts
            ' leave 0, so "5,6" gives borders 5,6,0,0, and any parts after the fourth are ignored.
            Dim parts() As String = (strSplit & "").Split(","c)
            For i As Integer = 0 To Math.Min(3, parts.Length - 1)
                Integer.TryParse(parts(i), border(i))
            Next
            ' Four cut positions per axis make a 3×3 grid. For a 40-pixel-wide image with split
            ' "10,0,10,0", sx is 0,10,30,40. Drawn into a rectangle from 0 to 100, dx is
            ' 0,10,90,100, so the middle 20 source pixels stretch over 80.
            Dim sx() As Integer = {0, border(0), img.Width - border(2), img.Width}
            Dim sy() As Integer = {0, border(1), img.Height - border(3), img.Height}
            Dim dx() As Integer = {rect.Left, rect.Left + border(0), rect.Right - border(2), rect.Right}
            Dim dy() As Integer = {rect.Top, rect.Top + border(1), rect.Bottom - border(3), rect.Bottom}
            ' Tiled with flips, each slice covers all of its part; the clip keeps it there, as Mono's GDI+ draws past it.
            Using attributes As New Imaging.ImageAttributes()
                attributes.SetWrapMode(WrapMode.TileFlipXY)
                For c As Integer = 0 To 2
                    For r As Integer = 0 To 2
                        ' Cells with no width or height are skipped. If the rectangle is narrower
                        ' than the left and right borders together, dx(2) falls below dx(1) and
                        ' the middle column is dropped.
                        If sx(c + 1) > sx(c) AndAlso sy(r + 1) > sy(r) AndAlso dx(c + 1) > dx(c) AndAlso dy(r + 1) > dy(r) Then
                            Dim part As Rectangle = Rectangle.FromLTRB(dx(c), dy(r), dx(c + 1), dy(r + 1))
                            ' Saving and restoring the state keeps this clip from limiting
                            ' whatever is drawn afterwards, such as the title or button text.
                            Dim state As GraphicsState = g.Save()
                            g.SetClip(part, CombineMode.Intersect)
                            g.DrawImage(img, part, sx(c), sy(r), sx(c + 1) - sx(c), sy(r + 1) - sy(r), GraphicsUnit.Pixel, attributes)
                            g.Restore(state)
                        End If
                    Next
                Next
            End Using
        End Sub
    End Module

    ''' <summary>
    ''' A borderless form that draws its own background and title. Its child buttons named
    ''' btn_close and btn_minimize close and minimize it.
    ''' </summary>
    Public Class tbBaseGuiForm
        Inherits Form

        ''' <summary>
        ''' Corner radius in pixels. Zero or less leaves the form rectangular.
        ''' </summary>
        Private mFilletRadius As Integer

        Public Property tbGuiBackground As Image
        ''' <summary>
        ''' The default "0,0,0,0" stretches the whole background image with no fixed borders.
        ''' </summary>
        Public Property tbSplit As String = "0,0,0,0"
        Public Property tbShowTitleOnForm As Boolean
        Public Property tbShowWatermark As Boolean
        Public Property tbTitleBackColor As Color = Color.Transparent
        Public Property tbTitleForeColor As Color = Color.Black
        Public Property Language As LanguageInterface
        Public Property AutoSetFont As Boolean = True

        Public Sub New()
            ' Without the system frame, the form paints its own title and relies on its btn_close
            ' and btn_minimize children for those actions.
            Me.FormBorderStyle = FormBorderStyle.None
            Me.StartPosition = FormStartPosition.CenterScreen
            ' Double buffering avoids flicker when the whole background is repainted.
            Me.DoubleBuffered = True
        End Sub

        Public Property FilletRadius As Integer
            Get
                Return mFilletRadius
            End Get
            Set(ByVal value As Integer)
                mFilletRadius = value
                ' The setter reshapes the window at once instead of waiting for the next resize.
                Me.SetFillet()
            End Set
        End Property

        ''' <summary>
        ''' Called once from OnLoad, after the close and minimize buttons are wired and before the
        ''' Load event is raised, so subclasses can set texts and images before Load handlers run.
        ''' </summary>
        Protected Overridable Sub SetInterface()
        End Sub

        ''' <summary>
        ''' The flag arrives holding the current cancel state, and setting it to True keeps the form
        ''' open.
        ''' </summary>
        Protected Overridable Sub BeforeFormClose(ByRef pblnCancelClose As Boolean)
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            ' The search is recursive, so buttons nested in panels are wired too, and every
            ' control with that name gets the handler.
            For Each ctl As Control In Me.Controls.Find("btn_close", True)
                AddHandler ctl.Click, Sub() Me.Close()
            Next
            For Each ctl As Control In Me.Controls.Find("btn_minimize", True)
                AddHandler ctl.Click, Sub() Me.WindowState = FormWindowState.Minimized
            Next
            Me.SetInterface()
            MyBase.OnLoad(e)
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
            ' The current Cancel value is passed in so an earlier cancel stands unless the hook
            ' clears it. The base call comes after, so FormClosing handlers see the hook's
            ' decision.
            Dim blnCancel As Boolean = e.Cancel
            Me.BeforeFormClose(blnCancel)
            e.Cancel = blnCancel
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            ' The corner arcs depend on Width and Height, so the region is rebuilt on every
            ' resize.
            MyBase.OnSizeChanged(e)
            Me.SetFillet()
        End Sub

        Private Sub SetFillet()
            ' A radius too large for the size leaves the form rectangular. For example, radius 10
            ' needs both width and height above 20.
            If mFilletRadius <= 0 OrElse Me.Width <= mFilletRadius * 2 OrElse Me.Height <= mFilletRadius * 2 Then
                Me.Region = Nothing
                Return
            End If
            ' d is the side of the square each corner arc is drawn in. The arcs sweep 90 degrees
            ' each, clockwise from the top-left, and CloseFigure joins them with straight edges.
            Dim d As Integer = mFilletRadius * 2
            Using path As New GraphicsPath()
                path.AddArc(0, 0, d, d, 180, 90)
                path.AddArc(Me.Width - d, 0, d, d, 270, 90)
                path.AddArc(Me.Width - d, Me.Height - d, d, d, 0, 90)
                path.AddArc(0, Me.Height - d, d, d, 90, 90)
                path.CloseFigure()
                Me.Region = New Region(path)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The background covers the whole client area, with tbSplit borders kept unstretched.
            DrawSplit(e.Graphics, Me.tbGuiBackground, Me.ClientRectangle, Me.tbSplit)
            If Me.tbShowTitleOnForm Then
                ' The title is drawn after the background, so it sits on top of it at a fixed
                ' offset of 10,8.
                TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Point(10, 8), Me.tbTitleForeColor)
            End If
        End Sub

        ''' <summary>
        ''' Fetches every skin bitmap of the form and its controls again from the skin in use.
        ''' </summary>
        Public Sub OverridSkin()
            ' Refresh swaps only bitmaps the skin handed out before, for the current skin's
            ' version, and returns other images unchanged. After Skin.GetSkin(True) clears its
            ' caches, this rebuilds the images from the new skin folder.
            Dim skin As Skin = Skin.Instance()
            Me.tbGuiBackground = skin.Refresh(Me.tbGuiBackground)
            OverridSkin(Me.Controls, skin)
            ' Passing True repaints child controls as well as the form.
            Me.Invalidate(True)
        End Sub

        Private Shared Sub OverridSkin(ByVal controls As Control.ControlCollection, ByVal skin As Skin)
            For Each ctl As Control In controls
                ' Only these three control kinds are refreshed. For tbButton only
                ' tbBackgroundImage is refreshed, so its icon and hover images stay as they were.
                If TypeOf ctl Is tbButton Then
                    Dim btn As tbButton = CType(ctl, tbButton)
                    btn.tbBackgroundImage = skin.Refresh(btn.tbBackgroundImage)
                ElseIf TypeOf ctl Is tbControlBar Then
                    Dim bar As tbControlBar = CType(ctl, tbControlBar)
                    bar.tbPlayImage = skin.Refresh(bar.tbPlayImage)
                    bar.tbDownloadImage = skin.Refresh(bar.tbDownloadImage)
                ElseIf TypeOf ctl Is PictureBox Then
                    Dim pic As PictureBox = CType(ctl, PictureBox)
                    pic.Image = skin.Refresh(pic.Image)
                End If
                ' Recurses into the children of every control, including the three kinds handled
                ' above.
                OverridSkin(ctl.Controls, skin)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A button drawn from tbBackgroundImage with tbText (its Text) in tbTextColor.
    ''' </summary>
    Public Class tbButton
        Inherits Control

        Private mAutoSizeEx As Boolean

        Public Property BindingForm As Form
        Public Property Selectable As Boolean
        Public Property tbAdriftIconWhenHover As Boolean
        Public Property tbAutoSize As Boolean
        Public Property tbBackgroundImage As Image
        Public Property tbBackgroundImageState As ImageState
        Public Property tbBadgeNumber As Integer
        Public Property tbBadgeNumberOffset As Point
        Public Property tbEndEllipsis As Boolean
        Public Property tbIconHoldPlace As Boolean
        Public Property tbIconImage As Image
        Public Property tbIconImageAlign As ContentAlignment
        Public Property tbIconImageState As ImageState
        Public Property tbIconMore As Boolean
        Public Property tbIconMouseDown As Image
        Public Property tbIconMouseHover As Image
        Public Property tbIconMouseLeave As Image
        Public Property tbIconPlaceText As tbIconPlaceText
        Public Property tbIconReadOnly As Image
        Public Property tbImageMouseDown As Image
        Public Property tbImageMouseHover As Image
        Public Property tbImageMouseLeave As Image
        Public Property tbReadOnly As Boolean
        Public Property tbReadOnlyText As Boolean
        Public Property tbShadow As Boolean
        Public Property tbShadowColor As Color
        Public Property tbShadowOffset As Point
        Public Property tbShowNew As Boolean
        Public Property tbShowToolTipOnButton As Boolean
        Public Property tbSplit As String = "0,0,0,0"
        Public Property tbTextAlign As ContentAlignment
        Public Property tbTextColor As Color = Color.Black
        Public Property tbTextColorDisable As Color
        Public Property tbTextColorDown As Color
        Public Property tbTextColorHover As Color
        Public Property tbTextMouseDownPlace As Integer
        Public Property tbToolTip As String
        Public Property tbToolTipColor As Color
        Public Property tbToolTipFont As Font
        Public Property tbToolTipTextAlign As ContentAlignment
        Public Property VisibleEx As Boolean

        Public Sub New()
            ' With UserPaint and AllPaintingInWmPaint, all drawing happens in OnPaint.
            ' SupportsTransparentBackColor allows a Transparent BackColor behind the skin image.
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        ''' <summary>
        ''' An alias of Text, so setting it raises TextChanged and the auto-fit below.
        ''' </summary>
        Public Property tbText As String
            Get
                Return Me.Text
            End Get
            Set(ByVal value As String)
                Me.Text = value
            End Set
        End Property

        ''' <summary>
        ''' When set, the width follows the text.
        ''' </summary>
        Public Property tbAutoSizeEx As Boolean
            Get
                Return mAutoSizeEx
            End Get
            Set(ByVal value As Boolean)
                mAutoSizeEx = value
                ' Turning the option on resizes the button at once.
                Me.AutoFit()
            End Set
        End Property

        Private Sub AutoFit()
            If mAutoSizeEx Then
                ' The width is the text width plus horizontal padding plus 16, but never less than
                ' MinimumSize.Width. Text 60 pixels wide with no padding gives 76, or 80 if
                ' MinimumSize.Width is 80. Height is left alone.
                Me.Width = Math.Max(Me.MinimumSize.Width, TextRenderer.MeasureText(Me.Text, Me.Font).Width + Me.Padding.Horizontal + 16)
            End If
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            ' Fits before invalidating, so the repaint uses the new width.
            Me.AutoFit()
            Me.Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The text is always drawn in tbTextColor, centred on one line, whatever the mouse
            ' state.
            DrawSplit(e.Graphics, Me.tbBackgroundImage, Me.ClientRectangle, Me.tbSplit)
            TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, Me.ClientRectangle, Me.tbTextColor, CenterText)
        End Sub
    End Class

    Public Class tbLabel
        Inherits Label

        Public Property tbAdriftWhenHover As Boolean
        Public Property tbAutoEllipsis As Boolean
        Public Property tbAutoSize As Boolean
        Public Property tbHideImage As Boolean
        Public Property tbIconImage As Image
        Public Property tbIconImageAlign As ContentAlignment
        Public Property tbIconPlaceText As tbIconPlaceText
        Public Property tbShadow As Boolean
        Public Property tbShadowColor As Color
        Public Property tbShadowOffset As Point
        Public Property tbShowScrolling As Boolean
    End Class

    Public Class tbPanel
        Inherits Panel

        Public Enum tbSizeMode
            CustomSize
            SizeToFit
        End Enum

        Public Property SizeMode As tbSizeMode
        Public Property tbBackgroundImage As Image
        Public Property tbShowWatermark As Boolean
        Public Property tbSplit As String
        Public Property tbWatermark As Image
        Public Property tbWatermarkAlignment As ContentAlignment
        Public Property tbWatermarkLocation As Point

        Public Sub New()
            ' Text inside a panel is dark, whatever colour the form gives its title.
            Me.ForeColor = Color.Black
        End Sub
    End Class

    Public Class tbPictureBox
        Inherits PictureBox

        Public Property tbAutoSize As Boolean
        Public Property tbBackgroundImage As Image
        Public Property tbSplit As String
    End Class

    ''' <summary>
    ''' A progress bar: tbPlayImage over tbDownloadImage as far as tbPlayValue goes between
    ''' tbPlayMin and tbPlayMax, the percentage written on it when tbShowText.
    ''' </summary>
    Public Class tbControlBar
        Inherits Control

        Public Enum tbBarDirection
            LeftToRight
        End Enum

        ''' <summary>
        ''' Clamped only when set through tbPlayValue. Changing tbPlayMin or tbPlayMax later leaves
        ''' the stored value as it was.
        ''' </summary>
        Private mPlayValue As Integer

        Public Property tbCanDragValue As Boolean
        Public Property tbDirection As tbBarDirection
        Public Property tbDotImageState As ImageState
        Public Property tbDotMouseDown As Image
        Public Property tbDotMouseHover As Image
        Public Property tbDotMouseLeave As Image
        Public Property tbDownloadImage As Image
        Public Property tbDownMax As Integer
        Public Property tbDownMin As Integer
        Public Property tbDownValue As Integer
        Public Property tbIsWaiting As Boolean
        Public Property tbPlayImage As Image
        ''' <summary>
        ''' Together with tbPlayMin's default of 0, the range starts as 0 to 100.
        ''' </summary>
        Public Property tbPlayMax As Integer = 100
        Public Property tbPlayMin As Integer
        Public Property tbShowDot As Boolean
        Public Property tbShowText As Boolean
        Public Property tbSplit As String

        Public Sub New()
            Me.SetStyle(ControlStyles.SupportsTransparentBackColor Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Public Property tbPlayValue As Integer
            Get
                Return mPlayValue
            End Get
            Set(ByVal value As Integer)
                ' With a range of 0 to 100, setting 150 stores 100 and setting -5 stores 0. If
                ' tbPlayMax is below tbPlayMin, the result is tbPlayMin.
                mPlayValue = Math.Max(Me.tbPlayMin, Math.Min(Me.tbPlayMax, value))
                Me.Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' The download image is the full-width track behind the played part.
            DrawSplit(e.Graphics, Me.tbDownloadImage, Me.ClientRectangle, Me.tbSplit)
            Dim range As Integer = Me.tbPlayMax - Me.tbPlayMin
            ' A zero or negative range draws only the track, which also avoids dividing by zero
            ' below.
            If range <= 0 Then Return
            ' The filled width is proportional to the value. A 200-pixel bar with a range of 0 to
            ' 100 and a value of 30 fills 60 pixels, with CInt rounding the result.
            Dim width As Integer = CInt(Me.Width * (mPlayValue - Me.tbPlayMin) / range)
            DrawSplit(e.Graphics, Me.tbPlayImage, New Rectangle(0, 0, width, Me.Height), Me.tbSplit)
            If Me.tbShowText Then
                ' A range of 0 to 200 with a value of 50 shows "25%".
                TextRenderer.DrawText(e.Graphics, CInt((mPlayValue - Me.tbPlayMin) * 100 / range) & "%", Me.Font, Me.ClientRectangle, Me.ForeColor, CenterText)
            End If
        End Sub
    End Class

End Namespace
