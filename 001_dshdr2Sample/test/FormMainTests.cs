/*
 * Runs formMain against the loaded library by clicking its buttons, picking combo items and
 * reading its log and ready lamp. Each test writes a comm.def into a temp folder, makes it the
 * working directory and opens form a. Tests that need a peer call Link, which opens form b on
 * Port-2 and Device-2 and waits until both lamps turn lime. Pump keeps the message loop running so
 * that timer-driven polling can deliver replies, timeouts and lamp changes. Dispose stops the
 * driver so that the next test can start it again. One test acts as the peer itself through direct
 * calls and measures the C heap with mallinfo2.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Xunit;

// The library's state is one per process, so the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace dshdr2Sample.Tests
{
    /// <summary>
    /// Drives formMain through its own buttons, combos and log. Form a uses Port-1 / Device-1; in the
    /// tests that need a peer, form b uses Port-2 / Device-2, which the test's comm.def joins to
    /// Port-1 over loopback, with a T3 of one second.
    /// </summary>
    public class FormMainTests : IDisposable
    {
        /// <summary>
        /// Opened for every test; it starts the driver whenever one is needed.
        /// </summary>
        private readonly formMain a;
        /// <summary>
        /// Opened only by Link and closed by Dispose when set.
        /// </summary>
        private formMain b;

        public FormMainTests()
        {
            // One fixed folder is reused, and comm.def in it is rewritten by each test.
            string dir = Path.Combine(Path.GetTempPath(), "dshdr2Sample.Tests.cs");
            Directory.CreateDirectory(dir);
            // Port 1 listens and port 2 connects to the same address and port, so two ports in one
            // process reach each other over loopback.
            File.WriteAllText(Path.Combine(dir, "comm.def"),
                "PORT 1 PASSIVE 127.0.0.1 15101\nPORT 2 ACTIVE 127.0.0.1 15101\nDEVICE 1 1 0 1\nDEVICE 2 2 0 1\n");
            // Makes the folder the working directory, against which a relative configuration path
            // resolves.
            Environment.CurrentDirectory = dir;
            a = Open();
        }

        public void Dispose()
        {
            // Stopping first matters: the library keeps one driver per process, and a later test's
            // start would otherwise return -3 instead of 0.
            dshdr2.D_StopDriver();
            a.Close();
            b?.Close();
        }

        private static formMain Open()
        {
            var f = new formMain();
            // The form must be shown, because PerformClick does nothing on a button that cannot be
            // selected.
            f.Show();
            return f;
        }

        /// <summary>
        /// PerformClick runs the handler synchronously, so the log already holds its lines when the
        /// call returns.
        /// </summary>
        private static void Click(Form f, string name) => ((Button)f.Controls[name]).PerformClick();

        private static ComboBox Combo(Form f, string name) => (ComboBox)f.Controls[name];

        /// <summary>
        /// Turns CRLF into LF so assertions can be written with \n alone.
        /// </summary>
        private static string Log(Form f) => f.Controls["txtLog"].Text.Replace("\r\n", "\n");

        /// <summary>
        /// Color equality also compares whether a color is named, so this matches only a lamp set
        /// to that same named color.
        /// </summary>
        private static bool Lamp(Form f, Color c) => f.Controls["ready_lamp"].BackColor == c;

        /// <summary>Lets the timers tick until the condition holds or the time is up.</summary>
        private static bool Pump(Func<bool> until, int ms = 5000)
        {
            var w = Stopwatch.StartNew();
            while (!until() && w.ElapsedMilliseconds < ms)
            {
                // DoEvents lets form timers tick on this thread; without it, polling and lamp
                // updates would never run while the test waits.
                Application.DoEvents();
                Thread.Sleep(5);
            }
            // Checked once more after the deadline, so a condition that came true on the last tick
            // still counts. Pump(() => false, n) is simply an n-millisecond wait that keeps
            // messages flowing.
            return until();
        }

        private void Link()
        {
            b = Open();
            // Only a starts the driver, since the library's driver is per process and a second
            // start would fail.
            Click(a, "btnStartDriver");
            Click(a, "btnStartPort");
            // Combo index n selects Port-n, as index 1 gives D_StartPort(1) and index 3 gives
            // D_StartPort(3).
            Combo(b, "cbPort").SelectedIndex = 2;
            Click(b, "btnStartPort");
            Click(a, "btnStartDevice");
            Combo(b, "cbDevice").SelectedIndex = 2;
            Click(b, "btnStartDevice");
            // Both lamps must turn lime within the default 5 seconds, or the linked tests fail
            // here.
            Assert.True(Pump(() => Lamp(a, Color.Lime) && Lamp(b, Color.Lime)));
        }

        [Fact]
        public void MainWindowOpensWithPort1Device1DetailLogAndBlackLamp()
        {
            Assert.Equal("Port-1", Combo(a, "cbPort").Text);
            Assert.Equal("Device-1", Combo(a, "cbDevice").Text);
            Assert.Equal(1, Combo(a, "cbLog").SelectedIndex);
            Assert.True(Lamp(a, Color.Black));
        }

        [Fact]
        public void ClearEmptiesTheLogAndExitClosesTheWindow()
        {
            Click(a, "btnGetSerialNo");
            Assert.NotEqual("", Log(a));
            Click(a, "btnErase");
            Assert.Equal("", Log(a));
            Click(a, "btnExit");
            Assert.True(a.IsDisposed);
        }

        [Fact]
        public void DriverStartsAndStopsAndStoppingEndsPolling()
        {
            Click(a, "btnStartDriver");
            // The second click logs -3, because the driver is already running.
            Click(a, "btnStartDriver");
            Click(a, "btnStartPort");
            Click(a, "btnStartDevice");
            Assert.Equal("StopPoll", a.Controls["btnAutoPoll"].Text);
            Click(a, "btnStopDriver");
            Assert.Contains(" D_StartDriver() = 0\n D_StartDriver() = -3\n", Log(a));
            Assert.EndsWith(" D_StopDriver() = 0\n", Log(a));
            // The poll timer stopped with the driver, so the toggle starts it again.
            Click(a, "btnAutoPoll");
            Assert.Equal("StopPoll", a.Controls["btnAutoPoll"].Text);
        }

        [Fact]
        public void PortStartsAndStopsAndItsMistakesAreReported()
        {
            Click(a, "btnStartPort");
            Click(a, "btnStartDriver");
            // Index 3 selects a port that comm.def does not define, which gives -9.
            Combo(a, "cbPort").SelectedIndex = 3;
            Click(a, "btnStartPort");
            Combo(a, "cbPort").SelectedIndex = 1;
            Click(a, "btnStartPort");
            Click(a, "btnStopPort");
            Click(a, "btnStopPort");
            // Assert.Equal on the whole log pins the order and shows that no other lines were
            // written. The second stop of a stopped port gives -7.
            Assert.Equal(" D_StartPort(1) = -2\n D_StartDriver() = 0\n D_StartPort(3) = -9\n D_StartPort(1) = 0\n"
                + " D_SopPort(1) = 0\n D_SopPort(1) = -7\n", Log(a));
        }

        [Fact]
        public void DeviceStartsWithAutoPollAndStopsAndAnUndefinedDeviceIsReported()
        {
            Click(a, "btnStartDriver");
            Click(a, "btnStartPort");
            Click(a, "btnStartDevice");
            Assert.Equal("StopPoll", a.Controls["btnAutoPoll"].Text);
            Click(a, "btnStopDevice");
            // Device 3 is undefined in comm.def, so the start gives -6.
            Combo(a, "cbDevice").SelectedIndex = 3;
            Click(a, "btnStartDevice");
            Assert.EndsWith(" D_StartDeveice(1) = 0\n D_StopDeveice(1) = 0\n D_StartDeveice(3) = -6\n", Log(a));
        }

        [Fact]
        public void CheckReadyAndLampFollowTheLink()
        {
            // Before Link no device is up, so the first status line reads not ready.
            Click(a, "btnStatus");
            Link();
            Click(a, "btnStatus");
            Assert.StartsWith(" device-1 is not ready\n", Log(a));
            Assert.EndsWith(" device-1 is ready (slected)\n", Log(a));
            // When b stops its device, a's lamp must also turn black, which shows that a notices
            // the broken link.
            Click(b, "btnStopDevice");
            Assert.True(Pump(() => Lamp(a, Color.Black) && Lamp(b, Color.Black)));
            Click(a, "btnStatus");
            Assert.EndsWith(" device-1 is not ready\n", Log(a));
        }

        [Fact]
        public void FreeTridCountDropsWhileARequestWaits()
        {
            Link();
            // With b's polling off, a's request stays unanswered, so its trid remains in use.
            Click(b, "btnAutoPoll");
            Click(a, "btnGetFreeTRID");
            Click(a, "btnS1F13");
            Click(a, "btnGetFreeTRID");
            Click(b, "btnAutoPoll");
            Assert.True(Pump(() => Log(a).Contains(" S1F14  recv")));
            Click(a, "btnGetFreeTRID");
            // The free count goes 32, then 31 while S1F13 waits, then back to 32 after S1F14
            // arrives.
            Assert.Equal(new[] { " 空きtrid数 = 32", " 空きtrid数 = 31", " 空きtrid数 = 32" },
                Log(a).Split('\n').Where(l => l.StartsWith(" 空きtrid数")));
        }

        [Fact]
        public void AReplyThatDoesNotComeBeforeT3IsReportedAndItsTridFreed()
        {
            Link();
            Click(b, "btnAutoPoll");
            Click(a, "btnS1F13");
            // With b not polling, a's one-second T3 expires well within Pump's 5 seconds.
            Assert.True(Pump(() => Log(a).Contains(" T3 timeout\n")));
            // The late reply finds no transaction waiting for it.
            Click(b, "btnAutoPoll");
            Assert.True(Pump(() => Log(b).Contains(" S1F14 send response 結果 =0")));
            // Gives any late reply time to reach a before the count is read.
            Pump(() => false, 300);
            Click(a, "btnGetFreeTRID");
            // The count back at 32 shows the timed-out trid was freed and the late reply took
            // none.
            Assert.EndsWith(" T3 timeout\n 空きtrid数 = 32\n", Log(a));
        }

        [Fact]
        public void SerialNumberShowsTheLibrarysText()
        {
            Click(a, "btnGetSerialNo");
            Assert.StartsWith("S/N = dshdr2 stand-in", Log(a));
        }

        [Fact]
        public void SendS1F13ShowsThePeersS1F14()
        {
            Link();
            Click(a, "btnS1F13");
            Assert.True(Pump(() => Log(a).Contains(" S1F14  recv")));
            Assert.Contains(" D_SendRequest(1) = 0\n----------\n S1F13  send length=0\n", Log(a));
            Assert.Contains(" S1F14  recv length=24\n <L 2\n   <B[1] = 0>\n   <L 2\n     <A[6] = \"DSH100\">\n"
                + "     <A[7] = \"VER2.00\">\n   >\n >\n", Log(a));
            Assert.Contains(" S1F13 received\n", Log(b));
        }

        [Fact]
        public void SendS5F1ShowsItsBodyAndThePeersS5F2()
        {
            Link();
            Click(a, "btnS5F1");
            Assert.True(Pump(() => Log(a).Contains(" S5F2  recv")));
            Assert.Contains(" S5F1  send length=53\n <L 3\n   <B[1] = 129>\n   <U4[1] = 4660>\n"
                + "   <A[40] = \"ALTX------123456789012345678901234567890\">\n >\n", Log(a));
            Assert.Contains(" S5F2  recv length=3\n <B[1] = 0>\n", Log(a));
            Assert.Contains(" S5F1 received\n----------\n S5F2  send length=3\n", Log(b));
        }

        [Fact]
        public void SendS6F11ShowsItsNestedBodyAndThePeersS6F12()
        {
            Link();
            Click(a, "btnS6F11");
            Assert.True(Pump(() => Log(a).Contains(" S6F12  recv")));
            Assert.Contains(" S6F11  send length=74\n <L 3\n   <U4[1] = 345>\n   <U4[1] = 3000000>\n   <L 1\n"
                + "     <L 2\n       <U4[1] = 2011>\n       <L 2\n"
                + "         <A[40] = \"MSGx------123456789012345678901234567890\">\n         <I4[1] = 123456789>\n"
                + "       >\n     >\n   >\n >\n", Log(a));
            Assert.Contains(" S6F12  recv length=3\n <B[1] = 0>\n", Log(a));
            Assert.Contains(" S6F11 received\n", Log(b));
        }

        [Fact]
        public void SendS2F31IsRefusedWithS2F0()
        {
            Link();
            Click(a, "btnS2F31");
            Assert.True(Pump(() => Log(a).Contains(" S2F0  recv")));
            Assert.Contains(" S2F31  send length=18\n <A[16] = \"2009011211344502\">\n", Log(a));
            Assert.Contains(" S2F0  recv length=0\n", Log(a));
            Assert.Contains(" S2F31  recv length=18\n", Log(b));
            Assert.Contains(" S2F0  send length=0\n", Log(b));
        }

        [Fact]
        public void PollByHandTakesTheWaitingMessageAndAutoPollToggles()
        {
            Link();
            // With a's polling off, b's S1F13 can reach a only through the hand poll below.
            Click(a, "btnAutoPoll");
            Assert.Equal("StartPoll", a.Controls["btnAutoPoll"].Text);
            Click(b, "btnS1F13");
            Pump(() => false, 300);
            Assert.DoesNotContain(" S1F13 received", Log(a));
            Click(a, "btnPollDevice");
            Assert.Contains(" S1F13 received", Log(a));
            Click(a, "btnAutoPoll");
            Assert.Equal("StopPoll", a.Controls["btnAutoPoll"].Text);
        }

        [StructLayout(LayoutKind.Sequential)]
        private struct MallInfo2
        {
            /// <summary>
            /// Mirrors glibc's mallinfo2, whose fields are all size_t, so UIntPtr matches their
            /// width.
            /// </summary>
            public UIntPtr arena, ordblks, smblks, hblks, hblkhd, usmblks, fsmblks, uordblks, fordblks, keepcost;
        }

        [DllImport("libc")]
        private static extern MallInfo2 mallinfo2();

        /// <summary>Bytes that the C heap hands out, mapped blocks included.</summary>
        private static long HeapInUse()
        {
            MallInfo2 m = mallinfo2();
            // uordblks is allocated arena bytes and hblkhd is bytes in mmapped blocks, so large
            // bodies count whichever way they were allocated.
            return (long)m.uordblks.ToUInt64() + (long)m.hblkhd.ToUInt64();
        }

        [Fact]
        public void PollFreesTheBufferOfEachRequestAndReplyItTakes()
        {
            // The test itself is the peer on Port-2 / Device-2, and its messages carry 60 KB bodies.
            Click(a, "btnStartDriver");
            Click(a, "btnStartPort");
            Click(a, "btnStartDevice");
            Click(a, "btnAutoPoll");
            // Index 0 turns detail off, so the 60 KB bodies are not written into the log on every
            // message.
            Combo(a, "cbLog").SelectedIndex = 0;
            // The test becomes the peer by starting Port-2 and Device-2 directly, because the
            // driver a started is shared.
            dshdr2.D_StartPort(2);
            dshdr2.D_StartDevice(2);
            Assert.True(Pump(() => dshdr2.D_CheckReady(2) == 0));
            var p = new DSHMSG();
            int trid = 0, taken = 0;
            // Pump asks once more after the wait, so each poll of the peer's keeps what it got.
            Func<int, bool> peer = ei =>
            {
                bool got = false;
                // p and trid are captured and written by ref, so the later D_FreeTrid and
                // D_SendResponse use what the last successful poll stored.
                return Pump(() => got || (got = dshdr2.D_PollDevice(2, ref p, ref trid) == ei));
            };
            Func<bool> poll = () =>
            {
                Click(a, "btnPollDevice");
                // A new D_Receive(1) = 0 line beyond the count taken so far means this click took
                // one more message.
                return Log(a).Split('\n').Count(l => l == " D_Receive(1) = 0") > taken;
            };
            long before = 0;
            // Round 0 runs before the baseline is taken, so the library's one-time growth is not
            // measured. Rounds 1 to 8 are measured.
            for (int k = 0; k < 9; k++)
            {
                // The first round grows the library's own buffers.
                if (k == 1)
                    before = HeapInUse();
                // 100 bytes over the 60000-byte body leave room for the item header.
                var m = new DSHMSG { buffer = Marshal.AllocCoTaskMem(60100), length = 60100, stream = 6, function = 11, wbit = 1 };
                dshdr2.D_InitItemPut(ref m);
                // One B item of 60000 zero bytes, with a count of 60000.
                Put(ref m, DSHDR2.ITEM_TYPE.T_B, new byte[60000], 60000);
                dshdr2.D_SendRequest(2, ref m, ref trid);
                Assert.True(Pump(poll));
                taken++;
                Assert.True(peer(2));
                dshdr2.D_FreeTrid(trid);
                Click(a, "btnS1F13");
                Assert.True(peer(1));
                // The same m, still holding its 60 KB body, is reused as the S1F14 reply, so a
                // also takes a 60 KB reply in each round.
                m.stream = 1;
                m.function = 14;
                m.wbit = 0;
                dshdr2.D_SendResponse(ref m, trid);
                Assert.True(Pump(poll));
                taken++;
                // Freed only after the response is sent, because D_SendResponse was given this
                // buffer.
                Marshal.FreeCoTaskMem(m.buffer);
            }
            // Eight rounds take sixteen 60 KB bodies; the heap may grow by less than five.
            Assert.InRange(HeapInUse() - before, long.MinValue, 300000);
        }

        [Fact]
        public void DetailOffShowsNoBodies()
        {
            Link();
            // Index 0 turns detail off, and the separator line is written only with detail on.
            Combo(a, "cbLog").SelectedIndex = 0;
            Click(a, "btnS5F1");
            Assert.True(Pump(() => Log(a).Contains(" D_Receive(1) = 0")));
            Assert.DoesNotContain("----------", Log(a));
        }

        [Fact]
        public void DetailShowsEveryItemTypeAndAnEmptyList()
        {
            Link();
            var m = new DSHMSG { buffer = Marshal.AllocCoTaskMem(1000), length = 1000, stream = 6, function = 11, wbit = 1 };
            dshdr2.D_InitItemPut(ref m);
            // A list of 15 counts the fifteen items that follow: the empty list and fourteen typed
            // items.
            dshdr2.D_PutItem(ref m, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 15);
            // A list of 0 has no children, so the log closes it at once.
            dshdr2.D_PutItem(ref m, (int)DSHDR2.ITEM_TYPE.T_L, IntPtr.Zero, 0);
            Put(ref m, DSHDR2.ITEM_TYPE.T_B, new byte[] { 1, 2 }, 2);
            Put(ref m, DSHDR2.ITEM_TYPE.T_BOOL, new byte[] { 1 }, 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_A, Encoding.ASCII.GetBytes("ab"), 2);
            Put(ref m, DSHDR2.ITEM_TYPE.T_J, Encoding.ASCII.GetBytes("jp"), 2);
            Put(ref m, DSHDR2.ITEM_TYPE.T_I1, new byte[] { 5 }, 1);
            // BitConverter gives little-endian bytes; the count is 1 value, even though the I2
            // takes 2 bytes.
            Put(ref m, DSHDR2.ITEM_TYPE.T_I2, BitConverter.GetBytes((short)-300), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_I4, BitConverter.GetBytes(-70000), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_I8, BitConverter.GetBytes(-5000000000L), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_U1, new byte[] { 200 }, 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_U2, BitConverter.GetBytes((ushort)60000), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_U4, BitConverter.GetBytes(4000000000u), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_U8, BitConverter.GetBytes(10000000000UL), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_F4, BitConverter.GetBytes(1.5f), 1);
            Put(ref m, DSHDR2.ITEM_TYPE.T_F8, BitConverter.GetBytes(-2.25), 1);
            int trid = 0;
            // Sent from device 2 to a directly, since b is idle; a's auto-poll takes it and logs
            // the body.
            Assert.Equal(0, dshdr2.D_SendRequest(2, ref m, ref trid));
            Marshal.FreeCoTaskMem(m.buffer);
            Assert.True(Pump(() => Log(a).Contains(" S6F11 received")));
            Assert.Contains(" <L 15\n   <L 0\n   >\n   <B[2] = 1,2>\n   <BOOL[1] = 1>\n   <A[2] = \"ab\">\n"
                + "   <J[2] = \"jp\">\n   <I1[1] = 5>\n   <I2[1] = -300>\n   <I4[1] = -70000>\n"
                + "   <I8[1] = -5000000000>\n   <U1[1] = 200>\n   <U2[1] = 60000>\n   <U4[1] = 4000000000>\n"
                + "   <U8[1] = 10000000000>\n   <F4[1] = 1.5>\n   <F8[1] = -2.25>\n >\n", Log(a));
        }

        private static void Put(ref DSHMSG m, DSHDR2.ITEM_TYPE t, byte[] data, int n)
        {
            // Copies the bytes into unmanaged memory so D_PutItem gets a raw pointer. n is an item
            // count, not data.Length.
            IntPtr p = Marshal.AllocCoTaskMem(data.Length);
            Marshal.Copy(data, 0, p, data.Length);
            // Every put must return 0, so a rejected item fails the test here and not later in the
            // log check.
            Assert.Equal(0, dshdr2.D_PutItem(ref m, (int)t, p, n));
            Marshal.FreeCoTaskMem(p);
        }

        [Fact]
        public void SendingBeforeTheDeviceIsReadyIsReported()
        {
            Click(a, "btnStartDriver");
            Click(a, "btnStartPort");
            Click(a, "btnStartDevice");
            Click(a, "btnS1F13");
            // The device is started but has no peer, so it is not ready and the request returns
            // -11.
            Assert.EndsWith(" D_SendRequest(1) = -11\n", Log(a));
        }
    }
}
