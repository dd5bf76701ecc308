<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImportTxtPrices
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

    Friend WithEvents UiGroupBox1 As Janus.Windows.EditControls.UIGroupBox
    Friend WithEvents btnCancel As Janus.Windows.EditControls.UIButton
    Friend WithEvents btnOK As Janus.Windows.EditControls.UIButton
    Friend WithEvents lstAvailableFields As System.Windows.Forms.ListBox
    Friend WithEvents lstFields As System.Windows.Forms.ListBox
    Friend WithEvents chkIgnoreFirstLine As System.Windows.Forms.CheckBox
    Friend WithEvents btnAdd As Janus.Windows.EditControls.UIButton
    Friend WithEvents btnRemove As Janus.Windows.EditControls.UIButton
    Friend WithEvents cmbDelimiter As Janus.Windows.EditControls.UIComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnUp As Janus.Windows.EditControls.UIButton
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbDateFormat As Janus.Windows.EditControls.UIComboBox
    Friend WithEvents txtCustomDate As Janus.Windows.GridEX.EditControls.EditBox
    Friend WithEvents btnDown As Janus.Windows.EditControls.UIButton
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmImportTxtPrices))
        Me.UiGroupBox1 = New Janus.Windows.EditControls.UIGroupBox()
        Me.txtCustomDate = New Janus.Windows.GridEX.EditControls.EditBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmbDateFormat = New Janus.Windows.EditControls.UIComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.btnUp = New Janus.Windows.EditControls.UIButton()
        Me.btnDown = New Janus.Windows.EditControls.UIButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbDelimiter = New Janus.Windows.EditControls.UIComboBox()
        Me.btnRemove = New Janus.Windows.EditControls.UIButton()
        Me.btnAdd = New Janus.Windows.EditControls.UIButton()
        Me.chkIgnoreFirstLine = New System.Windows.Forms.CheckBox()
        Me.lstFields = New System.Windows.Forms.ListBox()
        Me.lstAvailableFields = New System.Windows.Forms.ListBox()
        Me.btnOK = New Janus.Windows.EditControls.UIButton()
        Me.btnCancel = New Janus.Windows.EditControls.UIButton()
        CType(Me.UiGroupBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.UiGroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'UiGroupBox1
        '
        Me.UiGroupBox1.BackgroundStyle = Janus.Windows.EditControls.BackgroundStyle.ControlLightLight
        Me.UiGroupBox1.Controls.Add(Me.txtCustomDate)
        Me.UiGroupBox1.Controls.Add(Me.Label4)
        Me.UiGroupBox1.Controls.Add(Me.cmbDateFormat)
        Me.UiGroupBox1.Controls.Add(Me.Label3)
        Me.UiGroupBox1.Controls.Add(Me.btnUp)
        Me.UiGroupBox1.Controls.Add(Me.btnDown)
        Me.UiGroupBox1.Controls.Add(Me.Label2)
        Me.UiGroupBox1.Controls.Add(Me.Label1)
        Me.UiGroupBox1.Controls.Add(Me.cmbDelimiter)
        Me.UiGroupBox1.Controls.Add(Me.btnRemove)
        Me.UiGroupBox1.Controls.Add(Me.btnAdd)
        Me.UiGroupBox1.Controls.Add(Me.chkIgnoreFirstLine)
        Me.UiGroupBox1.Controls.Add(Me.lstFields)
        Me.UiGroupBox1.Controls.Add(Me.lstAvailableFields)
        Me.UiGroupBox1.Controls.Add(Me.btnOK)
        Me.UiGroupBox1.Controls.Add(Me.btnCancel)
        Me.UiGroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.UiGroupBox1.FrameStyle = Janus.Windows.EditControls.FrameStyle.None
        Me.UiGroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.UiGroupBox1.Name = "UiGroupBox1"
        Me.UiGroupBox1.Size = New System.Drawing.Size(292, 324)
        Me.UiGroupBox1.TabIndex = 2
        Me.UiGroupBox1.VisualStyle = Janus.Windows.UI.Dock.PanelVisualStyle.Office2003
        '
        'txtCustomDate
        '
        Me.txtCustomDate.Location = New System.Drawing.Point(124, 212)
        Me.txtCustomDate.Name = "txtCustomDate"
        Me.txtCustomDate.Size = New System.Drawing.Size(136, 20)
        Me.txtCustomDate.TabIndex = 17
        Me.txtCustomDate.Text = "yyyyMMdd"
        Me.txtCustomDate.TextAlignment = Janus.Windows.GridEX.TextAlignment.Near
        Me.txtCustomDate.Visible = False
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Location = New System.Drawing.Point(32, 190)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 16)
        Me.Label4.TabIndex = 16
        Me.Label4.Text = "Date Format:"
        '
        'cmbDateFormat
        '
        Me.cmbDateFormat.ComboStyle = Janus.Windows.EditControls.ComboStyle.DropDownList
        Me.cmbDateFormat.Location = New System.Drawing.Point(124, 186)
        Me.cmbDateFormat.Name = "cmbDateFormat"
        Me.cmbDateFormat.Size = New System.Drawing.Size(136, 20)
        Me.cmbDateFormat.TabIndex = 15
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(32, 152)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 16)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Field Delimiter:"
        '
        'btnUp
        '
        Me.btnUp.Font = New System.Drawing.Font("Wingdings", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btnUp.Location = New System.Drawing.Point(256, 48)
        Me.btnUp.Name = "btnUp"
        Me.btnUp.Size = New System.Drawing.Size(16, 23)
        Me.btnUp.TabIndex = 13
        Me.btnUp.Text = "é"
        '
        'btnDown
        '
        Me.btnDown.Font = New System.Drawing.Font("Wingdings", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
        Me.btnDown.Location = New System.Drawing.Point(256, 88)
        Me.btnDown.Name = "btnDown"
        Me.btnDown.Size = New System.Drawing.Size(16, 24)
        Me.btnDown.TabIndex = 12
        Me.btnDown.Text = "ê"
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(168, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(64, 16)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Field Order:"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Location = New System.Drawing.Point(32, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 16)
        Me.Label1.TabIndex = 10
        Me.Label1.Text = "Available Fields:"
        '
        'cmbDelimiter
        '
        Me.cmbDelimiter.ComboStyle = Janus.Windows.EditControls.ComboStyle.DropDownList
        Me.cmbDelimiter.Location = New System.Drawing.Point(124, 148)
        Me.cmbDelimiter.Name = "cmbDelimiter"
        Me.cmbDelimiter.Size = New System.Drawing.Size(136, 20)
        Me.cmbDelimiter.TabIndex = 9
        '
        'btnRemove
        '
        Me.btnRemove.Location = New System.Drawing.Point(128, 88)
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(24, 24)
        Me.btnRemove.TabIndex = 8
        Me.btnRemove.Text = "<<"
        '
        'btnAdd
        '
        Me.btnAdd.Location = New System.Drawing.Point(128, 48)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(24, 24)
        Me.btnAdd.TabIndex = 7
        Me.btnAdd.Text = ">>"
        '
        'chkIgnoreFirstLine
        '
        Me.chkIgnoreFirstLine.BackColor = System.Drawing.Color.Transparent
        Me.chkIgnoreFirstLine.Location = New System.Drawing.Point(76, 248)
        Me.chkIgnoreFirstLine.Name = "chkIgnoreFirstLine"
        Me.chkIgnoreFirstLine.Size = New System.Drawing.Size(112, 24)
        Me.chkIgnoreFirstLine.TabIndex = 6
        Me.chkIgnoreFirstLine.Text = "Ignore First Line"
        Me.chkIgnoreFirstLine.UseVisualStyleBackColor = False
        '
        'lstFields
        '
        Me.lstFields.Location = New System.Drawing.Point(168, 32)
        Me.lstFields.Name = "lstFields"
        Me.lstFields.Size = New System.Drawing.Size(80, 95)
        Me.lstFields.TabIndex = 5
        '
        'lstAvailableFields
        '
        Me.lstAvailableFields.Location = New System.Drawing.Point(32, 32)
        Me.lstAvailableFields.Name = "lstAvailableFields"
        Me.lstAvailableFields.Size = New System.Drawing.Size(80, 95)
        Me.lstAvailableFields.TabIndex = 4
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(136, 278)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 24)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(24, 278)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 24)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'frmImportTxtPrices
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(292, 324)
        Me.Controls.Add(Me.UiGroupBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmImportTxtPrices"
        Me.Text = "Parse Text File"
        CType(Me.UiGroupBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.UiGroupBox1.ResumeLayout(False)
        Me.UiGroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
