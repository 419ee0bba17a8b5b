' Connects and disconnects a VPN connection by running rasdial.exe hidden on a worker thread, and
' polls an HTTP endpoint for desktop messages addressed to this user and machine. After
' connecting, the code decides on the outage UI from whether internal resources can be reached,
' not from what rasdial reports. Polling builds a query from CertUN, the computer name and the
' DesktopMessagesUrl setting, deserialises a list and shows only its first message as an overlay.
' A test button runs the same poll verbosely and collects a text report for a message box. A
' separate call posts an acknowledgement by recipient id.
Imports System.Security.Cryptography.X509Certificates
Imports System.Management
Imports System.Text
Imports System.Security.AccessControl
Imports Microsoft.VisualBasic.Devices
Imports System.Security.Cryptography.Xml
Imports System.CodeDom.Compiler
Imports System.Web.Script.Serialization
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Http

Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Every failure here is swallowed, including rasdial.exe being missing, so callers get no
    ''' signal of whether the link actually dropped.
    ''' </summary>
    Private Async Function RasdialDisconnectAsync() As Task
        Try
            Await Task.Run(
            Sub()
                Using p As New Process()
                    p.StartInfo.FileName = "rasdial.exe"
                    ' The embedded double quotes keep the connection name, which contains a space,
                    ' together as one rasdial argument.
                    p.StartInfo.Arguments = """SELROVEX VPN"" /DISCONNECT"
                    p.StartInfo.UseShellExecute = False
                    p.StartInfo.CreateNoWindow = True
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    p.Start()
                    ' Waits at most 7 seconds. If rasdial is still running, disposing the Process
                    ' object releases the handle but does not kill the child.
                    p.WaitForExit(7000)
                End Using
            End Sub)
        Catch
            ' ignorer disconnect-feil
        End Try
    End Function

    ''' <summary>
    ''' Never throws to the caller. Start failures are caught and logged only when Debug is set, and
    ''' the status and reachability checks below run either way.
    ''' </summary>
    Private Async Function RasdialConnectAsync() As Task
        Try
            Await Task.Run(
            Sub()
                Using p As New Process()
                    p.StartInfo.FileName = "rasdial.exe"
                    p.StartInfo.Arguments = """SELROVEX VPN"""
                    p.StartInfo.UseShellExecute = False
                    p.StartInfo.CreateNoWindow = True
                    p.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    p.Start()
                    ' If dialling takes longer than 30 seconds, execution simply continues, and
                    ' the reachability check below decides whether to show the outage banner.
                    p.WaitForExit(30000) ' gi den en sjanse
                End Using
            End Sub)
        Catch ex As Exception
            If Debug Then
                txtLogg.Text &= vbCrLf & "Koble til VPN feilet: " & ex.Message
            End If
        End Try

        ' i stedet for MessageBox: bare sjekk status og bruk/ikke bruk offline-modus
        VPNRunning()

        ' The connection is judged by whether internal resources can be reached, not by rasdial's
        ' result. When they can't, the outage banner appears without a popup.
        If Not VpnReachable() Then
            ' Ingen VPN -> bruk offline-modus i stedet for popup
            ShowOutageUI("VPN tilkoblet, men intern ressurs er ikke nåbar (tunnel ikke etablert?).", showPopup:=False)
        End If
    End Function
    ''' <summary>
    ''' Silent background poll. A network error, an empty body, unreadable JSON or an empty list
    ''' each return without logging or UI. Only list(0) is shown, so any further messages in the
    ''' same response are ignored this round.
    ''' </summary>
    Private Async Function CheckDesktopMessagesAsync() As Task
        ' 1) Forbered UPN og maskin
        Dim upn As String = CertUN
        ' WebUtility.UrlEncode turns spaces into "+", so a machine named "PC 1" is sent as
        ' machine=PC+1.
        Dim machine As String = My.Computer.Name

        ' Grunnadresse uten parameterne
        Dim baseApi As String = My.Settings.DesktopMessagesUrl

        ' Fullt kall med query-string
        Dim url As String =
        baseApi & "?action=poll" &
        "&upn=" & WebUtility.UrlEncode(upn) &
        "&machine=" & WebUtility.UrlEncode(machine)

        ' 2) GET mot dnsvarsling, men ikke kræsj hvis alt feiler
        Dim json As String
        Try
            ' A network failure or a failed request both fall into the Catch below and end the
            ' poll quietly.
            json = Await http.GetStringAsync(url)
        Catch
            ' Ingen DNS-varsling / nettet nede / 500 fra server osv.
            Return
        End Try

        If String.IsNullOrWhiteSpace(json) Then
            Return
        End If

        ' 3) Deserialiser til liste med beskjeder
        Dim list As List(Of DesktopMessage) = Nothing
        Try
            list = DeserializeJson(Of List(Of DesktopMessage))(json)
        Catch
            ' Uleselig JSON -> bare ignorer denne runden
            Return
        End Try

        ' Covers both a Nothing result and an empty array, so list(0) below cannot go out of
        ' range.
        If list Is Nothing OrElse list.Count = 0 Then
            Return
        End If

        ' Ta første melding i denne omgangen
        Dim msg = list(0)

        ' 4) VIS VARSELET I UI (Sentry-look) – OVERLAY
        ShowDesktopMessageOverlay(msg)
    End Function


    ' (Valgfritt) Sender ACK tilbake til dnsvarsling. Brukes senere.
    Private Async Function AckDesktopMessageAsync(msg As DesktopMessage) As Task
        ' Posts an empty body to the same endpoint with action=ack and the message's RecipientId
        ' plus upn and machine. The status line and any response body are logged, and errors are
        ' logged rather than thrown.
        If msg Is Nothing Then Return

        Dim upn As String = CertUN
        Dim machine As String = My.Computer.Name

        Dim baseApi As String = My.Settings.DesktopMessagesUrl
        Dim url As String =
        baseApi & "?action=ack" &
        "&recipientId=" & msg.RecipientId.ToString() &
        "&upn=" & WebUtility.UrlEncode(upn) &
        "&machine=" & WebUtility.UrlEncode(machine)

        AppendLine("REQUEST ACK: POST " & url)

        ' All request data travels in the query string, so the body is an empty StringContent.
        Dim body As StringContent = New StringContent("")

        Try
            Using resp As HttpResponseMessage = Await http.PostAsync(url, body)

                ' Combines the numeric code and the enum name, e.g. a 404 reply gives "404
                ' NotFound".
                Dim statusStr As String = CInt(resp.StatusCode).ToString() & " " & resp.StatusCode.ToString()
                AppendLine("ACK HTTP-status: " & statusStr)

                Dim responseText As String = Await resp.Content.ReadAsStringAsync()
                If Not String.IsNullOrWhiteSpace(responseText) Then
                    AppendLine("ACK respons-body:")
                    AppendLine(responseText)
                End If
            End Using
        Catch ex As Exception
            AppendLine("FEIL ved ACK: " & ex.Message)
        End Try
    End Function


    Private Async Sub btnTestDnsAlert_Click(sender As Object, e As EventArgs) Handles btnTestDnsAlert.Click
        ' Disabled during the test so repeated clicks cannot start overlapping polls. Finally
        ' re-enables it and makes txtLogg visible whether the test succeeded or threw.
        Me.btnTestDnsAlert.Enabled = False

        Try
            ' === MANUELL TEST AV POLL (dnsvarsling) ===
            AppendLine("====== MANUELL TEST AV DESKTOP-VARSLING (POLL) ======")
            ' The test function catches request errors itself and writes them into the returned
            ' report, so they show in this message box rather than reaching the Catch below.
            Dim res = Await TestDesktopMessagesOnceAsync()
            MsgBox(res, MsgBoxStyle.Information, "DNS-varsling – test")
            AppendLine("====== SLUTT TEST ======")
        Catch ex As Exception
            AppendLine("FEIL i manuell test: " & ex.Message)
            MsgBox("FEIL i manuell test: " & ex.Message, MsgBoxStyle.Critical, "DNS-varsling – test")
        Finally
            Me.btnTestDnsAlert.Enabled = True
            Me.txtLogg.Visible = True
        End Try
    End Sub

    ''' <summary>
    ''' Verbose counterpart of the silent poll. It builds the same URL and records the request,
    ''' status, raw body, parsed count and first message both in a StringBuilder report and through
    ''' AppendLine. Unlike the silent poll it uses GetAsync, so a non-success response is still read
    ''' and reported. Like the silent poll, it shows only the first message as an overlay.
    ''' </summary>
    Private Async Function TestDesktopMessagesOnceAsync() As Task(Of String)
        ' 0) Sjekk at vi har UPN
        If String.IsNullOrWhiteSpace(CertUN) Then
            ' Returns early with this text, so the message box explains why no request was made.
            Dim msgNoUpn = "CertUN er tom – har du et gyldig sertifikat/UPN?"
            AppendLine(msgNoUpn)
            Return msgNoUpn
        End If

        Dim upn As String = CertUN
        Dim machine As String = My.Computer.Name

        ' 1) Bygg URL (GET)
        Dim baseApi As String = My.Settings.DesktopMessagesUrl
        Dim url As String =
        baseApi & "?action=poll" &
        "&upn=" & WebUtility.UrlEncode(upn) &
        "&machine=" & WebUtility.UrlEncode(machine)

        Dim log As New Text.StringBuilder()

        log.AppendLine("REQUEST:")
        log.AppendLine("GET " & url)
        log.AppendLine()

        ' I tillegg logger vi rett til main-log
        AppendLine("REQUEST: GET " & url)

        Try
            ' 2) Utfør GET
            Using resp As HttpResponseMessage = Await http.GetAsync(url)

                Dim statusStr As String = CInt(resp.StatusCode).ToString() & " " & resp.StatusCode.ToString()
                log.AppendLine("HTTP-status: " & statusStr)
                AppendLine("HTTP-status: " & statusStr)

                ' 3) Les rå respons som tekst
                Dim jsonText As String = Await resp.Content.ReadAsStringAsync()
                log.AppendLine()
                log.AppendLine("RÅ JSON (trunkert):")
                ' The report keeps at most 800 characters of the body, while the full body goes to
                ' AppendLine. A 2000-character body shows its first 800 characters, and an empty
                ' body shows the placeholder.
                Dim maxLen = Math.Min(800, jsonText.Length)
                log.AppendLine(If(maxLen > 0, jsonText.Substring(0, maxLen), "<(tom respons)>"))
                AppendLine("RÅ JSON-RESPONS:")
                AppendLine(jsonText)

                ' 4) Prøv å deserialisere til listen
                Dim list As List(Of DesktopMessage) = Nothing
                Try
                    ' A parse failure is only logged. list stays Nothing and count becomes 0, so
                    ' the report still completes.
                    list = DeserializeJson(Of List(Of DesktopMessage))(jsonText)
                Catch ex As Exception
                    AppendLine("Klarte ikke å parse JSON: " & ex.Message)
                End Try

                Dim count As Integer = If(list Is Nothing, 0, list.Count)
                log.AppendLine()
                log.AppendLine("Antall meldinger i listen: " & count.ToString())
                AppendLine("Antall meldinger i listen: " & count.ToString())

                If list IsNot Nothing AndAlso list.Count > 0 Then
                    Dim first = list(0)
                    log.AppendLine()
                    log.AppendLine("Første melding:")
                    log.AppendLine("Id: " & first.RecipientId.ToString())
                    log.AppendLine("Title: " & first.Title)
                    ' The "u" format appends Z without converting the value, so the output is
                    ' correct only if CreatedUtc already holds UTC.
                    log.AppendLine("CreatedUtc: " & first.CreatedUtc.ToString("u"))
                    AppendLine($"  Id={first.RecipientId}, Title='{first.Title}', CreatedUtc={first.CreatedUtc:u}")

                    ShowDesktopMessageOverlay(first)
                End If
            End Using

        Catch ex As Exception
            ' The report built so far is kept, and this error is appended, so the message box
            ' still shows the request line and any status.
            Dim err = "FEIL ved GET (poll): " & ex.Message
            AppendLine(err)
            log.AppendLine()
            log.AppendLine(err)
        End Try

        ' Returner hele loggen til MsgBox
        Return log.ToString()
    End Function

End Class
