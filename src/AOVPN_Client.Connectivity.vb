' Checks that the network and VPN server are usable before redialing. The click handler runs the
' connectivity guard, which returns early if VpnReachable succeeds and otherwise calls
' CheckConnectivityAsync. That check escalates in three steps: a local offline test, then pings to
' the configured targets, then a TCP probe of the server host and port. The guard turns the
' resulting status into showing or hiding the outage UI and a go/no-go Boolean, and _dialLock
' serializes the redial.
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Drawing.Drawing2D
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets

Partial Public Class AOVPN_Client
    Inherits Form

    Private Async Sub btnStartVPN_Click(sender As Object, e As EventArgs) Handles btnStartVPN.Click
        If Not Await GuardConnectivityOrInformAsync() Then Exit Sub
        ' A zero timeout makes this a try-acquire: a click while a dial already holds the lock
        ' returns at once instead of queuing a second redial.
        If Not Await _dialLock.WaitAsync(0) Then Exit Sub
        Try
            ' Any existing connection is dropped first, and a one-second pause separates it from
            ' the new dial.
            Await RasdialDisconnectAsync()
            Await Task.Delay(1000)
            Await RasdialConnectAsync()
        Finally
            ' Released in Finally so a failing connect does not leave later clicks locked out.
            _dialLock.Release()
        End Try
    End Sub

#Region " Helpers: Ping & TCP probe "

    Private Async Function PingAnyAsync(targets As IEnumerable(Of String), timeoutMs As Integer) As Task(Of Boolean)
        Using pinger As New System.Net.NetworkInformation.Ping()
            ' Targets are tried in order and the first success ends the loop; a failure or
            ' exception only moves on, so an empty list returns False.
            For Each t In targets
                Try
                    Dim r = Await pinger.SendPingAsync(t, timeoutMs)
                    If r IsNot Nothing AndAlso r.Status = System.Net.NetworkInformation.IPStatus.Success Then
                        Return True
                    End If
                Catch
                    ' fortsetter til neste mål
                End Try
            Next
            Return False
        End Using
    End Function

    Private Async Function IsTcpOpenAsync(host As String, port As Integer, timeoutMs As Integer) As Task(Of Boolean)
        Return Await Task.Run(Function()
                                  Try
                                      Using client As New TcpClient()
                                          Dim connectTask = client.ConnectAsync(host, port)
                                          ' Blocks a pool thread until the connect finishes or the
                                          ' delay elapses; if the delay wins, Using disposes the
                                          ' client and False is returned.
                                          Dim completed = Task.WhenAny(connectTask, Task.Delay(timeoutMs)).Result
                                          If completed Is connectTask AndAlso client.Connected Then
                                              Return True
                                          End If
                                      End Using
                                  Catch
                                  End Try
                                  Return False
                              End Function)
    End Function

#End Region

#Region " Connectivity checks "

    Private Async Function CheckConnectivityAsync() As Task(Of ConnectivityStatus)
        ' Velg probe-host og port (bruk vpnServerUrl hvis satt)
        Dim probeHost = GetVpnServerHostOrDefault()
        Dim probePort As Integer = 443
        Try
            ' If the setting cannot be converted, the port stays 443.
            probePort = CInt(My.Settings.ServicePort)
        Catch
        End Try

        ' Rask frakobling/Airplane: ingen adapter ELLER kjent trådløst/nettsky-adapter (svak terminering)
        If IsClearlyOffline() Then
            Return ConnectivityStatus.Offline
        End If

        ' Rask “er Internett trolig ok?” via to store DNS-servere
        Dim quickOk = Await PingAnyAsync(My.Settings.InternetPingTargets.Split(","c), 800)
        If Not quickOk Then
            Return ConnectivityStatus.Offline
        End If

        ' VPN-serveren / boksen: TCP-prøve
        Dim tcpOk = Await IsTcpOpenAsync(probeHost, probePort, 1200)
        ' Example: the ping succeeds but the server connect takes longer than 1200 ms, giving
        ' OnlineButServerUnreachable.
        Return If(tcpOk, ConnectivityStatus.OnlineAndServerReachable, ConnectivityStatus.OnlineButServerUnreachable)
    End Function

#End Region

#Region " Connectivity guard "

    ' Returnerer True hvis vi har nett OG når boksen. Viser ellers popup.
    Private Async Function GuardConnectivityOrInformAsync() As Task(Of Boolean)
        ' Kortslutning: VPN-serveren svarer allerede → fortsett uten ytterligere probing.
        If VpnReachable() Then
            HideOutageUI() : Return True
        End If

        Dim s = Await CheckConnectivityAsync()

        Select Case s
            Case ConnectivityStatus.Offline
                ShowOutageUI("LINJEFEIL - Internet ikke tilgjengelig" & vbCrLf & "No Internet Access", True)
                Return False
            Case ConnectivityStatus.OnlineButServerUnreachable
                ShowOutageUI("Internet ok. Server svarer ikke." & vbCrLf & "Internet ok. No VPN-server", False)
                Return False
            ' Covers OnlineAndServerReachable and any other status value.
            Case Else
                ' OK eller CheckActive m/fallback → fjern overlegg
                HideOutageUI()
                Return True
        End Select
    End Function

#End Region
End Class
