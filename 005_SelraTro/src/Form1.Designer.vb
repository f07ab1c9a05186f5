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
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.chkLang = New System.Windows.Forms.CheckBox()
        Me.chkStandard = New System.Windows.Forms.CheckBox()
        Me.txtRegisteredTo = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnSaveTo = New System.Windows.Forms.Button()
        Me.txtSaveTo = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.btnGo = New System.Windows.Forms.Button()
        Me.btnMaxMindFolder = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtBlocks = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.ListResults = New System.Windows.Forms.ListBox()
        Me.lblResult = New System.Windows.Forms.Label()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.txtTest = New System.Windows.Forms.TextBox()
        Me.lblTest = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.DefaultExt = "csv"
        Me.OpenFileDialog.FileName = "OpenFileDialog"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(726, 515)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(90, 34)
        Me.btnClose.TabIndex = 14
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(808, 497)
        Me.TabControl1.TabIndex = 13
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.lblProgress)
        Me.TabPage1.Controls.Add(Me.chkLang)
        Me.TabPage1.Controls.Add(Me.chkStandard)
        Me.TabPage1.Controls.Add(Me.txtRegisteredTo)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.ProgressBar1)
        Me.TabPage1.Controls.Add(Me.btnSaveTo)
        Me.TabPage1.Controls.Add(Me.txtSaveTo)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Controls.Add(Me.btnGo)
        Me.TabPage1.Controls.Add(Me.btnMaxMindFolder)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txtBlocks)
        Me.TabPage1.Location = New System.Drawing.Point(4, 30)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(800, 463)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Create"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Location = New System.Drawing.Point(11, 339)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(79, 21)
        Me.lblProgress.TabIndex = 11
        Me.lblProgress.Text = "Importing"
        Me.lblProgress.Visible = False
        '
        'chkLang
        '
        Me.chkLang.AutoSize = True
        Me.chkLang.Location = New System.Drawing.Point(15, 139)
        Me.chkLang.Name = "chkLang"
        Me.chkLang.Size = New System.Drawing.Size(395, 25)
        Me.chkLang.TabIndex = 6
        Me.chkLang.Text = "Create Separate &Language Specific GeoIP Databases"
        Me.chkLang.UseVisualStyleBackColor = True
        '
        'chkStandard
        '
        Me.chkStandard.AutoSize = True
        Me.chkStandard.Checked = True
        Me.chkStandard.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkStandard.Location = New System.Drawing.Point(15, 243)
        Me.chkStandard.Name = "chkStandard"
        Me.chkStandard.Size = New System.Drawing.Size(138, 25)
        Me.chkStandard.TabIndex = 9
        Me.chkStandard.Text = "&Standard Level"
        Me.chkStandard.UseVisualStyleBackColor = True
        '
        'txtRegisteredTo
        '
        Me.txtRegisteredTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRegisteredTo.Location = New System.Drawing.Point(15, 208)
        Me.txtRegisteredTo.Name = "txtRegisteredTo"
        Me.txtRegisteredTo.Size = New System.Drawing.Size(661, 29)
        Me.txtRegisteredTo.TabIndex = 8
        Me.txtRegisteredTo.Text = "Seldelio Software"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(11, 184)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(174, 21)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Database Registered To:"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ProgressBar1.Location = New System.Drawing.Point(15, 363)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(766, 34)
        Me.ProgressBar1.TabIndex = 12
        Me.ProgressBar1.Visible = False
        '
        'btnSaveTo
        '
        Me.btnSaveTo.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSaveTo.Location = New System.Drawing.Point(691, 104)
        Me.btnSaveTo.Name = "btnSaveTo"
        Me.btnSaveTo.Size = New System.Drawing.Size(90, 34)
        Me.btnSaveTo.TabIndex = 5
        Me.btnSaveTo.Text = "Choose"
        Me.btnSaveTo.UseVisualStyleBackColor = True
        '
        'txtSaveTo
        '
        Me.txtSaveTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSaveTo.Location = New System.Drawing.Point(15, 104)
        Me.txtSaveTo.Name = "txtSaveTo"
        Me.txtSaveTo.Size = New System.Drawing.Size(661, 29)
        Me.txtSaveTo.TabIndex = 4
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(11, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(243, 21)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "Save MetaGeoIP.db3 Database To:"
        '
        'btnGo
        '
        Me.btnGo.Location = New System.Drawing.Point(15, 292)
        Me.btnGo.Name = "btnGo"
        Me.btnGo.Size = New System.Drawing.Size(170, 34)
        Me.btnGo.TabIndex = 10
        Me.btnGo.Text = "&Import"
        Me.btnGo.UseVisualStyleBackColor = True
        '
        'btnMaxMindFolder
        '
        Me.btnMaxMindFolder.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMaxMindFolder.Location = New System.Drawing.Point(691, 38)
        Me.btnMaxMindFolder.Name = "btnMaxMindFolder"
        Me.btnMaxMindFolder.Size = New System.Drawing.Size(90, 34)
        Me.btnMaxMindFolder.TabIndex = 2
        Me.btnMaxMindFolder.Text = "&Choose"
        Me.btnMaxMindFolder.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(11, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(209, 21)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "MaxMind CSV Files Location:"
        '
        'txtBlocks
        '
        Me.txtBlocks.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtBlocks.Location = New System.Drawing.Point(15, 38)
        Me.txtBlocks.Name = "txtBlocks"
        Me.txtBlocks.Size = New System.Drawing.Size(661, 29)
        Me.txtBlocks.TabIndex = 1
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.ListResults)
        Me.TabPage2.Controls.Add(Me.lblResult)
        Me.TabPage2.Controls.Add(Me.btnTest)
        Me.TabPage2.Controls.Add(Me.txtTest)
        Me.TabPage2.Controls.Add(Me.lblTest)
        Me.TabPage2.Location = New System.Drawing.Point(4, 30)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(800, 463)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Test"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'ListResults
        '
        Me.ListResults.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListResults.FormattingEnabled = True
        Me.ListResults.ItemHeight = 21
        Me.ListResults.Location = New System.Drawing.Point(15, 116)
        Me.ListResults.Name = "ListResults"
        Me.ListResults.Size = New System.Drawing.Size(766, 340)
        Me.ListResults.TabIndex = 27
        '
        'lblResult
        '
        Me.lblResult.AutoSize = True
        Me.lblResult.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblResult.Location = New System.Drawing.Point(11, 79)
        Me.lblResult.Name = "lblResult"
        Me.lblResult.Size = New System.Drawing.Size(57, 21)
        Me.lblResult.TabIndex = 17
        Me.lblResult.Text = "Result"
        '
        'btnTest
        '
        Me.btnTest.Location = New System.Drawing.Point(347, 38)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(90, 34)
        Me.btnTest.TabIndex = 16
        Me.btnTest.Text = "&Lookup"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'txtTest
        '
        Me.txtTest.Location = New System.Drawing.Point(15, 38)
        Me.txtTest.Name = "txtTest"
        Me.txtTest.Size = New System.Drawing.Size(326, 29)
        Me.txtTest.TabIndex = 15
        '
        'lblTest
        '
        Me.lblTest.AutoSize = True
        Me.lblTest.Location = New System.Drawing.Point(11, 14)
        Me.lblTest.Name = "lblTest"
        Me.lblTest.Size = New System.Drawing.Size(116, 21)
        Me.lblTest.TabIndex = 14
        Me.lblTest.Text = "Test IP &Address:"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(144.0!, 144.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(829, 565)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.btnClose)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Segoe UI", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        Me.Text = "Seldelio Software GeoIP Database Import"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents OpenFileDialog As OpenFileDialog
    Friend WithEvents btnClose As Button
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents lblProgress As Label
    Friend WithEvents chkLang As CheckBox
    Friend WithEvents chkStandard As CheckBox
    Friend WithEvents txtRegisteredTo As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents btnSaveTo As Button
    Friend WithEvents txtSaveTo As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents btnGo As Button
    Friend WithEvents btnMaxMindFolder As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents txtBlocks As TextBox
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents ListResults As ListBox
    Friend WithEvents lblResult As Label
    Friend WithEvents btnTest As Button
    Friend WithEvents txtTest As TextBox
    Friend WithEvents lblTest As Label
End Class
