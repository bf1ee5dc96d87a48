<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Me.lblConversion = New System.Windows.Forms.Label()
        Me.cboConversion = New System.Windows.Forms.ComboBox()
        Me.btnRun = New System.Windows.Forms.Button()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.grpImages = New System.Windows.Forms.GroupBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.grpImages.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblConversion
        '
        Me.lblConversion.AutoSize = True
        Me.lblConversion.Location = New System.Drawing.Point(12, 15)
        Me.lblConversion.Name = "lblConversion"
        Me.lblConversion.Text = "Conversion"
        '
        'cboConversion
        '
        Me.cboConversion.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboConversion.Items.AddRange(New Object() {"Instruments", "Subdivisions", "Documents", "Legals", "Grantors/Grantees", "Customers", "Docs (receptions)", "Historical index", "Correct birth dates", "Military discharges", "Marriage licences", "Correct B&D images", "Births and deaths"})
        Me.cboConversion.Location = New System.Drawing.Point(130, 12)
        Me.cboConversion.Name = "cboConversion"
        Me.cboConversion.Size = New System.Drawing.Size(330, 21)
        '
        'btnRun
        '
        Me.btnRun.Location = New System.Drawing.Point(470, 10)
        Me.btnRun.Name = "btnRun"
        Me.btnRun.Size = New System.Drawing.Size(90, 25)
        Me.btnRun.Text = "Run"
        '
        'lblSrcImages
        '
        Me.lblSrcImages.AutoSize = True
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 47)
        Me.lblSrcImages.Name = "lblSrcImages"
        Me.lblSrcImages.Text = "Source images"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(130, 44)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(430, 20)
        '
        'grpImages
        '
        Me.grpImages.Controls.Add(Me.radCopy)
        Me.grpImages.Controls.Add(Me.radCopySkip)
        Me.grpImages.Controls.Add(Me.radMove)
        Me.grpImages.Location = New System.Drawing.Point(12, 74)
        Me.grpImages.Name = "grpImages"
        Me.grpImages.Size = New System.Drawing.Size(548, 48)
        Me.grpImages.Text = "Image files"
        '
        'radCopy
        '
        Me.radCopy.AutoSize = True
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(10, 20)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.Text = "Copy, overwrite"
        '
        'radCopySkip
        '
        Me.radCopySkip.AutoSize = True
        Me.radCopySkip.Location = New System.Drawing.Point(180, 20)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.AutoSize = True
        Me.radMove.Location = New System.Drawing.Point(370, 20)
        Me.radMove.Name = "radMove"
        Me.radMove.Text = "Move"
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 132)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(440, 18)
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(460, 132)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(100, 18)
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(12, 156)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ReadOnly = True
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLog.Size = New System.Drawing.Size(548, 250)
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(572, 418)
        Me.Controls.Add(Me.lblConversion)
        Me.Controls.Add(Me.cboConversion)
        Me.Controls.Add(Me.btnRun)
        Me.Controls.Add(Me.lblSrcImages)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.grpImages)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.txtLog)
        Me.Name = "frmMain"
        Me.grpImages.ResumeLayout(False)
        Me.grpImages.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblConversion As System.Windows.Forms.Label
    Friend WithEvents cboConversion As System.Windows.Forms.ComboBox
    Friend WithEvents btnRun As System.Windows.Forms.Button
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox
    Friend WithEvents grpImages As System.Windows.Forms.GroupBox
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
End Class
