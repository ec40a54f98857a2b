<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btn_SourceFolder = New System.Windows.Forms.Button()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lbl_Ndvi = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.tbar_Min = New System.Windows.Forms.TrackBar()
        Me.tbar_Max = New System.Windows.Forms.TrackBar()
        Me.btn_Auto = New System.Windows.Forms.Button()
        Me.cmb_FilterType = New System.Windows.Forms.ComboBox()
        Me.cmb_FalseColors = New System.Windows.Forms.ComboBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.btn_Save = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbar_Min, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbar_Max, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btn_SourceFolder
        '
        Me.btn_SourceFolder.Location = New System.Drawing.Point(12, 12)
        Me.btn_SourceFolder.Name = "btn_SourceFolder"
        Me.btn_SourceFolder.Size = New System.Drawing.Size(200, 23)
        Me.btn_SourceFolder.Text = "Source folder"
        '
        'ListBox1
        '
        Me.ListBox1.HorizontalScrollbar = True
        Me.ListBox1.Location = New System.Drawing.Point(12, 41)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(200, 460)
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(218, 12)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(460, 460)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        '
        'lbl_Ndvi
        '
        Me.lbl_Ndvi.Location = New System.Drawing.Point(218, 478)
        Me.lbl_Ndvi.Name = "lbl_Ndvi"
        Me.lbl_Ndvi.Size = New System.Drawing.Size(200, 23)
        Me.lbl_Ndvi.Text = "NDVI"
        '
        'PictureBox2
        '
        Me.PictureBox2.Location = New System.Drawing.Point(684, 12)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(320, 240)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'tbar_Min
        '
        Me.tbar_Min.Location = New System.Drawing.Point(684, 258)
        Me.tbar_Min.Maximum = 100
        Me.tbar_Min.Minimum = -100
        Me.tbar_Min.Name = "tbar_Min"
        Me.tbar_Min.Size = New System.Drawing.Size(320, 45)
        Me.tbar_Min.TickFrequency = 10
        Me.tbar_Min.Value = -100
        '
        'tbar_Max
        '
        Me.tbar_Max.Location = New System.Drawing.Point(684, 309)
        Me.tbar_Max.Maximum = 100
        Me.tbar_Max.Minimum = -100
        Me.tbar_Max.Name = "tbar_Max"
        Me.tbar_Max.Size = New System.Drawing.Size(320, 45)
        Me.tbar_Max.TickFrequency = 10
        Me.tbar_Max.Value = 100
        '
        'btn_Auto
        '
        Me.btn_Auto.Location = New System.Drawing.Point(684, 360)
        Me.btn_Auto.Name = "btn_Auto"
        Me.btn_Auto.Size = New System.Drawing.Size(100, 23)
        Me.btn_Auto.Text = "Auto"
        '
        'cmb_FilterType
        '
        Me.cmb_FilterType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_FilterType.Items.AddRange(New Object() {"RedBlue", "RedGreen", "BlueRed"})
        Me.cmb_FilterType.Location = New System.Drawing.Point(684, 389)
        Me.cmb_FilterType.Name = "cmb_FilterType"
        Me.cmb_FilterType.Size = New System.Drawing.Size(150, 21)
        '
        'cmb_FalseColors
        '
        Me.cmb_FalseColors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmb_FalseColors.Location = New System.Drawing.Point(684, 416)
        Me.cmb_FalseColors.Name = "cmb_FalseColors"
        Me.cmb_FalseColors.Size = New System.Drawing.Size(320, 21)
        '
        'PictureBox3
        '
        Me.PictureBox3.Location = New System.Drawing.Point(684, 443)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(320, 24)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'btn_Save
        '
        Me.btn_Save.Location = New System.Drawing.Point(684, 478)
        Me.btn_Save.Name = "btn_Save"
        Me.btn_Save.Size = New System.Drawing.Size(100, 23)
        Me.btn_Save.Text = "Save"
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(1016, 513)
        Me.Controls.Add(Me.btn_SourceFolder)
        Me.Controls.Add(Me.ListBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lbl_Ndvi)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.tbar_Min)
        Me.Controls.Add(Me.tbar_Max)
        Me.Controls.Add(Me.btn_Auto)
        Me.Controls.Add(Me.cmb_FilterType)
        Me.Controls.Add(Me.cmb_FalseColors)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.btn_Save)
        Me.Name = "Form1"
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbar_Min, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbar_Max, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents btn_SourceFolder As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lbl_Ndvi As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents tbar_Min As System.Windows.Forms.TrackBar
    Friend WithEvents tbar_Max As System.Windows.Forms.TrackBar
    Friend WithEvents btn_Auto As System.Windows.Forms.Button
    Friend WithEvents cmb_FilterType As System.Windows.Forms.ComboBox
    Friend WithEvents cmb_FalseColors As System.Windows.Forms.ComboBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents btn_Save As System.Windows.Forms.Button

End Class
