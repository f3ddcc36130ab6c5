<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Services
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
        Me.LstMember = New System.Windows.Forms.ListView()
        Me.LvID = New System.Windows.Forms.ColumnHeader()
        Me.LvCus_ID = New System.Windows.Forms.ColumnHeader()
        Me.LvMobile_Number = New System.Windows.Forms.ColumnHeader()
        Me.LvRequest = New System.Windows.Forms.ColumnHeader()
        Me.lvReply = New System.Windows.Forms.ColumnHeader()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.LblDate = New System.Windows.Forms.Label()
        Me.CmdRefresh = New System.Windows.Forms.Button()
        Me.TxtDate = New System.Windows.Forms.MaskedTextBox()
        Me.SuspendLayout()
        '
        'LstMember
        '
        Me.LstMember.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.LstMember.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.LvID, Me.LvCus_ID, Me.LvMobile_Number, Me.LvRequest, Me.lvReply})
        Me.LstMember.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LstMember.FullRowSelect = True
        Me.LstMember.GridLines = True
        Me.LstMember.HideSelection = False
        Me.LstMember.Location = New System.Drawing.Point(12, 37)
        Me.LstMember.Name = "LstMember"
        Me.LstMember.Size = New System.Drawing.Size(819, 409)
        Me.LstMember.TabIndex = 12
        Me.LstMember.UseCompatibleStateImageBehavior = False
        Me.LstMember.View = System.Windows.Forms.View.Details
        '
        'LvID
        '
        Me.LvID.Text = "SN"
        '
        'LvCus_ID
        '
        Me.LvCus_ID.Text = "Cus_ID"
        Me.LvCus_ID.Width = 75
        '
        'LvMobile_Number
        '
        Me.LvMobile_Number.Text = "Mobile_Number"
        Me.LvMobile_Number.Width = 120
        '
        'LvRequest
        '
        Me.LvRequest.Text = "Request"
        Me.LvRequest.Width = 80
        '
        'lvReply
        '
        Me.lvReply.Text = "Reply"
        Me.lvReply.Width = 450
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 600
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.Label1.Location = New System.Drawing.Point(689, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(142, 20)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "Waiting Request"
        '
        'LblDate
        '
        Me.LblDate.AutoSize = True
        Me.LblDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblDate.Location = New System.Drawing.Point(12, 9)
        Me.LblDate.Name = "LblDate"
        Me.LblDate.Size = New System.Drawing.Size(127, 20)
        Me.LblDate.TabIndex = 14
        Me.LblDate.Text = "Waiting Request"
        Me.LblDate.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'CmdRefresh
        '
        Me.CmdRefresh.Location = New System.Drawing.Point(573, 6)
        Me.CmdRefresh.Name = "CmdRefresh"
        Me.CmdRefresh.Size = New System.Drawing.Size(101, 23)
        Me.CmdRefresh.TabIndex = 15
        Me.CmdRefresh.Text = "Refresh"
        Me.CmdRefresh.UseVisualStyleBackColor = True
        '
        'TxtDate
        '
        Me.TxtDate.Location = New System.Drawing.Point(465, 8)
        Me.TxtDate.Mask = "####/##/##"
        Me.TxtDate.Name = "TxtDate"
        Me.TxtDate.Size = New System.Drawing.Size(102, 20)
        Me.TxtDate.TabIndex = 16
        '
        'Services
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(842, 456)
        Me.Controls.Add(Me.TxtDate)
        Me.Controls.Add(Me.CmdRefresh)
        Me.Controls.Add(Me.LblDate)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.LstMember)
        Me.Name = "Services"
        Me.Text = "Services"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents LstMember As System.Windows.Forms.ListView
    Friend WithEvents LvID As System.Windows.Forms.ColumnHeader
    Private WithEvents LvCus_ID As System.Windows.Forms.ColumnHeader
    Friend WithEvents LvMobile_Number As System.Windows.Forms.ColumnHeader
    Friend WithEvents LvRequest As System.Windows.Forms.ColumnHeader
    Private WithEvents lvReply As System.Windows.Forms.ColumnHeader
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents LblDate As System.Windows.Forms.Label
    Friend WithEvents CmdRefresh As System.Windows.Forms.Button
    Friend WithEvents TxtDate As System.Windows.Forms.MaskedTextBox
End Class
