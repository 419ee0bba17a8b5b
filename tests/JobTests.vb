Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32

''' <summary>One test a job (../shared/JOBS.md), through the program's own code.</summary>
Public Class JobTests
    ''' <summary>
    ''' xUnit makes a new instance for every test, so Reset runs before each one: certificates,
    ''' profiles, events and the service's data folder are wiped, and every setting points back at
    ''' the loopback request service.
    ''' </summary>
    Public Sub New()
        Harness.Reset()
    End Sub

    ''' <summary>The stand-in kernel32's state: returns what the program set last.</summary>
    <DllImport("libkernel32.so")>
    Private Shared Function SetThreadExecutionState(flags As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' The profile the request service hands out: the section the program dials, plus a second
    ''' section that Job06_ProfileUpdate expects never to reach the local phonebook.
    ''' </summary>
    Private Shared ReadOnly ServerProfile As String =
        "[SELROVEX VPN]" & vbCrLf & "PhoneNumber=vpn.selrovex.example" & vbCrLf & vbCrLf & "[Gjest]" & vbCrLf & "PhoneNumber=gjest" & vbCrLf

    ''' <summary>
    ''' Writes the file the request service serves. The service's key is the hash of this text, so
    ''' any change gives the program a new key to fetch. With no text, the two-section ServerProfile
    ''' is served.
    ''' </summary>
    Private Shared Sub ServeProfile(Optional text As String = Nothing)
        File.WriteAllText(Path.Combine(Harness.Data, "rasphone.pbk"), If(text, ServerProfile))
    End Sub

    ''' <summary>
    ''' A file in the phonebook folder the program keeps locally, as opposed to Harness.Data, which
    ''' is the service's side.
    ''' </summary>
    Private Shared Function LocalFile(name As String) As String
        Return Path.Combine(Harness.Pbk, name)
    End Function

    ''' <summary>
    ''' Reset deletes the phonebook folder, so it is made again before every write.
    ''' </summary>
    Private Shared Sub WriteLocal(name As String, text As String)
        Directory.CreateDirectory(Harness.Pbk)
        File.WriteAllText(LocalFile(name), text)
    End Sub

    ''' <summary>
    ''' Gives the line-down banner's text, or an empty string when the panel is missing or hidden,
    ''' so tests can assert that no banner shows.
    ''' </summary>
    Private Shared Function Banner(c As Client) As String
        Return c.OnUi(Function()
                          Dim pnl = CType(c.Get("pnlLineDown"), Panel)
                          Return If(pnl IsNot Nothing AndAlso pnl.Visible, CType(c.Get("lblLineDown"), Label).Text, "")
                      End Function)
    End Function

    ''' <summary>
    ''' Starts the form as the program starts, with a valid certificate, a served profile and both
    ''' toggles on. It then checks the start's effects: the dial, the event and log entries, the
    ''' local key, the lights and the tray icon.
    ''' </summary>
    <Fact>
    Public Sub Job01_StartRunsChecksUpdatesProfileAndLoadsToggles()
        IssueCert(60)
        ServeProfile()
        Setting("VarsleLinjeBrudd", True)
        Setting("AutoConnectVPN", True)
        ' Persists the two toggles before the form is made, as if they had been chosen in an
        ' earlier run.
        Client.OnPump(Sub() Settings.Save())
        Using c As New Client()
            c.WaitStarted()
            ' AutoConnectVPN makes the start dial, and that dial may finish after WaitStarted
            ' returns, so it is awaited rather than asserted at once.
            WaitUntil(Function() RasdialCalls().Contains("rasdial.exe SELROVEX VPN"))
            Assert.Contains("Start: PingTarget=", Events())
            Assert.Contains("res=1", Logg())
            ' The service logs each logg.aspx query as sent, URL-encoded, so spaces in the reason
            ' appear as plus signs.
            Assert.Contains("del=Ingen+sertifikater+fra+utsteder+funnet", Logg())
            Assert.True(File.Exists(LocalFile("Hash.key")))
            Assert.Equal("green", c.Light("picUserCertificate"))
            Assert.Equal("green", c.Light("picVpnUpToDate"))
            Assert.Equal("green", c.Light("btnVarsleLinjeBrudd"))
            Assert.Equal("Varsle ved linjebrudd: På", c.Tip("btnVarsleLinjeBrudd"))
            Assert.Equal("green", c.Light("btnAutoOnOff"))
            Assert.Equal("Sjekk kjøres hvert 15'ende minutt", c.Prop("lblInterval", Function(l) l.Text))
            ' The developer toolbar is hidden at start; Job15 shows that Ctrl+T brings it up.
            Assert.False(c.OnUi(Function() CType(c.Get("devBar"), Panel).Visible))
            Assert.True(c.OnUi(Function() CType(c.Get("Notify"), NotifyIcon).Visible))
        End Using
    End Sub

    ''' <summary>
    ''' Escape hides the status window and stops its running-light timer while the tray icon stays.
    ''' Closing the window afterwards is logged, but it leaves the form undisposed and hidden, so
    ''' closing does not end the program.
    ''' </summary>
    <Fact>
    Public Sub Job02_OpenAndHideStatusWindow()
        Using c As New Client()
            c.WaitStarted()
            c.Call("ShowForm")
            Assert.True(c.OnUi(Function() c.Form.Visible AndAlso CType(c.Get("tmrVPNRunning"), System.Windows.Forms.Timer).Enabled))
            c.Press(Keys.Escape)
            Assert.False(c.OnUi(Function() c.Form.Visible OrElse CType(c.Get("tmrVPNRunning"), System.Windows.Forms.Timer).Enabled))
            Assert.True(c.OnUi(Function() CType(c.Get("Notify"), NotifyIcon).Visible))
            c.Call("ShowForm")
            c.OnUi(Sub() c.Form.Close())
            Assert.Contains("FormClosing. Reason=", Events())
            Assert.False(c.OnUi(Function() c.Form.IsDisposed OrElse c.Form.Visible))
        End Using
    End Sub

    <Fact>
    Public Sub Job03_CertificateStatus()
        ' Without start, Load does not run, so only the test's own calls touch the certificate
        ' lights.
        Using c As New Client(start:=False)
            ' A certificate valid for 60 days gives green on all three lights checked here.
            IssueCert(60)
            Assert.True(CBool(c.Call("SjekkCert")))
            Assert.Equal("green", c.Light("picUserCertificate"))
            Assert.Equal("green", c.Light("picUserTrust"))
            Assert.Equal("green", c.Light("picOID"))
            Assert.StartsWith("User certificate (exp: ", c.Prop("lblUserCertificate", Function(l) l.Text))

            ' Mono keeps the current user's My store as files here. Deleting the folder removes
            ' every issued certificate, so the next IssueCert gives the only one.
            Dim myStore = Path.Combine(Harness.Home, ".config", ".mono", "certs", "My")
            Directory.Delete(myStore, True)
            ' Ten days left turns the certificate light yellow and puts the day count in the
            ' label's tooltip.
            IssueCert(10)
            Assert.True(CBool(c.Call("SjekkCert")))
            Assert.Equal("yellow", c.Light("picUserCertificate"))
            Assert.Contains("Days to expire: ", c.Tip("lblUserCertificate"))

            Directory.Delete(myStore, True)
            ' With no certificate at all, SjekkCert returns False and removes the local key and
            ' profile. They are written first so that their removal can be seen.
            WriteLocal("Hash.key", "ABC")
            WriteLocal("rasphone.pbk", ServerProfile)
            Assert.False(CBool(c.Call("SjekkCert")))
            Assert.Equal("red", c.Light("picUserCertificate"))
            Assert.False(File.Exists(LocalFile("Hash.key")) OrElse File.Exists(LocalFile("rasphone.pbk")))
        End Using
    End Sub

    <Fact>
    Public Sub Job04_CleanUpKeepsNewestCertificateAndSendsReason()
        ' Three certificates are issued: one from the default issuer and two from
        ' selrovex-adcs-ca. The pause puts the two at different times, since certificate times are
        ' kept in whole seconds.
        Dim user = IssueCert(60)
        Dim older = IssueCert(60, "selrovex-adcs-ca")
        Thread.Sleep(1100)
        Dim newer = IssueCert(60, "selrovex-adcs-ca")
        Using c As New Client()
            c.WaitStarted()
            Assert.Equal("green", c.Light("picUserTrust"))
        End Using
        ' The store is read after the form is disposed, when the start's clean-up is done. The
        ' older duplicate must be gone and the other two stay; sorting both lists means the
        ' store's order is not relied on.
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        store.Open(OpenFlags.ReadOnly)
        Dim left = store.Certificates.Cast(Of X509Certificate2)().Select(Function(x) x.Thumbprint).ToList()
        store.Close()
        Assert.Equal({user, newer}.OrderBy(Function(t) t), left.OrderBy(Function(t) t))
        ' %3A is the URL-encoded colon after the thumbprint in the logged reason.
        Assert.Contains(older & "%3A+slettet+(eldre+duplikat+med+OID)", Logg())
    End Sub

    ''' <summary>
    ''' The profile light follows the local phonebook: no file gives red, a file without the server
    ''' section gives yellow, and one with it gives green.
    ''' </summary>
    <Fact>
    Public Sub Job05_ProfileStatus()
        Using c As New Client(start:=False)
            c.Call("SjekkPBK")
            Assert.Equal("red", c.Light("picVPNExisit"))
            WriteLocal("rasphone.pbk", "[Gjest]" & vbCrLf & "PhoneNumber=gjest" & vbCrLf)
            c.Call("SjekkPBK")
            Assert.Equal("yellow", c.Light("picVPNExisit"))
            WriteLocal("rasphone.pbk", ServerProfile)
            c.Call("SjekkPBK")
            Assert.Equal("green", c.Light("picVPNExisit"))
        End Using
    End Sub

    ''' <summary>
    ''' A local profile with a section of its own must survive the update. The update adds the
    ''' served server section but not the served [Gjest] section.
    ''' </summary>
    <Fact>
    Public Sub Job06_ProfileUpdate()
        IssueCert(60)
        ServeProfile()
        WriteLocal("rasphone.pbk", "[Hjemme]" & vbCrLf & "PhoneNumber=hjemme" & vbCrLf)
        Using c As New Client(start:=False)
            c.Call("SjekkCert")
            c.Call("SjekkPBK")
            c.Call("HentRemoteHashKeyAsync")
            Dim merged = File.ReadAllText(LocalFile("rasphone.pbk"))
            Assert.Contains("[Hjemme]", merged)
            Assert.Contains("[SELROVEX VPN]" & vbCrLf & "PhoneNumber=vpn.selrovex.example", merged)
            Assert.DoesNotContain("[Gjest]", merged)
            ' 64 characters is the hex of a SHA-256 hash, which is how the service computes its
            ' key.
            Assert.Equal(64, File.ReadAllText(LocalFile("Hash.key")).Length)
            Assert.Contains("res=1", Logg())
            Assert.Contains("1101", Events())

            ' With the served file unchanged, the service gives the same key as before, and this
            ' run logs res=2.
            c.Call("HentRemoteHashKeyAsync")
            Assert.Equal("green", c.Light("picVpnUpToDate"))
            Assert.Contains("res=2", Logg())

            ' Without rasphone.pbk, the service's default.aspx answers "Services is down" with no
            ' key fields, and the program ends with the red light and this tooltip.
            File.Delete(Path.Combine(Harness.Data, "rasphone.pbk"))
            c.Call("HentRemoteHashKeyAsync")
            Assert.Equal("red", c.Light("picVpnUpToDate"))
            Assert.Equal("Kunne ikke verifisere eller gjenopprette HashKey.", c.Tip("picVpnUpToDate"))
        End Using
    End Sub

    ''' <summary>
    ''' The served profile has only [Gjest], so its key can be fetched but the download lacks the
    ''' server section. The run logs res=0 and event 1103 and stores no key.
    ''' </summary>
    <Fact>
    Public Sub Job06_DownloadWithoutSectionLogsFailure()
        ServeProfile("[Gjest]" & vbCrLf & "PhoneNumber=gjest" & vbCrLf)
        ' The local folder exists but holds no profile.
        Directory.CreateDirectory(Harness.Pbk)
        Using c As New Client(start:=False)
            c.Call("SjekkPBK")
            c.Call("HentRemoteHashKeyAsync")
            Assert.Contains("res=0", Logg())
            Assert.Contains("InstanceID: 1103", Events())
            Assert.False(File.Exists(LocalFile("Hash.key")))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a page with the two hidden key fields that the service's default.aspx returns, but
    ''' with separate values, so a test can serve keys that disagree or are empty.
    ''' </summary>
    Private Shared Function KeyPage(a As String, b As String) As String
        Return "<form><input type=""hidden"" id=""hdnRespA"" value=""" & a & """ />" & vbCrLf &
               "<input type=""hidden"" id=""hdnRespB"" value=""" & b & """ /></form>"
    End Function

    <Fact>
    Public Sub Job06_UnverifiedKeyGoesToBootstrap()
        ' The key has 64 characters, the length of a served key. The first page leaves hdnRespA
        ' empty, so the key cannot be verified.
        Dim key = New String("A"c, 64)
        Dim page As Func(Of String, String) = Function(q) KeyPage("", key)
        Directory.CreateDirectory(Harness.Pbk)
        ' The lambda reads the variable page at each request, so assigning page later changes what
        ' this listener serves without restarting it. Disposing the listener at the end frees Port
        ' + 1.
        Using service = ServePages(Function(q) page(q)), c As New Client(start:=False)
            c.Call("HentRemoteHashKeyAsync")
            Assert.Equal("Kunne ikke verifisere eller gjenopprette HashKey.", c.Tip("picVpnUpToDate"))
            Assert.DoesNotContain("InstanceID: 1100", Events())

            ' The bootstrap gives a new key, but its download has no section.
            page = Function(q) If(q.Contains("&h="), "Services is down", KeyPage(key, key))
            ' Requests carrying &h= are the downloads, as with the service's respons.aspx; every
            ' other request gets two matching keys, so only the download fails.
            c.Call("HentRemoteHashKeyAsync")
            Assert.Contains("res=0", Logg())
            Assert.DoesNotContain("res=1", Logg())
            Assert.False(File.Exists(LocalFile("Hash.key")))
        End Using
    End Sub

    <Fact>
    Public Sub Job07_ManualCheckWithR()
        Using c As New Client(start:=False)
            IssueCert(60)
            ServeProfile()
            ' R reaches the form through KeyDown, as the window gets it, and runs the certificate
            ' and profile checks. They finish after the press returns, so the profile light is
            ' awaited.
            c.Press(Keys.R)
            WaitUntil(Function() c.Light("picVpnUpToDate") = "green")
            Assert.Equal("green", c.Light("picUserCertificate"))
            Assert.True(File.Exists(LocalFile("Hash.key")))
        End Using
    End Sub

    ''' <summary>
    ''' The timer's tick handler is raised directly instead of waiting out its interval. The first
    ''' tick downloads the profile. The second points VpnRequestUrl at port 1, where no request
    ''' service runs, and must log event 1201.
    ''' </summary>
    <Fact>
    Public Sub Job08_PeriodicCheck()
        Using c As New Client(start:=False)
            IssueCert(60)
            ServeProfile()
            c.Raise("tmrSjekk_Tick")
            WaitUntil(Function() Logg().Contains("res=1"))
            Assert.Equal("green", c.Light("picUserCertificate"))

            Setting("VpnRequestUrl", "http://127.0.0.1:1")
            c.Raise("tmrSjekk_Tick")
            WaitUntil(Function() Events().Contains("InstanceID: 1201"))
        End Using
    End Sub

    <Fact>
    Public Sub Job09_VpnRunningLight()
        IssueCert(60)
        Using c As New Client()
            c.WaitStarted()
            c.Call("ShowForm")
            WaitUntil(Function() c.Light("picVPNRunning") = "red")
            Assert.True(c.Prop("btnStartVPN", Function(b) b.Visible))
            Harness.Run("rasdial.exe", """SELROVEX VPN""")
            WaitUntil(Function() c.Light("picVPNRunning") = "green")
            Assert.False(c.Prop("btnStartVPN", Function(b) b.Visible))
        End Using
    End Sub

    ''' <summary>
    ''' The second click comes once the first rasdial call is logged. The exact list after the pause
    ''' shows that the two clicks together made one disconnect and then one connect. The banner
    ''' appears because PingTarget is still the name that never resolves.
    ''' </summary>
    <Fact>
    Public Sub Job10_StartVpnDisconnectsThenConnects()
        IssueCert(60)
        Using c As New Client()
            c.WaitStarted()
            c.Raise("btnStartVPN_Click")
            WaitUntil(Function() RasdialCalls().Length = 1)
            c.Raise("btnStartVPN_Click")
            WaitUntil(Function() c.Light("picVPNRunning") = "green")
            WaitUntil(Function() Banner(c).StartsWith("VPN tilkoblet, men intern ressurs er ikke nåbar"))
            Thread.Sleep(1500)
            Assert.Equal({"rasdial.exe SELROVEX VPN /DISCONNECT", "rasdial.exe SELROVEX VPN"}, RasdialCalls())
        End Using
    End Sub

    ''' <summary>
    ''' The toggle is read back through Saved, a fresh settings instance, which proves it was stored
    ''' and not only set.
    ''' </summary>
    <Fact>
    Public Sub Job11_AutostartToggleAndRedial()
        Using c As New Client(start:=False)
            c.Raise("btnAutoOnOff_Click")
            Assert.True(CBool(Saved("AutoConnectVPN")))
            Assert.Equal("green", c.Light("btnAutoOnOff"))

            ' With PingTarget reachable, the tick must leave rasdial alone; the pause gives a
            ' wrong dial time to show up.
            Setting("PingTarget", "127.0.0.1")
            c.Raise("tmrAutoStart_Tick")
            Thread.Sleep(1500)
            Assert.Empty(RasdialCalls())

            ' With PingTarget unreachable, the tick redials: a disconnect first, then the dial,
            ' two calls in all.
            Setting("PingTarget", Unreachable)
            c.Raise("tmrAutoStart_Tick")
            WaitUntil(Function() RasdialCalls().Length = 2)
            Assert.EndsWith("/DISCONNECT", RasdialCalls()(0))
        End Using
    End Sub

    <Fact>
    Public Sub Job12_KeepAwakeFollowsPower()
        Using c As New Client(start:=False)
            SetThreadExecutionState(1UI)
            c.Raise("btnNoSleepOnOff_Click")
            Assert.Equal(&H80000000UI, SetThreadExecutionState(&H80000000UI))
            Assert.True(CBool(Saved("KeepAwake")))
            Assert.Equal("green", c.Light("btnNoSleepOnOff"))
            ' The tooltip says keep-awake is on but idle on battery, which matches the flags seen
            ' above.
            Assert.Equal("Hold våken er aktiv, men inaktiv på batteri", c.Tip("btnNoSleepOnOff"))
        End Using
    End Sub

    ''' <summary>
    ''' Walks the connectivity guard through four states and checks its result, the banner and any
    ''' popup for each.
    ''' </summary>
    <Fact>
    Public Sub Job13_LineOutageWarning()
        Using c As New Client()
            c.WaitStarted()
            ' tmrConn is stopped so that its own ticks cannot change the banner between the test's
            ' calls.
            c.OnUi(Sub() CType(c.Get("tmrConn"), System.Windows.Forms.Timer).Enabled = False)
            ' With warnings off, an unreachable internet shows only the banner. After the toggle
            ' is switched on and saved, the same failure also opens a popup.
            Setting("InternetPingTargets", Unreachable)
            Assert.False(CBool(c.Call("GuardConnectivityOrInformAsync")))
            Assert.StartsWith("LINJEFEIL - Internet ikke tilgjengelig", Banner(c))
            Assert.Equal("", c.OtherWindows())

            c.Raise("btnVarsleLinjeBrudd_Click")
            Assert.True(CBool(Saved("VarsleLinjeBrudd")))
            c.Call("GuardConnectivityOrInformAsync")
            Assert.Contains("Linje utilgjengelig", c.OtherWindows())

            Setting("InternetPingTargets", "127.0.0.1")
            ' The request service's port also answers the client's TCP probe; port 1 does not, so
            ' the server counts as down while the internet target still answers.
            Setting("ServicePort", 1)
            Assert.False(CBool(c.Call("GuardConnectivityOrInformAsync")))
            Assert.StartsWith("Internet ok. Server svarer ikke.", Banner(c))
            Assert.Contains("VPN-server utilgjengelig", c.OtherWindows())

            ' Once PingTarget answers, the guard passes even with ServicePort still 1, and it
            ' clears the banner and popups.
            Setting("PingTarget", "127.0.0.1")
            Assert.True(CBool(c.Call("GuardConnectivityOrInformAsync")))
            Assert.Equal("", Banner(c))
            Assert.Equal("", c.OtherWindows())
        End Using
    End Sub

    <Fact>
    Public Sub Job14_DesktopMessageShownOnceAndAcknowledged()
        IssueCert(60)
        ' The stub's poll returns only unacknowledged messages whose Upn matches the upn query, so
        ' the message is addressed to this user. With no Acked field, it reads as not
        ' acknowledged.
        File.WriteAllText(Path.Combine(Harness.Data, "messages.json"),
            "[{""RecipientId"":7,""Upn"":""" & Environment.UserName & """,""Title"":""Vedlikehold"",""Body"":""I kveld"",""CreatedUtc"":""2026-12-16T08:00:00Z""}]")
        Using c As New Client(start:=False)
            c.Call("SjekkCert")
            ' The tick of tmrDnsAlert polls for messages, and the title shows in capitals in the
            ' popup.
            c.Raise("tmrDnsAlert_Tick")
            WaitUntil(Function() c.OtherWindows().Contains("VEDLIKEHOLD"))
            Assert.Contains("I kveld", c.OtherWindows())
            ' The message's label must not overlap its OK button. The button is found as the
            ' AcceptButton of the first other form that has one.
            Assert.False(c.OnUi(Function()
                                    Dim ok = CType(Application.OpenForms.Cast(Of Form)().First(Function(f) f.AcceptButton IsNot Nothing AndAlso f IsNot c.Form).AcceptButton, Button)
                                    Return ok.Parent.Controls.OfType(Of Label)().Single().Bounds.IntersectsWith(ok.Bounds)
                                End Function))
            ' OK sends the acknowledgement, which the stub saves as Acked true in messages.json. A
            ' later tick then finds nothing to show, and the pause gives a wrong popup time to
            ' open.
            c.OnUi(Sub() Application.OpenForms.Cast(Of Form)().First(Function(f) f.AcceptButton IsNot Nothing AndAlso f IsNot c.Form).AcceptButton.PerformClick())
            WaitUntil(Function() File.ReadAllText(Path.Combine(Harness.Data, "messages.json")).Contains("""Acked"":true"))
            Assert.Equal("", c.OtherWindows())
            c.Raise("tmrDnsAlert_Tick")
            Thread.Sleep(1000)
            Assert.Equal("", c.OtherWindows())
        End Using
    End Sub

    ''' <summary>
    ''' Ctrl+T shows the developer toolbar. Its alert test polls like the timer and writes the
    ''' request, HTTP status and message count into txtLogg, opening a test window and the message
    ''' itself.
    ''' </summary>
    <Fact>
    Public Sub Job15_DeveloperToolbar()
        IssueCert(60)
        File.WriteAllText(Path.Combine(Harness.Data, "messages.json"),
            "[{""RecipientId"":3,""Upn"":""" & Environment.UserName & """,""Title"":""Test"",""Body"":""Hei"",""CreatedUtc"":""2026-12-16T08:00:00Z""}]")
        Using c As New Client()
            c.WaitStarted()
            c.Call("ShowForm")
            c.Press(Keys.Control Or Keys.T)
            Assert.True(c.OnUi(Function() CType(c.Get("devBar"), Panel).Visible))
            c.OnUi(Sub() c.Ctl(Of Button)("btnTestDnsAlert").PerformClick())
            WaitUntil(Function() c.OtherWindows().Contains("DNS-varsling – test"))
            Dim log = c.Prop("txtLogg", Function(t) t.Text)
            Assert.Contains("REQUEST: GET http://127.0.0.1:" & Harness.Port & "/DesktopMessages.ashx?action=poll&upn=", log)
            Assert.Contains("HTTP-status: 200 OK", log)
            Assert.Contains("Antall meldinger i listen: 1", log)
            Assert.Contains("TEST", c.OtherWindows())
            ' Both windows are closed, the test window first, before the overlay test opens its
            ' own.
            c.OnUi(Sub() Application.OpenForms.Cast(Of Form)().First(Function(f) f.Text = "DNS-varsling – test").Close())
            WaitUntil(Function() Not c.OtherWindows().Contains("DNS-varsling"))
            c.OnUi(Sub() Application.OpenForms.Cast(Of Form)().First(Function(f) f.AcceptButton IsNot Nothing AndAlso f IsNot c.Form).AcceptButton.PerformClick())
            WaitUntil(Function() c.OtherWindows() = "")
            c.OnUi(Sub() c.Ctl(Of Button)("btnOverlayTest").PerformClick())
            Assert.Contains("VIKTIG INFORMASJON (TEST)", c.OtherWindows())
        End Using
    End Sub

    ''' <summary>
    ''' Ctrl+D runs one debug round, which must put tmrSjekk, tmrVPNRunning and tmrAutoStart back as
    ''' they were.
    ''' </summary>
    <Fact>
    Public Sub Job16_DebugRoundRestoresTimers()
        Using c As New Client()
            c.WaitStarted()
            c.Call("ShowForm")
            Dim before = c.Timers()
            c.Press(Keys.Control Or Keys.D)
            WaitUntil(Function() c.Prop("txtLogg", Function(t) t.Text).Contains("=== DEBUG FERDIG (én runde) ==="))
            Assert.Contains("=== DEBUG START ", c.Prop("txtLogg", Function(t) t.Text))
            Assert.Equal(before, c.Timers())

            ' A second Ctrl+D hides the log panel. Then Ctrl+D and Ctrl+E are pressed inside one
            ' UI-thread call, so the abort arrives before the round can finish. The log shows the
            ' abort and no finish, and the timers are restored again.
            c.Press(Keys.Control Or Keys.D)
            Assert.False(c.OnUi(Function() c.Ctl(Of Panel)("pnlLogg").Visible))
            c.OnUi(Sub()
                       c.Press(Keys.Control Or Keys.D)
                       c.Press(Keys.Control Or Keys.E)
                   End Sub)
            Thread.Sleep(1000)
            Dim log = c.Prop("txtLogg", Function(t) t.Text)
            Assert.Contains("DEBUG AVBRUTT", log)
            Assert.DoesNotContain("DEBUG FERDIG", log)
            Assert.Equal(before, c.Timers())
        End Using
    End Sub

    ''' <summary>
    ''' A resume event starts recovery. With AutoConnectVPN off, it only disconnects, and the pause
    ''' shows that no dial follows; the timers end as they began.
    ''' </summary>
    <Fact>
    Public Sub Job18_RecoveryAfterResume()
        Using c As New Client(start:=False)
            Dim before = c.Timers()
            c.Call("OnPowerModeChanged", Nothing, New PowerModeChangedEventArgs(PowerModes.Resume))
            WaitUntil(Function() RasdialCalls().Length = 1)
            Thread.Sleep(2500)
            Assert.Equal({"rasdial.exe SELROVEX VPN /DISCONNECT"}, RasdialCalls())
            Assert.Equal(before, c.Timers())

            ' With AutoConnectVPN on, recovery disconnects and then dials, the third call in all.
            ' The timers come back only after that, so they are awaited.
            Setting("AutoConnectVPN", True)
            c.Call("OnPowerModeChanged", Nothing, New PowerModeChangedEventArgs(PowerModes.Resume))
            WaitUntil(Function() RasdialCalls().Length = 3)
            Assert.Equal("rasdial.exe SELROVEX VPN", RasdialCalls()(2))
            WaitUntil(Function() c.Timers() = before)
        End Using
    End Sub

    ''' <summary>The program as its own process, started as ./start.sh starts it: through a copy of
    ''' mono-sgen named AOVPNClient, so that other copies find it by name.</summary>
    Private Shared Function StartProgram() As Process
        ' The copy of mono-sgen and AOVPNClient.exe sit in the test's output folder, which is also
        ' the working directory.
        Dim bin = AppDomain.CurrentDomain.BaseDirectory
        Return Process.Start(New ProcessStartInfo(Path.Combine(bin, "AOVPNClient"), "AOVPNClient.exe") With {.WorkingDirectory = bin, .UseShellExecute = False})
    End Function

    ''' <summary>
    ''' Lists the ids of visible windows whose title matches, using xdotool. Comparing with an
    ''' earlier list picks out a new program's window.
    ''' </summary>
    Private Shared Function Windows() As String()
        Return Harness.Run("xdotool", "search --onlyvisible --name ""SELROVEX Certificate""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub Job17_CtrlXEndsTheProgram()
        Using c As New Client()
            c.WaitStarted()
            ' X without Ctrl must not end the in-process form.
            c.Press(Keys.X)
            Assert.DoesNotContain("Avslutter", Events())
        End Using
        ' Windows open before the start are excluded, so only the new process's window gets the
        ' keys.
        Dim before = Windows()
        Using p = StartProgram()
            ' Mono makes the window anew while the start runs, so the keys are sent until they land.
            WaitUntil(Function()
                          Dim w = Windows().Except(before).FirstOrDefault()
                          If w IsNot Nothing Then
                              Harness.Run("xdotool", "windowfocus " & w)
                              Harness.Run("xdotool", "key --window " & w & " ctrl+x")
                          End If
                          ' Each try waits up to two seconds for the process to exit before the
                          ' keys are sent again.
                          Return p.WaitForExit(2000)
                      End Function)
        End Using
        Assert.Contains("Avslutter. Årsak=Ctrl+X", Events())
    End Sub

    ''' <summary>
    ''' The first copy is started and its window awaited. A second copy must then make the first
    ''' exit within 30 seconds while itself staying up. The second copy is killed in Finally so it
    ''' never outlives the test.
    ''' </summary>
    <Fact>
    Public Sub Job19_SecondCopyEndsTheFirst()
        Dim before = Windows()
        Using first = StartProgram()
            WaitUntil(Function() Windows().Except(before).Any())
            Using second = StartProgram()
                Try
                    Assert.True(first.WaitForExit(30000))
                    Assert.False(second.HasExited)
                Finally
                    If Not second.HasExited Then second.Kill()
                End Try
            End Using
        End Using
    End Sub
End Class
