<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigControl2
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.ContactsFolder = New System.Windows.Forms.ComboBox()
        Me.CLabel = New System.Windows.Forms.Label()
        Me.Profile = New System.Windows.Forms.ComboBox()
        Me.PLabel = New System.Windows.Forms.Label()
        Me.Store = New System.Windows.Forms.ComboBox()
        Me.ILabel = New System.Windows.Forms.Label()
        Me.AppointmentsFolder = New System.Windows.Forms.ComboBox()
        Me.ALabel = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ContactsFolder
        '
        Me.ContactsFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ContactsFolder.BackColor = System.Drawing.SystemColors.Window
        Me.ContactsFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.ContactsFolder.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ContactsFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ContactsFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.ContactsFolder.Location = New System.Drawing.Point(135, 54)
        Me.ContactsFolder.Name = "ContactsFolder"
        Me.ContactsFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ContactsFolder.Size = New System.Drawing.Size(209, 23)
        Me.ContactsFolder.TabIndex = 5
        '
        'CLabel
        '
        Me.CLabel.AutoSize = True
        Me.CLabel.BackColor = System.Drawing.Color.Transparent
        Me.CLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.CLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.CLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.CLabel.Location = New System.Drawing.Point(0, 58)
        Me.CLabel.Name = "CLabel"
        Me.CLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.CLabel.Size = New System.Drawing.Size(91, 15)
        Me.CLabel.TabIndex = 4
        Me.CLabel.Text = "&Contacts folder:"
        '
        'Profile
        '
        Me.Profile.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Profile.BackColor = System.Drawing.SystemColors.Window
        Me.Profile.Cursor = System.Windows.Forms.Cursors.Default
        Me.Profile.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Profile.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Profile.Items.AddRange(New Object() {"(Default)"})
        Me.Profile.Location = New System.Drawing.Point(135, 0)
        Me.Profile.Name = "Profile"
        Me.Profile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Profile.Size = New System.Drawing.Size(209, 23)
        Me.Profile.TabIndex = 1
        '
        'PLabel
        '
        Me.PLabel.AutoSize = True
        Me.PLabel.BackColor = System.Drawing.Color.Transparent
        Me.PLabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.PLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.PLabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.PLabel.Location = New System.Drawing.Point(0, 3)
        Me.PLabel.Name = "PLabel"
        Me.PLabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.PLabel.Size = New System.Drawing.Size(90, 15)
        Me.PLabel.TabIndex = 0
        Me.PLabel.Text = "Outlook &profile:"
        '
        'Store
        '
        Me.Store.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Store.BackColor = System.Drawing.SystemColors.Window
        Me.Store.Cursor = System.Windows.Forms.Cursors.Default
        Me.Store.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Store.ForeColor = System.Drawing.SystemColors.WindowText
        Me.Store.Items.AddRange(New Object() {"(Default)"})
        Me.Store.Location = New System.Drawing.Point(135, 27)
        Me.Store.Name = "Store"
        Me.Store.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Store.Size = New System.Drawing.Size(209, 23)
        Me.Store.TabIndex = 3
        '
        'ILabel
        '
        Me.ILabel.AutoSize = True
        Me.ILabel.BackColor = System.Drawing.Color.Transparent
        Me.ILabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.ILabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ILabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ILabel.Location = New System.Drawing.Point(0, 30)
        Me.ILabel.Name = "ILabel"
        Me.ILabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ILabel.Size = New System.Drawing.Size(102, 15)
        Me.ILabel.TabIndex = 2
        Me.ILabel.Text = "&Information store:"
        '
        'AppointmentsFolder
        '
        Me.AppointmentsFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AppointmentsFolder.BackColor = System.Drawing.SystemColors.Window
        Me.AppointmentsFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.AppointmentsFolder.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.AppointmentsFolder.ForeColor = System.Drawing.SystemColors.WindowText
        Me.AppointmentsFolder.Items.AddRange(New Object() {"(Default)", "(None)"})
        Me.AppointmentsFolder.Location = New System.Drawing.Point(135, 81)
        Me.AppointmentsFolder.Name = "AppointmentsFolder"
        Me.AppointmentsFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.AppointmentsFolder.Size = New System.Drawing.Size(209, 23)
        Me.AppointmentsFolder.TabIndex = 7
        '
        'ALabel
        '
        Me.ALabel.AutoSize = True
        Me.ALabel.BackColor = System.Drawing.Color.Transparent
        Me.ALabel.Cursor = System.Windows.Forms.Cursors.Default
        Me.ALabel.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ALabel.ForeColor = System.Drawing.SystemColors.WindowText
        Me.ALabel.Location = New System.Drawing.Point(0, 85)
        Me.ALabel.Name = "ALabel"
        Me.ALabel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ALabel.Size = New System.Drawing.Size(86, 15)
        Me.ALabel.TabIndex = 6
        Me.ALabel.Text = "&Appointments:"
        '
        'ConfigControl2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.AppointmentsFolder)
        Me.Controls.Add(Me.ALabel)
        Me.Controls.Add(Me.Store)
        Me.Controls.Add(Me.ILabel)
        Me.Controls.Add(Me.ContactsFolder)
        Me.Controls.Add(Me.CLabel)
        Me.Controls.Add(Me.Profile)
        Me.Controls.Add(Me.PLabel)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Name = "ConfigControl2"
        Me.Size = New System.Drawing.Size(344, 106)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents ContactsFolder As System.Windows.Forms.ComboBox
    Public WithEvents CLabel As System.Windows.Forms.Label
    Public WithEvents Profile As System.Windows.Forms.ComboBox
    Public WithEvents PLabel As System.Windows.Forms.Label
    Public WithEvents Store As System.Windows.Forms.ComboBox
    Public WithEvents ILabel As System.Windows.Forms.Label
    Public WithEvents AppointmentsFolder As System.Windows.Forms.ComboBox
    Public WithEvents ALabel As System.Windows.Forms.Label

End Class
