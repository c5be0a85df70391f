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
        Me.lstFeeds = New System.Windows.Forms.CheckedListBox()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lstFeeds
        '
        Me.lstFeeds.Location = New System.Drawing.Point(12, 12)
        Me.lstFeeds.Name = "lstFeeds"
        Me.lstFeeds.Size = New System.Drawing.Size(360, 184)
        Me.lstFeeds.TabIndex = 0
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(12, 206)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(100, 25)
        Me.btnUpdate.TabIndex = 1
        Me.btnUpdate.Text = "Update Now"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(122, 211)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(250, 20)
        Me.lblStatus.TabIndex = 2
        '
        'Form1
        '
        Me.ClientSize = New System.Drawing.Size(384, 243)
        Me.Controls.Add(Me.lstFeeds)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "Form1"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstFeeds As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
