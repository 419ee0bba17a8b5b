' Declares the controls, timers and state fields of a Windows Forms window with a tray
' notification icon, and the constructor and disposal shared by the whole class. It holds one
' HttpClient, several timers, a one-slot semaphore, brand colours and flags that the class's
' methods share. It also imports the kernel32 SetThreadExecutionState function. The constructor
' builds the controls through InitializeComponent, and Dispose releases the designer container
' before the base form.
Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Threading
Imports System.Web.Script.Serialization

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Notify As System.Windows.Forms.NotifyIcon
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents btnClose As Button
    Friend WithEvents picUserCertificate As PictureBox
    Friend WithEvents picUserTrust As PictureBox
    Friend WithEvents picVPNExisit As PictureBox
    Friend WithEvents picVPNRunning As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents lblUserCertificate As Label
    Friend WithEvents lblUserTrust As Label
    Friend WithEvents lblVPNExisit As Label
    Friend WithEvents lblVPNRunning As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents tmrSjekk As System.Windows.Forms.Timer
    Friend WithEvents TT As ToolTip
    Friend WithEvents lblVpnUpToDate As Label
    Friend WithEvents picVpnUpToDate As PictureBox
    Friend WithEvents txtLogg As TextBox
    Friend WithEvents tmrVPNRunning As System.Windows.Forms.Timer
    Friend WithEvents lblInterval As Label
    Friend WithEvents btnStartVPN As Button
    Friend WithEvents picOID As PictureBox
    Friend WithEvents Label2 As Label
    Friend WithEvents btnAutoOnOff As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents tmrAutoStart As System.Windows.Forms.Timer
    Friend WithEvents pnlLogg As Panel
    Friend WithEvents lblNoSleepOnOff As Label
    Friend WithEvents btnNoSleepOnOff As Button
    Friend WithEvents btnTestDnsAlert As Button
    Friend WithEvents btnOverlayTest As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents btnVarsleLinjeBrudd As Button

    ''' <summary>
    ''' One client is reused for every request; any request still unanswered after 4 seconds is
    ''' cancelled with a TaskCanceledException.
    ''' </summary>
    Private ReadOnly http As HttpClient = New HttpClient() With {.Timeout = TimeSpan.FromSeconds(4.0)}
    Private _lineDownShown As Boolean = False
    Private pnlLineDown As Panel
    Private lblLineDown As Label
    ''' <summary>
    ''' Creating the timer does not start it; once enabled it ticks every 5000 ms, which is 5
    ''' seconds.
    ''' </summary>
    Private WithEvents tmrConn As System.Windows.Forms.Timer = New System.Windows.Forms.Timer() With {.Interval = 5000}
    ''' <summary>
    ''' These are fixed RGB values; navy is (1, 24, 45), for example.
    ''' </summary>
    Private ReadOnly BrandNavy As Color = Color.FromArgb(1, 24, 45)
    Private ReadOnly BrandCyan As Color = Color.FromArgb(0, 200, 255)
    Private ReadOnly BrandGreen As Color = Color.FromArgb(69, 253, 153)
    Private stickyToast As Form = Nothing
    Private KeepAwake As Boolean
    ''' <summary>
    ''' An initial count of 1 and a maximum of 1 let only one caller hold it at a time; a Release
    ''' without a matching Wait would exceed the maximum and throw SemaphoreFullException.
    ''' </summary>
    Private ReadOnly _dialLock As SemaphoreSlim = New SemaphoreSlim(1, 1)
    Private _resumeRecoveryRunning As Boolean = False
    ''' <summary>
    ''' 60000 ms gives one tick per minute once the timer is enabled.
    ''' </summary>
    Private WithEvents tmrDnsAlert As System.Windows.Forms.Timer = New System.Windows.Forms.Timer() With {.Interval = 60000}
    Private _overlayVisible As Boolean = False
    Private _currentDesktopMessage As DesktopMessage = Nothing
    Private _preDebugTopMost As Boolean = False
    Private _debugRunning As Boolean = False
    Private _cancelDebug As Boolean = False
    Private _prevSjekk As Boolean
    Private _prevVpn As Boolean
    Private _prevConn As Boolean
    Private devBar As Panel = Nothing
    Private Const AppName As String = "AOVPN Klient"
    Private Const EventLogName As String = "Application"
    Private _resolvedSource As String = Nothing
    Private VarsleLinjeBrudd As Boolean
    Private CertUN As String
    Private CertMA As String
    ''' <summary>
    ''' Starts as the text "0" rather than Nothing, so it is never null before its first assignment.
    ''' </summary>
    Private OIDFunnet As String = "0"
    Private DL As String
    Private FilHashKey As String
    Private RemoteHashKey As String
    Private pbkSti As String
    Private Debug As Boolean
    Private DebugNic As Boolean
    Private AutoRun As Boolean
    Private Const MaxLogChars As Integer = 200000 ' ~400 KB UTF-16 minne

    ''' <summary>
    ''' SetLastError lets Marshal.GetLastWin32Error report why a call failed; the function returns
    ''' the previous state, or zero on failure.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="SetThreadExecutionState", SetLastError:=True)>
    Private Shared Function SetThreadExecutionState(ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE
    End Function

    ''' <summary>
    ''' InitializeComponent must run first, because WithEvents handlers attach only when the control
    ''' fields are assigned.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base form dispose even if releasing the container throws.
        Try
            ' Managed components are released only on an explicit Dispose, not on the finaliser
            ' path where disposing is False, and only when a container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
