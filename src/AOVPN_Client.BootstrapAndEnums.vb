' Fetches a 64-character key from a server page, whose URL is built from a setting and two
' URL-encoded values. The key is scraped from two hidden inputs and returned only when both are
' present, identical and pass IsValidKey64; otherwise the result is Nothing. The enums cover
' connectivity, power-request flags and toast kinds. The module keeps one shared dialog form and
' exits the application when that dialog closes with Abort.
Imports System.IO, System.Security.Cryptography, System.Net, System.Text.RegularExpressions, System.Collections.Generic, System.ComponentModel, System.Threading
Imports System.Runtime.InteropServices, System.Runtime.CompilerServices
Imports System.Drawing.Drawing2D, System.Net.Http, System.Web.Script.Serialization, System.Runtime.InteropServices.Marshal, System.Drawing
Imports System.Drawing.Printing, System.Threading.Thread


Partial Public Class AOVPN_Client
    Inherits Form

    Private Async Function HentRemoteKeyBootstrapAsync() As Task(Of String)
        Dim url As String =
        $"{My.Settings.VpnRequestUrl}/Default.aspx?u={WebUtility.UrlEncode(CertUN)}&m={WebUtility.UrlEncode(CertMA)}"

        Dim html As String = Await http.GetStringAsync(url)

        ' 64-tegnet verdi hentes strengt fra hidden inputs
        Dim mA = Regex.Match(html,
                             "id\s*=\s*['""]?hdnRespA['""]?[^>]*?value\s*=\s*['""]?([A-Za-z0-9]{64})['""]?",
                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Dim mB = Regex.Match(html,
                             "id\s*=\s*['""]?hdnRespB['""]?[^>]*?value\s*=\s*['""]?([A-Za-z0-9]{64})['""]?",
                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' A missing or mismatching field yields Nothing rather than an exception.
        If mA.Success AndAlso mB.Success AndAlso
       mA.Groups(1).Value = mB.Groups(1).Value AndAlso
       IsValidKey64(mA.Groups(1).Value) Then

            Return mA.Groups(1).Value
        End If

        Return Nothing ' Ingen gyldig kilde funnet
    End Function

    Private Enum ConnectivityStatus As Integer
        Offline = 0
        OnlineButServerUnreachable = 1
        OnlineAndServerReachable = 2
    End Enum

    ''' <summary>
    ''' Flags lets the values combine, so ES_CONTINUOUS Or ES_SYSTEM_REQUIRED gives &amp;H80000001.
    ''' </summary>
    <Flags>
    Private Enum EXECUTION_STATE As UInteger
        ES_SYSTEM_REQUIRED = &H1UI
        ES_DISPLAY_REQUIRED = &H2UI
        ES_CONTINUOUS = &H80000000UI
    End Enum

    Private Enum ToastKind As Integer
        Offline = 0
        ServerUnreachable = 1
        Info = 2
    End Enum

End Class

Module OtherMethods
    Dim dialogForm As Form
    Public Sub ExitApplication()
        Application.Exit()
    End Sub
    Public Sub ShowDialog()
        ' While a dialog is still open, a second call does nothing, because the modal ShowDialog
        ' blocks until that dialog closes.
        If dialogForm Is Nothing OrElse dialogForm.IsDisposed Then
            dialogForm = New Form
            dialogForm.ShowDialog()
            ' Read the result before dialogForm is cleared. Abort closes the whole application.
            Dim aborted As Boolean = dialogForm.DialogResult = DialogResult.Abort
            dialogForm = Nothing
            If aborted Then ExitApplication()
        End If
    End Sub
End Module
