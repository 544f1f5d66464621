<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCreateHistory
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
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
        Me.lblRegarding = New System.Windows.Forms.Label
        Me.txtRegarding = New System.Windows.Forms.TextBox
        Me.chkAttach = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblRegarding
        '
        Me.lblRegarding.AutoSize = True
        Me.lblRegarding.Location = New System.Drawing.Point(12, 15)
        Me.lblRegarding.Name = "lblRegarding"
        Me.lblRegarding.Text = "Regarding:"
        '
        'txtRegarding
        '
        Me.txtRegarding.Location = New System.Drawing.Point(90, 12)
        Me.txtRegarding.Name = "txtRegarding"
        Me.txtRegarding.Size = New System.Drawing.Size(290, 20)
        Me.txtRegarding.TabIndex = 0
        '
        'chkAttach
        '
        Me.chkAttach.AutoSize = True
        Me.chkAttach.Location = New System.Drawing.Point(90, 42)
        Me.chkAttach.Name = "chkAttach"
        Me.chkAttach.TabIndex = 1
        Me.chkAttach.Text = "Attach the document to the history"
        Me.chkAttach.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(224, 76)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(305, 76)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'frmCreateHistory
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(392, 111)
        Me.Controls.Add(Me.lblRegarding)
        Me.Controls.Add(Me.txtRegarding)
        Me.Controls.Add(Me.chkAttach)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCreateHistory"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Update ACT! History"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblRegarding As System.Windows.Forms.Label
    Friend WithEvents txtRegarding As System.Windows.Forms.TextBox
    Friend WithEvents chkAttach As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
