/*
 * A Windows Forms test panel that drives the dshdr2 HSMS-SS driver calls and logs every result
 * code to txtLog. The buttons must be used in order: start the driver, then a port, then a device.
 * After that, fixed sample messages can be sent, and each is built item by item in an unmanaged
 * buffer that the sender frees. Polling, started by hand or by a successful device start, runs
 * through timer1 and btnPollDevice_Click. It reads messages that arrived and replies that
 * completed, and answers primary messages in reqmsg_proc. When detail display is selected,
 * disp_msg_detail walks a message item by item and prints it as indented lists, tracking nesting
 * in the shared level and L_n fields.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace dshdr2Sample
{
    public partial class formMain : Form
    {
        /// <summary>
        /// Size of every unmanaged message buffer allocated here for sending and receiving. It is
        /// 16 bytes larger than ITEM_BUFF_SIZE.
        /// </summary>
        private const int MSG_BUFF_SIZE = 262160;
        /// <summary>
        /// Capacity used when reading one B, A or J item for display.
        /// </summary>
        private const int ITEM_BUFF_SIZE = 262144;
        private byte[] sbuff = new byte[MSG_BUFF_SIZE];
        private byte[] rbuff = new byte[MSG_BUFF_SIZE];

        /// <summary>
        /// Port number taken from cbPort's index when a port is started or stopped.
        /// </summary>
        private int port;
        /// <summary>
        /// Device number last taken from cbDevice by start, stop or poll. The send methods use this
        /// stored value, not the current combo selection, so changing the combo alone does not
        /// redirect sends.
        /// </summary>
        private int device;
        /// <summary>
        /// Transaction id written by D_SendRequest for outgoing primary messages.
        /// </summary>
        private int s_trid;
        /// <summary>
        /// Transaction id written by D_PollDevice. The same id is then passed to D_Receive,
        /// D_SendResponse or D_FreeTrid for that event.
        /// </summary>
        private int p_trid;
        /// <summary>
        /// Label printed in the detail header for a sent message. R_MSG is the label for a received
        /// one.
        /// </summary>
        private const string S_MSG = "send";
        private const string R_MSG = "recv";
        /// <summary>
        /// Holds the remaining element count of each open list, indexed by nesting level.
        /// disp_msg_detail doubles the array when nesting reaches its length, so 64 levels grow to
        /// 128.
        /// </summary>
        private int[] L_n = new int[64];     // レベル毎のnelementを保存
        /// <summary>
        /// Current list nesting depth while printing. Zero means no list is open. It sets the
        /// indentation of each printed line.
        /// </summary>
        private int level;                   // 出力レベル

        //
        // 初期化
        //

        public formMain()
        {
            InitializeComponent();
        }


        /// <summary>
        /// Resets the form to a known idle state. Both timers are stopped and the lamp is dark
        /// until a device starts.
        /// </summary>
        private void formMain_Load(object sender, EventArgs e)
        {
            this.Top = 0;
            this.Left = 0;
            timer1.Enabled = false;
            timer2.Enabled = false;
            ready_lamp.BackColor = Color.Black;

            txtLog.Text = "";
            // Index 1 of cbLog is the "show message details" entry. Every send and receive path
            // checks for index 1 before printing item contents.
            this.cbLog.SelectedIndex = 1;

            // The port combo index is used directly as the port number, so its four entries map to
            // ports 0 to 3.
            this.cbPort.Items.Clear();
            this.cbPort.Items.Add("Port-0");
            this.cbPort.Items.Add("Port-1");
            this.cbPort.Items.Add("Port-2");
            this.cbPort.Items.Add("Port-3");
            this.cbPort.SelectedIndex = 1;

            this.cbDevice.Items.Clear();
            // Fills entries for devices 0 to 127. The selected index becomes the device number
            // passed to the driver.
            for (int i = 0; i < 128; i++)
            {
                this.cbDevice.Items.Add("Device-" + i);
            }
            this.cbDevice.SelectedIndex = 1;

            this.btnStartDriver.Focus();
        }

        private void btnExit_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// Appends a line plus CRLF to the log. PutLog below writes without a line break, so an
        /// indentation prefix can be emitted first and the item text finished by OutLog.
        /// </summary>
        private void OutLog(string str)
        {
            txtLog.AppendText(str + "\r\n");
        }

        private void PutLog(string str)
        {
            txtLog.AppendText(str);
        }

        private void btnGetSerialNo_Click(object sender, EventArgs e)
        {
            // The driver writes the serial number as a zero-terminated ANSI string into this
            // 256-byte unmanaged block. The block is freed after conversion.
            IntPtr str_p = Marshal.AllocCoTaskMem(256);
            dshdr2.D_GetSerialNo(str_p);
            string s = Marshal.PtrToStringAnsi(str_p);
            OutLog("S/N = "  + s);
            Marshal.FreeCoTaskMem(str_p);
        }

        private void btnStartDriver_Click(object sender, EventArgs e)
        {
            // The driver is started with this definition file name. The returned code is only
            // logged, so later buttons must be used only after a zero result is seen.
            string name = "comm.def";
            int ei = dshdr2.D_StartDriver(name);
            OutLog(" D_StartDriver() = " + ei);
        }

        private void btnStopDriver_Click(object sender, EventArgs e)
        {
            // Polling is stopped before the driver is stopped, so that a timer tick does not call
            // D_PollDevice on a stopped driver.
            this.timer1.Enabled = false;
            int ei = dshdr2.D_StopDriver();
            OutLog(" D_StopDriver() = " + ei);
        }

        private void btnStartPort_Click(object sender, EventArgs e)
        {
            port = cbPort.SelectedIndex;
            int ei = dshdr2.D_StartPort(port);
            OutLog(" D_StartPort(" + port + ") = " + ei);
        }

        private void btnStartDevice_Click(object sender, EventArgs e)
        {
            // Records the device for later sends and polls before starting it.
            device = cbDevice.SelectedIndex;
            int ei = dshdr2.D_StartDevice(device);
            OutLog(" D_StartDeveice(" + device + ") = " + ei);
            // On a zero result, polling is switched on and the ready lamp begins refreshing every
            // 500 ms.
            if (ei == 0)
            {
                // btnAutoPoll_Click toggles polling, so it is called only when polling is off.
                // Calling it while polling was on would turn polling off.
                if (!this.timer1.Enabled)
                    btnAutoPoll_Click(sender, e);
                this.timer2.Interval = 500;
                this.timer2.Enabled = true;
            }
        }

        private void btnStopPort_Click(object sender, EventArgs e)
        {
            port = cbPort.SelectedIndex;
            int ei = dshdr2.D_StopPort(port);
            OutLog(" D_SopPort(" + port + ") = " + ei);
        }

        private void btnStopDevice_Click(object sender, EventArgs e)
        {
            device = cbDevice.SelectedIndex;
            int ei = dshdr2.D_StopDevice(device);
            OutLog(" D_StopDeveice(" + device + ") = " + ei);
        }
        

        /// <summary>
        /// Sends an S1F13 with no items. D_SendRequest fills s_trid, and the reply is later picked
        /// up by the poll path as case 2.
        /// </summary>
        private void btnS1F13_Click(object sender, EventArgs e)
        {
            DSHMSG smsg = new DSHMSG();
            setup_dshmsg_for_send(ref smsg, 1, 13, 1);

            int ei = dshdr2.D_SendRequest(device, ref smsg, ref s_trid);
            OutLog(" D_SendRequest(" + device + ") = " + ei);
            if (ei == 0 && this.cbLog.SelectedIndex == 1)
                disp_msg_detail(ref smsg, S_MSG);

            // The buffer from setup_dshmsg_for_send is unmanaged and belongs to this method, so it
            // is freed whether or not the send succeeded.
            Marshal.FreeCoTaskMem(smsg.buffer);
        }

        private void btnS5F1_Click(object sender, EventArgs e)
        {
            send_S5F1();
        }

        /// <summary>
        /// Builds and sends an S5F1 whose body is a list of three items: a one-byte B of 129, a U4
        /// of 0x1234 (4660), and a 40-character ASCII item.
        /// </summary>
        private void send_S5F1()
        {
            int ei, x = 0;

            DSHMSG smsg = new DSHMSG();
            setup_dshmsg_for_send(ref smsg, 5, 1, 1);

            // This loop runs once and is used as a block that any failed put can break out of. x
            // counts the puts that succeeded before a failure, for example 2 when the U4 put
            // fails.
            for (; ; )
            {
                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 3);
                if (ei < 0) break;
                x++;

                byte b = 128 + 1;
                ei = dshdr2.D_PutItem_B(ref smsg, (int)DSHDR2.ITEM_TYPE.T_B, ref b, 1);
                if (ei < 0) break;
                x++;

                uint u4 = 0x1234;
                ei = dshdr2.D_PutItem_U4(ref smsg, (int)DSHDR2.ITEM_TYPE.T_U4, ref u4, 1);
                if (ei < 0) break;
                x++;

                string s = "ALTX------123456789012345678901234567890";
                ei = dshdr2.D_PutItem_A(ref smsg, (int)DSHDR2.ITEM_TYPE.T_A, s, 40);
                break;
            }
            // A failed build still owns the buffer, so it is freed here before returning without
            // sending.
            if (ei < 0)
            {
                OutLog(" S5F1 PutItem error x = " + x.ToString());
                Marshal.FreeCoTaskMem(smsg.buffer);
                return;
            }

            ei = dshdr2.D_SendRequest(device, ref smsg, ref s_trid);
            OutLog(" D_SendRequest(" + device + ") = " + ei);
            if (ei == 0 && this.cbLog.SelectedIndex == 1)
                disp_msg_detail(ref smsg, S_MSG);

            Marshal.FreeCoTaskMem(smsg.buffer);
        }

        private void btnS6F11_Click(object sender, EventArgs e)
        {
            send_S6F11();
        }

        /// <summary>
        /// Builds and sends an S6F11 with the nested shape L[3]{U4 0x159, U4 3000000, L[1]{L[2]{U4
        /// 2011, L[2]{A[40], I4 123456789}}}}. The list counts must match the items that follow,
        /// because the driver builds the nesting from them.
        /// </summary>
        private void send_S6F11()
        {
            int ei, x = 0;

            DSHMSG smsg = new DSHMSG();
            setup_dshmsg_for_send(ref smsg, 6, 11, 1);

            // Single-pass block as in send_S5F1. The A put does not increment x, so a failure of
            // either the A or the I4 put reports x = 7.
            for (; ; )
            {
                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 3);
                if (ei < 0) break;
                x++;

                uint u4 = 0x159;
                ei = dshdr2.D_PutItem_U4(ref smsg, (int)DSHDR2.ITEM_TYPE.T_U4, ref u4, 1);
                if (ei < 0) break;
                x++;

                u4 = 3000000;
                ei = dshdr2.D_PutItem_U4(ref smsg, (int)DSHDR2.ITEM_TYPE.T_U4, ref u4, 1);
                if (ei < 0) break;
                x++;

                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 1);
                if (ei < 0) break;
                x++;

                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 2);
                if (ei < 0) break;
                x++;

                u4 = 2011;
                ei = dshdr2.D_PutItem_U4(ref smsg, (int)DSHDR2.ITEM_TYPE.T_U4, ref u4, 1);
                if (ei < 0) break;
                x++;

                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 2);
                if (ei < 0) break;
                x++;

                string s = "MSGx------123456789012345678901234567890";
                ei = dshdr2.D_PutItem_A(ref smsg, (int)DSHDR2.ITEM_TYPE.T_A, s, 40);
                if (ei < 0) break;

                int i4 = 123456789;
                ei = dshdr2.D_PutItem_I4(ref smsg, (int)DSHDR2.ITEM_TYPE.T_I4, ref i4, 1);
                break;
            }
            if (ei < 0)
            {
                OutLog(" S6F11 PutItem error x = " + x.ToString());
                Marshal.FreeCoTaskMem(smsg.buffer);
                return;
            }

            ei = dshdr2.D_SendRequest(device, ref smsg, ref s_trid);
            OutLog(" D_SendRequest(" + device + ") = " + ei);
            if (ei == 0 && this.cbLog.SelectedIndex == 1)
                disp_msg_detail(ref smsg, S_MSG);

            Marshal.FreeCoTaskMem(smsg.buffer);
        }

        private void btnS2F31_Click(object sender, EventArgs e)
        {
            send_S2F31();
        }

        /// <summary>
        /// Builds and sends an S2F31 whose only item is a 16-character ASCII value.
        /// </summary>
        private void send_S2F31()
        {
            int ei;
            int x = 0;

            DSHMSG smsg = new DSHMSG();
            setup_dshmsg_for_send(ref smsg, 2, 31, 1);
            // A-ITEM(16): 時刻
            string s = "2009011211344502";
            ei = dshdr2.D_PutItem_A(ref smsg, (int)DSHDR2.ITEM_TYPE.T_A, s, 16);
            if (ei < 0)
            {
                OutLog(" S2F31 PutItem error x = " + x.ToString());
                Marshal.FreeCoTaskMem(smsg.buffer);
                return;
            }

            ei = dshdr2.D_SendRequest(device, ref smsg, ref s_trid);
            OutLog(" D_SendRequest(" + device + ") = " + ei);
            if (ei == 0 && this.cbLog.SelectedIndex == 1)
                disp_msg_detail(ref smsg, S_MSG);

            Marshal.FreeCoTaskMem(smsg.buffer);
        }
 

        /// <summary>
        /// Prepares a DSHMSG for building. It allocates a MSG_BUFF_SIZE unmanaged buffer, sets the
        /// stream and function, and calls D_InitItemPut so later D_PutItem calls append from the
        /// start. The caller owns smsg.buffer and must free it on every path.
        /// </summary>
        private void setup_dshmsg_for_send(ref DSHMSG smsg, uint s, uint f, uint wbit)
        {
            Array.Resize(ref rbuff, MSG_BUFF_SIZE);
            IntPtr p = Marshal.AllocCoTaskMem(MSG_BUFF_SIZE); // 送信バッファをアンマネージ側で作る
            smsg.buffer = p; 
            smsg.length = MSG_BUFF_SIZE;
            smsg.wbit = wbit;
            smsg.stream = s;
            smsg.function = f;
            // This assignment runs after the wbit parameter has been stored, so every message
            // prepared here leaves with wbit 1. A caller that wants 0 must set it afterwards, as
            // s1f13_proc does.
            smsg.wbit = 1;   // S5F1 S6F11 S2F31 2006.07.07
            dshdr2.D_InitItemPut(ref smsg);
            return;
        }

        /// <summary>
        /// Polls the stored device once. The return code selects the action: 1 means a message
        /// arrived, 2 means a reply to one of our requests completed, and -14 means the reply timed
        /// out. Other codes are ignored, which includes the idle case when nothing happened.
        /// </summary>
        private void btnPollDevice_Click(object sender, EventArgs e)
        {
            device = cbDevice.SelectedIndex;
            DSHMSG dshmsg = new DSHMSG();
            int ei = dshdr2.D_PollDevice(device, ref dshmsg, ref p_trid);
            switch (ei)
            {
                case 1:      // メッセージを受信 D_PollDevice
                    // D_PollDevice reports the incoming length in dshmsg.length. A buffer 10 bytes
                    // larger is allocated, and length is raised to match before D_Receive copies
                    // the message in.
                    dshmsg.buffer = Marshal.AllocCoTaskMem(dshmsg.length + 10);
                    dshmsg.length += 10;
                    ei = dshdr2.D_Receive(p_trid, ref dshmsg);
                    OutLog(" D_Receive(" + device + ") = " + ei);
                    OutLog("ei=" + ei);
                    if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                        disp_msg_detail(ref dshmsg, R_MSG);
                    // Incoming primary messages are answered with the same transaction id in
                    // reqmsg_proc before the receive buffer is released.
                    reqmsg_proc(p_trid, ref dshmsg);
                    Marshal.FreeCoTaskMem(dshmsg.buffer);
                    break;

                case 2:      // リクエストの送信完了 D_PollDevice
                    OutLog(" D_SendRequest() = OK(poll)");
                    dshmsg.buffer = Marshal.AllocCoTaskMem(dshmsg.length + 10);
                    dshmsg.length += 10;
                    ei = dshdr2.D_Receive(p_trid, ref dshmsg);
                    OutLog(" D_Receive(" + device + ") = " + ei);
                    // This transaction ends with the reply, so its id is returned to the driver
                    // once the reply has been received.
                    dshdr2.D_FreeTrid(p_trid);
                    if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                        disp_msg_detail(ref dshmsg, R_MSG);
                    Marshal.FreeCoTaskMem(dshmsg.buffer);
                    break;

                case -14:  // リクエストのreplyのタイムアウト D_ReceiveReply
                    OutLog(" T3 timeout");
                    // The timed-out transaction's id is freed so it can be reused.
                    dshdr2.D_FreeTrid(p_trid);
                    break;
                default:
                    // その他のエラー
                    break;
            }
        }

        /// <summary>
        /// Returns two spaces per level. For example, level 3 gives six spaces.
        /// </summary>
        private string make_indent(int n)
        {
            string s = "";
            while (n > 0)
            {
                s += "  ";
                n--;
            }
            return s;
        }

        /// <summary>
        /// Called after each non-list item, and after each empty list, is printed. It counts that
        /// item against the innermost open list. When a list's count reaches zero, it prints the
        /// closing " &gt;" one level out, and it repeats for the parent, because a finished child
        /// list counts as one element of its parent. Trace for the tail of S6F11: after I4, L_n[4]
        /// drops 1→0, L_n[3] 1→0, L_n[2] 1→0 and L_n[1] 1→0. That prints four closing brackets at
        /// indents 3, 2, 1 and 0.
        /// </summary>
        private void ck_level()
        {
            if (level < 0)
                return;
            for (; ; )
            {
                L_n[level]--;
                if (L_n[level] != 0)
                    break;
                level--;
                string mi = make_indent(level);
                PutLog(mi);
                OutLog(" >");
                // Once the outermost list has closed, the walk stops without touching level 0.
                if (level <= 0)
                    break;
            }
        }

        /// <summary>
        /// Prints every item of a message in order. D_InitItemGet rewinds the item reader, and
        /// rmsg.next then gives the type code of the item about to be read. Each disp_ helper reads
        /// that item, which advances next. The loop ends on T_STOP or on an unknown type code.
        /// </summary>
        private void disp_msg_detail(ref DSHMSG rmsg, string s_r_msg)
        {
            dshdr2.D_InitItemGet(ref rmsg);
            int i4 = dshdr2.D_GetItemSize(ref rmsg, rmsg.next, 100);
            OutLog("----------");
            OutLog(" S" + rmsg.stream + "F" + rmsg.function + "  " + s_r_msg + " length=" + rmsg.length);
            int stop = 0;
            // Nesting starts at zero for each message. L_n entries above level are overwritten as
            // new lists open.
            level = 0;
            while (stop == 0)
            {
                switch (rmsg.next)
                {
                    case (int)DSHDR2.ITEM_TYPE.T_L:      // memo:Lは　CODE_LISTの定義と同じ
                        int ei = disp_L(ref rmsg);
                        // A non-empty list opens a new level whose element count is the list size.
                        // Its parent is not counted down until this child closes in ck_level.
                        if (ei > 0)
                        {
                            level++;
                            if (level >= L_n.Length)
                                Array.Resize(ref L_n, L_n.Length * 2);
                            L_n[level] = ei;
                        }
                        else if (ei == 0)
                        {
                            ck_level();
                        }

                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_B:
                        disp_B(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_BOOL:
                        disp_BOOL(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_A:
                        disp_A(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_J:
                        disp_J(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_I1:
                        disp_I1(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_I2:
                        disp_I2(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_I4:
                        disp_I4(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_I8:
                        disp_I8(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_U1:
                        disp_U1(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_U2:
                        disp_U2(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_U4:
                        disp_U4(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_U8:
                        disp_U8(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_F4:
                        disp_F4(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_F8:
                        disp_F8(ref rmsg);
                        ck_level();
                        break;
                    case (int)DSHDR2.ITEM_TYPE.T_STOP:
                        stop = 1;
                        break;
                    default:
                        OutLog(" ItemError " + rmsg.next);
                        stop = 1;
                        break;
                }
            }
            OutLog("");
        }

        /// <summary>
        /// Reads a list header with no buffer, and the result is the element count. The header is
        /// printed at the current level before the caller increments it. An empty list's closing
        /// bracket is printed here because no child item will trigger ck_level.
        /// </summary>
        private int disp_L(ref DSHMSG rmsg)
        {
            int ei = dshdr2.D_GetItem(ref rmsg, rmsg.next, IntPtr.Zero, 0);
            String mi = make_indent(level);
            PutLog(mi);
            OutLog(" <L " + ei);
            if (ei == 0)
            {
                PutLog(mi);
                OutLog(" >");
            }
            return ei;
        }

        private void disp_B(ref DSHMSG rmsg)
        {
            // B items can be long, so a full ITEM_BUFF_SIZE array is allocated. The first element
            // is passed by ref as the start of the output area, and ei is the number of bytes
            // written. A single byte 129 prints as " <B[1] = 129>".
            byte[] n = new byte[ITEM_BUFF_SIZE];
            int ei = dshdr2.D_GetItem_B(ref rmsg, rmsg.next, ref n[0], ITEM_BUFF_SIZE);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <B[0]>");
            else if (ei > 0)
            {
                string s = " <B[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
                OutLog("ITEM_B get error");
        }

        private void disp_BOOL(ref DSHMSG rmsg)
        {
            // BOOL values are read into 32 bytes and printed as their numeric byte values.
            byte[] n = new byte[32];
            int ei = dshdr2.D_GetItem_BOOL(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <BOOL[0]>");
            else if (ei > 0)
            {
                string s = " <BOOL[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
                OutLog("ITEM_BOOL get error");
        }

        private void disp_A(ref DSHMSG rmsg)
        {
            // The text item is read into unmanaged memory. It has no terminator of its own, so a
            // zero byte is written at offset ei before it is converted, which relies on ei being
            // smaller than ITEM_BUFF_SIZE.
            IntPtr n = Marshal.AllocCoTaskMem(ITEM_BUFF_SIZE);
            int ei = dshdr2.D_GetItem(ref rmsg, rmsg.next, n, ITEM_BUFF_SIZE);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <A[0]>");
            else if (ei > 0)
            {
                Marshal.WriteByte(n, ei, 0);    // アイテムの終端はNull  2006.07.26
                string s = Marshal.PtrToStringAnsi(n);
                // If the converted string is shorter than ei, for example because an embedded zero
                // byte ended it early, spaces pad it back to the item's byte length.
                while (s.Length < ei)
                    s += " ";
                OutLog(" <A[" + ei + "] = \"" + s + "\">");
            }
            else
                OutLog(" ITEM_A get error");
            Marshal.FreeCoTaskMem(n);
        }

        private void disp_J(ref DSHMSG rmsg)
        {
            // Same read, terminate and pad sequence as disp_A, applied to a J item.
            IntPtr n = Marshal.AllocCoTaskMem(ITEM_BUFF_SIZE);
            int ei = dshdr2.D_GetItem(ref rmsg, rmsg.next, n, ITEM_BUFF_SIZE);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <J[0]>");
            else if (ei > 0)
            {
                Marshal.WriteByte(n, ei, 0);    // アイテムの終端はNull  2006.07.26
                string s = Marshal.PtrToStringAnsi(n);
                while (s.Length < ei)
                    s += " ";
                OutLog(" <J[" + ei + "] = \"" + s + "\">");
            }
            else
                OutLog(" ITEM_A get error");
            Marshal.FreeCoTaskMem(n);
        }

        private void disp_I1(ref DSHMSG rmsg)
        {
            // Each numeric reader gets a 32-element array of its own element type, and 32 is
            // passed as the size. ei is the element count, and the elements are printed
            // comma-separated.
            sbyte[] n = new sbyte[32];
            int ei = dshdr2.D_GetItem_I1(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <I1[0]>");
            else if (ei > 0)
            {
                string s = " <I1[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_I1 get error");
            }
        }

        private void disp_U1(ref DSHMSG rmsg)
        {
            byte[] n = new byte[32];
            int ei = dshdr2.D_GetItem_U1(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <U1[0]>");
            else if (ei > 0)
            {
                string s = " <U1[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_I1 get error");
            }
        }

        private void disp_I2(ref DSHMSG rmsg)
        {
            Int16[] n = new Int16[32];
            int ei = dshdr2.D_GetItem_I2(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <I2[0]>");
            else if (ei > 0)
            {
                string s = " <I2[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_I2 get error");
            }
        }

        private void disp_U2(ref DSHMSG rmsg)
        {
            UInt16[] n = new UInt16[32];
            int ei = dshdr2.D_GetItem_U2(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <U2[0]>");
            else if (ei > 0)
            {
                string s = " <U2[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_U2 get error");
            }
        }

        /// <summary>
        /// Same pattern for I4. The S6F11 sample's I4 prints as " &lt;I4[1] = 123456789&gt;".
        /// </summary>
        private void disp_I4(ref DSHMSG rmsg)
        {
            Int32[] n = new Int32[32];
            int ei = dshdr2.D_GetItem_I4(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <I4[0]>");
            else if (ei > 0)
            {
                string s = " <I4[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_I4 get error");
            }
        }

        /// <summary>
        /// Same pattern for U4. The value 0x1234 from S5F1 prints as 4660, because elements are
        /// formatted in decimal.
        /// </summary>
        private void disp_U4(ref DSHMSG rmsg)
        {
            UInt32[] n = new UInt32[32];
            int ei = dshdr2.D_GetItem_U4(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <U4[0]>");
            else if (ei > 0)
            {
                string s = " <U4[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_U4 get error");
            }
        }

        private void disp_I8(ref DSHMSG rmsg)
        {
            Int64[] n = new Int64[32];
            int ei = dshdr2.D_GetItem_I8(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <I8[0]>");
            else if (ei > 0)
            {
                string s = " <I8[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_I8 get error");
            }
        }

        private void disp_U8(ref DSHMSG rmsg)
        {
            UInt64[] n = new UInt64[32];
            int ei = dshdr2.D_GetItem_U8(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <U8[0]>");
            else if (ei > 0)
            {
                string s = " <U8[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_U8 get error");
            }
        }
        
        /// <summary>
        /// Same pattern for F4. Values are formatted by the default Single-to-string conversion.
        /// </summary>
        private void disp_F4(ref DSHMSG rmsg)
        {
            Single[] n = new Single[32];
            int ei = dshdr2.D_GetItem_F4(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <F4[0]>");
            else if (ei > 0)
            {
                string s = " <F4[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_F4 get error");
            }
        }

        private void disp_F8(ref DSHMSG rmsg)
        {
            Double[] n = new Double[32];
            int ei = dshdr2.D_GetItem_F8(ref rmsg, rmsg.next, ref n[0], 32);
            String mi = make_indent(level);
            PutLog(mi);
            if (ei == 0)
                OutLog(" <F8[0]>");
            else if (ei > 0)
            {
                string s = " <F8[" + ei + "] = ";
                for (int k = 0; k < ei; k++)
                {
                    if (k > 0)
                        s += ",";
                    s += n[k];
                }
                OutLog(s + ">");
            }
            else
            {
                OutLog("ITEM_F8 get error");
            }
        }


        // 
        //
        // メッセージデータ処理　
        //
        //

        private void reqmsg_proc(int trid, ref DSHMSG rmsg)
        {
            // Answers one received primary message, using the transaction id it arrived with. A
            // reply message is prepared up front with the same stream, function 0, wbit 0, no
            // items and its own buffer. Each branch either sends its own response and sets
            // reply_flag, or leaves that prepared message to be sent at the end.
            int ei;
            // Only the low seven bits select the stream, so the W-bit carried in the top bit of
            // the SECS stream byte does not affect the switch.
            uint s = rmsg.stream & 0x7f;
            uint f = rmsg.function;
            DSHMSG smsg = new DSHMSG();
            smsg.buffer = Marshal.AllocCoTaskMem(MSG_BUFF_SIZE);
            smsg.length = MSG_BUFF_SIZE;
            smsg.stream = s;
            smsg.function = 0;
            smsg.wbit = 0;
            int reply_flag = 0;
            dshdr2.D_InitItemPut(ref smsg);

            switch (s)
            {
                case 1: // Stream-1
                    switch (f)
                    {
                        // S1F14 is built and sent inside s1f13_proc with a separate buffer.
                        // reply_flag is set so the prepared message is not sent as well.
                        case 13:   // S1F13   S1F14-send
                            OutLog(" S1F13 received");
                            s1f13_proc(trid, ref rmsg);
                            reply_flag = 1;
                            break;
                        default:
                            break;
                    }
                    break;
                // Stream 2 sets no flag, so its messages get the prepared function-0 reply at the
                // end. The same happens for stream 1 functions other than 13.
                case 2: // Stream-2
                    break;
                case 3: // Stream-3
                    // Stream 3 requests are answered with S9F3, built in a separate DSHMSG rather
                    // than in smsg.
                    DSHMSG tmsg = new DSHMSG();
                    tmsg.stream = 9;
                    tmsg.function = 3;
                    tmsg.wbit = 0;
                    dshdr2.D_InitItemPut(ref tmsg);
                    ei = dshdr2.D_SendResponse(ref tmsg, trid);
                    reply_flag = 1;
                    break;
                case 5: // Stream-5
                    switch (f)
                    {
                        case 1:     // S5F1 
                            OutLog(" S5F1 received");
                            // Reuses the prepared message as S5F2 with a single B item of 0.
                            smsg.function = 2;  // S5F2
                            byte b = 0;
                            dshdr2.D_PutItem_B(ref smsg, (int)DSHDR2.ITEM_TYPE.T_B, ref b, 1);
                            ei = dshdr2.D_SendResponse(ref smsg, trid);
                            if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                                disp_msg_detail(ref smsg, S_MSG);
                            if (ei < 0)
                                OutLog(" S5F2 response error");
                            reply_flag = 1;
                            break;
                        default:
                            // Any other stream 5 function is answered with S9F5, which SECS-II
                            // uses for an unrecognized function. The stream 6 default does the
                            // same.
                            smsg.stream = 9;
                            smsg.function = 5;
                            ei = dshdr2.D_SendResponse(ref smsg, trid);
                            if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                                disp_msg_detail(ref smsg, S_MSG);
                            if (ei < 0)
                                OutLog(" S" + s + "F" + f + " response error");
                            reply_flag = 1;
                            break;
                    }
                    break;
                case 6: // Stream-6
                    switch (f)
                    {
                        case 11:    // S6F11
                            OutLog(" S6F11 received");
                            // Reuses the prepared message as S6F12 with a single B item of 0.
                            smsg.function = 12;
                            byte b = 0;
                            dshdr2.D_PutItem_B(ref smsg, (int)DSHDR2.ITEM_TYPE.T_B, ref b, 1);
                            ei = dshdr2.D_SendResponse(ref smsg, trid);
                            if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                                disp_msg_detail(ref smsg, S_MSG);
                            if (ei < 0)
                                OutLog(" S6F12 response error");
                            reply_flag = 1;
                            break;
                        default:
                            smsg.stream = 9;
                            smsg.function = 5;
                            ei = dshdr2.D_SendResponse(ref smsg, trid);
                            if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                                disp_msg_detail(ref smsg, S_MSG);
                            if (ei < 0)
                                OutLog(" S" + s + "F" + f + " response error");
                            reply_flag = 1;
                            break;
                    }
                    break;
                default:
                    // Streams with no case are answered with S9F3, which SECS-II uses for an
                    // unrecognized stream.
                    smsg.stream = 9;
                    smsg.function = 3;
                    ei = dshdr2.D_SendResponse(ref smsg, trid);
                    if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                        disp_msg_detail(ref smsg, S_MSG);
                    if (ei < 0)
                        OutLog(" S" + s + "F" + f + " response error");
                    reply_flag = 1;
                    break;
            }
            // Reached with reply_flag 0 only for stream 2 and for stream 1 functions other than
            // 13. The untouched prepared message goes out with function 0 and no items.
            if (reply_flag == 0)  // default  undefine-stream の時以外は reply
            {
                ei = dshdr2.D_SendResponse(ref smsg, trid);
                if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                    disp_msg_detail(ref smsg, S_MSG);
            }
            // Frees the prepared reply buffer on every path, including when a branch sent a
            // different message.
            Marshal.FreeCoTaskMem(smsg.buffer);
        }

        /// <summary>
        /// Builds S1F14, whose function is the received function plus 1, with the body L[2]{B 0,
        /// L[2]{A[6], A[7]}}, and sends it as the response on the received transaction. x is 1 when
        /// the B or the inner list put fails, 2 when the first A fails, and 3 when the last A
        /// fails.
        /// </summary>
        private void s1f13_proc(int trid, ref DSHMSG rmsg)
        {
            DSHMSG smsg = new DSHMSG();
            setup_dshmsg_for_send(ref smsg, rmsg.stream, rmsg.function + 1, 0);
            // setup_dshmsg_for_send always leaves wbit at 1, so it is cleared here because a reply
            // must not ask for a further reply.
            smsg.wbit = 0;
            int ei = 0;
            int x  = 0;
            string s, t;
            byte b;
            for (; ; )
            {
                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 2);
                if (ei < 0) break;
                x++;

                b = 0;
                ei = dshdr2.D_PutItem_B(ref smsg, (int)DSHDR2.ITEM_TYPE.T_B, ref b, 1);
                if (ei < 0) break;

                ei = dshdr2.D_PutItem(ref smsg, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 2);
                if (ei < 0) break;
                x++;

                s = "DSH100";
                ei = dshdr2.D_PutItem_A(ref smsg, (int)DSHDR2.ITEM_TYPE.T_A, s, 6);
                if (ei < 0) break;
                x++;

                t = "VER2.00";
                ei = dshdr2.D_PutItem_A(ref smsg, (int)DSHDR2.ITEM_TYPE.T_A, t, 7);
                break;
            }
            if (ei < 0)
            {
                OutLog(" PutItem err 位置 =" + x);
            }
            else
            {
                ei = dshdr2.D_SendResponse(ref smsg, trid);
                OutLog(" S1F14 send response 結果 =" + ei);
                if (ei >= 0 && this.cbLog.SelectedIndex == 1)
                    disp_msg_detail(ref smsg, S_MSG);
            }
            Marshal.FreeCoTaskMem(smsg.buffer);
        }

        /// <summary>
        /// With timer1 enabled, each tick runs one manual poll, so received messages are handled on
        /// the UI thread between other clicks.
        /// </summary>
        private void timer1_Tick(object sender, EventArgs e)
        {
            btnPollDevice_Click(sender, e);
        }

        private void btnAutoPoll_Click(object sender, EventArgs e)
        {
            if (!timer1.Enabled)
            {
                // Polls every 10 ms while enabled. The button caption shows the action the next
                // click will take.
                this.timer1.Interval = 10;
                this.timer1.Enabled = true;
                btnAutoPoll.Text = "StopPoll";
            }
            else
            {
                this.timer1.Enabled = false;
                btnAutoPoll.Text = "StartPoll";
            }
        }

        private void btnGetFreeTRID_Click(object sender, EventArgs e)
        {
            int ntrid = 0;
            // The driver writes the count of free transaction ids into ntrid. The return code is
            // not logged.
            int ei = dshdr2.D_GetDebugInfo_trid(1, ref ntrid);
            OutLog(" 空きtrid数 = " + ntrid);
        }

        private void btnErase_Click(object sender, EventArgs e)
        {
            this.txtLog.Text="";
        }

        private void btnStatus_Click(object sender, EventArgs e)
        {
            int ei;
            int d = cbDevice.SelectedIndex;
            
            // D_CheckReady returns 0 for a ready device. The device is read from the combo at
            // click time, not from the stored device field.
            ei = dshdr2.D_CheckReady(d);
            if (ei == 0)
            {
                OutLog(" device-" + d + " is ready (slected)");
            }
            else
            {
                OutLog(" device-" + d + " is not ready");
            }
        }

        /// <summary>
        /// Runs every 500 ms after a device starts successfully. The lamp turns green when the
        /// selected device reports ready and black otherwise.
        /// </summary>
        private void timer2_Tick(object sender, EventArgs e)
        {
            int ei;
            int d = cbDevice.SelectedIndex;

            ei = dshdr2.D_CheckReady(d);
            if (ei == 0)
            {
                ready_lamp.BackColor = Color.Lime;
            }
            else
            {
                ready_lamp.BackColor = Color.Black;
            }
        }
    }
}
