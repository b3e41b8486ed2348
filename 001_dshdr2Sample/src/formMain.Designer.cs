namespace dshdr2Sample
{
    partial class formMain
    {
        /// <summary>
        /// 必要なデザイナ変数です。
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// 使用中のリソースをすべてクリーンアップします。
        /// </summary>
        /// <param name="disposing">マネージ リソースを破棄する場合は true を指定し、その他の場合は false を指定します。</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows フォーム デザイナで生成されたコード

        /// <summary>
        /// デザイナ サポートに必要なメソッドです。このメソッドの内容を
        /// コード エディタで変更しないでください。
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.btnStartDriver = new System.Windows.Forms.Button();
            this.btnStartPort = new System.Windows.Forms.Button();
            this.btnStartDevice = new System.Windows.Forms.Button();
            this.btnS1F13 = new System.Windows.Forms.Button();
            this.btnS6F11 = new System.Windows.Forms.Button();
            this.btnErase = new System.Windows.Forms.Button();
            this.btnPollDevice = new System.Windows.Forms.Button();
            this.btnStopDevice = new System.Windows.Forms.Button();
            this.btnStopPort = new System.Windows.Forms.Button();
            this.btnStopDriver = new System.Windows.Forms.Button();
            this.btnS2F31 = new System.Windows.Forms.Button();
            this.btnS5F1 = new System.Windows.Forms.Button();
            this.cbPort = new System.Windows.Forms.ComboBox();
            this.cbDevice = new System.Windows.Forms.ComboBox();
            this.btnGetSerialNo = new System.Windows.Forms.Button();
            this.btnExit = new System.Windows.Forms.Button();
            this.txtLog = new System.Windows.Forms.TextBox();
            this.btnAutoPoll = new System.Windows.Forms.Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.btnGetFreeTRID = new System.Windows.Forms.Button();
            this.cbLog = new System.Windows.Forms.ComboBox();
            this.btnStatus = new System.Windows.Forms.Button();
            this.timer2 = new System.Windows.Forms.Timer(this.components);
            this.ready_lamp = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnStartDriver
            // 
            this.btnStartDriver.Location = new System.Drawing.Point(12, 19);
            this.btnStartDriver.Name = "btnStartDriver";
            this.btnStartDriver.Size = new System.Drawing.Size(109, 26);
            this.btnStartDriver.TabIndex = 0;
            this.btnStartDriver.Text = "D_StartDriver";
            this.btnStartDriver.UseVisualStyleBackColor = true;
            this.btnStartDriver.Click += new System.EventHandler(this.btnStartDriver_Click);
            // 
            // btnStartPort
            // 
            this.btnStartPort.Location = new System.Drawing.Point(12, 51);
            this.btnStartPort.Name = "btnStartPort";
            this.btnStartPort.Size = new System.Drawing.Size(109, 26);
            this.btnStartPort.TabIndex = 1;
            this.btnStartPort.Text = "D_StartPort";
            this.btnStartPort.UseVisualStyleBackColor = true;
            this.btnStartPort.Click += new System.EventHandler(this.btnStartPort_Click);
            // 
            // btnStartDevice
            // 
            this.btnStartDevice.Location = new System.Drawing.Point(12, 83);
            this.btnStartDevice.Name = "btnStartDevice";
            this.btnStartDevice.Size = new System.Drawing.Size(109, 26);
            this.btnStartDevice.TabIndex = 2;
            this.btnStartDevice.Text = "D_StartDevice";
            this.btnStartDevice.UseVisualStyleBackColor = true;
            this.btnStartDevice.Click += new System.EventHandler(this.btnStartDevice_Click);
            // 
            // btnS1F13
            // 
            this.btnS1F13.Location = new System.Drawing.Point(12, 169);
            this.btnS1F13.Name = "btnS1F13";
            this.btnS1F13.Size = new System.Drawing.Size(109, 22);
            this.btnS1F13.TabIndex = 3;
            this.btnS1F13.Text = "Send S1F13";
            this.btnS1F13.UseVisualStyleBackColor = true;
            this.btnS1F13.Click += new System.EventHandler(this.btnS1F13_Click);
            // 
            // btnS6F11
            // 
            this.btnS6F11.Location = new System.Drawing.Point(12, 225);
            this.btnS6F11.Name = "btnS6F11";
            this.btnS6F11.Size = new System.Drawing.Size(109, 26);
            this.btnS6F11.TabIndex = 5;
            this.btnS6F11.Text = "Send_S6F11";
            this.btnS6F11.UseVisualStyleBackColor = true;
            this.btnS6F11.Click += new System.EventHandler(this.btnS6F11_Click);
            // 
            // btnErase
            // 
            this.btnErase.Location = new System.Drawing.Point(458, 385);
            this.btnErase.Name = "btnErase";
            this.btnErase.Size = new System.Drawing.Size(109, 26);
            this.btnErase.TabIndex = 9;
            this.btnErase.Text = "ログ画面の消去";
            this.btnErase.UseVisualStyleBackColor = true;
            this.btnErase.Click += new System.EventHandler(this.btnErase_Click);
            // 
            // btnPollDevice
            // 
            this.btnPollDevice.Location = new System.Drawing.Point(228, 130);
            this.btnPollDevice.Name = "btnPollDevice";
            this.btnPollDevice.Size = new System.Drawing.Size(109, 22);
            this.btnPollDevice.TabIndex = 8;
            this.btnPollDevice.Text = "D_PollDevice";
            this.btnPollDevice.UseVisualStyleBackColor = true;
            this.btnPollDevice.Click += new System.EventHandler(this.btnPollDevice_Click);
            // 
            // btnStopDevice
            // 
            this.btnStopDevice.Location = new System.Drawing.Point(228, 84);
            this.btnStopDevice.Name = "btnStopDevice";
            this.btnStopDevice.Size = new System.Drawing.Size(109, 26);
            this.btnStopDevice.TabIndex = 7;
            this.btnStopDevice.Text = "D_StopDevice";
            this.btnStopDevice.UseVisualStyleBackColor = true;
            this.btnStopDevice.Click += new System.EventHandler(this.btnStopDevice_Click);
            // 
            // btnStopPort
            // 
            this.btnStopPort.Location = new System.Drawing.Point(228, 52);
            this.btnStopPort.Name = "btnStopPort";
            this.btnStopPort.Size = new System.Drawing.Size(109, 26);
            this.btnStopPort.TabIndex = 6;
            this.btnStopPort.Text = "D_StopPort";
            this.btnStopPort.UseVisualStyleBackColor = true;
            this.btnStopPort.Click += new System.EventHandler(this.btnStopPort_Click);
            // 
            // btnStopDriver
            // 
            this.btnStopDriver.Location = new System.Drawing.Point(228, 20);
            this.btnStopDriver.Name = "btnStopDriver";
            this.btnStopDriver.Size = new System.Drawing.Size(109, 26);
            this.btnStopDriver.TabIndex = 5;
            this.btnStopDriver.Text = "D_StopDriver";
            this.btnStopDriver.UseVisualStyleBackColor = true;
            this.btnStopDriver.Click += new System.EventHandler(this.btnStopDriver_Click);
            // 
            // btnS2F31
            // 
            this.btnS2F31.Location = new System.Drawing.Point(12, 329);
            this.btnS2F31.Name = "btnS2F31";
            this.btnS2F31.Size = new System.Drawing.Size(109, 26);
            this.btnS2F31.TabIndex = 6;
            this.btnS2F31.Text = "SendS2F31";
            this.btnS2F31.UseVisualStyleBackColor = true;
            this.btnS2F31.Click += new System.EventHandler(this.btnS2F31_Click);
            // 
            // btnS5F1
            // 
            this.btnS5F1.Location = new System.Drawing.Point(12, 197);
            this.btnS5F1.Name = "btnS5F1";
            this.btnS5F1.Size = new System.Drawing.Size(109, 22);
            this.btnS5F1.TabIndex = 4;
            this.btnS5F1.Text = "Send S5F1";
            this.btnS5F1.UseVisualStyleBackColor = true;
            this.btnS5F1.Click += new System.EventHandler(this.btnS5F1_Click);
            // 
            // cbPort
            // 
            this.cbPort.FormattingEnabled = true;
            this.cbPort.Location = new System.Drawing.Point(133, 53);
            this.cbPort.Name = "cbPort";
            this.cbPort.Size = new System.Drawing.Size(83, 20);
            this.cbPort.TabIndex = 12;
            // 
            // cbDevice
            // 
            this.cbDevice.FormattingEnabled = true;
            this.cbDevice.Location = new System.Drawing.Point(133, 87);
            this.cbDevice.Name = "cbDevice";
            this.cbDevice.Size = new System.Drawing.Size(83, 20);
            this.cbDevice.TabIndex = 13;
            // 
            // btnGetSerialNo
            // 
            this.btnGetSerialNo.Location = new System.Drawing.Point(228, 329);
            this.btnGetSerialNo.Name = "btnGetSerialNo";
            this.btnGetSerialNo.Size = new System.Drawing.Size(109, 26);
            this.btnGetSerialNo.TabIndex = 14;
            this.btnGetSerialNo.Text = "D_GetSerialNo";
            this.btnGetSerialNo.UseVisualStyleBackColor = true;
            this.btnGetSerialNo.Click += new System.EventHandler(this.btnGetSerialNo_Click);
            // 
            // btnExit
            // 
            this.btnExit.Location = new System.Drawing.Point(249, 385);
            this.btnExit.Name = "btnExit";
            this.btnExit.Size = new System.Drawing.Size(88, 26);
            this.btnExit.TabIndex = 15;
            this.btnExit.Text = "終了";
            this.btnExit.UseVisualStyleBackColor = true;
            this.btnExit.Click += new System.EventHandler(this.btnExit_Click);
            // 
            // txtLog
            // 
            this.txtLog.AcceptsReturn = true;
            this.txtLog.Font = new System.Drawing.Font("ＭＳ 明朝", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(128)));
            this.txtLog.Location = new System.Drawing.Point(353, 13);
            this.txtLog.Multiline = true;
            this.txtLog.Name = "txtLog";
            this.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtLog.Size = new System.Drawing.Size(553, 366);
            this.txtLog.TabIndex = 16;
            this.txtLog.WordWrap = false;
            // 
            // btnAutoPoll
            // 
            this.btnAutoPoll.Location = new System.Drawing.Point(228, 169);
            this.btnAutoPoll.Name = "btnAutoPoll";
            this.btnAutoPoll.Size = new System.Drawing.Size(109, 22);
            this.btnAutoPoll.TabIndex = 17;
            this.btnAutoPoll.Text = "Start Poll";
            this.btnAutoPoll.UseVisualStyleBackColor = true;
            this.btnAutoPoll.Click += new System.EventHandler(this.btnAutoPoll_Click);
            // 
            // timer1
            // 
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // btnGetFreeTRID
            // 
            this.btnGetFreeTRID.Location = new System.Drawing.Point(228, 297);
            this.btnGetFreeTRID.Name = "btnGetFreeTRID";
            this.btnGetFreeTRID.Size = new System.Drawing.Size(109, 26);
            this.btnGetFreeTRID.TabIndex = 18;
            this.btnGetFreeTRID.Text = "空きTRID数";
            this.btnGetFreeTRID.UseVisualStyleBackColor = true;
            this.btnGetFreeTRID.Click += new System.EventHandler(this.btnGetFreeTRID_Click);
            // 
            // cbLog
            // 
            this.cbLog.FormattingEnabled = true;
            this.cbLog.Items.AddRange(new object[] {
            "ﾒｯｾｰｼﾞ詳細表示しない",
            "ﾒｯｾｰｼﾞ詳細表示する"});
            this.cbLog.Location = new System.Drawing.Point(199, 223);
            this.cbLog.Name = "cbLog";
            this.cbLog.Size = new System.Drawing.Size(137, 20);
            this.cbLog.TabIndex = 19;
            // 
            // btnStatus
            // 
            this.btnStatus.Location = new System.Drawing.Point(227, 265);
            this.btnStatus.Name = "btnStatus";
            this.btnStatus.Size = new System.Drawing.Size(109, 26);
            this.btnStatus.TabIndex = 41;
            this.btnStatus.Text = "D_CheckReady";
            this.btnStatus.UseVisualStyleBackColor = true;
            this.btnStatus.Click += new System.EventHandler(this.btnStatus_Click);
            // 
            // timer2
            // 
            this.timer2.Tick += new System.EventHandler(this.timer2_Tick);
            // 
            // ready_lamp
            // 
            this.ready_lamp.BackColor = System.Drawing.Color.Black;
            this.ready_lamp.Location = new System.Drawing.Point(199, 26);
            this.ready_lamp.Name = "ready_lamp";
            this.ready_lamp.Size = new System.Drawing.Size(17, 14);
            this.ready_lamp.TabIndex = 42;
            this.ready_lamp.UseVisualStyleBackColor = false;
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(131, 28);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(60, 12);
            this.label1.TabIndex = 43;
            this.label1.Text = "HSMS状態";
            // 
            // formMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(913, 416);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.ready_lamp);
            this.Controls.Add(this.btnStatus);
            this.Controls.Add(this.cbLog);
            this.Controls.Add(this.btnGetFreeTRID);
            this.Controls.Add(this.btnAutoPoll);
            this.Controls.Add(this.txtLog);
            this.Controls.Add(this.btnExit);
            this.Controls.Add(this.btnGetSerialNo);
            this.Controls.Add(this.cbDevice);
            this.Controls.Add(this.cbPort);
            this.Controls.Add(this.btnS5F1);
            this.Controls.Add(this.btnS2F31);
            this.Controls.Add(this.btnErase);
            this.Controls.Add(this.btnPollDevice);
            this.Controls.Add(this.btnStopDevice);
            this.Controls.Add(this.btnStopPort);
            this.Controls.Add(this.btnStopDriver);
            this.Controls.Add(this.btnS6F11);
            this.Controls.Add(this.btnS1F13);
            this.Controls.Add(this.btnStartDevice);
            this.Controls.Add(this.btnStartPort);
            this.Controls.Add(this.btnStartDriver);
            this.Name = "formMain";
            this.Text = ".Net c#2008 DSHDR2 HSMS-SS通信ﾄﾞﾗｲﾊﾞｰ　ﾌﾟﾛｸﾞﾗﾑｻﾝﾌﾟﾙ";
            this.Load += new System.EventHandler(this.formMain_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnStartDriver;
        private System.Windows.Forms.Button btnStartPort;
        private System.Windows.Forms.Button btnStartDevice;
        private System.Windows.Forms.Button btnS1F13;
        private System.Windows.Forms.Button btnS6F11;
        private System.Windows.Forms.Button btnErase;
        private System.Windows.Forms.Button btnPollDevice;
        private System.Windows.Forms.Button btnStopDevice;
        private System.Windows.Forms.Button btnStopPort;
        private System.Windows.Forms.Button btnStopDriver;
        private System.Windows.Forms.Button btnS2F31;
        private System.Windows.Forms.Button btnS5F1;
        private System.Windows.Forms.ComboBox cbPort;
        private System.Windows.Forms.ComboBox cbDevice;
        private System.Windows.Forms.Button btnGetSerialNo;
        private System.Windows.Forms.Button btnExit;
        private System.Windows.Forms.Button btnAutoPoll;
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.Button btnGetFreeTRID;
        private System.Windows.Forms.ComboBox cbLog;
        internal System.Windows.Forms.TextBox txtLog;
        private System.Windows.Forms.Button btnStatus;
        private System.Windows.Forms.Timer timer2;
        private System.Windows.Forms.Button ready_lamp;
        private System.Windows.Forms.Label label1;
    }
}
