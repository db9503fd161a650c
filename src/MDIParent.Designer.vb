<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDIParent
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
        Me.components = New System.ComponentModel.Container()
        Me.cmdinbox = New System.Windows.Forms.Button()
        Me.lblin = New System.Windows.Forms.Label()
        Me.cmdoutbox = New System.Windows.Forms.Button()
        Me.lblout = New System.Windows.Forms.Label()
        Me.cmdsent = New System.Windows.Forms.Button()
        Me.lblsuc = New System.Windows.Forms.Label()
        Me.cmdfailure = New System.Windows.Forms.Button()
        Me.lblfail = New System.Windows.Forms.Label()
        Me.cmdschedule = New System.Windows.Forms.Button()
        Me.cmdAutoReplyEntry = New System.Windows.Forms.Button()
        Me.lblAutoReply = New System.Windows.Forms.Label()
        Me.tmrRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'cmdinbox
        '
        Me.cmdinbox.Location = New System.Drawing.Point(12, 12)
        Me.cmdinbox.Name = "cmdinbox"
        Me.cmdinbox.Size = New System.Drawing.Size(110, 23)
        Me.cmdinbox.TabIndex = 0
        Me.cmdinbox.Text = "Inbox"
        Me.cmdinbox.UseVisualStyleBackColor = True
        '
        'lblin
        '
        Me.lblin.AutoSize = True
        Me.lblin.Location = New System.Drawing.Point(128, 17)
        Me.lblin.Name = "lblin"
        Me.lblin.Size = New System.Drawing.Size(37, 13)
        Me.lblin.TabIndex = 1
        Me.lblin.Text = "Today"
        '
        'cmdoutbox
        '
        Me.cmdoutbox.Location = New System.Drawing.Point(12, 41)
        Me.cmdoutbox.Name = "cmdoutbox"
        Me.cmdoutbox.Size = New System.Drawing.Size(110, 23)
        Me.cmdoutbox.TabIndex = 2
        Me.cmdoutbox.Text = "Outbox"
        Me.cmdoutbox.UseVisualStyleBackColor = True
        '
        'lblout
        '
        Me.lblout.AutoSize = True
        Me.lblout.Location = New System.Drawing.Point(128, 46)
        Me.lblout.Name = "lblout"
        Me.lblout.Size = New System.Drawing.Size(37, 13)
        Me.lblout.TabIndex = 3
        Me.lblout.Text = "Today"
        '
        'cmdsent
        '
        Me.cmdsent.Location = New System.Drawing.Point(12, 70)
        Me.cmdsent.Name = "cmdsent"
        Me.cmdsent.Size = New System.Drawing.Size(110, 23)
        Me.cmdsent.TabIndex = 4
        Me.cmdsent.Text = "Sent"
        Me.cmdsent.UseVisualStyleBackColor = True
        '
        'lblsuc
        '
        Me.lblsuc.AutoSize = True
        Me.lblsuc.Location = New System.Drawing.Point(128, 75)
        Me.lblsuc.Name = "lblsuc"
        Me.lblsuc.Size = New System.Drawing.Size(37, 13)
        Me.lblsuc.TabIndex = 5
        Me.lblsuc.Text = "Today"
        '
        'cmdfailure
        '
        Me.cmdfailure.Location = New System.Drawing.Point(12, 99)
        Me.cmdfailure.Name = "cmdfailure"
        Me.cmdfailure.Size = New System.Drawing.Size(110, 23)
        Me.cmdfailure.TabIndex = 6
        Me.cmdfailure.Text = "Failure"
        Me.cmdfailure.UseVisualStyleBackColor = True
        '
        'lblfail
        '
        Me.lblfail.AutoSize = True
        Me.lblfail.Location = New System.Drawing.Point(128, 104)
        Me.lblfail.Name = "lblfail"
        Me.lblfail.Size = New System.Drawing.Size(37, 13)
        Me.lblfail.TabIndex = 7
        Me.lblfail.Text = "Today"
        '
        'cmdschedule
        '
        Me.cmdschedule.Location = New System.Drawing.Point(12, 128)
        Me.cmdschedule.Name = "cmdschedule"
        Me.cmdschedule.Size = New System.Drawing.Size(110, 23)
        Me.cmdschedule.TabIndex = 8
        Me.cmdschedule.Text = "Schedule"
        Me.cmdschedule.UseVisualStyleBackColor = True
        '
        'cmdAutoReplyEntry
        '
        Me.cmdAutoReplyEntry.Location = New System.Drawing.Point(12, 157)
        Me.cmdAutoReplyEntry.Name = "cmdAutoReplyEntry"
        Me.cmdAutoReplyEntry.Size = New System.Drawing.Size(110, 23)
        Me.cmdAutoReplyEntry.TabIndex = 9
        Me.cmdAutoReplyEntry.Text = "Auto Reply"
        Me.cmdAutoReplyEntry.UseVisualStyleBackColor = True
        '
        'lblAutoReply
        '
        Me.lblAutoReply.AutoSize = True
        Me.lblAutoReply.Location = New System.Drawing.Point(128, 162)
        Me.lblAutoReply.Name = "lblAutoReply"
        Me.lblAutoReply.Size = New System.Drawing.Size(37, 13)
        Me.lblAutoReply.TabIndex = 10
        Me.lblAutoReply.Text = "Today"
        '
        'tmrRefresh
        '
        Me.tmrRefresh.Enabled = True
        Me.tmrRefresh.Interval = 5000
        '
        'MDIParent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 420)
        Me.Controls.Add(Me.lblAutoReply)
        Me.Controls.Add(Me.cmdAutoReplyEntry)
        Me.Controls.Add(Me.cmdschedule)
        Me.Controls.Add(Me.lblfail)
        Me.Controls.Add(Me.cmdfailure)
        Me.Controls.Add(Me.lblsuc)
        Me.Controls.Add(Me.cmdsent)
        Me.Controls.Add(Me.lblout)
        Me.Controls.Add(Me.cmdoutbox)
        Me.Controls.Add(Me.lblin)
        Me.Controls.Add(Me.cmdinbox)
        Me.IsMdiContainer = True
        Me.Name = "MDIParent"
        Me.Text = "PribeZo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdinbox As System.Windows.Forms.Button
    Friend WithEvents lblin As System.Windows.Forms.Label
    Friend WithEvents cmdoutbox As System.Windows.Forms.Button
    Friend WithEvents lblout As System.Windows.Forms.Label
    Friend WithEvents cmdsent As System.Windows.Forms.Button
    Friend WithEvents lblsuc As System.Windows.Forms.Label
    Friend WithEvents cmdfailure As System.Windows.Forms.Button
    Friend WithEvents lblfail As System.Windows.Forms.Label
    Friend WithEvents cmdschedule As System.Windows.Forms.Button
    Friend WithEvents cmdAutoReplyEntry As System.Windows.Forms.Button
    Friend WithEvents lblAutoReply As System.Windows.Forms.Label
    Friend WithEvents tmrRefresh As System.Windows.Forms.Timer

End Class
