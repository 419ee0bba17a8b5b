' Supports the client form with phonebook-file I/O that keeps the file's byte-order mark and
' replaces the file via a temporary file and a backup, plus a check that a merged section exists.
' It decides whether the machine is plainly offline from the network adapters. It shows a single
' reusable bottom-right toast and a full-screen overlay for desktop messages, which is
' acknowledged when it closes. It writes timestamped lines to a size-capped log box from any
' thread, and runs a debug session that pauses three timers and later restores their saved states.
' It also applies keep-awake only on confirmed mains power, and lets the form really close only on
' Windows shutdown or the program's own exit.
Imports System.Drawing.Drawing2D
Imports Microsoft.Win32
Imports System.IO
Imports System.Text

Partial Public Class AOVPN_Client
    Inherits Form

    ''' <summary>
    ''' Makes sure the directory and file exist, and leaves a new file empty, because the Using
    ''' block disposes the stream at once. FileMode.CreateNew throws if the file appears between the
    ''' Exists check and the open. A new zero-length file later reads back as empty text with UTF-8.
    ''' </summary>
    Private Sub EnsurePbkFileExists(filePath As String)
        Dim dir = System.IO.Path.GetDirectoryName(filePath)
        If Not System.IO.Directory.Exists(dir) Then System.IO.Directory.CreateDirectory(dir)
        If Not System.IO.File.Exists(filePath) Then
            Using fs As New System.IO.FileStream(filePath, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write, System.IO.FileShare.Read)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Returns the decoded text without its byte-order mark and passes back in enc the encoding
    ''' that WriteAllTextAtomicPreserveEncoding uses to write the same mark again. A file that can't
    ''' be read and an empty file both give an empty string with UTF-8, so the caller can't tell
    ''' them apart.
    ''' </summary>
    Private Function ReadAllTextPreserveEncoding(filePath As String, ByRef enc As Encoding) As String
        Dim bytes As Byte() = Nothing
        Try
            bytes = IO.File.ReadAllBytes(filePath)
        Catch
            enc = Encoding.UTF8
            Return String.Empty
        End Try
        ' Both statements after Then belong to the single-line If, so the Return runs only for a
        ' missing or empty byte array.
        If bytes Is Nothing OrElse bytes.Length = 0 Then enc = Encoding.UTF8 : Return String.Empty
        ' BOM-deteksjon
        If bytes.Length >= 3 AndAlso bytes(0) = &HEF AndAlso bytes(1) = &HBB AndAlso bytes(2) = &HBF Then
            ' The identifier flag makes GetPreamble non-empty, which is the test the writer uses
            ' to put the UTF-8 mark back.
            enc = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=True)
            ' Skips the three mark bytes, so a 10-byte file decodes only bytes 3 to 9, giving 7
            ' bytes of text.
            Return enc.GetString(bytes, 3, bytes.Length - 3)
        ElseIf bytes.Length >= 2 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HFE Then
            enc = Encoding.Unicode ' UTF-16 LE
            Return enc.GetString(bytes, 2, bytes.Length - 2)
        ElseIf bytes.Length >= 2 AndAlso bytes(0) = &HFE AndAlso bytes(1) = &HFF Then
            enc = Encoding.BigEndianUnicode ' UTF-16 BE
            Return enc.GetString(bytes, 2, bytes.Length - 2)
        Else
            ' Ingen BOM: prøv å beholde systemets ANSI hvis mulig
            enc = Encoding.Default
            ' With no recognised mark, the whole array is decoded with the default encoding, and
            ' the writer adds no mark when it saves it back.
            Return enc.GetString(bytes)
        End If
    End Function

    ''' <summary>
    ''' Writes to "&lt;name&gt;.new" beside the target, then replaces the target and keeps the old
    ''' copy as "&lt;name&gt;.bak". For a.pbk these are a.pbk.new and a.pbk.bak. Encoding.GetBytes
    ''' never emits a mark, so the bytes are built with the mark prefixed by hand: EF BB BF for
    ''' UTF-8 with a preamble, FF FE for UTF-16 LE, FE FF for UTF-16 BE, and none for any other
    ''' encoding.
    ''' </summary>
    Private Sub WriteAllTextAtomicPreserveEncoding(filePath As String, content As String, enc As Encoding)
        Dim dir = IO.Path.GetDirectoryName(filePath)
        Dim name = IO.Path.GetFileName(filePath)
        Dim tmp = IO.Path.Combine(dir, name & ".new")
        Dim bak = IO.Path.Combine(dir, name & ".bak")

        ' Skriv til .new med samme encoding/BOM som original. Encoding.Default (a file without BOM) is
        ' UTF-8 under Mono, and gets no BOM.
        Dim bytes As Byte() = If(TypeOf enc Is UTF8Encoding AndAlso enc.GetPreamble().Length > 0 AndAlso enc IsNot Encoding.Default,
                             New Byte() {&HEF, &HBB, &HBF}.Concat(enc.GetBytes(content)).ToArray(),
                             If(enc Is Encoding.Unicode, New Byte() {&HFF, &HFE}.Concat(enc.GetBytes(content)).ToArray(),
                             If(enc Is Encoding.BigEndianUnicode, New Byte() {&HFE, &HFF}.Concat(enc.GetBytes(content)).ToArray(),
                             enc.GetBytes(content))))

        ' FileMode.Create truncates any .new left from an earlier run. Flush(True) pushes the
        ' bytes to disk before the swap, so the replaced file holds the full content.
        Using fs As New IO.FileStream(tmp, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            fs.Write(bytes, 0, bytes.Length)
            fs.Flush(True)
        End Using

        ' Erstatte atomisk og behold bak-backup som .bak
        Try
            ' File.Replace swaps in the new file and moves the old one to .bak in a single call.
            ' It throws when the target doesn't exist yet, which is one way to reach the fallback
            ' below.
            IO.File.Replace(tmp, filePath, bak, ignoreMetadataErrors:=True)
        Catch
            ' Fallback hvis File.Replace feiler
            Try
                ' A failed backup copy is ignored, so the write still goes ahead without a .bak.
                If IO.File.Exists(filePath) Then IO.File.Copy(filePath, bak, True)
            Catch : End Try
            ' The old file is deleted first because File.Move won't overwrite an existing
            ' destination.
            If IO.File.Exists(filePath) Then IO.File.Delete(filePath)
            IO.File.Move(tmp, filePath)
        End Try

        ' Opprydding av gamle .bak med tidsstempel
        Try
            ' Deletes every other backup that matches "<name>.*.bak" and keeps the current .bak.
            ' Any error during cleanup is ignored and doesn't undo the write.
            For Each f In IO.Directory.GetFiles(dir, name & ".*.bak")
                If Not String.Equals(f, bak, StringComparison.OrdinalIgnoreCase) Then IO.File.Delete(f)
            Next
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Reads pbkSti back and only checks it; nothing is written. A section that comes back blank or
    ''' whitespace logs event 1105, a non-blank one logs 1106, and any exception logs 1107.
    ''' </summary>
    Private Sub LogAfterMerge(sectionName As String)
        Try
            Dim enc As System.Text.Encoding = Nothing
            Dim cont = ReadAllTextPreserveEncoding(pbkSti, enc)
            ' Sjekk kun om seksjonen finnes
            If String.IsNullOrWhiteSpace(ExtractIniSection(cont, sectionName)) Then
                LogEvent("PBK: Etter merge finnes ikke seksjonen [" & sectionName & "]", EventLogEntryType.Warning, 1105)
            Else
                LogEvent("PBK: Etter merge verifisert seksjon [" & sectionName & "]", EventLogEntryType.Information, 1106)
            End If
        Catch ex As Exception
            LogEvent("PBK: Verifisering etter merge feilet: " & ex.Message, EventLogEntryType.Warning, 1107)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True at the first adapter that is Up, is of one of the listed wired, PPP or Wi-Fi
    ''' types, and has a gateway that is neither loopback nor 0.0.0.0. Adapters of other types, such
    ''' as loopback or tunnel, never count. Any unexpected error gives False.
    ''' </summary>
    Private Function HasUsableNicWithGateway() As Boolean
        Try
            For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus <> System.Net.NetworkInformation.OperationalStatus.Up Then Continue For
                Select Case nic.NetworkInterfaceType
                    Case Net.NetworkInformation.NetworkInterfaceType.Ethernet,
                     Net.NetworkInformation.NetworkInterfaceType.Ppp,
                     Net.NetworkInformation.NetworkInterfaceType.FastEthernetT,
                     Net.NetworkInformation.NetworkInterfaceType.FastEthernetFx,
                     Net.NetworkInformation.NetworkInterfaceType.Wireless80211,
                     Net.NetworkInformation.NetworkInterfaceType.GigabitEthernet
                        Dim ipProps As System.Net.NetworkInformation.IPInterfaceProperties = Nothing
                        Try
                            ipProps = nic.GetIPProperties()
                        Catch
                            ' An adapter whose IP properties can't be read is skipped rather than
                            ' ending the scan.
                            Continue For
                        End Try
                        If ipProps Is Nothing Then Continue For
                        ' Sjekk gateways: må finnes minst en ikke-loopback, ikke-tom IP
                        For Each gw As System.Net.NetworkInformation.GatewayIPAddressInformation In ipProps.GatewayAddresses
                            Try
                                If gw IsNot Nothing AndAlso gw.Address IsNot Nothing AndAlso Not Net.IPAddress.IsLoopback(gw.Address) AndAlso Not gw.Address.Equals(Net.IPAddress.Any) Then
                                    Return True
                                End If
                            Catch : End Try
                        Next
                End Select
            Next
        Catch : End Try
        Return False
    End Function

    ''' <summary>
    ''' True only when the OS reports no network at all or no adapter has a usable gateway. False
    ''' does not mean the VPN server can be reached. The cheap OS check runs first.
    ''' </summary>
    Private Function IsClearlyOffline() As Boolean
        If Not System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable() Then Return True
        If Not HasUsableNicWithGateway() Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Keeps at most one toast, in stickyToast. A live toast is updated in place and brought
    ''' forward. Otherwise a new borderless 360x110 form is built and shown without taking it modal.
    ''' </summary>
    Private Sub ShowStickyToast(msg As String, Optional kind As ToastKind = ToastKind.Info)
        ' Gjenbruk eksisterende toast hvis den allerede vises, bare oppdater tekster
        If stickyToast IsNot Nothing AndAlso Not stickyToast.IsDisposed Then
            ' The labels are found by their Name values, so renaming "lblToastBody" or
            ' "lblToastTitle" below would make updates silently do nothing.
            Dim existingBody = TryCast(stickyToast.Controls.Find("lblToastBody", True).FirstOrDefault(), Label)
            Dim existingTitle = TryCast(stickyToast.Controls.Find("lblToastTitle", True).FirstOrDefault(), Label)
            If existingBody IsNot Nothing Then existingBody.Text = msg & vbCrLf & "Klikk for å lukke. / Click to close."
            If existingTitle IsNot Nothing Then existingTitle.Text = GetTitle(kind)
            stickyToast.Activate()
            Return
        End If

        ' Ramme
        stickyToast = New Form() With {
        .FormBorderStyle = FormBorderStyle.None,
        .ShowInTaskbar = False,
        .TopMost = True,
        .StartPosition = FormStartPosition.Manual,
            .BackColor = BrandNavy,
            .Opacity = 0.98,
            .Size = New Size(360, 110)
    }
        ' The form has no border, so ClientRectangle equals the 360x110 size set above. The
        ' 12-pixel rounded region must be computed after Size is set.
        stickyToast.Region = CreateRoundRegion(stickyToast.ClientRectangle, 12)

        ' venstrestripe
        Dim leftStripe As New Panel() With {.Dock = DockStyle.Left, .Width = 16, .BackColor = BrandCyan}
        Dim body As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(12, 10, 12, 10), .BackColor = BrandNavy}

        ' logo
        Dim pic As New PictureBox() With {.SizeMode = PictureBoxSizeMode.StretchImage, .Width = 28, .Height = 28, .Left = 8, .Top = 12, .Image = My.Resources.AOVPN_32}

        Dim lblTitle As New Label() With {
        .Name = "lblToastTitle",
        .AutoSize = False,
        .Left = 44,
        .Top = 10,
        .Width = 288,
        .ForeColor = Color.Red,
        .Font = New Font(Me.Font.FontFamily, 10, FontStyle.Bold),
        .Text = GetTitle(kind)
    }

        Dim lblBody As New Label() With {
        .Name = "lblToastBody",
        .AutoSize = False,
        .Left = 44,
        .Top = 34,
        .Width = 304,
        .Height = 60,
        .ForeColor = Color.White,
        .Font = New Font(Me.Font.FontFamily, 9, FontStyle.Regular),
        .Text = msg & vbCrLf & "Klikk for å lukke. / Click to close."
    }

        ' lukk-knapp øverst til høyre
        Dim btnClose As New Label() With {
        .AutoSize = False, .Text = "×", .TextAlign = ContentAlignment.MiddleCenter,
        .ForeColor = Color.White, .Font = New Font(Me.Font, FontStyle.Bold),
        .Width = 24, .Height = 24, .Top = 6, .Left = stickyToast.Width - 24 - 6,
        .BackColor = Color.Transparent, .Cursor = Cursors.Hand
    }
        ' Clicks on child controls don't reach the form's own Click handler, so each visible part
        ' is wired to close the toast.
        AddHandler btnClose.Click, AddressOf HideStickyToast
        AddHandler stickyToast.Click, AddressOf HideStickyToast
        AddHandler lblTitle.Click, AddressOf HideStickyToast
        AddHandler lblBody.Click, AddressOf HideStickyToast
        AddHandler pic.Click, AddressOf HideStickyToast
        ' Escape or Enter closes the toast through the same path as a click.
        AddHandler stickyToast.KeyDown, Sub(_s, k)
                                            If k.KeyCode = Keys.Escape OrElse k.KeyCode = Keys.Enter Then HideStickyToast()
                                        End Sub

        body.Controls.Add(pic)
        body.Controls.Add(lblTitle)
        body.Controls.Add(lblBody)
        ' Docking is laid out in reverse z-order, so leftStripe, added last, takes the left 16
        ' pixels first and body fills the rest. btnClose, added first, stays on top of body.
        stickyToast.Controls.Add(btnClose)
        stickyToast.Controls.Add(body)
        stickyToast.Controls.Add(leftStripe)

        ' plasser nede til høyre
        Dim wa = Screen.FromPoint(Cursor.Position).WorkingArea
        ' Uses the working area of the screen under the cursor, which leaves out the taskbar, with
        ' a 16-pixel margin. For a 1920x1040 working area at the origin, the toast goes to (1544,
        ' 914).
        stickyToast.Location = New Point(wa.Right - stickyToast.Width - 16, wa.Bottom - stickyToast.Height - 16)
        stickyToast.Show()
    End Sub

    ''' <summary>
    ''' Offline and ServerUnreachable get their own titles; Info and any other kind get "Status".
    ''' </summary>
    Private Function GetTitle(kind As ToastKind) As String
        Select Case kind
            Case ToastKind.Offline : Return "Linje utilgjengelig"
            Case ToastKind.ServerUnreachable : Return "VPN-server utilgjengelig"
            Case Else : Return "Status"
        End Select
    End Function
    ''' <summary>
    ''' Does nothing when no toast exists. Otherwise it closes and disposes the toast, ignoring
    ''' errors, and clears the field so the next ShowStickyToast builds a fresh form.
    ''' </summary>
    Private Sub HideStickyToast()
        If stickyToast IsNot Nothing Then
            Try : stickyToast.Close() : stickyToast.Dispose() : Catch : End Try
            stickyToast = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Adds four quarter arcs of diameter 2*radius clockwise from the top-left corner (180°). The
    ''' figure joins them with straight edges. With radius 12, each corner arc is 24x24.
    ''' </summary>
    Private Function CreateRoundRegion(rc As Rectangle, radius As Integer) As Region
        Using gp As New GraphicsPath()
            Dim d = radius * 2
            gp.AddArc(rc.X, rc.Y, d, d, 180, 90)
            gp.AddArc(rc.Right - d, rc.Y, d, d, 270, 90)
            gp.AddArc(rc.Right - d, rc.Bottom - d, d, d, 0, 90)
            gp.AddArc(rc.X, rc.Bottom - d, d, d, 90, 90)
            gp.CloseFigure()
            Return New Region(gp)
        End Using
    End Function

    ''' <summary>
    ''' Clears both outage indicators, the panel and the _lineDownShown flag, and closes the toast.
    ''' </summary>
    Private Sub HideOutageUI()
        If pnlLineDown IsNot Nothing Then pnlLineDown.Visible = False
        _lineDownShown = False
        HideStickyToast()
    End Sub

    ''' <summary>
    ''' Writes only while Debug is on; LogNic below is gated the same way by DebugNic.
    ''' </summary>
    Private Sub LogDbg(ByVal msg As String)
        If Debug Then AppendLine(msg)
    End Sub

    Private Sub LogNic(ByVal msg As String)
        If DebugNic Then AppendLine(msg)
    End Sub

    ''' <summary>
    ''' Prefixes the time as "HH:mm:ss" plus two spaces, for example "14:03:07  text". Calls from
    ''' other threads are posted to the UI thread with BeginInvoke, so the caller doesn't wait.
    ''' Nothing is written while txtLogg is Nothing.
    ''' </summary>
    Private Sub AppendLine(ByVal msg As String)
        If txtLogg Is Nothing Then Exit Sub
        Dim line = DateTime.Now.ToString("HH:mm:ss") & "  " & msg
        If txtLogg.InvokeRequired Then
            txtLogg.BeginInvoke(New Action(Of String)(AddressOf AppendLineUI), line)
        Else
            AppendLineUI(line)
        End If
    End Sub

    ''' <summary>
    ''' Must run on the UI thread. It keeps only the last MaxLogChars characters, then moves the
    ''' caret to the end and scrolls so the newest line is visible.
    ''' </summary>
    Private Sub AppendLineUI(ByVal line As String)
        txtLogg.AppendText(line & Environment.NewLine)
        ' Example: if MaxLogChars were 1000 and the text grew to 1040 characters, Substring(40)
        ' keeps the final 1000.
        If txtLogg.TextLength > MaxLogChars Then
            txtLogg.Text = txtLogg.Text.Substring(txtLogg.TextLength - MaxLogChars)
        End If
        txtLogg.SelectionStart = txtLogg.TextLength
        txtLogg.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Same steps as BeginDebugSession except that it leaves TopMost unchanged.
    ''' </summary>
    Private Sub OLDBeginDebugSession()
        ' Lagre forrige tilstand og stopp timere under debug
        _prevSjekk = tmrSjekk.Enabled
        _prevVpn = tmrVPNRunning.Enabled
        _prevConn = tmrConn.Enabled
        tmrSjekk.Enabled = False
        tmrVPNRunning.Enabled = False
        tmrConn.Enabled = False
        'Plasser txtLogg og fyll hele pnlLogg
        If txtLogg.Parent IsNot pnlLogg Then txtLogg.Parent = pnlLogg
        pnlLogg.Dock = DockStyle.Fill
        txtLogg.Dock = DockStyle.Fill
        pnlLogg.BorderStyle = BorderStyle.None
        pnlLogg.Visible = True
        pnlLogg.BringToFront()
        txtLogg.Clear()
        Debug = True : DebugNic = False
    End Sub

    ''' <summary>
    ''' Restores the flags and timers only while _debugRunning is True, then clears it, so a second
    ''' call does nothing.
    ''' </summary>
    Private Sub OLDEndDebugSession()
        If _debugRunning Then
            Debug = False : DebugNic = False
            ' Reaktiver timere til forrige tilstand
            tmrSjekk.Enabled = _prevSjekk
            tmrVPNRunning.Enabled = _prevVpn
            tmrConn.Enabled = _prevConn
            _debugRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Saves the timer states before stopping them, for EndDebugSession to restore; the debug round
    ''' (RunDebugOnceAsync) calls it once and starts its own session.
    ''' </summary>
    Private Sub BeginDebugSession()
        ' Lagre forrige tilstand og stopp timere under debug
        _prevSjekk = tmrSjekk.Enabled
        _prevVpn = tmrVPNRunning.Enabled
        _prevConn = tmrConn.Enabled
        tmrSjekk.Enabled = False
        tmrVPNRunning.Enabled = False
        tmrConn.Enabled = False
        ' Plasser txtLogg og fyll hele pnlLogg
        If txtLogg.Parent IsNot pnlLogg Then txtLogg.Parent = pnlLogg
        pnlLogg.Dock = DockStyle.Fill
        txtLogg.Dock = DockStyle.Fill
        pnlLogg.BorderStyle = BorderStyle.None
        pnlLogg.Visible = True
        pnlLogg.BringToFront()
        ' TopMost på under debug
        _preDebugTopMost = Me.TopMost
        ' The previous TopMost value is saved above so EndDebugSession can put it back. This
        ' method doesn't set _debugRunning, and EndDebugSession restores nothing unless it is
        ' True.
        Me.TopMost = True
        txtLogg.Clear()
        Debug = True : DebugNic = False
    End Sub

    ''' <summary>
    ''' The _debugRunning guard lets both CancelDebug and the normal end path call this, with the
    ''' restore happening once. TopMost and the three timers go back to the values BeginDebugSession
    ''' saved.
    ''' </summary>
    Private Sub EndDebugSession()
        If _debugRunning Then
            Debug = False : DebugNic = False
            ' Slå av TopMost
            Me.TopMost = _preDebugTopMost
            ' Reaktiver timere til forrige tilstand
            tmrSjekk.Enabled = _prevSjekk
            tmrVPNRunning.Enabled = _prevVpn
            tmrConn.Enabled = _prevConn
            _debugRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Sets _cancelDebug for the running round to see. It logs the message only when it isn't
    ''' blank, then ends the session.
    ''' </summary>
    Private Sub CancelDebug(Optional ByVal msg As String = Nothing)
        _cancelDebug = True
        If Not String.IsNullOrWhiteSpace(msg) Then AppendLine(msg)
        EndDebugSession()
    End Sub

    ''' <summary>
    ''' ES_CONTINUOUS makes the requested state last until the next call. ES_SYSTEM_REQUIRED blocks
    ''' sleep, and the display is kept on only when asked.
    ''' </summary>
    Private Sub EnableKeepAwake(Optional ByVal keepDisplayOn As Boolean = False)
        Dim flags As EXECUTION_STATE = EXECUTION_STATE.ES_SYSTEM_REQUIRED Or EXECUTION_STATE.ES_CONTINUOUS
        If keepDisplayOn Then flags = flags Or EXECUTION_STATE.ES_DISPLAY_REQUIRED
        SetThreadExecutionState(flags)
    End Sub
    ''' <summary>
    ''' Calling with ES_CONTINUOUS alone clears the sleep and display requirements set by
    ''' EnableKeepAwake.
    ''' </summary>
    Private Sub DisableKeepAwake()
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Sub

    ''' <summary>
    ''' Logs the close reason as its numeric value. Any reason other than shutdown or an
    ''' Application.Exit call cancels the close and hides the form.
    ''' </summary>
    Private Sub AOVPN_Client_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        LogEvent("FormClosing. Reason=" & CInt(e.CloseReason), EventLogEntryType.Information, 1001)

        ' Bare ekte OS/Windows-nedstengning får fullføre
        If e.CloseReason <> CloseReason.WindowsShutDown AndAlso e.CloseReason <> CloseReason.ApplicationExitCall Then
            ' Only a Windows shutdown or the program's own exit (SafeExit) closes the form. User
            ' close and task-manager close are cancelled, and the form is only hidden.
            e.Cancel = True
            HideForm()
            Exit Sub
        End If

        ' Ekte avslutning
        RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged
        ' On a real exit, the handler is removed from the static PowerModeChanged event, which
        ' would otherwise keep referring to this form. The DNS alert timer is stopped and
        ' keep-awake is released.
        tmrDnsAlert.Stop()
        If KeepAwake Then DisableKeepAwake() 'sikre at displayet slipper
    End Sub

    ''' <summary>
    ''' Application.Exit raises FormClosing with ApplicationExitCall, which the handler above lets
    ''' through. Logging errors are swallowed so the exit is still attempted.
    ''' </summary>
    Private Sub SafeExit(ByVal reason As String)
        Try
            LogEvent("Avslutter. Årsak=" & reason, EventLogEntryType.Information, 1003)
        Catch : End Try
        Try
            Application.Exit()
        Catch : End Try
    End Sub

    Private Sub ApplyKeepAwakeAccordingToPower()
        ' Unknown power status counts as battery, so keep-awake is applied only on confirmed mains
        ' power.
        ' A status that can't be read (Mono has none) counts as Unknown.
        Dim lineStatus As PowerLineStatus = PowerLineStatus.Unknown
        ' Reading the power status can throw; the value then stays Unknown.
        Try : lineStatus = SystemInformation.PowerStatus.PowerLineStatus : Catch : End Try
        Dim onAC As Boolean = (lineStatus = PowerLineStatus.Online)
        If lineStatus = PowerLineStatus.Unknown Then onAC = False
        ' This is the only branch that turns keep-awake on, and it needs both the setting and
        ' confirmed mains power.
        If KeepAwake AndAlso onAC Then
            EnableKeepAwake(keepDisplayOn:=False)
            TT.SetToolTip(btnNoSleepOnOff, "Hold våken: På (kun når tilkoblet strøm)")
        Else
            DisableKeepAwake()
            ' The tooltip tells "enabled but idle on battery" apart from "off".
            TT.SetToolTip(btnNoSleepOnOff, If(KeepAwake, "Hold våken er aktiv, men inaktiv på batteri", "Hold våken: Av"))
        End If
    End Sub

    ''' <summary>
    ''' Shows a full-screen, top-most overlay with the message title, body and an OK button. Closing
    ''' it by OK, Enter or Escape acknowledges the message.
    ''' </summary>
    Private Sub ShowDesktopMessageOverlay(ByVal msg As DesktopMessage)
        ' Sikre at dette skjer på GUI-tråd
        AppendLine("Viser overlay for melding Id=" & msg.RecipientId & ", Title='" & msg.Title & "'")

        ' When called from a non-UI thread, the method posts itself to the UI thread and returns.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(Of DesktopMessage)(AddressOf ShowDesktopMessageOverlay), msg)
            Exit Sub
        End If

        ' Only one overlay is shown at a time. A message that arrives while one is visible is
        ' dropped here, not queued, and _currentDesktopMessage keeps the shown one.
        If _overlayVisible Then
            ' Enkel MVP: ikke gjør noe ved flere meldinger
            Exit Sub
        End If

        _overlayVisible = True
        _currentDesktopMessage = msg

        ' Uses the full bounds, not the working area, so the dark layer also covers the taskbar.
        Dim screenBounds As Rectangle = Screen.FromPoint(Cursor.Position).Bounds

        ' Bakgrunnsform
        Dim background As New Form With {
            .FormBorderStyle = FormBorderStyle.None,
            .StartPosition = FormStartPosition.Manual,
            .TopMost = True,
            .ShowInTaskbar = False,
            .Location = screenBounds.Location,
            .Size = screenBounds.Size,
            .BackColor = Color.Black,
            .Opacity = 0.88,
            .KeyPreview = True
        }

        ' Reduser flimmer ved redraw
        Try
            ' DoubleBuffered is a protected property, so it is set through reflection. If that
            ' fails, the form just draws without it.
            Dim dbProp = background.GetType().GetProperty("DoubleBuffered",
                System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If dbProp IsNot Nothing Then dbProp.SetValue(background, True, Nothing)
        Catch
        End Try

        ' Valgfritt: bakgrunnsbilde
        Try
            ' A missing or unloadable image is ignored and the plain black background remains.
            background.BackgroundImage = My.Resources.OverlayBg
            background.BackgroundImageLayout = ImageLayout.Zoom
        Catch : End Try

        ' Logo øverst
        Dim Logo As New PictureBox
        ' The logo has no location set, so it sits at the top-left corner at its image's own size.
        With Logo
            .BackColor = Color.Transparent
            .SizeMode = PictureBoxSizeMode.AutoSize
            Try : .Image = My.Resources.GalvoTor : Catch : End Try
        End With
        background.Controls.Add(Logo)

        ' Sentral alfa-panel
        Dim panelWidth As Integer = CInt(background.ClientSize.Width * 0.7)
        Dim panelHeight As Integer = CInt(background.ClientSize.Height * 0.4)
        Dim panelLeft As Integer = (background.ClientSize.Width - panelWidth) \ 2
        Dim panelTop As Integer = (background.ClientSize.Height - panelHeight) \ 2

        ' A fillAlpha of 255 gives an opaque black rounded panel over the translucent background.
        Dim centerPanel As Panel = CreateAlphaPanel(
            New Rectangle(panelLeft, panelTop, panelWidth, panelHeight),
            cornerRadius:=18, fillAlpha:=255, borderThickness:=1
        )
        background.Controls.Add(centerPanel)

        ' Tekstinnhold i panelet
        Dim body As Label = New Label With {
            .AutoSize = True,
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font(Me.Font.FontFamily, 20, FontStyle.Bold),
            .MaximumSize = New Size(CInt(centerPanel.Width * 0.9), 0),
            .Text = If(String.IsNullOrWhiteSpace(msg.Title), "VIKTIG INFORMASJON", msg.Title.ToUpperInvariant()) _
                    & Environment.NewLine & Environment.NewLine _
                    & msg.Body
        }

        ' OK-knapp
        Dim okButton As New Button With {
            .Text = "OK",
            .Width = 120,
            .Height = 40,
            .ForeColor = Color.White,
            .BackColor = System.Drawing.Color.FromArgb(60, 60, 60),
            .FlatStyle = FlatStyle.Flat,
            .UseVisualStyleBackColor = False
        }

        ' KeyPreview on the form lets Escape reach this handler even while the OK button has
        ' focus.
        AddHandler background.KeyDown, AddressOf OnOverlayKeyDown

        ' Stil
        okButton.FlatAppearance.BorderColor = Color.White
        okButton.FlatAppearance.BorderSize = 2

        ' Legg tekst og knapp inn i panelet
        centerPanel.Controls.Add(body)
        centerPanel.Controls.Add(okButton)

        ' Lays out the panel again: the text is wrapped at 90% of its width and centred 24 pixels
        ' from the top, and OK is centred 24 pixels from the bottom. It is also invoked once below
        ' because the panel isn't resized after creation.
        Dim resizeHandler As EventHandler = Sub(sender, args)
                                                body.MaximumSize = New Size(CInt(centerPanel.Width * 0.9), 0)
                                                ' Teksten sentrert øverst, OK-knappen sentrert nederst
                                                body.Location = New Point((centerPanel.Width - body.Width) \ 2, 24)
                                                okButton.Location = New Point((centerPanel.Width - okButton.Width) \ 2, centerPanel.Height - okButton.Height - 24)
                                            End Sub
        AddHandler centerPanel.Resize, resizeHandler

        ' Kall en gang for å sette initiale maks-dimensjoner
        resizeHandler.Invoke(Nothing, EventArgs.Empty)

        ' Håndter klikk på OK
        AddHandler okButton.Click, AddressOf OnOverlayCloseByButtonClick

        ' AcceptButton makes Enter click OK, so Enter and Escape both end in
        ' OnOverlayCloseByButtonClick.
        background.AcceptButton = okButton

        ' The overlay is shown without being modal, so this method returns at once and only the
        ' handlers above close it.
        background.Show()
        background.Activate()
    End Sub

    ''' <summary>
    ''' Passes the overlay form itself as sender; FindForm on a Form returns that same form.
    ''' </summary>
    Private Sub OnOverlayKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then OnOverlayCloseByButtonClick(sender, e)
    End Sub

    ''' <summary>
    ''' Closing clears _overlayVisible, so later messages are shown, and acknowledges the shown
    ''' message, so the poll does not show it again.
    ''' </summary>
    Private Async Sub OnOverlayCloseByButtonClick(sender As Object, e As EventArgs)
        ' For an OK click, the sender is the button and FindForm gives the overlay. Closing a form
        ' opened with Show also disposes it.
        DirectCast(sender, Control).FindForm().Close()
        ' The flag and current message are cleared before the await, so a new message can be shown
        ' while the acknowledgment is still running.
        _overlayVisible = False
        Dim shown = _currentDesktopMessage
        _currentDesktopMessage = Nothing
        Await AckDesktopMessageAsync(shown)
    End Sub

    ''' <summary>
    ''' Builds the same four-arc outline as CreateRoundRegion, but returns the path for the caller
    ''' to dispose. The diameter is at least 1, so radius 0 still gives valid arcs.
    ''' </summary>
    Private Function GetRoundRect(r As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        Dim d As Integer = Math.Max(1, radius * 2)
        path.AddArc(r.X, r.Y, d, d, 180, 90)
        path.AddArc(r.Right - d, r.Y, d, d, 270, 90)
        path.AddArc(r.Right - d, r.Bottom - d, d, d, 0, 90)
        path.AddArc(r.X, r.Bottom - d, d, d, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Returns a transparent panel that paints a rounded black fill with alpha fillAlpha and an
    ''' optional outline. It repaints on every resize because the shape depends on the size.
    ''' </summary>
    Private Function CreateAlphaPanel(ByVal bounds As Rectangle,
                                  Optional ByVal cornerRadius As Integer = 18,
                                  Optional ByVal fillAlpha As Integer = 255,
                                  Optional ByVal borderThickness As Integer = 1,
                                  Optional ByVal borderColor As Color = Nothing) As Panel

        ' An omitted borderColor arrives as Color.Empty, which is replaced by white at alpha 220.
        If borderColor = Nothing Then borderColor = Color.FromArgb(220, 255, 255, 255)
        ' Clamps fillAlpha into 0..255, so 300 becomes 255 and -5 becomes 0, because
        ' Color.FromArgb throws outside that range.
        fillAlpha = Math.Max(0, Math.Min(255, fillAlpha))

        Dim p As New Panel() With {
        .Bounds = bounds,
        .BackColor = Color.Transparent
    }

        ' Reduser flimmer ved resize/paint
        Try
            Dim dbProp = p.GetType().GetProperty("DoubleBuffered",
            System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            If dbProp IsNot Nothing Then dbProp.SetValue(p, True, Nothing)
        Catch
        End Try

        AddHandler p.Paint, Sub(sender, e)
                                Dim g As Graphics = e.Graphics
                                ' The path uses Width-1 and Height-1 so the right and bottom edges
                                ' of the outline fall inside the client area.
                                g.SmoothingMode = SmoothingMode.AntiAlias

                                ' Fyll avrundet panel med valgt alfa
                                Using path As GraphicsPath = GetRoundRect(New Rectangle(0, 0, p.Width - 1, p.Height - 1), cornerRadius)
                                    Using brush As New SolidBrush(Color.FromArgb(fillAlpha, 0, 0, 0)) ' svart med alfa
                                        g.FillPath(brush, path)
                                    End Using

                                    ' Valgfri hvit ramme rundt panelet
                                    If borderThickness > 0 Then
                                        Using pen As New Pen(borderColor, borderThickness)
                                            g.DrawPath(pen, path)
                                        End Using
                                    End If
                                End Using
                            End Sub

        ' Without this Invalidate, a resized panel could keep parts of the old outline drawn at
        ' the previous size.
        AddHandler p.Resize, Sub(sender, e)
                                 p.Invalidate()
                             End Sub

        Return p
    End Function

    ''' <summary>
    ''' Builds a local test message with RecipientId 999 and sends it through the normal overlay
    ''' path. Closing it therefore also runs the acknowledgment for that message.
    ''' </summary>
    Private Sub btnOverlayTest_Click(sender As Object, e As EventArgs) Handles btnOverlayTest.Click
        Dim msg As New DesktopMessage With {
            .RecipientId = 999,
            .Title = "VIKTIG INFORMASJON (TEST)",
            .Body = "Dette er kun en testmelding for å verifisere overlay-vinduet." & Environment.NewLine & Environment.NewLine &
                    "Trykk OK for å lukke.",
        .CreatedUtc = DateTime.UtcNow
    }
        ShowDesktopMessageOverlay(msg)
    End Sub

    ''' <summary>
    ''' Creates a new JavaScriptSerializer for each call; malformed JSON throws from Deserialize to
    ''' the caller.
    ''' </summary>
    Private Function DeserializeJson(Of T)(ByVal json As String) As T
        Dim js As New System.Web.Script.Serialization.JavaScriptSerializer()
        Return js.Deserialize(Of T)(json)
    End Function

End Class
