<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                Sw.Close()
                Sw.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.TimerComPortScanning = New System.Windows.Forms.Timer(Me.components)
        Me.SystemTimer = New System.Windows.Forms.Timer(Me.components)
        Me.PortHeadder = New System.Windows.Forms.ColumnHeader()
        Me.StatusHeaddder = New System.Windows.Forms.ColumnHeader()
        Me.ProgressHeadder = New System.Windows.Forms.ColumnHeader()
        Me.ListViewPortStatus = New System.Windows.Forms.ListView()
        Me.LabelVersions = New System.Windows.Forms.Label()
        Me.CheckBoxDefault = New System.Windows.Forms.CheckBox()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.ListViewVersions = New System.Windows.Forms.ListView()
        Me.TerminalTypeHeader = New System.Windows.Forms.ColumnHeader()
        Me.FWVersionHeader = New System.Windows.Forms.ColumnHeader()
        Me.Firmware1 = New System.Windows.Forms.Label()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TimerComPortScanning
        '
        Me.TimerComPortScanning.Interval = 1000
        '
        'SystemTimer
        '
        Me.SystemTimer.Interval = 10
        '
        'PortHeadder
        '
        Me.PortHeadder.Text = "Com Port"
        Me.PortHeadder.Width = 145
        '
        'StatusHeaddder
        '
        Me.StatusHeaddder.Text = "Status"
        Me.StatusHeaddder.Width = 330
        '
        'ProgressHeadder
        '
        Me.ProgressHeadder.Text = "Progress"
        Me.ProgressHeadder.Width = 80
        '
        'ListViewPortStatus
        '
        Me.ListViewPortStatus.AutoArrange = False
        Me.ListViewPortStatus.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.PortHeadder, Me.StatusHeaddder, Me.ProgressHeadder})
        Me.ListViewPortStatus.Enabled = False
        Me.ListViewPortStatus.Font = New System.Drawing.Font("Arial", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListViewPortStatus.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewPortStatus.HideSelection = False
        Me.ListViewPortStatus.Location = New System.Drawing.Point(7, 104)
        Me.ListViewPortStatus.MultiSelect = False
        Me.ListViewPortStatus.Name = "ListViewPortStatus"
        Me.ListViewPortStatus.RightToLeftLayout = True
        Me.ListViewPortStatus.ShowGroups = False
        Me.ListViewPortStatus.Size = New System.Drawing.Size(537, 348)
        Me.ListViewPortStatus.TabIndex = 9
        Me.ListViewPortStatus.UseCompatibleStateImageBehavior = False
        Me.ListViewPortStatus.View = System.Windows.Forms.View.Details
        '
        'LabelVersions
        '
        Me.LabelVersions.AutoEllipsis = True
        Me.LabelVersions.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelVersions.Location = New System.Drawing.Point(3, 84)
        Me.LabelVersions.Name = "LabelVersions"
        Me.LabelVersions.Size = New System.Drawing.Size(439, 17)
        Me.LabelVersions.TabIndex = 11
        Me.LabelVersions.Text = "Connect your IRIS terminal via USB and reflashing progress will be shown below:"
        '
        'CheckBoxDefault
        '
        Me.CheckBoxDefault.AutoSize = True
        Me.CheckBoxDefault.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CheckBoxDefault.Location = New System.Drawing.Point(550, 83)
        Me.CheckBoxDefault.Name = "CheckBoxDefault"
        Me.CheckBoxDefault.Size = New System.Drawing.Size(385, 27)
        Me.CheckBoxDefault.TabIndex = 12
        Me.CheckBoxDefault.Text = "Default terminal settings when complete"
        Me.CheckBoxDefault.UseVisualStyleBackColor = True
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Font = New System.Drawing.Font("Arial", 8.0!)
        Me.StatusStrip1.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 456)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(926, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 13
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'PictureBox3
        '
        Me.PictureBox3.BackgroundImage = My.Resources.Resources.Blue_banner_for_IRIS_Toolbox_hex004c93
        Me.PictureBox3.Image = My.Resources.Resources.IRIS_Reflasher_neg_RGB
        Me.PictureBox3.Location = New System.Drawing.Point(25, 25)
        Me.PictureBox3.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(310, 44)
        Me.PictureBox3.TabIndex = 15
        Me.PictureBox3.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.PictureBox2.BackgroundImage = My.Resources.Resources.Blue_banner_for_IRIS_Toolbox_hex004c93
        Me.PictureBox2.Image = My.Resources.Resources.DravoLio_white_BIG_with_trademark
        Me.PictureBox2.Location = New System.Drawing.Point(658, 22)
        Me.PictureBox2.Margin = New System.Windows.Forms.Padding(2)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(252, 42)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.PictureBox2.TabIndex = 14
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = My.Resources.Resources.Blue_banner_for_IRIS_Toolbox_hex004c93
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PictureBox1.InitialImage = Nothing
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(926, 78)
        Me.PictureBox1.TabIndex = 10
        Me.PictureBox1.TabStop = False
        '
        'ListViewVersions
        '
        Me.ListViewVersions.AutoArrange = False
        Me.ListViewVersions.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.TerminalTypeHeader, Me.FWVersionHeader})
        Me.ListViewVersions.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.ListViewVersions.HideSelection = False
        Me.ListViewVersions.Location = New System.Drawing.Point(550, 130)
        Me.ListViewVersions.MultiSelect = False
        Me.ListViewVersions.Name = "ListViewVersions"
        Me.ListViewVersions.ShowGroups = False
        Me.ListViewVersions.Size = New System.Drawing.Size(364, 322)
        Me.ListViewVersions.TabIndex = 16
        Me.ListViewVersions.UseCompatibleStateImageBehavior = False
        Me.ListViewVersions.View = System.Windows.Forms.View.Details
        '
        'TerminalTypeHeader
        '
        Me.TerminalTypeHeader.Text = "Terminal type"
        Me.TerminalTypeHeader.Width = 260
        '
        'FWVersionHeader
        '
        Me.FWVersionHeader.Text = "Version"
        Me.FWVersionHeader.Width = 99
        '
        'Firmware1
        '
        Me.Firmware1.AutoSize = True
        Me.Firmware1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Firmware1.Location = New System.Drawing.Point(550, 113)
        Me.Firmware1.Name = "Firmware1"
        Me.Firmware1.Size = New System.Drawing.Size(195, 24)
        Me.Firmware1.TabIndex = 17
        Me.Firmware1.Text = "Applicable firmware"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 22.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(926, 478)
        Me.Controls.Add(Me.Firmware1)
        Me.Controls.Add(Me.ListViewVersions)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.CheckBoxDefault)
        Me.Controls.Add(Me.LabelVersions)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.ListViewPortStatus)
        Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "Form1"
        Me.Text = "IRIS USB Reflasher"
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TimerComPortScanning As Timer
    Friend WithEvents SystemTimer As Timer
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents PortHeadder As ColumnHeader
    Friend WithEvents StatusHeaddder As ColumnHeader
    Friend WithEvents ProgressHeadder As ColumnHeader
    Friend WithEvents ListViewPortStatus As ListView
    Friend WithEvents LabelVersions As Label
    Friend WithEvents CheckBoxDefault As CheckBox
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents ListViewVersions As ListView
    Friend WithEvents TerminalTypeHeader As ColumnHeader
    Friend WithEvents FWVersionHeader As ColumnHeader
    Friend WithEvents Firmware1 As Label
End Class
