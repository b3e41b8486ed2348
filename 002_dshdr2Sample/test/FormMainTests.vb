' The library's state is one per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives formMain through its own buttons, combos and log. Form a uses Port-1 / Device-1; in the
''' tests that need a peer, form b uses Port-2 / Device-2, which the test's comm.def joins to Port-1
''' over loopback, with a T3 of one second.
''' </summary>
Public Class FormMainTests
    Implements IDisposable

    ''' <summary>
    ''' Form for Port-1 / Device-1, shown by the constructor, so every test starts with it open.
    ''' </summary>
    Private ReadOnly a As formMain
    ''' <summary>
    ''' Stays Nothing unless the test calls Link, which is why Dispose checks it before closing.
    ''' </summary>
    Private b As formMain

    Public Sub New()
        ' comm.def is rewritten in a fixed temp folder for every test instance, so each test sees
        ' the same two ports and two devices.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "dshdr2Sample.Tests.vb")
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, "comm.def"),
            "PORT 1 PASSIVE 127.0.0.1 15102" & vbLf & "PORT 2 ACTIVE 127.0.0.1 15102" & vbLf &
            "DEVICE 1 1 0 1" & vbLf & "DEVICE 2 2 0 1" & vbLf)
        ' Makes the folder holding comm.def the working directory before the form is created.
        Environment.CurrentDirectory = dir
        a = Open()
    End Sub

    ''' <summary>
    ''' Stops the process-wide driver before closing the forms, so the next test's constructor
    ''' begins with the driver stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        dshdr2.D_StopDriver()
        a.Close()
        If b IsNot Nothing Then b.Close()
    End Sub

    Private Shared Function Open() As formMain
        Dim f As New formMain
        f.Show()
        Return f
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal name As String)
        ' Controls are looked up by name and clicked as a user would, so each form's own handlers
        ' run.
        CType(f.Controls(name), Button).PerformClick()
    End Sub

    Private Shared Function Combo(ByVal f As Form, ByVal name As String) As ComboBox
        Return CType(f.Controls(name), ComboBox)
    End Function

    Private Shared Function Log(ByVal f As Form) As String
        ' Turns CRLF into LF so the expected strings can be built with vbLf alone.
        Return f.Controls("txtLog").Text.Replace(vbCrLf, vbLf)
    End Function

    Private Shared Function Lamp(ByVal f As Form, ByVal c As Color) As Boolean
        ' Going by the tests, Lime means the device is linked and ready, and Black means it is
        ' not.
        Return f.Controls("ready_lamp").BackColor = c
    End Function

    Private Shared Function FreeTrids() As Integer
        Dim n As Integer
        ' The count comes back through the ByRef argument; in these tests it is 32 when no request
        ' is waiting.
        dshdr2.D_GetDebugInfo_trid(dshdr2.AVAILABLE_TRID, n)
        Return n
    End Function

    ''' <summary>Lets the timers tick until the condition holds or the time is up.</summary>
    Private Shared Function Pump(ByVal until As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        ' A condition that never holds makes this a plain wait that still lets the form's timers
        ' run, as Pump(Function() False, 300) does.
        Dim w As Stopwatch = Stopwatch.StartNew()
        While Not until() AndAlso w.ElapsedMilliseconds < ms
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        ' The condition is checked once more after the loop, so one that turns true on the last
        ' tick still counts; a timeout returns False instead of throwing, and callers Assert the
        ' result.
        Return until()
    End Function

    Private Sub Link()
        ' Only a starts the driver, because the library's state is shared by both forms in the
        ' process.
        b = Open()
        Click(a, "btnStartDriver")
        Click(a, "btnStartPort")
        ' Combo index n selects Port-n, as the logged D_StartPort(3) for index 3 shows; index 2
        ' puts b on the loopback peer of Port-1.
        Combo(b, "cbPort").SelectedIndex = 2
        Click(b, "btnStartPort")
        Click(a, "btnStartDevice")
        Combo(b, "cbDevice").SelectedIndex = 2
        Click(b, "btnStartDevice")
        ' Both lamps must turn Lime within Pump's default five seconds, or the test fails here.
        Assert.True(Pump(Function() Lamp(a, Color.Lime) AndAlso Lamp(b, Color.Lime)))
    End Sub

    <Fact>
    Public Sub MainWindowOpensWithPort1Device1DetailLogAndBlackLamp()
        Assert.Equal("Port-1", Combo(a, "cbPort").Text)
        Assert.Equal("Device-1", Combo(a, "cbDevice").Text)
        Assert.Equal(1, Combo(a, "cbLog").SelectedIndex)
        Assert.True(Lamp(a, Color.Black))
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheLogAndExitClosesTheWindow()
        Click(a, "btnGetSerialNo")
        Assert.NotEqual("", Log(a))
        Click(a, "btnErase")
        Assert.Equal("", Log(a))
        Click(a, "btnExit")
        Assert.True(a.IsDisposed)
    End Sub

    <Fact>
    Public Sub DriverStartsAndStopsAndStoppingEndsPolling()
        Click(a, "btnStartDriver")
        ' Starting the driver a second time is expected to log -3 rather than restart it.
        Click(a, "btnStartDriver")
        Click(a, "btnStartPort")
        Click(a, "btnStartDevice")
        ' Starting the device turns auto polling on, so the toggle then reads StopPoll.
        Assert.Equal("StopPoll", a.Controls("btnAutoPoll").Text)
        Click(a, "btnStopDriver")
        Assert.Contains(" D_StartDriver() = 0" & vbLf & " D_StartDriver() = -3" & vbLf, Log(a))
        Assert.EndsWith(" D_StopDriver() = 0" & vbLf, Log(a))
        ' The poll timer stopped with the driver, so the toggle starts it again.
        Click(a, "btnAutoPoll")
        Assert.Equal("StopPoll", a.Controls("btnAutoPoll").Text)
    End Sub

    <Fact>
    Public Sub PortStartsAndStopsAndItsMistakesAreReported()
        ' Started before the driver, the port is expected to return -2.
        Click(a, "btnStartPort")
        Click(a, "btnStartDriver")
        Combo(a, "cbPort").SelectedIndex = 3
        Click(a, "btnStartPort")
        Combo(a, "cbPort").SelectedIndex = 1
        Click(a, "btnStartPort")
        Click(a, "btnStopPort")
        Click(a, "btnStopPort")
        ' The whole log is compared: -9 for Port-3, which comm.def does not define, and -7 for
        ' stopping Port-1 a second time.
        Assert.Equal(" D_StartPort(1) = -2" & vbLf & " D_StartDriver() = 0" & vbLf & " D_StartPort(3) = -9" & vbLf &
            " D_StartPort(1) = 0" & vbLf & " D_StopPort(1) = 0" & vbLf & " D_StopPort(1) = -7" & vbLf, Log(a))
    End Sub

    <Fact>
    Public Sub DeviceStartsWithAutoPollAndStopsAndAnUndefinedDeviceIsReported()
        Click(a, "btnStartDriver")
        Click(a, "btnStartPort")
        Click(a, "btnStartDevice")
        Assert.Equal("StopPoll", a.Controls("btnAutoPoll").Text)
        Click(a, "btnStopDevice")
        Combo(a, "cbDevice").SelectedIndex = 3
        ' Device-3 is not in comm.def, so D_StartDevice(3) is expected to return -6.
        Click(a, "btnStartDevice")
        Assert.EndsWith(" D_StartDevice(1) = 0" & vbLf & " D_StopDevice(1) = 0" & vbLf & " D_StartDevice(3) = -6" & vbLf, Log(a))
    End Sub

    <Fact>
    Public Sub CheckReadyAndLampFollowTheLink()
        ' Clicked before Link, this yields the first "not ready" line the test checks.
        Click(a, "btnStatus")
        Link()
        Click(a, "btnStatus")
        Assert.StartsWith(" device-1 is not ready" & vbLf, Log(a))
        Assert.EndsWith(" device-1 is ready (selected)" & vbLf, Log(a))
        ' Stopping b's device breaks the link, so both lamps return to Black.
        Click(b, "btnStopDevice")
        Assert.True(Pump(Function() Lamp(a, Color.Black) AndAlso Lamp(b, Color.Black)))
        Click(a, "btnStatus")
        Assert.EndsWith(" device-1 is not ready" & vbLf, Log(a))
    End Sub

    <Fact>
    Public Sub FreeTridCountDropsWhileARequestWaits()
        Link()
        ' With b not polling, the S1F13 stays unanswered and holds one transaction ID, so the free
        ' count falls from 32 to 31.
        Click(b, "btnAutoPoll")
        Click(a, "btnGetFreeTRID")
        Click(a, "btnS1F13")
        Click(a, "btnGetFreeTRID")
        ' Polling again lets b answer, and the ID is freed once a has the S1F14.
        Click(b, "btnAutoPoll")
        Assert.True(Pump(Function() Log(a).Contains(" S1F14  recv")))
        Click(a, "btnGetFreeTRID")
        Assert.Equal({" Free Trid = 32", " Free Trid = 31", " Free Trid = 32"},
            Log(a).Split(CChar(vbLf)).Where(Function(l) l.StartsWith(" Free Trid")))
    End Sub

    <Fact>
    Public Sub AReplyThatDoesNotComeBeforeT3IsReportedAndItsTridFreed()
        Link()
        ' b stops polling so no reply can arrive within T3.
        Click(b, "btnAutoPoll")
        Click(a, "btnS1F13")
        Assert.True(Pump(Function() Log(a).Contains(" T3 timeout" & vbLf)))
        ' The late reply finds no transaction waiting for it.
        Click(b, "btnAutoPoll")
        Assert.True(Pump(Function() Log(b).Contains(" S1F14 send response end =0")))
        ' Gives the late reply 300 ms to reach a; the final EndsWith proves it added no line after
        ' the timeout and that all 32 IDs are free.
        Pump(Function() False, 300)
        Click(a, "btnGetFreeTRID")
        Assert.EndsWith(" T3 timeout" & vbLf & " Free Trid = 32" & vbLf, Log(a))
    End Sub

    <Fact>
    Public Sub SerialNumberShowsTheLibrarysText()
        ' The driver is not started here.
        Click(a, "btnGetSerialNo")
        Assert.StartsWith("dshdr2 stand-in", Log(a))
    End Sub

    <Fact>
    Public Sub SendS1F13ShowsThePeersS1F14()
        Link()
        Click(a, "btnS1F13")
        Assert.True(Pump(Function() Log(a).Contains(" S1F14  recv")))
        Assert.Contains(" D_SendRequest(1) = 0" & vbLf & "----------" & vbLf & " S1F13  send length=0" & vbLf, Log(a))
        ' length=24 is the SECS-II encoding, each item having a format byte and one length byte:
        ' L2 (2) + B(1) (3) + L2 (2) + A(6) (8) + A(7) (9) = 24.
        Assert.Contains(" S1F14  recv length=24" & vbLf & " <L 2" & vbLf & "   <B(1) = 0>" & vbLf & "   <L 2" & vbLf &
            "     <A(6) = DSH100>" & vbLf & "     <A(7) = VER2.00>" & vbLf & "   >" & vbLf & " >" & vbLf, Log(a))
        Assert.Contains(" S1F13 received" & vbLf & " S1F14 send response end =0" & vbLf, Log(b))
    End Sub

    <Fact>
    Public Sub SendS5F1ShowsItsBodyAndThePeersS5F2()
        Link()
        Click(a, "btnS5F1")
        Assert.True(Pump(Function() Log(a).Contains(" S5F2  recv")))
        ' 53 = L3 header 2 + B(1) 3 + U4(1) 6 + A(40) 42.
        Assert.Contains(" S5F1  send length=53" & vbLf & " <L 3" & vbLf & "   <B(1) = 0>" & vbLf & "   <U4(1) = 10000>" & vbLf &
            "   <A(40) = ALARMTEXT1234567890123456789012345678901>" & vbLf & " >" & vbLf, Log(a))
        Assert.Contains(" S5F2  recv length=3" & vbLf & " <B(1) = 0>" & vbLf, Log(a))
        Assert.Contains(" S5F1 received" & vbLf & "----------" & vbLf & " S5F2  send length=3" & vbLf, Log(b))
    End Sub

    <Fact>
    Public Sub SendS6F11ShowsItsNestedBodyAndThePeersS6F12()
        Link()
        Click(a, "btnS6F11")
        Assert.True(Pump(Function() Log(a).Contains(" S6F12  recv")))
        ' 47 = L3 2 + two U4 items 12 + L1 2 + L2 2 + U4 6 + L2 2 + U4 6 + A(13) 15.
        Assert.Contains(" S6F11  send length=47" & vbLf & " <L 3" & vbLf & "   <U4(1) = 0>" & vbLf & "   <U4(1) = 1230000>" & vbLf &
            "   <L 1" & vbLf & "     <L 2" & vbLf & "       <U4(1) = 4123>" & vbLf & "       <L 2" & vbLf &
            "         <U4(1) = 2>" & vbLf & "         <A(13) = CARID00112233>" & vbLf &
            "       >" & vbLf & "     >" & vbLf & "   >" & vbLf & " >" & vbLf, Log(a))
        Assert.Contains(" S6F12  recv length=3" & vbLf & " <B(1) = 0>" & vbLf, Log(a))
        Assert.Contains(" S6F11 received" & vbLf, Log(b))
    End Sub

    <Fact>
    Public Sub SendS2F31IsRefusedWithS2F0()
        Link()
        Click(a, "btnS2F31")
        Assert.True(Pump(Function() Log(a).Contains(" S2F0  recv")))
        ' length=18 is the A(16) item: 16 characters plus two header bytes.
        Assert.Contains(" S2F31  send length=18" & vbLf & " <A(16) = 2009022119332204>" & vbLf, Log(a))
        ' The S2F0 reply has no body, hence length 0.
        Assert.Contains(" S2F0  recv length=0" & vbLf, Log(a))
        Assert.Contains(" S2F31  recv length=18" & vbLf, Log(b))
        Assert.Contains(" S2F0  send length=0" & vbLf, Log(b))
    End Sub

    <Fact>
    Public Sub PollByHandTakesTheWaitingMessageAndAutoPollToggles()
        Link()
        ' Turning auto polling off flips the label to StartPoll; a then takes messages only when
        ' polled by hand.
        Click(a, "btnAutoPoll")
        Assert.Equal("StartPoll", a.Controls("btnAutoPoll").Text)
        Click(b, "btnS1F13")
        Pump(Function() False, 300)
        ' After 300 ms the S1F13 from b is still waiting, since nothing polls a.
        Assert.DoesNotContain(" S1F13 received", Log(a))
        Click(a, "btnPollDevice")
        Assert.Contains(" S1F13 received", Log(a))
        Click(a, "btnAutoPoll")
        Assert.Equal("StopPoll", a.Controls("btnAutoPoll").Text)
    End Sub

    <Fact>
    Public Sub DetailOffShowsNoBodies()
        Link()
        ' Index 0 turns off the detailed log; in detail mode a dashed line comes before each
        ' message body.
        Combo(a, "cbLog").SelectedIndex = 0
        Click(a, "btnS5F1")
        Assert.True(Pump(Function() Log(b).Contains(" S5F1 received")))
        ' All transactions are free again once a has taken the reply.
        Assert.True(Pump(Function() FreeTrids() = 32))
        Assert.DoesNotContain("----------", Log(a))
    End Sub

    <Fact>
    Public Sub DetailShowsEveryItemTypeAndAnEmptyList()
        Link()
        Dim m As New dshdr2.DSHMSG
        ' A 1000-byte buffer holds the hand-built S6F11; wbit 1 asks the peer for a reply.
        m.buffer = Marshal.AllocCoTaskMem(1000)
        m.length = 1000
        m.s = 6
        m.f = 11
        m.wbit = 1
        dshdr2.D_InitItemPut(m)
        ' The L 15 announces fifteen items, and exactly fifteen follow: the empty list and one
        ' item of each other type.
        Assert.Equal(0, dshdr2.D_PutItem(m, dshdr2.ITEM_L, IntPtr.Zero, 15))
        Assert.Equal(0, dshdr2.D_PutItem(m, dshdr2.ITEM_L, IntPtr.Zero, 0))
        Assert.Equal(0, dshdr2.D_PutItem(m, dshdr2.ITEM_B, New Byte() {1, 2}, 2))
        Assert.Equal(0, dshdr2.D_PutItem_BOOL(m, dshdr2.ITEM_BOOL, CByte(1), 1))
        Assert.Equal(0, dshdr2.D_PutItem_A(m, dshdr2.ITEM_A, "ab", 2))
        Assert.Equal(0, dshdr2.D_PutItem(m, dshdr2.ITEM_J, "jp", 2))
        Assert.Equal(0, dshdr2.D_PutItem_I1(m, dshdr2.ITEM_I1, CByte(5), 1))
        Assert.Equal(0, dshdr2.D_PutItem_I2(m, dshdr2.ITEM_I2, CShort(-300), 1))
        Assert.Equal(0, dshdr2.D_PutItem_I4(m, dshdr2.ITEM_I4, -70000, 1))
        Assert.Equal(0, dshdr2.D_PutItem_I8(m, dshdr2.ITEM_I8, -5000000000L, 1))
        Assert.Equal(0, dshdr2.D_PutItem_U1(m, dshdr2.ITEM_U1, CByte(200), 1))
        Assert.Equal(0, dshdr2.D_PutItem_U2(m, dshdr2.ITEM_U2, CUShort(60000), 1))
        Assert.Equal(0, dshdr2.D_PutItem_U4(m, dshdr2.ITEM_U4, 4000000000UI, 1))
        Assert.Equal(0, dshdr2.D_PutItem_U8(m, dshdr2.ITEM_U8, 10000000000UL, 1))
        Assert.Equal(0, dshdr2.D_PutItem_F4(m, dshdr2.ITEM_F4, 1.5F, 1))
        Assert.Equal(0, dshdr2.D_PutItem(m, dshdr2.ITEM_F8, -2.25R, 1))
        Dim trid As Integer
        ' Sent from Device-2, so a receives it and prints the body in detail mode.
        Assert.Equal(0, dshdr2.D_SendRequest(2, m, trid))
        ' The buffer is freed once D_SendRequest has returned.
        Marshal.FreeCoTaskMem(m.buffer)
        Assert.True(Pump(Function() Log(a).Contains(" S6F11 received")))
        ' The empty list prints as an opening and a closing line with nothing between them.
        Assert.Contains(" <L 15" & vbLf & "   <L 0" & vbLf & "   >" & vbLf & "   <B(2) = 1,2>" & vbLf & "   <BOOL(1) = 1>" & vbLf &
            "   <A(2) = ab>" & vbLf & "   <J(2) = jp>" & vbLf & "   <I1(1) = 5>" & vbLf & "   <I2(1) = -300>" & vbLf &
            "   <I4(1) = -70000>" & vbLf & "   <I8(1) = -5000000000>" & vbLf & "   <U1(1) = 200>" & vbLf &
            "   <U2(1) = 60000>" & vbLf & "   <U4(1) = 4000000000>" & vbLf & "   <U8(1) = 10000000000>" & vbLf &
            "   <F4(1) = 1.5>" & vbLf & "   <F8(1) = -2.25>" & vbLf & " >" & vbLf, Log(a))
    End Sub

    <Fact>
    Public Sub SendingBeforeTheDeviceIsReadyIsReported()
        Click(a, "btnStartDriver")
        Click(a, "btnStartPort")
        ' The port and device start, but with no peer the device never becomes ready.
        Click(a, "btnStartDevice")
        Click(a, "btnS1F13")
        ' The send is refused at once with -11 rather than queued.
        Assert.EndsWith(" D_SendRequest(1) = -11" & vbLf, Log(a))
    End Sub
End Class
