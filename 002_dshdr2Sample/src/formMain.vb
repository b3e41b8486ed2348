' A Windows Forms test panel for the dshdr2 library that starts the driver, port and device, sends
' sample messages and handles incoming ones. Each send handler gets a 10000-byte buffer from
' setup_dshmsg_for_send, appends items with the D_PutItem calls, sends with D_SendRequest,
' optionally traces the message, then frees the buffer. Incoming traffic arrives through
' btnPollDevice_Click, which timer1 runs every 10 ms once polling is on. A request there is
' received, traced and answered by reqmsg_proc. The trace walker disp_msg_detail shares the level
' and L_n fields with ck_level and the disp_ helpers. Every library call goes to the device picked
' in cbDevice, so the driver, port and device must be started before sending or polling.
Imports System.Runtime.InteropServices

Public Class formMain
    ''' <summary>
    ''' Remaining-item counts for the lists being traced, indexed by nesting depth. Index 0 is never
    ''' set by a list, and depths 1 to 32 fit in the array.
    ''' </summary>
    Public L_n(32) As Integer
    ''' <summary>
    ''' Current nesting depth of the trace walk. disp_msg_detail resets it to 0 for each message,
    ''' and the disp_ helpers read it to indent their lines.
    ''' </summary>
    Public level As Integer

    'message list-send, read
    Private S_MSG As String = "send"
    Private R_MSG As String = "recv"

    Private Sub formMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Sets the form's start-up state: the form sits at the screen corner, timers stay off
        ' until a device is started, and index 1 is selected by default in all three combo boxes.
        Me.Top = 0
        Me.Left = 0

        timer1.Enabled = False
        ' The 10 ms interval sets how often btnPollDevice_Click runs while auto-polling is on.
        timer1.Interval = 10
        ready_lamp.BackColor = Color.Black
        timer1.Enabled = False
        txtLog.Text = ""
        ' Index 1 is the value every handler checks before calling disp_msg_detail. With index 0,
        ' only the return codes are logged.
        cbLog.SelectedIndex = 1 'log2

        cbPort.Items.Clear()
        cbPort.Items.Add("Port-0")
        cbPort.Items.Add("Port-1")
        cbPort.Items.Add("Port-2")
        cbPort.Items.Add("Port-3")
        cbPort.SelectedIndex = 1

        cbDevice.Items.Clear()
        cbDevice.Items.Add("Device-0")
        cbDevice.Items.Add("Device-1")
        cbDevice.Items.Add("Device-2")
        cbDevice.Items.Add("Device-3")
        cbDevice.SelectedIndex = 1
        btnStartDriver.Focus()
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' OutLog ends the line. PutLog does not, so the disp_ helpers use it to write indentation and
    ''' then finish the same line with OutLog.
    ''' </summary>
    Private Sub OutLog(ByVal str As String)
        txtLog.AppendText(str + vbCrLf)
    End Sub
    Private Sub PutLog(ByVal str As String)
        txtLog.AppendText(str)
    End Sub

    Private Sub btnGetSerialNo_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGetSerialNo.Click
        Dim str As String = ""

        ' The library writes the serial number as a null-terminated ANSI string into this
        ' 1024-byte unmanaged block. The block is copied into a managed string before it is freed.
        Dim bufA As IntPtr = Marshal.AllocCoTaskMem(1024)

        dshdr2.D_GetSerialNo(bufA)
        str = Marshal.PtrToStringAnsi(bufA)
        Marshal.FreeCoTaskMem(bufA)
        OutLog(str)

    End Sub

    Private Sub btnStartDriver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartDriver.Click
        Dim i As Integer
        ' The return code is only logged. Nothing is gated on it, so later buttons can still be
        ' pressed after a failed start.
        i = dshdr2.D_StartDriver("comm.def")
        OutLog(" D_StartDriver() = " + i.ToString)
    End Sub

    Private Sub btnStartPort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartPort.Click
        Dim i, pt As Integer
        ' The combo index is passed directly as the port number, so "Port-2" starts port 2. Stop
        ' uses the same mapping.
        pt = cbPort.SelectedIndex
        i = dshdr2.D_StartPort(pt)
        OutLog(" D_StartPort(" + pt.ToString + ") = " + i.ToString)
    End Sub

    Private Sub btnStartDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStartDevice.Click
        Dim i, dv As Integer
        dv = cbDevice.SelectedIndex
        ' As with ports, the device number is the combo index.
        i = dshdr2.D_StartDevice(dv)
        OutLog(" D_StartDevice(" + dv.ToString + ") = " + i.ToString)

        ' btnAutoPoll_Click toggles polling, so starting a device while polling is already on
        ' turns it off.
        btnAutoPoll_Click(sender, e)

        'status-lamp timer start
        Timer2.Interval = 500
        ' Timer2 refreshes the ready lamp twice a second until the driver is stopped.
        Timer2.Enabled = True
    End Sub

    Private Sub btnStopDriver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStopDriver.Click
        Dim i As Integer

        i = dshdr2.D_StopDriver()
        OutLog(" D_StopDriver() = " + i.ToString)

        ' Both timers stop and the button text is reset, so the next start or toggle turns polling
        ' back on.
        timer1.Enabled = False
        Timer2.Enabled = False
        btnAutoPoll.Text = "StartPoll"
    End Sub

    Private Sub btnStopPort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStopPort.Click
        Dim i, pt As Integer
        pt = cbPort.SelectedIndex
        i = dshdr2.D_StopPort(pt)
        OutLog(" D_StopPort(" + pt.ToString + ") = " + i.ToString)
    End Sub

    Private Sub btnStopDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStopDevice.Click
        Dim i, dv As Integer
        dv = cbDevice.SelectedIndex
        i = dshdr2.D_StopDevice(dv)
        OutLog(" D_StopDevice(" + dv.ToString + ") = " + i.ToString)
    End Sub

    ''' <summary>
    ''' Read again on every call, so changing the device selection redirects all later sends, polls
    ''' and status checks.
    ''' </summary>
    Private Function get_dev() As Integer
        Return (cbDevice.SelectedIndex)
    End Function

    '-----------------common----------------------
    Private Sub setup_dshmsg_for_send(ByRef smsg As dshdr2.DSHMSG, ByVal s As Integer, ByVal f As Integer, ByVal wbit As Integer)
        ' The caller owns this block and must free smsg.buffer after sending and tracing, because
        ' disp_msg_detail reads from it.
        Dim bufA As IntPtr = Marshal.AllocCoTaskMem(10000)
        '10000byte

        smsg.buffer = bufA
        ' length is set to the block's capacity.
        smsg.length = 10000
        smsg.wbit = wbit
        smsg.s = s
        smsg.f = f
        ' D_InitItemPut runs only after buffer, length, wbit, s and f are set, so it starts item
        ' writes on the prepared message.
        dshdr2.D_InitItemPut(smsg)
    End Sub

    '--------------send------------------------------------
    Private Sub btnS1F13_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS1F13.Click
        Dim smsg As New dshdr2.DSHMSG
        Dim i, trid As Integer

        ' S1F13 is sent with no items and with wbit 1.
        setup_dshmsg_for_send(smsg, 1, 13, 1)

        ' The library fills trid. The matching response is picked up later by polling under
        ' EI_SEND_OK, which frees that trid.
        i = dshdr2.D_SendRequest(get_dev(), smsg, trid)
        OutLog(" D_SendRequest(" + get_dev.ToString + ") = " + i.ToString)
        ' The detailed trace is shown only when the send returned 0 and log2 is selected.
        If i = 0 And cbLog.SelectedIndex = 1 Then
            disp_msg_detail(smsg, S_MSG)
        End If
        Marshal.FreeCoTaskMem(smsg.buffer)
    End Sub

    Private Sub btnS5F1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS5F1.Click
        Dim smsg As New dshdr2.DSHMSG
        Dim x_txt As String
        Dim i, trid As Integer

        Dim i4u4 As UInt32

        ' The body built below is a three-item list: B 0, U4 10000 and a 40-character A item.
        setup_dshmsg_for_send(smsg, 5, 1, 1)

        ' This While True runs once as a breakable block. The first put that returns a negative
        ' value skips the rest, and the message is still sent with the items already written.
        While True
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 3)
            If i < 0 Then Exit While

            Dim u1 As Byte = 0
            i = dshdr2.D_PutItem_B(smsg, dshdr2.ITEM_B, u1, 1)
            If i < 0 Then Exit While

            i4u4 = 10000
            i = dshdr2.D_PutItem_U4(smsg, dshdr2.ITEM_U4, i4u4, 1)
            If i < 0 Then Exit While

            ' This text is exactly 40 characters, matching the length passed on the next line.
            x_txt = "ALARMTEXT1234567890123456789012345678901"
            i = dshdr2.D_PutItem_A(smsg, dshdr2.ITEM_A, x_txt, 40)
            If i < 0 Then Exit While

            Exit While
        End While

        i = dshdr2.D_SendRequest(get_dev(), smsg, trid)
        OutLog(" D_SendRequest(" + get_dev.ToString + ") = " + i.ToString)
        If i = 0 And cbLog.SelectedIndex = 1 Then
            disp_msg_detail(smsg, S_MSG)
        End If
        Marshal.FreeCoTaskMem(smsg.buffer)
    End Sub

    Private Sub btnS6F11_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS6F11.Click
        Dim smsg As New dshdr2.DSHMSG
        Dim i, trid As Integer
        Dim u4siz, u4id As UInt32
        Dim x_txt As String

        ' The body built below is L[3] {U4 0, U4 1230000, L[1] {L[2] {U4 4123, L[2] {U4 2,
        ' A(13)}}}}.
        setup_dshmsg_for_send(smsg, 6, 11, 1)

        While True
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 3)
            If i < 0 Then Exit While

            u4siz = 0
            i = dshdr2.D_PutItem_U4(smsg, dshdr2.ITEM_U4, u4siz, 1)
            If i < 0 Then Exit While

            u4id = 1230000
            i = dshdr2.D_PutItem_U4(smsg, dshdr2.ITEM_U4, u4id, 1)
            If i < 0 Then Exit While

            ' A list's count covers the items that follow it at its own level. A nested list
            ' counts as one item of its parent.
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 1)

            If i < 0 Then Exit While

            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 2)
            If i < 0 Then Exit While

            Dim LOADID As UInt32 = 4123
            i = dshdr2.D_PutItem_U4(smsg, dshdr2.ITEM_U4, LOADID, 1)
            If i < 0 Then Exit While

            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 2)
            If i < 0 Then Exit While

            Dim CARID As UInt32 = 2
            i = dshdr2.D_PutItem_U4(smsg, dshdr2.ITEM_U4, CARID, 1)
            If i < 0 Then Exit While

            ' This text is 13 characters, matching the length argument.
            x_txt = "CARID00112233"
            i = dshdr2.D_PutItem_A(smsg, dshdr2.ITEM_A, x_txt, 13)
            If i < 0 Then Exit While
            Exit While
        End While

        i = dshdr2.D_SendRequest(get_dev(), smsg, trid)
        OutLog(" D_SendRequest(" + get_dev.ToString + ") = " + i.ToString)
        If i = 0 And cbLog.SelectedIndex = 1 Then
            disp_msg_detail(smsg, S_MSG)
        End If
        Marshal.FreeCoTaskMem(smsg.buffer)
    End Sub

    Private Sub btnS2F31_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnS2F31.Click
        Dim ptxt As String
        Dim smsg As New dshdr2.DSHMSG
        Dim i, trid As Integer

        ' The body is a single 16-character A item with no enclosing list.
        setup_dshmsg_for_send(smsg, 2, 31, 1)
        ptxt = "2009022119332204"
        i = dshdr2.D_PutItem_A(smsg, dshdr2.ITEM_A, ptxt, 16)
        i = dshdr2.D_SendRequest(get_dev(), smsg, trid)
        OutLog(" D_SendRequest(" + get_dev.ToString + ") = " + i.ToString)
        If i = 0 And cbLog.SelectedIndex = 1 Then
            disp_msg_detail(smsg, S_MSG)
        End If
        Marshal.FreeCoTaskMem(smsg.buffer)
    End Sub

    '----------------------------------------------------------------
    Private Sub btnPollDevice_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPollDevice.Click
        Dim i, trid As Integer
        Dim rmsg As New dshdr2.DSHMSG


        Dim dev As Integer = get_dev()

        ' trid comes back filled for whichever case applies. In every case below, it must be
        ' either handed to a reply or freed.
        i = dshdr2.D_PollDevice(dev, rmsg, trid) 'ポーリング
        ' The poll result picks the path: EI_POLL_TRUE a request arrived, EI_SEND_OK a response to
        ' one of this tool's requests, EI_TR_TIMEOUT a T3 timeout. Any other value does nothing.
        Select Case i
            Case dshdr2.EI_POLL_TRUE 'request msgをトレースに表示
                ' The receive buffer is prepared here because D_Receive writes into it, up to the
                ' 10000-byte capacity given in length.
                Dim bufA As IntPtr = Marshal.AllocCoTaskMem(10000)
                rmsg.buffer = bufA
                rmsg.length = 10000

                i = dshdr2.D_Receive(trid, rmsg) 'message receive
                If i >= 0 Then
                    If cbLog.SelectedIndex = 1 Then 'indexＯ:log1,1:log2
                        disp_msg_detail(rmsg, R_MSG)
                    End If
                    ' reqmsg_proc answers on this same trid using its own buffer, so bufA is freed
                    ' only after both it and the trace are done.
                    reqmsg_proc(trid, rmsg) 'メッセージ応答処理
                End If
                Marshal.FreeCoTaskMem(bufA)
            Case dshdr2.EI_SEND_OK 'response msgをトレースに表示
                Dim bufA As IntPtr = Marshal.AllocCoTaskMem(10000)
                rmsg.buffer = bufA
                rmsg.length = 10000

                i = dshdr2.D_Receive(trid, rmsg)
                If i >= 0 And cbLog.SelectedIndex = 1 Then
                    disp_msg_detail(rmsg, R_MSG)
                End If
                ' The trid is freed whether or not D_Receive succeeded.
                dshdr2.D_FreeTrid(trid) 'response は返送したらtrid を解放
                Marshal.FreeCoTaskMem(bufA)
            Case dshdr2.EI_TR_TIMEOUT 'T3Timoutのとき
                OutLog(" T3 timeout")
                dshdr2.D_FreeTrid(trid)
        End Select

    End Sub

    ''' <summary>
    ''' Returns two spaces per level, so n = 3 gives six spaces. Zero or a negative value gives an
    ''' empty string.
    ''' </summary>
    Private Function make_indent(ByVal n As Integer) As String
        Dim ind As String = ""
        While n > 0
            ind = ind + "  "
            n = n - 1
        End While
        Return (ind)
    End Function

    ''' <summary>
    ''' Runs after each item finishes. It takes one from the current list's remaining count, and
    ''' when that reaches zero it prints the closing bracket at the parent's indent. Closing a list
    ''' also completes one item of the parent, so the method recurses. Example: L[2] {L[1] {U4}, A}.
    ''' The U4 drops L_n(2) to 0, which closes the inner list and recurses, leaving L_n(1) = 1. The
    ''' A later drops it to 0 and closes the outer list. At level 0 the count only goes negative and
    ''' nothing is printed.
    ''' </summary>
    Private Sub ck_level()
        Dim ind As String

        If level < 0 Then Exit Sub
        L_n(level) = L_n(level) - 1
        If L_n(level) = 0 Then
            level = level - 1
            ind = make_indent(level)
            PutLog(ind)
            OutLog(" >")
            ' The recursion stops at level 0, so closing a top-level list does not touch L_n(0).
            If level > 0 Then ck_level()
        End If
    End Sub

    Private Sub disp_msg_detail(ByRef rmsg As dshdr2.DSHMSG, ByVal s_r_msg As String)
        Dim i, n As Integer

        ' D_InitItemGet rewinds the read position, so the same message can be traced again after
        ' it was built or received.
        dshdr2.D_InitItemGet(rmsg)
        OutLog("----------")
        OutLog(" S" + rmsg.s.ToString + "F" + rmsg.f.ToString + "  " + s_r_msg + " length=" + rmsg.length.ToString)

        i = 0   'command(未実装）廃止フラグ
        level = 0 'L[]におけるネスト位置
        ' The loop relies on each disp_ call moving rmsg.nextx on to the type of the next item.
        While i = 0
            Select Case rmsg.nextx 'ITEM_TYPE_X

                Case dshdr2.ITEM_L
                    n = disp_L(rmsg)
                    ' n > 0 opens a new level holding that many children. n = 0 is an empty list
                    ' that disp_L has already closed, so it counts as one finished item of its
                    ' parent. A negative n changes neither level nor L_n.
                    If n > 0 Then
                        level = level + 1 : L_n(level) = n
                    ElseIf n = 0 Then
                        ck_level()
                    End If

                Case dshdr2.ITEM_B
                    disp_B(rmsg)
                    ck_level()

                Case dshdr2.ITEM_A
                    disp_A(rmsg)
                    ck_level()

                Case dshdr2.ITEM_J
                    disp_J(rmsg)
                    ck_level()

                Case dshdr2.ITEM_BOOL
                    disp_BOOL(rmsg)
                    ck_level()

                Case dshdr2.ITEM_I1
                    disp_I1(rmsg)
                    ck_level()

                Case dshdr2.ITEM_I2
                    disp_I2(rmsg)
                    ck_level()

                Case dshdr2.ITEM_I4
                    disp_I4(rmsg)
                    ck_level()

                Case dshdr2.ITEM_I8
                    disp_I8(rmsg)
                    ck_level()

                Case dshdr2.ITEM_U1
                    disp_U1(rmsg)
                    ck_level()

                Case dshdr2.ITEM_U2
                    disp_U2(rmsg)
                    ck_level()

                Case dshdr2.ITEM_U4
                    disp_U4(rmsg)
                    ck_level()

                Case dshdr2.ITEM_U8
                    disp_U8(rmsg)
                    ck_level()

                Case dshdr2.ITEM_F4
                    disp_F4(rmsg)
                    ck_level()

                Case dshdr2.ITEM_F8
                    disp_F8(rmsg)
                    ck_level()

                ' ICODE_END ends the walk without a message, while any type not listed logs
                ' ItemError and ends it too. Every item case above must call ck_level, or the
                ' brackets stop closing.
                Case dshdr2.ICODE_END
                    i = 1 'command 廃止

                Case Else
                    OutLog(" ItemError " + rmsg.nextx.ToString)
                    i = 1
            End Select

        End While
        OutLog("")

    End Sub

    Private Function disp_L(ByRef rmsg As dshdr2.DSHMSG) As Integer
        Dim ind As String
        Dim i As Integer

        ' With no buffer and size 0, the list's child count is the return value.
        i = dshdr2.D_GetItem(rmsg, rmsg.nextx, System.IntPtr.Zero, 0)
        ind = make_indent(level)
        PutLog(ind)
        OutLog(" <L " + i.ToString)
        ' An empty list is closed right away, because no child will ever reach ck_level to close
        ' it.
        If (i = 0) Then
            PutLog(ind)
            OutLog(" >")
        End If

        Return (i)
    End Function

    Private Sub disp_B(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        ' The array holds 33 bytes, but only 32 are offered to the library. Values are joined with
        ' commas, so three bytes 1, 2, 3 give " <B(3) = 1,2,3>".
        Dim buf(32) As Byte

        i = dshdr2.D_GetItem(rmsg, rmsg.nextx, buf, 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <B(0)>")
        ElseIf i > 0 Then
            d = " <B(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_B get error")
        End If
    End Sub

    Private Sub disp_BOOL(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Byte

        ' Booleans are shown as their byte values in the same comma-separated form as B items. A
        ' negative return logs an error line instead.
        i = dshdr2.D_GetItem(rmsg, rmsg.nextx, buf, 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <BOOL(0)>")
        ElseIf i > 0 Then
            d = " <BOOL(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_BOOL get error")
        End If
    End Sub

    Private Sub disp_A(ByRef rmsg As dshdr2.DSHMSG)
        Dim i As Integer
        Dim ptxt As String = ""
        ' Text is read into unmanaged memory so the library can write up to 1024 bytes.
        Dim bufA As IntPtr = Marshal.AllocCoTaskMem(1024)        'block errorになるので

        i = dshdr2.D_GetItem(rmsg, rmsg.nextx, bufA, 1024)
        ' The item's bytes carry no terminator, so only its i bytes are read, and the text is
        ' padded with spaces to exactly i characters. Example: i = 6 gives "DSH100".
        If i > 0 Then ptxt = Marshal.PtrToStringAnsi(bufA, Math.Min(i, 1024))

        PutLog(make_indent(level))
        If i = 0 Then
            OutLog(" <A(0)>")
        ElseIf i > 0 Then
            While ptxt.Length < i
                ptxt = ptxt + " "
            End While
            OutLog(" <A(" + i.ToString + ") = " + ptxt + ">")
        Else
            OutLog(" ITEM_A get error")
        End If
        ' The block is freed on every path, including the error path.
        Marshal.FreeCoTaskMem(bufA)
    End Sub

    Private Sub disp_J(ByRef rmsg As dshdr2.DSHMSG)
        Dim i As Integer
        Dim ptxt As String = ""
        ' Handled the same way as disp_A, using a 1024-byte unmanaged block and the same padding.
        Dim bufA As IntPtr = Marshal.AllocCoTaskMem(1024)

        i = dshdr2.D_GetItem(rmsg, rmsg.nextx, bufA, 1024)
        If i > 0 Then ptxt = Marshal.PtrToStringAnsi(bufA, Math.Min(i, 1024))

        PutLog(make_indent(level))
        If i = 0 Then
            OutLog(" <J(0)>")
        ElseIf i > 0 Then
            While ptxt.Length < i
                ptxt = ptxt + " "
            End While
            OutLog(" <J(" + i.ToString + ") = " + ptxt + ">")
        Else
            OutLog(" ITEM_A get error")
        End If
        Marshal.FreeCoTaskMem(bufA)
    End Sub


    Private Sub disp_I1(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As SByte

        ' Passing buf(0) by reference gives the library the start of the array to fill, with a
        ' capacity of 32 elements. The output format matches disp_B, and negative values keep
        ' their sign.
        i = dshdr2.D_GetItem_I1(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <I1(0)>")
        ElseIf i > 0 Then
            d = " <I1(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_I1 get error")
        End If
    End Sub

    Private Sub disp_I2(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Int16

        ' Same pattern as disp_I1, with 16-bit elements.
        i = dshdr2.D_GetItem_I2(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <I2(0)>")
        ElseIf i > 0 Then
            d = " <I2(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_I2 get error")
        End If
    End Sub

    Private Sub disp_I4(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Int32

        ' Same pattern as disp_I1, with 32-bit elements.
        i = dshdr2.D_GetItem_I4(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <I4(0)>")
        ElseIf i > 0 Then
            d = " <I4(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_I4 get error")
        End If
    End Sub

    Private Sub disp_I8(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Int64

        ' Same pattern as disp_I1, with 64-bit elements.
        i = dshdr2.D_GetItem_I8(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <I8(0)>")
        ElseIf i > 0 Then
            d = " <I8(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_I8 get error")
        End If
    End Sub

    Private Sub disp_U1(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Byte

        ' Unsigned bytes are read through the typed U1 call rather than the plain D_GetItem used
        ' for B.
        i = dshdr2.D_GetItem_U1(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <U1(0)>")
        ElseIf i > 0 Then
            d = " <U1(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_U1 get error")
        End If
    End Sub

    Private Sub disp_U2(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As UInt16

        i = dshdr2.D_GetItem_U2(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <U2(0)>")
        ElseIf i > 0 Then
            d = " <U2(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_U2 get error")
        End If
    End Sub

    Private Sub disp_U4(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As UInt32

        ' The U4 values sent by the send handlers, such as 1230000, appear here when those
        ' messages are traced.
        i = dshdr2.D_GetItem_U4(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <U4(0)>")
        ElseIf i > 0 Then
            d = " <U4(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_U4 get error")
        End If
    End Sub

    Private Sub disp_U8(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As UInt64

        i = dshdr2.D_GetItem_U8(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <U8(0)>")
        ElseIf i > 0 Then
            d = " <U8(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_U8 get error")
        End If
    End Sub

    Private Sub disp_F4(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Single

        ' Single.ToString follows the current culture, so the decimal separator in the log depends
        ' on the machine's regional settings.
        i = dshdr2.D_GetItem_F4(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <F4(0)>")
        ElseIf i > 0 Then
            d = " <F4(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_F4 get error")
        End If
    End Sub

    Private Sub disp_F8(ByRef rmsg As dshdr2.DSHMSG)
        Dim ind, d As String
        Dim i, k, n As Integer
        Dim buf(32) As Double

        ' Like disp_F4, the values are formatted with the current culture.
        i = dshdr2.D_GetItem_F8(rmsg, rmsg.nextx, buf(0), 32)

        ind = make_indent(level)
        PutLog(ind)
        If i = 0 Then
            OutLog(" <F8(0)>")
        ElseIf i > 0 Then
            d = " <F8(" + i.ToString + ") = "
            k = 0
            n = i - 1
            While k <= n
                If k > 0 Then d = d + ","
                d = d + buf(k).ToString
                k = k + 1
            End While
            OutLog(d + ">")
        Else
            OutLog("ITEM_F8 get error")
        End If
    End Sub

    '--------------reply message of host receive command----------------------------
    Private Sub reqmsg_proc(ByVal trid As Integer, ByRef rmsg As dshdr2.DSHMSG)
        ' Builds a reply with the request's S number, F 0 and wbit 0. S1F13 is handed to
        ' s1f13_proc. S5F1 and S6F11 get a single B 0 item with F set to 2 and 12. Anything else,
        ' including S2 and S3 requests, falls through with n = 0 and is answered with the bare F 0
        ' message. Example: a received S2F31 is answered with S2F0.
        Dim i, n As Integer
        Dim wmsg As New dshdr2.DSHMSG
        Dim s As Integer
        Dim f As Integer

        s = rmsg.s
        f = rmsg.f
        ' This buffer is allocated even when s1f13_proc sends its own reply, and it is freed at
        ' the end in every case.
        Dim bufA As IntPtr = Marshal.AllocCoTaskMem(10000)
        wmsg.buffer = bufA
        wmsg.length = 10000

        wmsg.s = s
        wmsg.f = 0
        wmsg.wbit = 0
        n = 0
        ' The item write position is initialised only after the buffer and header fields are set.
        dshdr2.D_InitItemPut(wmsg)

        Select Case s 'メッセージSxxFxx発生時の処理を定義
            Case 1
                If f = 13 Then
                    OutLog(" S1F13 received")
                    s1f13_proc(trid, rmsg)
                    ' Setting n = 1 marks the request as answered, so the F 0 reply below is not
                    ' sent as well.
                    n = 1
                End If

            Case 2

            Case 3

            Case 5
                If f = 1 Then
                    OutLog(" S5F1 received")
                    'S5F2 create
                    wmsg.f = 2
                    Dim u1 As Byte = 0
                    dshdr2.D_PutItem(wmsg, dshdr2.ITEM_B, u1, 1)
                    'S5F2 reply
                    i = dshdr2.D_SendResponse(wmsg, trid)
                    If i >= 0 And cbLog.SelectedIndex = 1 Then
                        disp_msg_detail(wmsg, S_MSG)
                    End If
                    If i < 0 Then OutLog(" S5F2 response error")
                    n = 1
                End If

            Case 6
                If f = 11 Then
                    OutLog(" S6F11 received")
                    'S6F12 create
                    wmsg.f = 12
                    Dim u1 As Byte = 0
                    dshdr2.D_PutItem(wmsg, dshdr2.ITEM_B, u1, 1)
                    'S6F12 reply
                    i = dshdr2.D_SendResponse(wmsg, trid)
                    If i >= 0 And cbLog.SelectedIndex = 1 Then
                        disp_msg_detail(wmsg, S_MSG)
                    End If
                    If i < 0 Then OutLog(" S6F12 response error")
                    n = 1
                End If

        End Select

        ' The wmsg built above still has F 0 and no items, and it is sent on the request's trid.
        If n = 0 Then 'まだ返事をしていないとき
            'refuse to reply
            i = dshdr2.D_SendResponse(wmsg, trid) 'S0Fam
            If i >= 0 And cbLog.SelectedIndex = 1 Then
                disp_msg_detail(wmsg, S_MSG)
            End If
        End If
        Marshal.FreeCoTaskMem(bufA)
    End Sub

    Private Sub s1f13_proc(ByVal trid As Integer, ByRef rmsg As dshdr2.DSHMSG)
        Dim i, j As Integer
        Dim smsg As New dshdr2.DSHMSG
        Dim ptxt As String
        Dim u1 As Byte

        ' The reply keeps the request's S number and adds 1 to F, so S1F13 gives S1F14.
        setup_dshmsg_for_send(smsg, rmsg.s, rmsg.f + 1, 0)
        smsg.wbit = 0

        i = 0
        j = 0
        ' The body is L[2] {B 0, L[2] {A "DSH100", A "VER2.00"}}. j counts the puts that succeeded
        ' before a failure, so a failing B logs x=1, a failing "DSH100" logs x=2 and a failing
        ' "VER2.00" logs x=3.
        While True
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 2)
            If i < 0 Then Exit While
            j = j + 1

            u1 = 0
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_B, u1, 1)
            If i < 0 Then Exit While

            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_L, System.IntPtr.Zero, 2)
            If i < 0 Then Exit While
            j = j + 1

            ptxt = "DSH100"
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_A, ptxt, 6)
            If i < 0 Then Exit While
            j = j + 1

            ptxt = "VER2.00"
            i = dshdr2.D_PutItem(smsg, dshdr2.ITEM_A, ptxt, 7)
            If i < 0 Then Exit While

            Exit While
        End While
        ' When a put failed, no response is sent on this trid. Because reqmsg_proc has already set
        ' n = 1, the F 0 reply is not sent either.
        If i < 0 Then
            OutLog(" PutItem err x=" + j.ToString)
        Else
            i = dshdr2.D_SendResponse(smsg, trid)
            OutLog(" S1F14 send response end =" + i.ToString)
            If i >= 0 And cbLog.SelectedIndex = 1 Then
                disp_msg_detail(smsg, S_MSG)
            End If
        End If

        Marshal.FreeCoTaskMem(smsg.buffer)
    End Sub

    Private Sub btnGetFreeTRID_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnGetFreeTRID.Click
        Dim i, trID As Integer

        trID = 0
        ' trID is set to 0 first and then filled by the library, so 0 is logged if the call does
        ' not write it.
        i = dshdr2.D_GetDebugInfo_trid(dshdr2.AVAILABLE_TRID, trID)
        OutLog(" Free Trid = " + trID.ToString)
    End Sub

    Private Sub btnErase_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnErase.Click
        txtLog.Text = ""
    End Sub

    Private Sub btnAutoPoll_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAutoPoll.Click
        ' Flips timer1 and keeps the button text in step with it. btnStartDevice_Click also calls
        ' this.
        If timer1.Enabled = False Then
            timer1.Enabled = True
            btnAutoPoll.Text = "StopPoll"
        Else
            timer1.Enabled = False
            btnAutoPoll.Text = "StartPoll"
        End If

    End Sub

    Private Sub timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer1.Tick
        ' Each tick runs one poll, so at most one message is handled per 10 ms tick.
        btnPollDevice_Click(sender, e)
    End Sub


    Private Sub btnStatus_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStatus.Click
        Dim dev As Integer
        Dim i As Integer

        dev = get_dev()
        ' Only a return of 0 counts as ready. Any other value is reported as not ready.
        i = dshdr2.D_CheckReady(dev)
        If i = 0 Then
            OutLog(" device-" + CStr(dev) + " is ready (selected)")
        Else
            OutLog(" device-" + CStr(dev) + " is not ready")
        End If
    End Sub


    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Dim dev As Integer
        Dim i As Integer

        dev = get_dev()
        ' Uses the same readiness test as btnStatus_Click and follows the current device
        ' selection, so changing the combo switches which device the lamp shows.
        i = dshdr2.D_CheckReady(dev)

        If i = 0 Then
            ready_lamp.BackColor = Color.Lime
        Else
            ready_lamp.BackColor = Color.Black
        End If
    End Sub
End Class
