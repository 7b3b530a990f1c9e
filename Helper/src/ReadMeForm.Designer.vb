<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ReadMeForm
    Inherits quameVik.Components.tbBaseGuiForm

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox
        Me.btnClose = New quameVik.Components.tbButton
        Me.btn_close = New quameVik.Components.tbButton
        Me.picTuiCodeSmall = New quameVik.Components.tbPictureBox
        Me.lblTuiCode = New quameVik.Components.tbLabel
        Me.lblWelmero = New quameVik.Components.tbLabel
        Me.picWelmero = New quameVik.Components.tbPictureBox
        Me.lblTui = New quameVik.Components.tbLabel
        Me.picTui = New quameVik.Components.tbPictureBox
        Me.picTuiCodeLarge = New quameVik.Components.tbPictureBox
        Me.pnlBack1 = New quameVik.Components.tbPanel
        Me.pnlBanner = New quameVik.Components.tbPanel
        Me.pnlBanner2 = New quameVik.Components.tbPanel
        CType(Me.picTuiCodeSmall, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picWelmero, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTui, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picTuiCodeLarge, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBack1.SuspendLayout()
        Me.pnlBanner.SuspendLayout()
        Me.pnlBanner2.SuspendLayout()
        Me.SuspendLayout()
        '
        'RichTextBox1
        '
        Me.RichTextBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RichTextBox1.BackColor = System.Drawing.Color.White
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox1.Location = New System.Drawing.Point(1, 1)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(676, 448)
        Me.RichTextBox1.TabIndex = 0
        Me.RichTextBox1.Text = ""
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.BackColor = System.Drawing.Color.Transparent
        Me.btnClose.BindingForm = Nothing
        Me.btnClose.Location = New System.Drawing.Point(588, 535)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.btnClose.Selectable = True
        Me.btnClose.Size = New System.Drawing.Size(99, 27)
        Me.btnClose.TabIndex = 2
        Me.btnClose.tbAdriftIconWhenHover = False
        Me.btnClose.tbAutoSize = False
        Me.btnClose.tbAutoSizeEx = False
        Me.btnClose.tbBackgroundImage = My.Resources.Resources.btn_4_white
        Me.btnClose.tbBackgroundImageState = quameVik.Components.ImageState.Hover
        Me.btnClose.tbBadgeNumber = 0
        Me.btnClose.tbBadgeNumberOffset = New System.Drawing.Point(0, 0)
        Me.btnClose.tbEndEllipsis = False
        Me.btnClose.tbIconHoldPlace = True
        Me.btnClose.tbIconImage = Nothing
        Me.btnClose.tbIconImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnClose.tbIconImageState = quameVik.Components.ImageState.Normal
        Me.btnClose.tbIconMore = False
        Me.btnClose.tbIconMouseDown = Nothing
        Me.btnClose.tbIconMouseHover = Nothing
        Me.btnClose.tbIconMouseLeave = Nothing
        Me.btnClose.tbIconPlaceText = quameVik.Components.tbIconPlaceText.LeftCenter
        Me.btnClose.tbIconReadOnly = Nothing
        Me.btnClose.tbImageMouseDown = Nothing
        Me.btnClose.tbImageMouseHover = Nothing
        Me.btnClose.tbImageMouseLeave = Nothing
        Me.btnClose.tbReadOnly = False
        Me.btnClose.tbReadOnlyText = False
        Me.btnClose.tbShadow = False
        Me.btnClose.tbShadowColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.btnClose.tbShadowOffset = New System.Drawing.Point(1, 1)
        Me.btnClose.tbShowNew = False
        Me.btnClose.tbShowToolTipOnButton = False
        Me.btnClose.tbSplit = "3,3,3,3"
        Me.btnClose.tbText = "Close(&C)"
        Me.btnClose.tbTextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnClose.tbTextColor = System.Drawing.Color.Black
        Me.btnClose.tbTextColorDisable = System.Drawing.Color.Black
        Me.btnClose.tbTextColorDown = System.Drawing.Color.Black
        Me.btnClose.tbTextColorHover = System.Drawing.Color.Black
        Me.btnClose.tbTextMouseDownPlace = 0
        Me.btnClose.tbToolTip = ""
        Me.btnClose.tbToolTipColor = System.Drawing.Color.FromArgb(CType(CType(122, Byte), Integer), CType(CType(117, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.btnClose.tbToolTipFont = New System.Drawing.Font("宋体", 9.0!)
        Me.btnClose.tbToolTipTextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnClose.Visible = False
        Me.btnClose.VisibleEx = True
        '
        'btn_close
        '
        Me.btn_close.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btn_close.BackColor = System.Drawing.Color.Transparent
        Me.btn_close.BindingForm = Nothing
        Me.btn_close.Font = New System.Drawing.Font("宋体", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.btn_close.Location = New System.Drawing.Point(672, 2)
        Me.btn_close.Name = "btn_close"
        Me.btn_close.Padding = New System.Windows.Forms.Padding(5, 2, 5, 2)
        Me.btn_close.Selectable = True
        Me.btn_close.Size = New System.Drawing.Size(24, 24)
        Me.btn_close.TabIndex = 11
        Me.btn_close.TabStop = False
        Me.btn_close.tbAdriftIconWhenHover = False
        Me.btn_close.tbAutoSize = True
        Me.btn_close.tbAutoSizeEx = False
        Me.btn_close.tbBackgroundImage = My.Resources.Resources.btn_close
        Me.btn_close.tbBackgroundImageState = quameVik.Components.ImageState.Down
        Me.btn_close.tbBadgeNumber = 0
        Me.btn_close.tbBadgeNumberOffset = New System.Drawing.Point(0, 0)
        Me.btn_close.tbEndEllipsis = False
        Me.btn_close.tbIconHoldPlace = True
        Me.btn_close.tbIconImage = Nothing
        Me.btn_close.tbIconImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btn_close.tbIconImageState = quameVik.Components.ImageState.Normal
        Me.btn_close.tbIconMore = False
        Me.btn_close.tbIconMouseDown = Nothing
        Me.btn_close.tbIconMouseHover = Nothing
        Me.btn_close.tbIconMouseLeave = Nothing
        Me.btn_close.tbIconPlaceText = quameVik.Components.tbIconPlaceText.LeftCenter
        Me.btn_close.tbIconReadOnly = Nothing
        Me.btn_close.tbImageMouseDown = Nothing
        Me.btn_close.tbImageMouseHover = Nothing
        Me.btn_close.tbImageMouseLeave = Nothing
        Me.btn_close.tbReadOnly = False
        Me.btn_close.tbReadOnlyText = False
        Me.btn_close.tbShadow = False
        Me.btn_close.tbShadowColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.btn_close.tbShadowOffset = New System.Drawing.Point(1, 1)
        Me.btn_close.tbShowNew = False
        Me.btn_close.tbShowToolTipOnButton = False
        Me.btn_close.tbSplit = "3,3,3,3"
        Me.btn_close.tbText = ""
        Me.btn_close.tbTextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btn_close.tbTextColor = System.Drawing.Color.White
        Me.btn_close.tbTextColorDisable = System.Drawing.Color.White
        Me.btn_close.tbTextColorDown = System.Drawing.Color.White
        Me.btn_close.tbTextColorHover = System.Drawing.Color.White
        Me.btn_close.tbTextMouseDownPlace = 0
        Me.btn_close.tbToolTip = ""
        Me.btn_close.tbToolTipColor = System.Drawing.Color.FromArgb(CType(CType(122, Byte), Integer), CType(CType(117, Byte), Integer), CType(CType(117, Byte), Integer))
        Me.btn_close.tbToolTipFont = New System.Drawing.Font("宋体", 9.0!)
        Me.btn_close.tbToolTipTextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btn_close.VisibleEx = True
        '
        'picTuiCodeSmall
        '
        Me.picTuiCodeSmall.Image = My.Resources.Resources.icon_tbcode
        Me.picTuiCodeSmall.Location = New System.Drawing.Point(79, 14)
        Me.picTuiCodeSmall.Name = "picTuiCodeSmall"
        Me.picTuiCodeSmall.Size = New System.Drawing.Size(40, 40)
        Me.picTuiCodeSmall.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picTuiCodeSmall.TabIndex = 12
        Me.picTuiCodeSmall.TabStop = False
        Me.picTuiCodeSmall.tbAutoSize = False
        Me.picTuiCodeSmall.tbBackgroundImage = Nothing
        Me.picTuiCodeSmall.tbSplit = "0,0,0,0"
        '
        'lblTuiCode
        '
        Me.lblTuiCode.AutoSize = True
        Me.lblTuiCode.BackColor = System.Drawing.Color.Transparent
        Me.lblTuiCode.ForeColor = System.Drawing.Color.FromArgb(CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.lblTuiCode.Location = New System.Drawing.Point(125, 28)
        Me.lblTuiCode.Name = "lblTuiCode"
        Me.lblTuiCode.Size = New System.Drawing.Size(89, 12)
        Me.lblTuiCode.TabIndex = 13
        Me.lblTuiCode.tbAdriftWhenHover = False
        Me.lblTuiCode.tbAutoEllipsis = False
        Me.lblTuiCode.tbAutoSize = True
        Me.lblTuiCode.tbHideImage = False
        Me.lblTuiCode.tbIconImage = Nothing
        Me.lblTuiCode.tbIconImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTuiCode.tbIconPlaceText = quameVik.Components.tbIconPlaceText.BottomCenter
        Me.lblTuiCode.tbShadow = False
        Me.lblTuiCode.tbShadowColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.lblTuiCode.tbShadowOffset = New System.Drawing.Point(1, 1)
        Me.lblTuiCode.tbShowScrolling = False
        Me.lblTuiCode.Text = "关注示例推微信"
        '
        'lblWelmero
        '
        Me.lblWelmero.AutoSize = True
        Me.lblWelmero.BackColor = System.Drawing.Color.Transparent
        Me.lblWelmero.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblWelmero.ForeColor = System.Drawing.Color.FromArgb(CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.lblWelmero.Location = New System.Drawing.Point(337, 28)
        Me.lblWelmero.Name = "lblWelmero"
        Me.lblWelmero.Size = New System.Drawing.Size(83, 12)
        Me.lblWelmero.TabIndex = 15
        Me.lblWelmero.tbAdriftWhenHover = False
        Me.lblWelmero.tbAutoEllipsis = False
        Me.lblWelmero.tbAutoSize = True
        Me.lblWelmero.tbHideImage = False
        Me.lblWelmero.tbIconImage = Nothing
        Me.lblWelmero.tbIconImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblWelmero.tbIconPlaceText = quameVik.Components.tbIconPlaceText.BottomCenter
        Me.lblWelmero.tbShadow = False
        Me.lblWelmero.tbShadowColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.lblWelmero.tbShadowOffset = New System.Drawing.Point(1, 1)
        Me.lblWelmero.tbShowScrolling = False
        Me.lblWelmero.Text = "关注@示例助手"
        '
        'picWelmero
        '
        Me.picWelmero.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picWelmero.Image = My.Resources.Resources.icon_sina
        Me.picWelmero.Location = New System.Drawing.Point(291, 14)
        Me.picWelmero.Name = "picWelmero"
        Me.picWelmero.Size = New System.Drawing.Size(40, 40)
        Me.picWelmero.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picWelmero.TabIndex = 14
        Me.picWelmero.TabStop = False
        Me.picWelmero.tbAutoSize = False
        Me.picWelmero.tbBackgroundImage = Nothing
        Me.picWelmero.tbSplit = "0,0,0,0"
        '
        'lblTui
        '
        Me.lblTui.AutoSize = True
        Me.lblTui.BackColor = System.Drawing.Color.Transparent
        Me.lblTui.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblTui.ForeColor = System.Drawing.Color.FromArgb(CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer), CType(CType(86, Byte), Integer))
        Me.lblTui.Location = New System.Drawing.Point(549, 28)
        Me.lblTui.Name = "lblTui"
        Me.lblTui.Size = New System.Drawing.Size(71, 12)
        Me.lblTui.TabIndex = 17
        Me.lblTui.tbAdriftWhenHover = False
        Me.lblTui.tbAutoEllipsis = False
        Me.lblTui.tbAutoSize = True
        Me.lblTui.tbHideImage = False
        Me.lblTui.tbIconImage = Nothing
        Me.lblTui.tbIconImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblTui.tbIconPlaceText = quameVik.Components.tbIconPlaceText.BottomCenter
        Me.lblTui.tbShadow = False
        Me.lblTui.tbShadowColor = System.Drawing.Color.FromArgb(CType(CType(22, Byte), Integer), CType(CType(74, Byte), Integer), CType(CType(160, Byte), Integer))
        Me.lblTui.tbShadowOffset = New System.Drawing.Point(1, 1)
        Me.lblTui.tbShowScrolling = False
        Me.lblTui.Text = "关注@示例推"
        '
        'picTui
        '
        Me.picTui.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picTui.Image = My.Resources.Resources.icon_sina
        Me.picTui.Location = New System.Drawing.Point(503, 14)
        Me.picTui.Name = "picTui"
        Me.picTui.Size = New System.Drawing.Size(40, 40)
        Me.picTui.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.picTui.TabIndex = 16
        Me.picTui.TabStop = False
        Me.picTui.tbAutoSize = False
        Me.picTui.tbBackgroundImage = Nothing
        Me.picTui.tbSplit = "0,0,0,0"
        '
        'picTuiCodeLarge
        '
        Me.picTuiCodeLarge.Image = My.Resources.Resources.icon_tbcode
        Me.picTuiCodeLarge.Location = New System.Drawing.Point(83, 312)
        Me.picTuiCodeLarge.Name = "picTuiCodeLarge"
        Me.picTuiCodeLarge.Size = New System.Drawing.Size(200, 200)
        Me.picTuiCodeLarge.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picTuiCodeLarge.TabIndex = 18
        Me.picTuiCodeLarge.TabStop = False
        Me.picTuiCodeLarge.tbAutoSize = False
        Me.picTuiCodeLarge.tbBackgroundImage = Nothing
        Me.picTuiCodeLarge.tbSplit = "0,0,0,0"
        Me.picTuiCodeLarge.Visible = False
        '
        'pnlBack1
        '
        Me.pnlBack1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlBack1.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.pnlBack1.Controls.Add(Me.RichTextBox1)
        Me.pnlBack1.Location = New System.Drawing.Point(11, 40)
        Me.pnlBack1.Name = "pnlBack1"
        Me.pnlBack1.Size = New System.Drawing.Size(678, 450)
        Me.pnlBack1.SizeMode = quameVik.Components.tbPanel.tbSizeMode.CustomSize
        Me.pnlBack1.TabIndex = 19
        Me.pnlBack1.tbBackgroundImage = Nothing
        Me.pnlBack1.tbShowWatermark = False
        Me.pnlBack1.tbSplit = "0,0,0,0"
        Me.pnlBack1.tbWatermark = Nothing
        Me.pnlBack1.tbWatermarkAlignment = System.Drawing.ContentAlignment.TopLeft
        Me.pnlBack1.tbWatermarkLocation = New System.Drawing.Point(0, 0)
        '
        'pnlBanner
        '
        Me.pnlBanner.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer))
        Me.pnlBanner.Controls.Add(Me.pnlBanner2)
        Me.pnlBanner.Location = New System.Drawing.Point(1, 499)
        Me.pnlBanner.Name = "pnlBanner"
        Me.pnlBanner.Size = New System.Drawing.Size(698, 70)
        Me.pnlBanner.SizeMode = quameVik.Components.tbPanel.tbSizeMode.CustomSize
        Me.pnlBanner.TabIndex = 20
        Me.pnlBanner.tbBackgroundImage = Nothing
        Me.pnlBanner.tbShowWatermark = False
        Me.pnlBanner.tbSplit = "0,0,0,0"
        Me.pnlBanner.tbWatermark = Nothing
        Me.pnlBanner.tbWatermarkAlignment = System.Drawing.ContentAlignment.TopLeft
        Me.pnlBanner.tbWatermarkLocation = New System.Drawing.Point(0, 0)
        '
        'pnlBanner2
        '
        Me.pnlBanner2.BackColor = System.Drawing.Color.White
        Me.pnlBanner2.Controls.Add(Me.picTui)
        Me.pnlBanner2.Controls.Add(Me.picTuiCodeSmall)
        Me.pnlBanner2.Controls.Add(Me.lblWelmero)
        Me.pnlBanner2.Controls.Add(Me.lblTui)
        Me.pnlBanner2.Controls.Add(Me.picWelmero)
        Me.pnlBanner2.Controls.Add(Me.lblTuiCode)
        Me.pnlBanner2.Location = New System.Drawing.Point(0, 1)
        Me.pnlBanner2.Name = "pnlBanner2"
        Me.pnlBanner2.Size = New System.Drawing.Size(698, 69)
        Me.pnlBanner2.SizeMode = quameVik.Components.tbPanel.tbSizeMode.CustomSize
        Me.pnlBanner2.TabIndex = 18
        Me.pnlBanner2.tbBackgroundImage = Nothing
        Me.pnlBanner2.tbShowWatermark = False
        Me.pnlBanner2.tbSplit = "0,0,0,0"
        Me.pnlBanner2.tbWatermark = Nothing
        Me.pnlBanner2.tbWatermarkAlignment = System.Drawing.ContentAlignment.TopLeft
        Me.pnlBanner2.tbWatermarkLocation = New System.Drawing.Point(0, 0)
        '
        'ReadMeForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(700, 570)
        Me.Controls.Add(Me.picTuiCodeLarge)
        Me.Controls.Add(Me.pnlBanner)
        Me.Controls.Add(Me.btn_close)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.pnlBack1)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(20, 66)
        Me.Name = "ReadMeForm"
        Me.tbGuiBackground = My.Resources.Resources.frm_bg_blank
        Me.tbShowTitleOnForm = True
        Me.tbSplit = "10,33,10,33"
        Me.Text = "ReadMe"
        CType(Me.picTuiCodeSmall, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picWelmero, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTui, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picTuiCodeLarge, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBack1.ResumeLayout(False)
        Me.pnlBanner.ResumeLayout(False)
        Me.pnlBanner2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents btnClose As quameVik.Components.tbButton
    Friend WithEvents btn_close As quameVik.Components.tbButton
    Friend WithEvents picTuiCodeSmall As quameVik.Components.tbPictureBox
    Friend WithEvents lblTuiCode As quameVik.Components.tbLabel
    Friend WithEvents lblWelmero As quameVik.Components.tbLabel
    Friend WithEvents picWelmero As quameVik.Components.tbPictureBox
    Friend WithEvents lblTui As quameVik.Components.tbLabel
    Friend WithEvents picTui As quameVik.Components.tbPictureBox
    Friend WithEvents picTuiCodeLarge As quameVik.Components.tbPictureBox
    Friend WithEvents pnlBack1 As quameVik.Components.tbPanel
    Friend WithEvents pnlBanner As quameVik.Components.tbPanel
    Friend WithEvents pnlBanner2 As quameVik.Components.tbPanel
End Class
