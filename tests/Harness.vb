' Test harness: runs the real AOVPN_Client forms on one UI thread with a message loop,
' reaches its private members through reflection, and lays out this machine's stand-ins (the request
' service, certificates from stubs/issue-cert.sh, rasdial.exe) for each test.
Imports System.Configuration
Imports System.Drawing
Imports System.Security.Principal
Imports AOVPN_Client

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Client
    Implements IDisposable

    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Public Form As AOVPN_Client.AOVPN_Client

    ''' <summary>Mono's X11 driver serves one UI thread well: every form lives on this one.</summary>
    Private Shared ReadOnly Pump As Control = StartPump()

    Private Shared Function StartPump() As Control
        Dim pumpControl As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 Thread.CurrentPrincipal = New WindowsPrincipal(WindowsIdentity.GetCurrent())
                                 AddHandler Application.ThreadException, Sub(s, e) Console.WriteLine("UI: " & e.Exception.Message)
                                 pumpControl = New Control()
                                 Dim h = pumpControl.Handle
                                 ready.Set()
                                 Application.Run()
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.Wait()
        Return pumpControl
    End Function

    ''' <summary>Runs on the UI thread, where the program reads its settings.</summary>
    Public Shared Sub OnPump(a As Action)
        Pump.Invoke(a)
    End Sub

    ''' <summary>With start, the form is shown as the program shows it, so Load (the start) runs.</summary>
    Public Sub New(Optional start As Boolean = True)
        Pump.Invoke(New Action(Sub()
                                   Form = New AOVPN_Client.AOVPN_Client()
                                   Dim h = Form.Handle
                               End Sub))
        If start Then Pump.BeginInvoke(New Action(AddressOf Form.Show))
    End Sub

    Public Function OnUi(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Public Sub OnUi(a As Action)
        Form.Invoke(a)
    End Sub

    ''' <summary>Calls a member of the form on its UI thread and waits for a returned task.</summary>
    Public Function [Call](name As String, ParamArray args As Object()) As Object
        Dim m = GetType(AOVPN_Client.AOVPN_Client).GetMethods(Flags).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Dim result = OnUi(Function() m.Invoke(Form, args))
        Dim t = TryCast(result, Task)
        If t Is Nothing Then Return result
        Assert.True(t.Wait(60000), name & " timed out")
        Return t.GetType().GetProperty("Result")?.GetValue(t)
    End Function

    Public Function [Get](name As String) As Object
        Return OnUi(Function()
                        Dim f = GetType(AOVPN_Client.AOVPN_Client).GetField(name, Flags)
                        If f IsNot Nothing Then Return f.GetValue(Form)
                        Return GetType(AOVPN_Client.AOVPN_Client).GetProperty(name, Flags).GetValue(Form)
                    End Function)
    End Function

    Public Function Ctl(Of T As Control)(name As String) As T
        Return CType([Get](name), T)
    End Function

    Public Function Prop(Of T)(control As String, f As Func(Of Control, T)) As T
        Return OnUi(Function() f(Ctl(Of Control)(control)))
    End Function

    ''' <summary>The colour of a light or toggle image: green, yellow, red or grey.</summary>
    Public Function Light(name As String) As String
        Return OnUi(Function()
                        Dim c = [Get](name)
                        Dim img = If(TypeOf c Is PictureBox, CType(c, PictureBox).Image, CType(c, ButtonBase).Image)
                        Return Harness.ColourName(CType(img, Bitmap).GetPixel(8, 8))
                    End Function)
    End Function

    ''' <summary>A key as the window gets it: the form's KeyDown (KeyPreview), then dialog keys.</summary>
    Public Sub Press(k As Keys)
        OnUi(Sub()
                 Dim e As New KeyEventArgs(k)
                 GetType(Form).GetMethod("OnKeyDown", Flags).Invoke(Form, {e})
                 If Not e.Handled Then GetType(Form).GetMethod("ProcessDialogKey", Flags).Invoke(Form, {k})
             End Sub)
    End Sub

    ''' <summary>Raises a control's or timer's event through its handler, as a click or tick does.</summary>
    Public Sub Raise(handler As String)
        [Call](handler, Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>Waits until Load has sent its closing PostLogg, and a second run of it (Mono may raise
    ''' Load twice) has had time to end.</summary>
    Public Sub WaitStarted()
        WaitUntil(Function() Logg().Split({vbLf}, StringSplitOptions.None).Any(Function(l) l.Contains("&del=") AndAlso Not l.TrimEnd().EndsWith("&del=")))
        Thread.Sleep(1000)
    End Sub

    Public Function Timers() As String
        ' Not tmrConn: its own tick turns it off while it runs.
        Return OnUi(Function() String.Join(",", {"tmrSjekk", "tmrVPNRunning", "tmrAutoStart"}.Select(Function(t) CType([Get](t), System.Windows.Forms.Timer).Enabled)))
    End Function

    ''' <summary>The text of the other open windows (overlay, toast, message box), or "".</summary>
    Public Function OtherWindows() As String
        Return OnUi(Function() String.Join("|", Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Form AndAlso f.Visible).Select(Function(f) AllText(f))))
    End Function

    Private Shared Function AllText(c As Control) As String
        Return c.Text & " " & String.Join(" ", c.Controls.Cast(Of Control)().Select(Function(x) AllText(x)))
    End Function

    Public Function Tip(control As String) As String
        Return OnUi(Function() CType([Get]("TT"), ToolTip).GetToolTip(Ctl(Of Control)(control)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            OnUi(Sub()
                     For Each t In {"tmrSjekk", "tmrVPNRunning", "tmrConn", "tmrAutoStart", "tmrDnsAlert"}
                         CType([Get](t), System.Windows.Forms.Timer).Enabled = False
                     Next
                 End Sub)
            ' A dial or recovery still running would reach into the next test.
            WaitUntil(Function() CType([Get]("_dialLock"), SemaphoreSlim).CurrentCount = 1 AndAlso Not CBool([Get]("_resumeRecoveryRunning")))
            OnUi(Sub()
                     For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                         If f IsNot Form Then f.Dispose()
                     Next
                     CType([Get]("Notify"), NotifyIcon).Visible = False
                     Form.Dispose()
                 End Sub)
        Catch
        End Try
    End Sub
End Class

Public Module Harness
    Public Const Port As Integer = 48181
    ''' <summary>A name that never resolves, and so is never looked up: a ping to it fails here.</summary>
    Public Const Unreachable As String = "intern ressurs"
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public ReadOnly Home As String = Environment.GetEnvironmentVariable("HOME")
    Public ReadOnly Pbk As String = Path.Combine(Home, ".config", "Microsoft", "Network", "Connections", "Pbk")
    Public ReadOnly Data As String = Path.Combine(Home, "service")
    Public ReadOnly EventFolder As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring(6), "Application")
    Public ReadOnly RasdialLog As String = Environment.GetEnvironmentVariable("RASDIAL_LOG")
    Private service As RequestService.RequestService

    Public ReadOnly Property Settings As ApplicationSettingsBase
        Get
            Return CType(GetType(AOVPN_Client.AOVPN_Client).Assembly.GetType("AOVPN_Client.My.MySettings").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        End Get
    End Property

    ''' <summary>A clean machine: no certificates, profile, events or VPN adapter; settings at their
    ''' defaults with every address on this machine; the request service running on an empty folder.</summary>
    ''' <summary>A setting as saved, read as the next start of the program reads it.</summary>
    Public Function Saved(name As String) As Object
        Dim fresh = CType(Activator.CreateInstance(Settings.GetType(), True), ApplicationSettingsBase)
        Return fresh(name)
    End Function

    Public Sub Reset()
        For Each d In {Path.Combine(Home, ".config", ".mono"), Path.Combine(Home, ".config", "aovpn-ca"), Pbk, Data, EventFolder}
            If Directory.Exists(d) Then Directory.Delete(d, True)
        Next
        Directory.CreateDirectory(Data)
        If File.Exists(RasdialLog) Then File.Delete(RasdialLog)
        Run("ip", "link del selrovex-vpn")
        Client.OnPump(Sub() Settings.Reset())
        Setting("VpnRequestUrl", "http://127.0.0.1:" & Port)
        Setting("LoggUrl", "http://127.0.0.1:" & Port & "/logg.aspx")
        Setting("DesktopMessagesUrl", "http://127.0.0.1:" & Port & "/DesktopMessages.ashx")
        Setting("InternetPingTargets", "127.0.0.1")
        Setting("VpnServerHost", "127.0.0.1")
        Setting("ServicePort", Port)
        Setting("PingTarget", Unreachable)
        If service Is Nothing Then
            service = New RequestService.RequestService(Port, Data)
            service.Start()
        End If
    End Sub

    ''' <summary>A request service of the test's own on Port + 1, for pages the stand-in never serves:
    ''' each request gets page(path and query). VpnRequestUrl points at it until the next Reset.</summary>
    Public Function ServePages(page As Func(Of String, String)) As Net.HttpListener
        Dim listener As New Net.HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & (Port + 1) & "/")
        Dim onContext As AsyncCallback = Nothing
        onContext = Sub(ar)
                        Try
                            Dim ctx = listener.EndGetContext(ar)
                            listener.BeginGetContext(onContext, Nothing)
                            Dim bytes = System.Text.Encoding.UTF8.GetBytes(page(ctx.Request.Url.PathAndQuery))
                            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                            ctx.Response.Close()
                        Catch
                        End Try
                    End Sub
        listener.Start()
        listener.BeginGetContext(onContext, Nothing)
        Setting("VpnRequestUrl", "http://127.0.0.1:" & (Port + 1))
        Return listener
    End Function

    Public Sub Setting(name As String, value As Object)
        Client.OnPump(Sub() Settings(name) = value)
    End Sub

    Public Function Run(file As String, args As String) As String
        Dim psi As New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>Issues a user certificate valid for days days; returns its thumbprint.</summary>
    Public Function IssueCert(days As Integer, Optional ca As String = "calvario-adcs-ca") As String
        Return Run(Path.Combine(Root, "stubs", "issue-cert.sh"), days & " " & ca)
    End Function

    Public Function Events() As String
        If Not Directory.Exists(EventFolder) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(EventFolder, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Function Logg() As String
        Dim f = Path.Combine(Data, "logg.txt")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    Public Function RasdialCalls() As String()
        If Not File.Exists(RasdialLog) Then Return {}
        Return File.ReadAllLines(RasdialLog).Select(Function(l) l.Substring(l.IndexOf(" "c) + 1)).ToArray()
    End Function

    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim sw = Stopwatch.StartNew()
        While Not condition()
            Assert.True(sw.Elapsed.TotalSeconds < seconds, "condition not met in time")
            Thread.Sleep(100)
        End While
    End Sub

    Public Function ColourName(c As Color) As String
        If c.R > 200 AndAlso c.G > 200 Then Return "yellow"
        If c.G > 200 Then Return "green"
        If c.R > 200 Then Return "red"
        Return "grey"
    End Function
End Module
