<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLicenseUsage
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
    Friend WithEvents pnlTop As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents txtFilter As System.Windows.Forms.TextBox
    Friend WithEvents cboInterval As System.Windows.Forms.ComboBox
    Friend WithEvents btnServers As System.Windows.Forms.Button
    Friend WithEvents btnRemove As System.Windows.Forms.Button
    Friend WithEvents lvUsers As System.Windows.Forms.ListView
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents tmrRefresh As System.Windows.Forms.Timer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnlTop = New System.Windows.Forms.FlowLayoutPanel()
        Me.txtFilter = New System.Windows.Forms.TextBox()
        Me.cboInterval = New System.Windows.Forms.ComboBox()
        Me.btnServers = New System.Windows.Forms.Button()
        Me.btnRemove = New System.Windows.Forms.Button()
        Me.lvUsers = New System.Windows.Forms.ListView()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.tmrRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.pnlTop.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlTop
        '
        Me.pnlTop.AutoSize = True
        Me.pnlTop.Controls.Add(Me.txtFilter)
        Me.pnlTop.Controls.Add(Me.cboInterval)
        Me.pnlTop.Controls.Add(Me.btnServers)
        Me.pnlTop.Controls.Add(Me.btnRemove)
        Me.pnlTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlTop.Name = "pnlTop"
        '
        'txtFilter
        '
        Me.txtFilter.Name = "txtFilter"
        Me.txtFilter.Size = New System.Drawing.Size(150, 22)
        Me.txtFilter.TabIndex = 0
        '
        'cboInterval
        '
        Me.cboInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboInterval.Items.AddRange(New Object() {"1 min", "2 min", "5 min", "10 min", "30 min"})
        Me.cboInterval.Name = "cboInterval"
        Me.cboInterval.Size = New System.Drawing.Size(80, 24)
        Me.cboInterval.TabIndex = 1
        '
        'btnServers
        '
        Me.btnServers.Name = "btnServers"
        Me.btnServers.Size = New System.Drawing.Size(89, 28)
        Me.btnServers.TabIndex = 2
        Me.btnServers.Text = "Servers..."
        '
        'btnRemove
        '
        Me.btnRemove.Name = "btnRemove"
        Me.btnRemove.Size = New System.Drawing.Size(89, 28)
        Me.btnRemove.TabIndex = 3
        Me.btnRemove.Text = "Remove"
        '
        'lvUsers
        '
        Me.lvUsers.Columns.Add("User", 80)
        Me.lvUsers.Columns.Add("Feature", 80)
        Me.lvUsers.Columns.Add("Server", 100)
        Me.lvUsers.Columns.Add("Start", 90)
        Me.lvUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvUsers.FullRowSelect = True
        Me.lvUsers.MultiSelect = False
        Me.lvUsers.Name = "lvUsers"
        Me.lvUsers.TabIndex = 4
        Me.lvUsers.View = System.Windows.Forms.View.Details
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblStatus.Name = "lblStatus"
        '
        'frmLicenseUsage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lvUsers)
        Me.Controls.Add(Me.pnlTop)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "frmLicenseUsage"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "License Usage"
        Me.pnlTop.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
