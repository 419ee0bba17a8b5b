' Startup and housekeeping for the client form. The Load handler hides the window and routes exit,
' unhandled-exception and power events to event-log writes. It then runs the certificate and Pbk
' checks and, only when connectivity passes, fetches the remote hash key and dials the VPN under a
' non-blocking lock. Finally it starts the timers, restores the saved toggle states and posts a
' summary log. The helpers build a hidden developer toolbar, strip HashKey lines from a file, and
' stop a second resume recovery from starting while one is still running.
Imports System.Net.Http
Imports System.Threading
Imports Microsoft.Win32
Imports System.Threading.Tasks
Imports System.Diagnostics

Partial Public Class AOVPN_Client
    Inherits Form

    ''' <summary>
    ''' Builds the bar only on the first call, since later calls find devBar already set. The bar
    ''' starts hidden, so it appears only when other code sets Visible.
    ''' </summary>
    Private Sub SetupDevToolbar()
        If devBar Is Nothing Then
            devBar = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 42,
            .BackColor = Color.FromArgb(18, 28, 40),
            .Visible = False
        }
            devBar.Padding = New Padding(10, 6, 10, 6)

            If btnTestDnsAlert IsNot Nothing Then
                StyleDevButton(btnTestDnsAlert, "Hent melding")
                devBar.Controls.Add(btnTestDnsAlert)
            End If
            If btnOverlayTest IsNot Nothing Then
                StyleDevButton(btnOverlayTest, "Test melding")
                ' A Panel does not lay out its children, so the second button is placed by hand,
                ' 10 pixels right of the first, to keep the two from overlapping.
                btnOverlayTest.Left = btnTestDnsAlert.Right + 10
                devBar.Controls.Add(btnOverlayTest)
            End If

            Controls.Add(devBar)
            ' Raises the bar in the z-order so controls already on the form do not cover it.
            devBar.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' When textOverride is Nothing or empty, the button keeps its existing text.
    ''' </summary>
    Private Sub StyleDevButton(b As Button, Optional textOverride As String = Nothing)
        If Not String.IsNullOrEmpty(textOverride) Then b.Text = textOverride
        b.AutoSize = True
        b.AutoSizeMode = AutoSizeMode.GrowAndShrink
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 1
        b.FlatAppearance.BorderColor = BrandCyan
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(30, 45, 60)
        b.FlatAppearance.MouseDownBackColor = Color.FromArgb(24, 36, 50)
        b.BackColor = Color.FromArgb(20, 32, 46)
        b.ForeColor = Color.White
        b.Font = New Font(Font.FontFamily, 9.0F, FontStyle.Bold)
        b.Padding = New Padding(12, 6, 12, 6)
        b.Margin = New Padding(0, 0, 10, 0)
        b.Cursor = Cursors.Hand
        b.TabStop = False

        ' Clips the button to a rounded rectangle. r is the arc diameter, 16, which gives an
        ' 8-pixel corner radius. For a 100x30 button, the four arcs sit at (0,0), (84,0), (84,14)
        ' and (0,14), starting at 180, 270, 0 and 90 degrees.
        Dim rect As New Rectangle(0, 0, b.Width, b.Height)
        Dim path As New Drawing2D.GraphicsPath()
        Dim r As Integer = 8 * 2

        path.AddArc(rect.X, rect.Y, r, r, 180, 90)
        path.AddArc(rect.Right - r, rect.Y, r, r, 270, 90)
        path.AddArc(rect.Right - r, rect.Bottom - r, r, r, 0, 90)
        path.AddArc(rect.X, rect.Bottom - r, r, r, 90, 90)
        path.CloseFigure()
        b.Region = New Region(path)

        ' AutoSize can resize the button after this region is set. The region is therefore rebuilt
        ' on every SizeChanged, or the old clip would cut off or mis-shape the resized button.
        AddHandler b.SizeChanged, Sub(s, e2)
                                      Dim newRect As New Rectangle(0, 0, b.Width, b.Height)
                                      Using newPath As New Drawing2D.GraphicsPath()
                                          newPath.AddArc(newRect.X, newRect.Y, r, r, 180, 90)
                                          newPath.AddArc(newRect.Right - r, newRect.Y, r, r, 270, 90)
                                          newPath.AddArc(newRect.Right - r, newRect.Bottom - r, r, r, 0, 90)
                                          newPath.AddArc(newRect.X, newRect.Bottom - r, r, r, 90, 90)
                                          newPath.CloseFigure()
                                          b.Region = New Region(newPath)
                                      End Using
                                  End Sub
    End Sub

    ''' <summary>
    ''' Caches the first candidate source that exists, falling back to "EventLog". A SourceExists
    ''' call that throws just skips that candidate. When nothing matches, an empty string is cached,
    ''' so later calls return it without searching again.
    ''' </summary>
    Private Function GetWritableSource() As String
        If _resolvedSource IsNot Nothing Then Return _resolvedSource

        Dim candidates = {AppName, ".NET Runtime", "Application Error", "Windows Error Reporting"}
        For Each s In candidates
            Try
                If System.Diagnostics.EventLog.SourceExists(s) Then
                    _resolvedSource = s
                    Exit For
                End If
            Catch
            End Try
        Next

        If _resolvedSource Is Nothing Then
            Try
                If System.Diagnostics.EventLog.SourceExists("EventLog") Then
                    _resolvedSource = "EventLog"
                End If
            Catch
            End Try
        End If

        If _resolvedSource Is Nothing Then _resolvedSource = String.Empty
        Return _resolvedSource
    End Function

    ''' <summary>
    ''' If writing under AppName throws, the entry goes to EventLogName with a client prefix so its
    ''' origin stays readable. An exception from that second write reaches the caller.
    ''' </summary>
    Private Sub LogEvent(msg As String,
                     Optional t As EventLogEntryType = EventLogEntryType.Information,
                     Optional eventId As Integer = 0)
        Try
            EventLog.WriteEntry(AppName, msg, t, eventId)
        Catch
            EventLog.WriteEntry(EventLogName, "AOVPN Klient: " & msg, t, eventId)
        End Try
    End Sub

    ''' <summary>
    ''' Event id 1002 records the exit together with VPN reachability at that moment.
    ''' </summary>
    Private Sub OnApplicationExit(sender As Object, e As EventArgs)
        LogEvent("Applikasjonen avsluttes (ApplicationExit). " &
                 "VPN=" & If(VpnReachable(), "Reachable", "NotReachable"),
                 EventLogEntryType.Information, 1002)
    End Sub

    Private Sub btnVarsleLinjeBrudd_Click(sender As Object, e As EventArgs) Handles btnVarsleLinjeBrudd.Click
        ' The new value is saved at once, so the toggle survives a restart. The icon and tooltip
        ' then follow it.
        VarsleLinjeBrudd = Not VarsleLinjeBrudd
        My.Settings.VarsleLinjeBrudd = VarsleLinjeBrudd
        My.Settings.Save()

        btnVarsleLinjeBrudd.Image = If(VarsleLinjeBrudd, My.Resources.on_24, My.Resources.off_24)

        TT.SetToolTip(btnVarsleLinjeBrudd, If(VarsleLinjeBrudd, "Varsle ved linjebrudd: På",
                                          "Varsle ved linjebrudd: Av"))
        ' Turning alerts off clears _lineDownShown and hides any sticky toast, so no line-down
        ' notice stays on screen and the flag starts clear if alerts are turned on again.
        If Not VarsleLinjeBrudd Then
            _lineDownShown = False
            HideStickyToast()
        End If
    End Sub

    Private Sub OnUnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
        ' ExceptionObject is not guaranteed to be an Exception, so a failed cast logs "(ukjent)"
        ' instead. Id 9002 keeps these apart from UI-thread exceptions, which use 9001.
        Dim ex = TryCast(e.ExceptionObject, Exception)
        LogEvent("Ubehandlet unntak (fatal=" & e.IsTerminating & "): " &
                 If(ex?.ToString(), "(ukjent)"),
                 EventLogEntryType.Error, 9002)
    End Sub

    Private Sub OnThreadException(sender As Object, e As Threading.ThreadExceptionEventArgs)
        LogEvent("Ubehandlet GUI-unntak: " & e.Exception.ToString(),
                 EventLogEntryType.Error, 9001)
    End Sub

    ''' <summary>
    ''' Blanks each line that begins, after optional whitespace, with "HashKey:", then collapses
    ''' three or more line breaks into one blank line. For example, "A\r\nHashKey: x\r\n\r\nB" first
    ''' becomes "A\r\n\n\r\nB", because ".*" also consumes the "\r", and then becomes "A\r\n\r\nB".
    ''' </summary>
    Private Sub RemoveHashKeyNoiseFromPbk(filePath As String)
        If Not IO.File.Exists(filePath) Then Exit Sub

        ' The detected encoding is captured so the rewrite keeps it.
        Dim usedEncoding As System.Text.Encoding = Nothing
        Dim content = ReadAllTextPreserveEncoding(filePath, usedEncoding)

        Dim newContent = System.Text.RegularExpressions.Regex.Replace(
            content,
            "^\s*HashKey:.*$",
            "",
            System.Text.RegularExpressions.RegexOptions.Multiline
        )

        newContent = System.Text.RegularExpressions.Regex.Replace(
            newContent,
            "(\r?\n){3,}",
            vbCrLf & vbCrLf
        )

        ' The file is written only when something was removed, which leaves unchanged files
        ' untouched.
        If newContent <> content Then
            WriteAllTextAtomicPreserveEncoding(filePath, newContent, usedEncoding)
        End If
    End Sub

    Private Class CertInfo
        Public Property Thumb As String
        Public Property NotBefore As DateTime
        Public Property NotAfter As DateTime
        Public Property Archived As Boolean
        Public Property HarOid As Boolean
    End Class

    Private Class DesktopMessage
        Public Property RecipientId As Integer
        Public Property Title As String
        Public Property Body As String
        Public Property CreatedUtc As DateTime
    End Class

    ''' <summary>
    ''' Being Async Sub, the handler returns to the UI thread at each Await. Opacity 0 and HideForm
    ''' stop the window from flashing while startup runs.
    ''' </summary>
    Private Async Sub AOVPN_Client_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Opacity = 0
        HideForm()
        LogEvent("Start: PingTarget=" & My.Settings.PingTarget & ", AutoConnect=" & My.Settings.AutoConnectVPN,
                 EventLogEntryType.Information, 1004)

        ' These handlers are registered before any awaited work, so failures in the steps below
        ' are logged.
        AddHandler Application.ApplicationExit, AddressOf OnApplicationExit
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnUnhandledException
        AddHandler Application.ThreadException, AddressOf OnThreadException

        Text = "SELROVEX Certificate & VPN (4.2.0)"
        ' The close button is moved out of view rather than made invisible.
        btnClose.Top = -300
        btnClose.Left = -300
        killProcess()
        btnStartVPN.Visible = False
        KeyPreview = True
        AddHandler txtLogg.KeyDown, AddressOf AOVPN_Client_KeyDown
        AddHandler SystemEvents.PowerModeChanged, AddressOf OnPowerModeChanged

        ' The reason string is captured before the checks and sent in the final PostLogg.
        Dim aarsak As String = RyddSertifikaterOgLoggÅrsak()
        ' The first check runs whatever the network state. It repeats inside the guard so
        ' HentRemoteHashKeyAsync runs only once connectivity is confirmed.
        If SjekkCert() Then
            SjekkPBK()
        End If

        If Await GuardConnectivityOrInformAsync() Then
            If SjekkCert() Then
                SjekkPBK()
                Await HentRemoteHashKeyAsync()
            End If

            If My.Settings.AutoConnectVPN AndAlso Not VpnReachable() Then
                ' WaitAsync(0) returns at once. If another dial holds the lock, this dial is
                ' skipped rather than queued. Finally releases the lock even when disconnect or
                ' connect throws.
                If Await _dialLock.WaitAsync(0) Then
                    Try
                        Await RasdialDisconnectAsync()
                        Await Task.Delay(1000)
                        Await RasdialConnectAsync()
                    Finally
                        _dialLock.Release()
                    End Try
                End If
            End If
        End If

        AutoRun = My.Settings.AutoConnectVPN
        tmrAutoStart.Enabled = AutoRun
        btnAutoOnOff.Image = If(AutoRun, My.Resources.on_24, My.Resources.off_24)

        ' 900000 ms is 15 minutes. The label computes 900000 \ 1000 \ 60 = 15 with integer
        ' division, so changing the interval updates the text.
        tmrSjekk.Interval = 900000
        lblInterval.Text = "Sjekk kjøres hvert " & (tmrSjekk.Interval \ 1000 \ 60).ToString() & "'ende minutt"
        tmrSjekk.Start()
        tmrConn.Start()
        tmrDnsAlert.Start()

        KeepAwake = My.Settings.KeepAwake
        btnNoSleepOnOff.Image = If(KeepAwake, My.Resources.on_24, My.Resources.off_24)
        ApplyKeepAwakeAccordingToPower()

        VarsleLinjeBrudd = My.Settings.VarsleLinjeBrudd
        btnVarsleLinjeBrudd.Image = If(VarsleLinjeBrudd, My.Resources.on_24, My.Resources.off_24)
        TT.SetToolTip(btnVarsleLinjeBrudd, If(VarsleLinjeBrudd, "Varsle ved linjebrudd: På",
                                          "Varsle ved linjebrudd: Av"))

        SetupDevToolbar()

        ' Runs last so the hash values reflect whatever the checks and fetch above produced.
        PostLogg(FilHashKey, RemoteHashKey, My.Computer.Name, CertUN, "1", OIDFunnet, aarsak)
    End Sub

    Private Async Sub OnPowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        If e.Mode = PowerModes.StatusChange Then
            ApplyKeepAwakeAccordingToPower()
        ElseIf e.Mode = PowerModes.Resume Then
            ApplyKeepAwakeAccordingToPower()
            ' A second Resume while recovery is still awaiting is ignored. Finally clears the flag
            ' even if recovery throws, so later resumes can recover again.
            If Not _resumeRecoveryRunning Then
                _resumeRecoveryRunning = True
                Try
                    Await RecoverAfterResumeAsync()
                Finally
                    _resumeRecoveryRunning = False
                End Try
            End If
        End If
    End Sub

End Class
