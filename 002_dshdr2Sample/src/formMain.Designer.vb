<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cbLog = New System.Windows.Forms.ComboBox
        Me.btnGetFreeTRID = New System.Windows.Forms.Button
        Me.btnAutoPoll = New System.Windows.Forms.Button
        Me.txtLog = New System.Windows.Forms.TextBox
        Me.btnGetSerialNo = New System.Windows.Forms.Button
        Me.cbDevice = New System.Windows.Forms.ComboBox
        Me.timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnExit = New System.Windows.Forms.Button
        Me.cbPort = New System.Windows.Forms.ComboBox
        Me.btnS5F1 = New System.Windows.Forms.Button
        Me.btnS2F31 = New System.Windows.Forms.Button
        Me.btnErase = New System.Windows.Forms.Button
        Me.btnPollDevice = New System.Windows.Forms.Button
        Me.btnStopDevice = New System.Windows.Forms.Button
        Me.btnStopPort = New System.Windows.Forms.Button
        Me.btnStopDriver = New System.Windows.Forms.Button
        Me.btnS6F11 = New System.Windows.Forms.Button
        Me.btnS1F13 = New System.Windows.Forms.Button
        Me.btnStartDevice = New System.Windows.Forms.Button
        Me.btnStartPort = New System.Windows.Forms.Button
        Me.btnStartDriver = New System.Windows.Forms.Button
        Me.btnStatus = New System.Windows.Forms.Button
        Me.label1 = New System.Windows.Forms.Label
        Me.ready_lamp = New System.Windows.Forms.Button
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'cbLog
        '
        Me.cbLog.FormattingEnabled = True
        Me.cbLog.Items.AddRange(New Object() {"ﾒｯｾｰｼﾞ詳細表示しない", "ﾒｯｾｰｼﾞ詳細表示する"})
        Me.cbLog.Location = New System.Drawing.Point(196, 219)
        Me.cbLog.Name = "cbLog"
        Me.cbLog.Size = New System.Drawing.Size(137, 20)
        Me.cbLog.TabIndex = 39
        '
        'btnGetFreeTRID
        '
        Me.btnGetFreeTRID.Location = New System.Drawing.Point(225, 294)
        Me.btnGetFreeTRID.Name = "btnGetFreeTRID"
        Me.btnGetFreeTRID.Size = New System.Drawing.Size(109, 26)
        Me.btnGetFreeTRID.TabIndex = 38
        Me.btnGetFreeTRID.Text = "空きTRID数"
        Me.btnGetFreeTRID.UseVisualStyleBackColor = True
        '
        'btnAutoPoll
        '
        Me.btnAutoPoll.Location = New System.Drawing.Point(225, 165)
        Me.btnAutoPoll.Name = "btnAutoPoll"
        Me.btnAutoPoll.Size = New System.Drawing.Size(109, 22)
        Me.btnAutoPoll.TabIndex = 37
        Me.btnAutoPoll.Text = "Start Poll"
        Me.btnAutoPoll.UseVisualStyleBackColor = True
        '
        'txtLog
        '
        Me.txtLog.AcceptsReturn = True
        Me.txtLog.Font = New System.Drawing.Font("ＭＳ 明朝", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.txtLog.Location = New System.Drawing.Point(350, 9)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(553, 366)
        Me.txtLog.TabIndex = 36
        Me.txtLog.WordWrap = False
        '
        'btnGetSerialNo
        '
        Me.btnGetSerialNo.Location = New System.Drawing.Point(225, 326)
        Me.btnGetSerialNo.Name = "btnGetSerialNo"
        Me.btnGetSerialNo.Size = New System.Drawing.Size(109, 26)
        Me.btnGetSerialNo.TabIndex = 34
        Me.btnGetSerialNo.Text = "D_GetSerialNo"
        Me.btnGetSerialNo.UseVisualStyleBackColor = True
        '
        'cbDevice
        '
        Me.cbDevice.FormattingEnabled = True
        Me.cbDevice.Location = New System.Drawing.Point(130, 83)
        Me.cbDevice.Name = "cbDevice"
        Me.cbDevice.Size = New System.Drawing.Size(83, 20)
        Me.cbDevice.TabIndex = 33
        '
        'timer1
        '
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(246, 381)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(88, 26)
        Me.btnExit.TabIndex = 35
        Me.btnExit.Text = "終了"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'cbPort
        '
        Me.cbPort.FormattingEnabled = True
        Me.cbPort.Location = New System.Drawing.Point(130, 49)
        Me.cbPort.Name = "cbPort"
        Me.cbPort.Size = New System.Drawing.Size(83, 20)
        Me.cbPort.TabIndex = 32
        '
        'btnS5F1
        '
        Me.btnS5F1.Location = New System.Drawing.Point(9, 193)
        Me.btnS5F1.Name = "btnS5F1"
        Me.btnS5F1.Size = New System.Drawing.Size(109, 22)
        Me.btnS5F1.TabIndex = 24
        Me.btnS5F1.Text = "Send S5F1"
        Me.btnS5F1.UseVisualStyleBackColor = True
        '
        'btnS2F31
        '
        Me.btnS2F31.Location = New System.Drawing.Point(9, 325)
        Me.btnS2F31.Name = "btnS2F31"
        Me.btnS2F31.Size = New System.Drawing.Size(109, 26)
        Me.btnS2F31.TabIndex = 28
        Me.btnS2F31.Text = "SendS2F31"
        Me.btnS2F31.UseVisualStyleBackColor = True
        '
        'btnErase
        '
        Me.btnErase.Location = New System.Drawing.Point(455, 381)
        Me.btnErase.Name = "btnErase"
        Me.btnErase.Size = New System.Drawing.Size(109, 26)
        Me.btnErase.TabIndex = 31
        Me.btnErase.Text = "ログ画面の消去"
        Me.btnErase.UseVisualStyleBackColor = True
        '
        'btnPollDevice
        '
        Me.btnPollDevice.Location = New System.Drawing.Point(225, 126)
        Me.btnPollDevice.Name = "btnPollDevice"
        Me.btnPollDevice.Size = New System.Drawing.Size(109, 22)
        Me.btnPollDevice.TabIndex = 30
        Me.btnPollDevice.Text = "D_PollDevice"
        Me.btnPollDevice.UseVisualStyleBackColor = True
        '
        'btnStopDevice
        '
        Me.btnStopDevice.Location = New System.Drawing.Point(225, 80)
        Me.btnStopDevice.Name = "btnStopDevice"
        Me.btnStopDevice.Size = New System.Drawing.Size(109, 26)
        Me.btnStopDevice.TabIndex = 29
        Me.btnStopDevice.Text = "D_StopDevice"
        Me.btnStopDevice.UseVisualStyleBackColor = True
        '
        'btnStopPort
        '
        Me.btnStopPort.Location = New System.Drawing.Point(225, 48)
        Me.btnStopPort.Name = "btnStopPort"
        Me.btnStopPort.Size = New System.Drawing.Size(109, 26)
        Me.btnStopPort.TabIndex = 27
        Me.btnStopPort.Text = "D_StopPort"
        Me.btnStopPort.UseVisualStyleBackColor = True
        '
        'btnStopDriver
        '
        Me.btnStopDriver.Location = New System.Drawing.Point(225, 16)
        Me.btnStopDriver.Name = "btnStopDriver"
        Me.btnStopDriver.Size = New System.Drawing.Size(109, 26)
        Me.btnStopDriver.TabIndex = 26
        Me.btnStopDriver.Text = "D_StopDriver"
        Me.btnStopDriver.UseVisualStyleBackColor = True
        '
        'btnS6F11
        '
        Me.btnS6F11.Location = New System.Drawing.Point(9, 221)
        Me.btnS6F11.Name = "btnS6F11"
        Me.btnS6F11.Size = New System.Drawing.Size(109, 26)
        Me.btnS6F11.TabIndex = 25
        Me.btnS6F11.Text = "Send_S6F11"
        Me.btnS6F11.UseVisualStyleBackColor = True
        '
        'btnS1F13
        '
        Me.btnS1F13.Location = New System.Drawing.Point(9, 165)
        Me.btnS1F13.Name = "btnS1F13"
        Me.btnS1F13.Size = New System.Drawing.Size(109, 22)
        Me.btnS1F13.TabIndex = 23
        Me.btnS1F13.Text = "Send S1F13"
        Me.btnS1F13.UseVisualStyleBackColor = True
        '
        'btnStartDevice
        '
        Me.btnStartDevice.Location = New System.Drawing.Point(9, 79)
        Me.btnStartDevice.Name = "btnStartDevice"
        Me.btnStartDevice.Size = New System.Drawing.Size(109, 26)
        Me.btnStartDevice.TabIndex = 22
        Me.btnStartDevice.Text = "D_StartDevice"
        Me.btnStartDevice.UseVisualStyleBackColor = True
        '
        'btnStartPort
        '
        Me.btnStartPort.Location = New System.Drawing.Point(9, 47)
        Me.btnStartPort.Name = "btnStartPort"
        Me.btnStartPort.Size = New System.Drawing.Size(109, 26)
        Me.btnStartPort.TabIndex = 21
        Me.btnStartPort.Text = "D_StartPort"
        Me.btnStartPort.UseVisualStyleBackColor = True
        '
        'btnStartDriver
        '
        Me.btnStartDriver.Location = New System.Drawing.Point(9, 15)
        Me.btnStartDriver.Name = "btnStartDriver"
        Me.btnStartDriver.Size = New System.Drawing.Size(109, 26)
        Me.btnStartDriver.TabIndex = 20
        Me.btnStartDriver.Text = "D_StartDriver"
        Me.btnStartDriver.UseVisualStyleBackColor = True
        '
        'btnStatus
        '
        Me.btnStatus.Location = New System.Drawing.Point(225, 261)
        Me.btnStatus.Name = "btnStatus"
        Me.btnStatus.Size = New System.Drawing.Size(109, 26)
        Me.btnStatus.TabIndex = 40
        Me.btnStatus.Text = "D_CheckReady"
        Me.btnStatus.UseVisualStyleBackColor = True
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(128, 23)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(60, 12)
        Me.label1.TabIndex = 45
        Me.label1.Text = "HSMS状態"
        '
        'ready_lamp
        '
        Me.ready_lamp.BackColor = System.Drawing.Color.Black
        Me.ready_lamp.Location = New System.Drawing.Point(196, 21)
        Me.ready_lamp.Name = "ready_lamp"
        Me.ready_lamp.Size = New System.Drawing.Size(17, 14)
        Me.ready_lamp.TabIndex = 44
        Me.ready_lamp.UseVisualStyleBackColor = False
        '
        'Timer2
        '
        '
        'formMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(913, 416)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.ready_lamp)
        Me.Controls.Add(Me.btnStatus)
        Me.Controls.Add(Me.cbLog)
        Me.Controls.Add(Me.btnGetFreeTRID)
        Me.Controls.Add(Me.btnAutoPoll)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnGetSerialNo)
        Me.Controls.Add(Me.cbDevice)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.cbPort)
        Me.Controls.Add(Me.btnS5F1)
        Me.Controls.Add(Me.btnS2F31)
        Me.Controls.Add(Me.btnErase)
        Me.Controls.Add(Me.btnPollDevice)
        Me.Controls.Add(Me.btnStopDevice)
        Me.Controls.Add(Me.btnStopPort)
        Me.Controls.Add(Me.btnStopDriver)
        Me.Controls.Add(Me.btnS6F11)
        Me.Controls.Add(Me.btnS1F13)
        Me.Controls.Add(Me.btnStartDevice)
        Me.Controls.Add(Me.btnStartPort)
        Me.Controls.Add(Me.btnStartDriver)
        Me.Name = "formMain"
        Me.Text = ".Net VB2008 DSHDR2 Sample Program "
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents cbLog As System.Windows.Forms.ComboBox
    Private WithEvents btnGetFreeTRID As System.Windows.Forms.Button
    Private WithEvents btnAutoPoll As System.Windows.Forms.Button
    Friend WithEvents txtLog As System.Windows.Forms.TextBox
    Private WithEvents btnGetSerialNo As System.Windows.Forms.Button
    Private WithEvents cbDevice As System.Windows.Forms.ComboBox
    Private WithEvents timer1 As System.Windows.Forms.Timer
    Private WithEvents btnExit As System.Windows.Forms.Button
    Private WithEvents cbPort As System.Windows.Forms.ComboBox
    Private WithEvents btnS5F1 As System.Windows.Forms.Button
    Private WithEvents btnS2F31 As System.Windows.Forms.Button
    Private WithEvents btnErase As System.Windows.Forms.Button
    Private WithEvents btnPollDevice As System.Windows.Forms.Button
    Private WithEvents btnStopDevice As System.Windows.Forms.Button
    Private WithEvents btnStopPort As System.Windows.Forms.Button
    Private WithEvents btnStopDriver As System.Windows.Forms.Button
    Private WithEvents btnS6F11 As System.Windows.Forms.Button
    Private WithEvents btnS1F13 As System.Windows.Forms.Button
    Private WithEvents btnStartDevice As System.Windows.Forms.Button
    Private WithEvents btnStartPort As System.Windows.Forms.Button
    Private WithEvents btnStartDriver As System.Windows.Forms.Button
    Private WithEvents btnStatus As System.Windows.Forms.Button
    Private WithEvents label1 As System.Windows.Forms.Label
    Private WithEvents ready_lamp As System.Windows.Forms.Button
    Private WithEvents Timer2 As System.Windows.Forms.Timer

End Class
