<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form4
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ImageTop = New System.Windows.Forms.PictureBox()
        Me.BottomPanel = New System.Windows.Forms.Panel()
        Me.imgScroller = New System.Windows.Forms.PictureBox()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.imgStop = New System.Windows.Forms.PictureBox()
        Me.imgPlayPause = New System.Windows.Forms.PictureBox()
        Me.imgNext = New System.Windows.Forms.PictureBox()
        Me.imgPrevious = New System.Windows.Forms.PictureBox()
        Me.pnlPlayer = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.lblOrder = New System.Windows.Forms.Label()
        Me.lblTrackNumber = New System.Windows.Forms.Label()
        Me.lblDuration = New System.Windows.Forms.Label()
        Me.lblNumChannels = New System.Windows.Forms.Label()
        Me.lblFormat = New System.Windows.Forms.Label()
        Me.lblPlayTime = New System.Windows.Forms.Label()
        Me.lblNowPlaying = New System.Windows.Forms.Label()
        Me.pnlTracklist = New System.Windows.Forms.Panel()
        CType(Me.ImageTop, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.BottomPanel.SuspendLayout()
        CType(Me.imgScroller, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlButtons.SuspendLayout()
        CType(Me.imgStop, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgPlayPause, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgNext, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.imgPrevious, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPlayer.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImageTop
        '
        Me.ImageTop.ImageLocation = ""
        Me.ImageTop.Location = New System.Drawing.Point(0, 0)
        Me.ImageTop.Name = "ImageTop"
        Me.ImageTop.Size = New System.Drawing.Size(794, 373)
        Me.ImageTop.TabIndex = 0
        Me.ImageTop.TabStop = False
        '
        'BottomPanel
        '
        Me.BottomPanel.Controls.Add(Me.imgScroller)
        Me.BottomPanel.Controls.Add(Me.pnlButtons)
        Me.BottomPanel.Controls.Add(Me.pnlPlayer)
        Me.BottomPanel.Controls.Add(Me.pnlTracklist)
        Me.BottomPanel.Location = New System.Drawing.Point(0, 373)
        Me.BottomPanel.Name = "BottomPanel"
        Me.BottomPanel.Size = New System.Drawing.Size(794, 197)
        Me.BottomPanel.TabIndex = 1
        '
        'imgScroller
        '
        Me.imgScroller.BackColor = System.Drawing.Color.Transparent
        Me.imgScroller.Location = New System.Drawing.Point(0, 160)
        Me.imgScroller.Margin = New System.Windows.Forms.Padding(0)
        Me.imgScroller.Name = "imgScroller"
        Me.imgScroller.Size = New System.Drawing.Size(800, 16)
        Me.imgScroller.TabIndex = 3
        Me.imgScroller.TabStop = False
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.imgStop)
        Me.pnlButtons.Controls.Add(Me.imgPlayPause)
        Me.pnlButtons.Controls.Add(Me.imgNext)
        Me.pnlButtons.Controls.Add(Me.imgPrevious)
        Me.pnlButtons.Location = New System.Drawing.Point(368, 0)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Size = New System.Drawing.Size(56, 146)
        Me.pnlButtons.TabIndex = 2
        '
        'imgStop
        '
        Me.imgStop.Location = New System.Drawing.Point(8, 74)
        Me.imgStop.Name = "imgStop"
        Me.imgStop.Size = New System.Drawing.Size(42, 35)
        Me.imgStop.TabIndex = 3
        Me.imgStop.TabStop = False
        '
        'imgPlayPause
        '
        Me.imgPlayPause.Location = New System.Drawing.Point(8, 37)
        Me.imgPlayPause.Name = "imgPlayPause"
        Me.imgPlayPause.Size = New System.Drawing.Size(42, 35)
        Me.imgPlayPause.TabIndex = 2
        Me.imgPlayPause.TabStop = False
        '
        'imgNext
        '
        Me.imgNext.Location = New System.Drawing.Point(8, 111)
        Me.imgNext.Name = "imgNext"
        Me.imgNext.Size = New System.Drawing.Size(42, 35)
        Me.imgNext.TabIndex = 1
        Me.imgNext.TabStop = False
        '
        'imgPrevious
        '
        Me.imgPrevious.Location = New System.Drawing.Point(8, 0)
        Me.imgPrevious.Name = "imgPrevious"
        Me.imgPrevious.Size = New System.Drawing.Size(42, 35)
        Me.imgPrevious.TabIndex = 0
        Me.imgPrevious.TabStop = False
        '
        'pnlPlayer
        '
        Me.pnlPlayer.Controls.Add(Me.PictureBox1)
        Me.pnlPlayer.Controls.Add(Me.TrackBar1)
        Me.pnlPlayer.Controls.Add(Me.lblOrder)
        Me.pnlPlayer.Controls.Add(Me.lblTrackNumber)
        Me.pnlPlayer.Controls.Add(Me.lblDuration)
        Me.pnlPlayer.Controls.Add(Me.lblNumChannels)
        Me.pnlPlayer.Controls.Add(Me.lblFormat)
        Me.pnlPlayer.Controls.Add(Me.lblPlayTime)
        Me.pnlPlayer.Controls.Add(Me.lblNowPlaying)
        Me.pnlPlayer.Location = New System.Drawing.Point(425, 0)
        Me.pnlPlayer.Name = "pnlPlayer"
        Me.pnlPlayer.Size = New System.Drawing.Size(359, 146)
        Me.pnlPlayer.TabIndex = 1
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(0, 118)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(359, 28)
        Me.PictureBox1.TabIndex = 2
        Me.PictureBox1.TabStop = False
        '
        'TrackBar1
        '
        Me.TrackBar1.BackColor = System.Drawing.Color.FromArgb(CType(CType(56, Byte), Integer), CType(CType(119, Byte), Integer), CType(CType(152, Byte), Integer))
        Me.TrackBar1.Location = New System.Drawing.Point(8, 90)
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Size = New System.Drawing.Size(342, 45)
        Me.TrackBar1.TabIndex = 7
        Me.TrackBar1.TickStyle = System.Windows.Forms.TickStyle.None
        '
        'lblOrder
        '
        Me.lblOrder.AutoSize = True
        Me.lblOrder.BackColor = System.Drawing.Color.Transparent
        Me.lblOrder.ForeColor = System.Drawing.Color.Transparent
        Me.lblOrder.Location = New System.Drawing.Point(232, 54)
        Me.lblOrder.Name = "lblOrder"
        Me.lblOrder.Size = New System.Drawing.Size(31, 13)
        Me.lblOrder.TabIndex = 6
        Me.lblOrder.Text = "order"
        '
        'lblTrackNumber
        '
        Me.lblTrackNumber.AutoSize = True
        Me.lblTrackNumber.BackColor = System.Drawing.Color.Transparent
        Me.lblTrackNumber.ForeColor = System.Drawing.Color.White
        Me.lblTrackNumber.Location = New System.Drawing.Point(232, 42)
        Me.lblTrackNumber.Name = "lblTrackNumber"
        Me.lblTrackNumber.Size = New System.Drawing.Size(49, 13)
        Me.lblTrackNumber.TabIndex = 5
        Me.lblTrackNumber.Text = "track no."
        '
        'lblDuration
        '
        Me.lblDuration.AutoSize = True
        Me.lblDuration.BackColor = System.Drawing.Color.Transparent
        Me.lblDuration.ForeColor = System.Drawing.Color.White
        Me.lblDuration.Location = New System.Drawing.Point(118, 54)
        Me.lblDuration.Name = "lblDuration"
        Me.lblDuration.Size = New System.Drawing.Size(45, 13)
        Me.lblDuration.TabIndex = 4
        Me.lblDuration.Text = "duration"
        '
        'lblNumChannels
        '
        Me.lblNumChannels.AutoSize = True
        Me.lblNumChannels.BackColor = System.Drawing.Color.Transparent
        Me.lblNumChannels.ForeColor = System.Drawing.Color.White
        Me.lblNumChannels.Location = New System.Drawing.Point(118, 42)
        Me.lblNumChannels.Name = "lblNumChannels"
        Me.lblNumChannels.Size = New System.Drawing.Size(50, 13)
        Me.lblNumChannels.TabIndex = 3
        Me.lblNumChannels.Text = "channels"
        '
        'lblFormat
        '
        Me.lblFormat.AutoSize = True
        Me.lblFormat.BackColor = System.Drawing.Color.Transparent
        Me.lblFormat.ForeColor = System.Drawing.Color.White
        Me.lblFormat.Location = New System.Drawing.Point(118, 30)
        Me.lblFormat.Name = "lblFormat"
        Me.lblFormat.Size = New System.Drawing.Size(36, 13)
        Me.lblFormat.TabIndex = 2
        Me.lblFormat.Text = "format"
        '
        'lblPlayTime
        '
        Me.lblPlayTime.AutoSize = True
        Me.lblPlayTime.BackColor = System.Drawing.Color.Transparent
        Me.lblPlayTime.ForeColor = System.Drawing.Color.White
        Me.lblPlayTime.Location = New System.Drawing.Point(4, 30)
        Me.lblPlayTime.Name = "lblPlayTime"
        Me.lblPlayTime.Size = New System.Drawing.Size(34, 13)
        Me.lblPlayTime.TabIndex = 1
        Me.lblPlayTime.Text = "00:00"
        '
        'lblNowPlaying
        '
        Me.lblNowPlaying.AutoSize = True
        Me.lblNowPlaying.BackColor = System.Drawing.Color.Transparent
        Me.lblNowPlaying.ForeColor = System.Drawing.Color.White
        Me.lblNowPlaying.Location = New System.Drawing.Point(4, 8)
        Me.lblNowPlaying.Name = "lblNowPlaying"
        Me.lblNowPlaying.Size = New System.Drawing.Size(39, 13)
        Me.lblNowPlaying.TabIndex = 0
        Me.lblNowPlaying.Text = "Label1"
        '
        'pnlTracklist
        '
        Me.pnlTracklist.Location = New System.Drawing.Point(8, 0)
        Me.pnlTracklist.Name = "pnlTracklist"
        Me.pnlTracklist.Size = New System.Drawing.Size(360, 146)
        Me.pnlTracklist.TabIndex = 0
        '
        'Form4
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(794, 568)
        Me.Controls.Add(Me.BottomPanel)
        Me.Controls.Add(Me.ImageTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "Form4"
        Me.Text = "Bits 'n' Pieces by Vortex Sound Crew"
        CType(Me.ImageTop, System.ComponentModel.ISupportInitialize).EndInit()
        Me.BottomPanel.ResumeLayout(False)
        CType(Me.imgScroller, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlButtons.ResumeLayout(False)
        CType(Me.imgStop, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgPlayPause, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgNext, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.imgPrevious, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPlayer.ResumeLayout(False)
        Me.pnlPlayer.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImageTop As System.Windows.Forms.PictureBox
    Friend WithEvents BottomPanel As System.Windows.Forms.Panel
    Friend WithEvents pnlTracklist As System.Windows.Forms.Panel
    Friend WithEvents pnlPlayer As System.Windows.Forms.Panel
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents imgPrevious As System.Windows.Forms.PictureBox
    Friend WithEvents imgStop As System.Windows.Forms.PictureBox
    Friend WithEvents imgPlayPause As System.Windows.Forms.PictureBox
    Friend WithEvents imgNext As System.Windows.Forms.PictureBox
    Friend WithEvents lblNowPlaying As System.Windows.Forms.Label
    Friend WithEvents lblPlayTime As System.Windows.Forms.Label
    Friend WithEvents lblFormat As System.Windows.Forms.Label
    Friend WithEvents lblNumChannels As System.Windows.Forms.Label
    Friend WithEvents lblDuration As System.Windows.Forms.Label
    Friend WithEvents lblTrackNumber As System.Windows.Forms.Label
    Friend WithEvents lblOrder As System.Windows.Forms.Label
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar
    Friend WithEvents imgScroller As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
