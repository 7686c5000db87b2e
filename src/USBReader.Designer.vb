<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class USBReader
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
        Me.components = New System.ComponentModel.Container
        Me.StatusConnected = New System.Windows.Forms.TextBox
        Me.TxtTxData = New System.Windows.Forms.TextBox
        Me.TxtRxData = New System.Windows.Forms.TextBox
        Me.Button1 = New System.Windows.Forms.Button
        Me.bwdChannelDataTimer = New System.Windows.Forms.Timer(Me.components)
        Me.btnDisconnect = New System.Windows.Forms.Button
        Me.timeSyncTimer = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnClearBCD = New System.Windows.Forms.Button
        Me.btnConnect = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'StatusConnected
        '
        Me.StatusConnected.Location = New System.Drawing.Point(97, 536)
        Me.StatusConnected.Name = "StatusConnected"
        Me.StatusConnected.ReadOnly = True
        Me.StatusConnected.Size = New System.Drawing.Size(169, 20)
        Me.StatusConnected.TabIndex = 1
        '
        'TxtTxData
        '
        Me.TxtTxData.Location = New System.Drawing.Point(532, 94)
        Me.TxtTxData.Multiline = True
        Me.TxtTxData.Name = "TxtTxData"
        Me.TxtTxData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtTxData.Size = New System.Drawing.Size(475, 425)
        Me.TxtTxData.TabIndex = 3
        '
        'TxtRxData
        '
        Me.TxtRxData.Location = New System.Drawing.Point(12, 94)
        Me.TxtRxData.Multiline = True
        Me.TxtRxData.Name = "TxtRxData"
        Me.TxtRxData.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TxtRxData.Size = New System.Drawing.Size(514, 425)
        Me.TxtRxData.TabIndex = 4
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(719, 525)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(144, 29)
        Me.Button1.TabIndex = 5
        Me.Button1.Text = "Manual Write"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'timeSyncTimer
        '
        Me.timeSyncTimer.Interval = 60000
        '
        'btnDisconnect
        '
        Me.btnDisconnect.Location = New System.Drawing.Point(618, 525)
        Me.btnDisconnect.Name = "btnDisconnect"
        Me.btnDisconnect.Size = New System.Drawing.Size(95, 29)
        Me.btnDisconnect.TabIndex = 6
        Me.btnDisconnect.Text = "Disconnect"
        Me.btnDisconnect.UseVisualStyleBackColor = True
        Me.btnDisconnect.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(386, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(348, 24)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "WPT Host Application - USB Monitor"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(22, 67)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(169, 17)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Forward Channel Data"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(529, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(146, 17)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Back Channel Data"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(22, 537)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(69, 17)
        Me.Label4.TabIndex = 10
        Me.Label4.Text = "Status : "
        '
        'btnClearBCD
        '
        Me.btnClearBCD.Location = New System.Drawing.Point(869, 525)
        Me.btnClearBCD.Name = "btnClearBCD"
        Me.btnClearBCD.Size = New System.Drawing.Size(144, 29)
        Me.btnClearBCD.TabIndex = 11
        Me.btnClearBCD.Text = "Clear BCD Data"
        Me.btnClearBCD.UseVisualStyleBackColor = True
        '
        'btnConnect
        '
        Me.btnConnect.Location = New System.Drawing.Point(517, 525)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(95, 29)
        Me.btnConnect.TabIndex = 12
        Me.btnConnect.Text = "Connect"
        Me.btnConnect.UseVisualStyleBackColor = True
        Me.btnConnect.Visible = False
        '
        'USBReader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1019, 606)
        Me.Controls.Add(Me.btnConnect)
        Me.Controls.Add(Me.btnClearBCD)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDisconnect)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.TxtRxData)
        Me.Controls.Add(Me.TxtTxData)
        Me.Controls.Add(Me.StatusConnected)
        Me.Name = "USBReader"
        Me.Text = "USB_Reader"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusConnected As System.Windows.Forms.TextBox
    Friend WithEvents TxtTxData As System.Windows.Forms.TextBox
    Friend WithEvents TxtRxData As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents bwdChannelDataTimer As System.Windows.Forms.Timer
    Friend WithEvents btnDisconnect As System.Windows.Forms.Button
    Friend WithEvents timeSyncTimer As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnClearBCD As System.Windows.Forms.Button
    Friend WithEvents btnConnect As System.Windows.Forms.Button

End Class
