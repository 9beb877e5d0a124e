<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.bSignIn = New System.Windows.Forms.Button
    Me.bSignOut = New System.Windows.Forms.Button
    Me.bWriteContactList = New System.Windows.Forms.Button
    Me.tbDisplayName = New System.Windows.Forms.TextBox
    Me.cbStatus = New System.Windows.Forms.ComboBox
    Me.cvwContacts = New MessengerDotNET.ContactView
    Me.SuspendLayout()
    '
    'bSignIn
    '
    Me.bSignIn.Location = New System.Drawing.Point(12, 12)
    Me.bSignIn.Name = "bSignIn"
    Me.bSignIn.Size = New System.Drawing.Size(75, 23)
    Me.bSignIn.TabIndex = 1
    Me.bSignIn.Text = "Sign &In"
    Me.bSignIn.UseVisualStyleBackColor = True
    '
    'bSignOut
    '
    Me.bSignOut.Location = New System.Drawing.Point(93, 12)
    Me.bSignOut.Name = "bSignOut"
    Me.bSignOut.Size = New System.Drawing.Size(75, 23)
    Me.bSignOut.TabIndex = 2
    Me.bSignOut.Text = "Sign &Out"
    Me.bSignOut.UseVisualStyleBackColor = True
    '
    'bWriteContactList
    '
    Me.bWriteContactList.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.bWriteContactList.Location = New System.Drawing.Point(404, 12)
    Me.bWriteContactList.Name = "bWriteContactList"
    Me.bWriteContactList.Size = New System.Drawing.Size(106, 23)
    Me.bWriteContactList.TabIndex = 3
    Me.bWriteContactList.Text = "&Write Contact List"
    Me.bWriteContactList.UseVisualStyleBackColor = True
    '
    'tbDisplayName
    '
    Me.tbDisplayName.Enabled = False
    Me.tbDisplayName.Location = New System.Drawing.Point(12, 41)
    Me.tbDisplayName.Name = "tbDisplayName"
    Me.tbDisplayName.Size = New System.Drawing.Size(356, 20)
    Me.tbDisplayName.TabIndex = 4
    '
    'cbStatus
    '
    Me.cbStatus.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cbStatus.FormattingEnabled = True
    Me.cbStatus.Location = New System.Drawing.Point(374, 41)
    Me.cbStatus.Name = "cbStatus"
    Me.cbStatus.Size = New System.Drawing.Size(136, 21)
    Me.cbStatus.TabIndex = 5
    '
    'cvwContacts
    '
    Me.cvwContacts.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cvwContacts.Client = Nothing
    Me.cvwContacts.ItemHeight = 18
    Me.cvwContacts.Location = New System.Drawing.Point(12, 67)
    Me.cvwContacts.Name = "cvwContacts"
    Me.cvwContacts.ShowLines = False
    Me.cvwContacts.ShowPlusMinus = False
    Me.cvwContacts.Size = New System.Drawing.Size(498, 359)
    Me.cvwContacts.TabIndex = 0
    '
    'frmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(522, 438)
    Me.Controls.Add(Me.cbStatus)
    Me.Controls.Add(Me.tbDisplayName)
    Me.Controls.Add(Me.bWriteContactList)
    Me.Controls.Add(Me.bSignOut)
    Me.Controls.Add(Me.cvwContacts)
    Me.Controls.Add(Me.bSignIn)
    Me.Name = "frmMain"
    Me.Text = "Messenger.NET"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents bSignIn As System.Windows.Forms.Button
  Friend WithEvents cvwContacts As MessengerDotNET.ContactView
  Friend WithEvents bSignOut As System.Windows.Forms.Button
  Friend WithEvents bWriteContactList As System.Windows.Forms.Button
  Friend WithEvents tbDisplayName As System.Windows.Forms.TextBox
  Friend WithEvents cbStatus As System.Windows.Forms.ComboBox

End Class
