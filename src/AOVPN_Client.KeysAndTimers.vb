' Handles recovery after the machine resumes, the client form's keyboard shortcuts, and three
' timer ticks that check certificates, poll desktop messages and redial the VPN. Recovery and the
' auto-start tick both disconnect and reconnect only while holding the shared _dialLock, so two
' redial sequences never overlap. Recovery waits for that lock, but the auto-start tick gives up
' at once if it is taken. While recovery runs, it pauses the four timers and afterwards puts back
' the enabled state each had before.
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices.ComTypes

Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form

    ' Central recovery after sleep/resume, clean shutdown, etc.
    Private Async Function RecoverAfterResumeAsync() As Task
        ' Snapshot each timer's state so the outer Finally restores exactly what was running and
        ' does not switch on a timer that was off.
        Dim tSjekk = tmrSjekk.Enabled
        Dim tVpn = tmrVPNRunning.Enabled
        Dim tConn = tmrConn.Enabled
        Dim tAuto = tmrAutoStart.Enabled
        ' Stopping the timers keeps their ticks from checking or dialing while the link is being
        ' torn down and rebuilt.
        tmrSjekk.Enabled = False : tmrVPNRunning.Enabled = False
        tmrConn.Enabled = False : tmrAutoStart.Enabled = False
        Try
            ' Makes up to 30 rounds of about one second each. A round pings the comma-separated
            ' targets with an 800 argument. If nothing answers, the loop simply ends and the
            ' redial below still runs.
            For i = 1 To 30
                If Not IsClearlyOffline() Then
                    If Await PingAnyAsync(My.Settings.InternetPingTargets.Split(","c), 800) Then
                        Exit For
                    End If
                End If
                Await Task.Delay(1000)
            Next

            ' Waits with no timeout, so the redial runs after any auto-start redial that is in
            ' progress.
            Await _dialLock.WaitAsync()
            Try
                Await RasdialDisconnectAsync()
                ' Leaves 1.5 s between disconnect and reconnect. Reconnecting happens only when
                ' the AutoConnectVPN setting is on.
                Await Task.Delay(1500)
                If My.Settings.AutoConnectVPN Then Await RasdialConnectAsync()
            Finally
                ' Releasing in Finally means a failing rasdial call cannot leave the lock held and
                ' block every later redial.
                _dialLock.Release()

            End Try
        Finally
            tmrSjekk.Enabled = tSjekk : tmrVPNRunning.Enabled = tVpn
            tmrConn.Enabled = tConn : tmrAutoStart.Enabled = tAuto
        End Try
    End Function

    Private Async Sub AOVPN_Client_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.X
                If e.Control Then
                    ' End stops the process right after SafeExit, so no further handlers run.
                    SafeExit("Ctrl+X")
                    End

                End If

            Case Keys.Escape
                If pnlLogg IsNot Nothing AndAlso pnlLogg.Visible Then
                    CancelDebug()
                    pnlLogg.Visible = False
                    e.Handled = True                 ' ← swallow the key here
                    e.SuppressKeyPress = True        ' ← optional: avoids WinForms default handling
                    devBar.Visible = False
                End If

            Case Keys.T
                If e.Control AndAlso devBar IsNot Nothing Then
                    devBar.Visible = Not devBar.Visible
                    If devBar.Visible Then
                        devBar.BringToFront()

                    End If
                End If

            Case Keys.C
                If e.Control Then
                    If devBar IsNot Nothing Then devBar.Visible = False
                    pnlLogg.Visible = False
                    Debug = False
                    devBar.Visible = False
                    CancelDebug()
                    HideForm()
                End If
            Case Keys.D
                If e.Control Then
                    If pnlLogg.Visible Then
                        CancelDebug()
                        pnlLogg.Visible = False
                    Else
                        pnlLogg.Visible = True
                        pnlLogg.BringToFront()
                        Await RunDebugOnceAsync()
                    End If
                End If

            Case Keys.E
                If e.Control Then
                    CancelDebug("DEBUG AVBRUTT")
                    pnlLogg.Visible = False
                End If

            Case Keys.R
                ' Plain R, with no modifier check, runs the same certificate, PBK and remote-hash
                ' sequence as tmrSjekk.
                If Me.SjekkCert = False Then Exit Sub
                SjekkPBK()
                Await HentRemoteHashKeyAsync()

            Case Keys.N
                If e.Control Then
                    ' Turns on DebugNic and shows the log text box before VPNRunning is called.
                    DebugNic = True
                    txtLogg.Visible = True
                    VPNRunning()
                End If

        End Select


    End Sub

    ' ======= Event handlers and UI logic =======

    Private Async Sub tmrSjekk_Tick(sender As Object, e As EventArgs) Handles tmrSjekk.Tick
        Try
            ' Each step gates the next. Exceptions are logged with event id 1201 because an Async
            ' Sub has no caller to catch them.
            If Not Await GuardConnectivityOrInformAsync() Then Exit Sub
            If Not SjekkCert() Then Exit Sub
            SjekkPBK()
            Await HentRemoteHashKeyAsync()
        Catch ex As Exception
            LogEvent("tmrSjekk_Tick: " & ex.Message, EventLogEntryType.Error, 1201)
        End Try
    End Sub



    Private Async Sub tmrDnsAlert_Tick(sender As Object, e As EventArgs) Handles tmrDnsAlert.Tick
        ' Polls only when no overlay is showing and CertUN is set. Any failure is silently
        ' ignored.
        If Not _overlayVisible AndAlso Not String.IsNullOrWhiteSpace(CertUN) Then
            Try
                Await CheckDesktopMessagesAsync()
            Catch
            End Try
        End If
    End Sub


    Private Async Sub tmrAutoStart_Tick(sender As Object, e As EventArgs) Handles tmrAutoStart.Tick
        ' Kun kobling hvis online *og* VPN er nedlagt.
        If Not Await GuardConnectivityOrInformAsync() Then Exit Sub
        If VpnReachable() Then Exit Sub

        ' WaitAsync(0) returns immediately. If a redial holds the lock, this tick is skipped
        ' rather than queued.
        If Not Await _dialLock.WaitAsync(0) Then Exit Sub
        Try
            Await RasdialDisconnectAsync()
            ' The gap here is 1 s, compared with 1.5 s in recovery.
            Await Task.Delay(1000)
            Await RasdialConnectAsync()
        Finally
            _dialLock.Release()
        End Try
    End Sub



End Class
