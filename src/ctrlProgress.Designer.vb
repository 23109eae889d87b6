Partial Class ctrlProgress
    Inherits PWUtil5.ctrlPWBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Public WithEvents lblActionActive As System.Windows.Forms.Label
    Public WithEvents btCancel As System.Windows.Forms.Button
    Public WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents ctrlLedIndicator As PWBO.ctrlLEDIndicator
    Friend WithEvents timIndicator As System.Windows.Forms.Timer
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.lblActionActive = New System.Windows.Forms.Label()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.lblState = New System.Windows.Forms.Label()
        Me.ctrlLedIndicator = New PWBO.ctrlLEDIndicator()
        Me.timIndicator = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'lblActionActive
        '
        Me.lblActionActive.BackColor = System.Drawing.SystemColors.Control
        Me.lblActionActive.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblActionActive.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblActionActive.Location = New System.Drawing.Point(6, 22)
        Me.lblActionActive.Name = "lblActionActive"
        Me.lblActionActive.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblActionActive.Size = New System.Drawing.Size(325, 33)
        Me.lblActionActive.TabIndex = 13
        Me.lblActionActive.Text = "QuaneVel Aktion aktiv. Bitte haben Sie einen Moment Geduld."
        Me.lblActionActive.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btCancel
        '
        Me.btCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btCancel.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btCancel.Location = New System.Drawing.Point(251, 60)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCancel.Size = New System.Drawing.Size(80, 22)
        Me.btCancel.TabIndex = 11
        Me.btCancel.Text = "&Abbruch"
        Me.btCancel.UseVisualStyleBackColor = False
        '
        'lblState
        '
        Me.lblState.BackColor = System.Drawing.SystemColors.Control
        Me.lblState.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblState.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblState.Location = New System.Drawing.Point(6, 6)
        Me.lblState.Name = "lblState"
        Me.lblState.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblState.Size = New System.Drawing.Size(325, 13)
        Me.lblState.TabIndex = 12
        Me.lblState.Text = "Status"
        Me.lblState.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ctrlLedIndicator
        '
        Me.ctrlLedIndicator.Location = New System.Drawing.Point(3, 58)
        Me.ctrlLedIndicator.Name = "ctrlLedIndicator"
        Me.ctrlLedIndicator.Size = New System.Drawing.Size(32, 24)
        Me.ctrlLedIndicator.TabIndex = 9
        '
        'timIndicator
        '
        Me.timIndicator.Enabled = True
        '
        'ctrlProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblActionActive)
        Me.Controls.Add(Me.ctrlLedIndicator)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.lblState)
        Me.Name = "ctrlProgress"
        Me.Size = New System.Drawing.Size(335, 86)
        Me.ResumeLayout(False)

    End Sub
End Class
