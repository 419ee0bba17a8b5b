' The form's status and profile logic: downloading and restoring the rasphone phonebook, posting
' usage logs as query strings, hiding to the tray and showing again, polling network adapters for
' a connected VPN, pruning the user's certificates, showing an outage banner, and editing one INI
' section of the phonebook text. A timer calls VPNRunning repeatedly while the window is visible,
' and HideForm and ShowForm switch that timer off and on. The shared Debug flag gates the trace
' text written to txtLogg. The INI helpers first convert text to CRLF with NormalizeNewlines, so
' their regexes and TrimTrailingBlankLines can rely on CRLF line breaks.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Net.Http
Imports Microsoft.Win32
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Forms


Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form

#Region "UI Oppsett"

#End Region

#Region "Nedlasting og logg"
    ''' <summary>
    ''' Keeps the old phonebook as a rollback copy: the existing file is renamed to .tmp, the new
    ''' one is downloaded in its place, and the copy is deleted on success or renamed back on
    ''' failure. The result is posted through PostLogg with "1" for success and "0" for failure.
    ''' </summary>
    Private Sub SLETTESLastNedNyPBK(RemoteHashKey As String)
        Dim maskinNavn As String = My.Computer.Name
        If Debug Then
            txtLogg.Text &= vbCrLf & "4:   Start Nedlasting"
        End If
        ' Any key whose length is not exactly 64, or that contains a space, is rejected before any
        ' file is touched. For example, a 63-character key takes this branch.
        If Not (RemoteHashKey.Length = 64) Or RemoteHashKey.Contains(" ") Then
            If Debug Then
                txtLogg.Text &= vbCrLf & "4-0: RemoteHaskey er ugyldig: " & vbCrLf & RemoteHashKey
            End If
            If Debug Then
                txtLogg.Text &= vbCrLf & "*******************************************"
                Exit Sub
            End If
        Else
            Try
                Dim pbkStiTemp As String = pbkSti & ".tmp"
                ' RenameFile takes a bare file name and keeps the file in its folder. This name is
                ' the same file as pbkStiTemp only when pbkSti's file name is rasphone.pbk.
                Dim tempNavn As String = "rasphone.pbk.tmp"
                Dim url As String
                With My.Computer.FileSystem
                    ' A leftover .tmp from an earlier run is removed first, so the rename below
                    ' does not fail on an existing target.
                    If .FileExists(pbkStiTemp) Then
                        If Debug Then
                            txtLogg.Text &= vbCrLf & "4-1: Sletter pbkStiTemp; " & vbCrLf & pbkStiTemp
                        End If
                        .DeleteFile(pbkStiTemp)
                    End If
                    If .FileExists(pbkSti) Then
                        If Debug Then
                            txtLogg.Text &= vbCrLf & "4-2: Renamer pbk til temp; " & vbCrLf & pbkSti & vbCrLf & "Til:" & vbCrLf & pbkStiTemp
                        End If
                        .RenameFile(pbkSti, tempNavn)
                    End If
                End With
                url = "https://vpnrequest.selrovex.no/respons.aspx?h=" & RemoteHashKey & "&u=" & CertUN & "&m=" & maskinNavn
                If Debug Then
                    txtLogg.Text &= vbCrLf & "4-3: PBK Nedlast URL: " & vbCrLf & url
                End If
                With My.Computer.FileSystem
                    Try
                        Using wc As New WebClient()
                            If Debug Then
                                txtLogg.Text &= vbCrLf & "4-4a: PBK Nedlast starter "
                            End If
                            ' The download writes straight over pbkSti, so until it finishes the
                            ' only copy of the previous phonebook is the .tmp file.
                            wc.DownloadFile(url, pbkSti)
                            If Debug Then
                                txtLogg.Text &= vbCrLf & "4-4b: PBK Nedlast fullført uten feil "
                            End If
                        End Using
                        PostLogg(FilHashKey, RemoteHashKey, maskinNavn, CertUN, "1", OIDFunnet, "")
                        If Debug Then
                            txtLogg.Text &= vbCrLf & "4-5a: Starter sletting av temp pbk-fil"
                        End If
                        If .FileExists(pbkStiTemp) Then .DeleteFile(pbkStiTemp)
                        If Debug Then
                            txtLogg.Text &= vbCrLf & "4-5a: Sletting av temp pbk-fil fullført uten feil"
                        End If
                    Catch exNedlast As Exception
                        Try
                            If Debug Then
                                txtLogg.Text &= vbCrLf & "4-99: Nedlasting feilet: " & vbCrLf & exNedlast.Message
                            End If
                            ' Puts the .tmp copy back under the original file name. If no
                            ' phonebook existed before, there is no .tmp, so this rename throws,
                            ' the inner Catch takes it, and the failure log below is not posted.
                            .RenameFile(pbkStiTemp, Path.GetFileName(pbkSti))
                            PostLogg(FilHashKey, RemoteHashKey, maskinNavn, CertUN, "0", OIDFunnet, "")
                        Catch exGjenopprett As Exception
                        End Try
                    End Try
                End With
            Catch ex As Exception
            End Try
            If Debug Then
                txtLogg.Text &= vbCrLf & "*******************************************"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the version from its four parts by hand and posts an empty body to a fixed endpoint,
    ''' with the values placed in the query string unencoded. Every error is swallowed.
    ''' </summary>
    Private Sub SLETTESPostLogg(fh As String, sh As String, m As String, u As String, res As String, oidStatus As String)
        Dim versjon As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString() & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString() & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString() & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Revision.ToString()
        Dim url As String = "https://vpnrequest.selrovex.no/logg.aspx?fh=" & fh & "&sh=" & sh & "&m=" & m & "&u=" & u & "&res=" & res & "&ver=" & versjon & "&dl=" & DL & "&oid=" & oidStatus
        Try
            Using wc As New WebClient()
                wc.UploadString(url, "")
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The logging endpoint comes from settings. Only the machine name, user name and delete reason
    ''' are URL-encoded, and the hash and flag values are passed as they are. UploadString sends a
    ''' POST with an empty body, so all data travels in the query string, and any failure is ignored
    ''' so logging never stops the caller.
    ''' </summary>
    Private Sub PostLogg(fh As String, sh As String, m As String, u As String, res As String, oidStatus As String, Optional delReason As String = "")
        ' Version.ToString gives Major.Minor.Build.Revision, for example 1.2.3.4.
        Dim versjon As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        Dim baseUrl As String = My.Settings.LoggUrl
        Dim url As String = baseUrl & "?fh=" & fh & "&sh=" & sh & "&m=" & WebUtility.UrlEncode(m) & "&u=" & WebUtility.UrlEncode(u) & "&res=" & res & "&ver=" & versjon & "&dl=" & DL & "&oid=" & oidStatus & "&del=" & WebUtility.UrlEncode(delReason)
        Try
            Using wc As New WebClient()
                wc.UploadString(url, "")
            End Using
        Catch
        End Try
    End Sub
#End Region

#Region "UI Form stati"
    ''' <summary>
    ''' Closes the debug panel through CancelDebug before turning Debug off, shows the tray icon,
    ''' enables tmrSjekk and stops the status timer, since a hidden window has nothing to refresh.
    ''' ShowForm reverses each of these steps.
    ''' </summary>
    Private Sub HideForm()

        If pnlLogg IsNot Nothing AndAlso pnlLogg.Visible Then
            CancelDebug(Nothing)
            pnlLogg.Visible = False
        End If
        Debug = False
        tmrSjekk.Enabled = True
        Notify.Visible = True
        ShowInTaskbar = False
        tmrVPNRunning.Enabled = False
        Hide()
    End Sub
    Private Sub ShowForm()
        ' Calls from a thread other than the UI thread are re-queued onto the UI thread with
        ' BeginInvoke, because the form's properties may only be changed there.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf ShowForm))
            Return
        End If

        Notify.Visible = False
        ShowInTaskbar = True

        ' 1) Make sure it’s not transparent
        Opacity = 1

        ' 2) Bring to foreground
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Show()
        ' Setting TopMost for a moment lifts the window above other applications, and restoring
        ' the previous value afterwards keeps it from staying pinned on top.
        Dim prev = TopMost
        TopMost = True               ' nudge to z-order
        BringToFront()
        Activate()
        Focus()
        Me.Select()
        TopMost = prev

        ' 3) Set focus where you want (e.g., primary button)
        If btnStartVPN.Visible Then btnStartVPN.Select()

        ' 4) Refresh VPN status and start the status timer
        VPNRunning()
        tmrVPNRunning.Enabled = True
    End Sub
    Private Sub Notify_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Notify.MouseDoubleClick
        ShowForm()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        HideForm()
    End Sub

    ''' <summary>
    ''' Kills every other process with this product's name and spares the current one by comparing
    ''' process IDs. Because the Try wraps the whole loop, the first Kill that throws ends the loop,
    ''' and any remaining processes are left running.
    ''' </summary>
    Private Sub killProcess()
        Try
            Dim currentProcessPid As Long = Process.GetCurrentProcess().Id
            For Each p As Process In Process.GetProcessesByName(My.Application.Info.ProductName)
                If p.Id <> currentProcessPid Then p.Kill()
            Next p
        Catch ex As Exception
            ' Process could already be dead, or access is denied.
        End Try
    End Sub

#Region "UI Hovedskjerm"
    ''' <summary>
    ''' Checks every adapter and logs its details through LogNic. A match is an adapter in the Up
    ''' state whose lowercased name fits the Like pattern. Until a match is found, each non-matching
    ''' adapter sets the icon to red and may show the start button, depending on SjekkCert. For
    ''' adapters [Ethernet, VPN up], the icon turns red and then green, and the button is shown and
    ''' then hidden. With no adapters at all, the UI is left unchanged.
    ''' </summary>
    Private Sub VPNRunning()
        Dim interfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
        Dim VPNFound As Boolean = False
        LogNic("NIC logging start")

        For Each n In interfaces
            LogNic($"Name: {n.Name}")
            LogNic($"Descript: {n.Description}")
            LogNic($"Speed: {n.Speed}")
            LogNic($"OpStatus: {n.OperationalStatus}")
            ' Lowercasing the name lets the all-lowercase pattern match whatever case the adapter
            ' name uses.
            If (n.Name.ToLower Like "*selrovex*vpn*" And n.OperationalStatus = OperationalStatus.Up) Then
                picVPNRunning.Image = My.Resources.Green_16
                VPNFound = True
                btnStartVPN.Visible = False
                LogNic("VPN FOUND!")
            Else
                If Not (VPNFound) Then
                    picVPNRunning.Image = My.Resources.red_16
                    If SjekkCert() Then
                        btnStartVPN.Visible = True
                    End If
                End If
            End If
            LogNic("")
        Next
        LogNic("******************")
    End Sub
    Private Sub tmrVPNRunning_Tick(sender As Object, e As EventArgs) Handles tmrVPNRunning.Tick
        VPNRunning()
    End Sub
    ''' <summary>
    ''' Returns True if the OID is found in any of three places: as an enhanced key usage entry, as
    ''' text inside the formatted certificate-policies extension, or as an extension of its own. The
    ''' loop never exits early, so in Debug mode every extension is logged.
    ''' </summary>
    Private Function HarSterkAutentiseringKombinert(c As X509Certificate2) As Boolean
        Dim harOid As Boolean = False

        For Each ext As X509Extension In c.Extensions
            Dim oid As String = ext.Oid.Value
            Dim name As String = ext.Oid.FriendlyName


            If Debug Then
                LogDbg($"===> Extension: {oid} ({name})")
            End If

            ' EKU-registrert
            If oid = "2.5.29.37" AndAlso TypeOf ext Is X509EnhancedKeyUsageExtension Then
                For Each u In CType(ext, X509EnhancedKeyUsageExtension).EnhancedKeyUsages
                    If Debug Then LogDbg($"- EKU OID: {u.Value} ({u.FriendlyName})")
                    If u.Value = "1.3.6.1.4.1.311.25.2" Then harOid = True
                Next
            End If

            ' CertificatePolicies (kanskje lagt til som policy)
            If oid = "2.5.29.32" Then
                ' Format(True) renders the policies as readable multi-line text, and the OID is
                ' found by a substring search in that text.
                Dim policies = New AsnEncodedData(ext.Oid, ext.RawData).Format(True)
                If Debug Then
                    LogDbg("- Policyer:")
                    LogDbg(policies)
                End If
                If policies.Contains("1.3.6.1.4.1.311.25.2") Then harOid = True
            End If

            ' OID registrert direkte som utvidelse (sjeldent, men tillates)
            If oid = "1.3.6.1.4.1.311.25.2" Then
                If Debug Then LogDbg("- Direkte utvidelse 311.25.2 funnet!")
                harOid = True
            End If
        Next
        If (Debug) Then LogDbg($"Resultat: {If(harOid, "Sterk autentisering OID funnet", "Sterk autentisering OID IKKE funnet")}")

        Return harOid
    End Function
    ''' <summary>
    ''' Flips AutoRun, the tmrAutoStart timer and the saved AutoConnectVPN setting together, so they
    ''' stay in step and the choice survives a restart. The button image shows the new state.
    ''' </summary>
    Private Sub btnAutoOnOff_Click(sender As Object, e As EventArgs) Handles btnAutoOnOff.Click

        If AutoRun = True Then
            AutoRun = False
            tmrAutoStart.Enabled = False
            My.Settings.AutoConnectVPN = False
            My.Settings.Save()
            btnAutoOnOff.Image = My.Resources.off_24
        Else
            AutoRun = True
            tmrAutoStart.Enabled = True
            My.Settings.AutoConnectVPN = True
            My.Settings.Save()
            btnAutoOnOff.Image = My.Resources.on_24
        End If
    End Sub
    ''' <summary>
    ''' Sends one ICMP echo to the host set in settings, with a 1500 ms timeout. Any exception, such
    ''' as a name that cannot be resolved, counts as unreachable, and so does a host that drops
    ''' ICMP.
    ''' </summary>
    Private Function VpnReachable() As Boolean
        Dim target As String = My.Settings.PingTarget
        Try
            Using p As New Ping()
                Dim reply = p.Send(target, 1500)
                Return (reply IsNot Nothing AndAlso reply.Status = IPStatus.Success)
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps exactly one certificate from the matching issuer and deletes the others, returning a
    ''' text that gives the reason for each deletion. Among certificates that have the OID,
    ''' unexpired ones are preferred, and the newest NotBefore wins, with ties broken by the later
    ''' NotAfter. If every certificate with the OID has expired, the newest of them is still kept.
    ''' Example: A and B both have the OID and are valid, B was issued after A, and C has no OID. B
    ''' is kept, A is deleted as an older duplicate, and C is deleted as missing the OID.
    ''' </summary>
    Private Function RyddSertifikaterOgLoggÅrsak() As String
        Dim utfall As New List(Of String)()
        ' Uses UTC because the candidates' NotAfter values are converted to UTC before they are
        ' compared with it.
        Dim now = DateTime.UtcNow

        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            ' ReadWrite is needed for Remove. OpenExistingOnly makes the call throw instead of
            ' creating a missing store.
            store.Open(OpenFlags.ReadWrite Or OpenFlags.OpenExistingOnly)

            Dim kandidater As New List(Of CertInfo)()
            For Each c In store.Certificates
                Try
                    ' A case-insensitive substring test on the issuer's distinguished name; a
                    ' missing issuer becomes an empty string and is skipped.
                    Dim issuer = If(c.IssuerName?.Name, String.Empty).ToLowerInvariant()
                    If Not issuer.Contains("selrovex-adcs-ca") Then Continue For

                    Dim hasOid As Boolean = False
                    ' If the OID check throws, the certificate is treated as having no OID, which
                    ' makes it a deletion candidate.
                    Try
                        hasOid = HarSterkAutentiseringKombinert(c)
                    Catch
                        hasOid = False
                    End Try

                    kandidater.Add(New CertInfo With {
                        .Thumb = c.Thumbprint,
                        .NotBefore = c.NotBefore.ToUniversalTime(),
                        .NotAfter = c.NotAfter.ToUniversalTime(),
                        .Archived = c.Archived,
                        .HarOid = hasOid
                    })
                Catch
                    ' ignorer enkelt-sert feil
                End Try
            Next

            If kandidater.Count = 0 Then
                Return "Ingen sertifikater fra utsteder funnet; ingen slettet."
            End If

            ' When no certificate has the OID, nothing is deleted, so a user whose certificates
            ' all lack it keeps all of them.
            Dim medOid = kandidater.Where(Function(x) x.HarOid).ToList()
            If medOid.Count = 0 Then
                Return "Ingen gyldig sertifikat med OID 1.3.6.1.4.1.311.25.2; ingenting ble slettet."
            End If

            Dim gyldige = medOid.Where(Function(x) x.NotAfter > now).ToList()
            Dim beholderKandidat = If(gyldige.Count > 0,
                                 gyldige.OrderByDescending(Function(t) t.NotBefore).ThenByDescending(Function(t) t.NotAfter).First(),
                                 medOid.OrderByDescending(Function(t) t.NotBefore).ThenByDescending(Function(t) t.NotAfter).First())

            Dim beholderThumb = beholderKandidat.Thumb

            Dim toDelete As New List(Of Tuple(Of String, String))
            For Each ci In kandidater
                ' Thumbprints are compared ignoring case.
                If Not ci.Thumb.Equals(beholderThumb, StringComparison.OrdinalIgnoreCase) Then
                    Dim reason = If(ci.HarOid, "eldre duplikat med OID", "mangler OID 1.3.6.1.4.1.311.25.2")
                    If ci.Archived Then reason &= "; arkivert"
                    If ci.NotAfter <= now Then reason &= "; utløpt"
                    toDelete.Add(Tuple.Create(ci.Thumb, reason))
                End If
            Next
            If toDelete.Count = 0 Then
                Return "Ingenting å slette."
            End If

            ' Each certificate is looked up again by thumbprint because the candidates hold only
            ' CertInfo values, not store objects. The False argument also finds expired or
            ' untrusted certificates.
            For Each item In toDelete
                Try
                    Dim found = store.Certificates.Find(X509FindType.FindByThumbprint, item.Item1, False)
                    If found IsNot Nothing AndAlso found.Count > 0 Then
                        store.Remove(found(0))
                        utfall.Add(item.Item1 & ": slettet (" & item.Item2 & ")")
                    Else
                        utfall.Add(item.Item1 & ": ikke funnet ved sletting (" & item.Item2 & ")")
                    End If
                Catch ex As Exception
                    utfall.Add(item.Item1 & ": IKKE slettet (" & item.Item2 & ") – " & ex.Message)
                End Try
            Next

        Catch ex As Exception
            utfall.Add("Generell feil under opprydding: " & ex.Message)
        Finally
            Try : store.Close() : Catch : End Try
        End Try

        ' The per-certificate results are joined with " | " into a single line.
        Return If(utfall.Count = 0, "Ingenting å slette.", String.Join(" | ", utfall))
    End Function

#End Region

#Region "Linjebrudd"

    ''' <summary>
    ''' Creates the red banner once and adds it to the form, hidden. Docking it to the top and
    ''' calling BringToFront keeps it above the other controls docked to the top.
    ''' </summary>
    Private Sub EnsureLineDownUI()
        If pnlLineDown Is Nothing Then
            pnlLineDown = New Panel() With {.Name = "pnlLineDown", .Dock = DockStyle.Top, .Height = 28, .BackColor = Color.Firebrick, .Visible = False}
            lblLineDown = New Label() With {.Name = "lblLineDown", .AutoSize = False, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.White, .Font = New Font(Font, FontStyle.Bold)}
            pnlLineDown.Controls.Add(lblLineDown)
            Controls.Add(pnlLineDown)
            pnlLineDown.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' The message prefix picks the toast type: text starting with "Ingen internet" or "LINJEFEIL"
    ''' gives Offline, and any other text gives ServerUnreachable. The banner is always shown, but a
    ''' toast appears only when VarsleLinjeBrudd is set, and _lineDownShown is set only if the toast
    ''' call succeeds.
    ''' </summary>
    Private Sub ShowOutageUI(ByVal msg As String, Optional ByVal showPopup As Boolean = False)
        EnsureLineDownUI()
        lblLineDown.Text = msg
        pnlLineDown.Visible = True

        If VarsleLinjeBrudd Then
            Dim isError As Boolean = msg.StartsWith("Ingen internet", StringComparison.OrdinalIgnoreCase) OrElse
                                     msg.StartsWith("LINJEFEIL", StringComparison.OrdinalIgnoreCase)
            Dim kind = If(isError, ToastKind.Offline, ToastKind.ServerUnreachable)
            Try
                ShowStickyToast(msg, kind)
                _lineDownShown = True
            Catch
                ' Toast-feil skal ikke stoppe oppkobling
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Searches the settings properties before indexing, because indexing a setting that does not
    ''' exist throws. The default host is kept when the setting is missing, blank, not a string, or
    ''' when any error occurs.
    ''' </summary>
    Private Function GetVpnServerHostOrDefault() As String
        Dim def As String = "vpn.selrovex.example"
        Dim hasSetting As Boolean
        Try
            hasSetting = False
            For Each p As System.Configuration.SettingsProperty In My.Settings.Properties
                If String.Equals(p.Name, "VpnServerHost", StringComparison.OrdinalIgnoreCase) Then
                    hasSetting = True : Exit For
                End If
            Next
            If hasSetting Then
                Dim v As String = TryCast(My.Settings("VpnServerHost"), String)
                If Not String.IsNullOrWhiteSpace(v) Then def = v.Trim()
            End If
        Catch
        End Try
        Return def
    End Function

    ''' <summary>
    ''' Returns True when the file is missing, cannot be read, or has no line containing the section
    ''' header, compared case-insensitively. The lines are streamed, so reading stops at the first
    ''' hit.
    ''' </summary>
    Private Function PbkManglerEllerUtenSelrovex() As Boolean
        If Not File.Exists(pbkSti) Then Return True
        Try
            Using s As IEnumerator(Of String) = File.ReadLines(pbkSti).GetEnumerator()
                While s.MoveNext()
                    If s.Current.IndexOf("[SELROVEX VPN]", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
                End While
            End Using
        Catch
            ' ved IO-feil, behandle som mangler
        End Try
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Requires exactly 64 ASCII letters or digits. A 64-character hex string passes, while one
    ''' containing a dash or non-ASCII letters fails.
    ''' </summary>
    Private Function IsValidKey64(s As String) As Boolean
        If String.IsNullOrWhiteSpace(s) Then Return False
        Return System.Text.RegularExpressions.Regex.IsMatch(s, "^[A-Za-z0-9]{64}$")
    End Function

#Region "PBK"
    ''' <summary>
    ''' Returns the named section from its header up to the next header, a line starting with
    ''' "HashKey:", or the end of the text, whichever comes first. An empty string is returned when
    ''' the section is not found. Example: "[A]\r\nx=1\r\nHashKey: k\r\n[B]" with section A gives
    ''' "[A]\r\nx=1\r\n".
    ''' </summary>
    Private Function ExtractIniSection(allText As String, sectionName As String) As String
        If String.IsNullOrWhiteSpace(allText) Then Return String.Empty
        Dim text As String = NormalizeNewlines(allText)
        ' Multiline makes ^ match after each line break, and the lazy [\s\S]*? stops at the first
        ' boundary the lookahead accepts.
        Dim pattern As String = "^\[\s*" & Regex.Escape(sectionName) & "\s*\][\s\S]*?(?=^\[|^\s*HashKey:|\z)"
        Dim m = Regex.Match(text, pattern, RegexOptions.Multiline)
        If Not m.Success Then Return String.Empty
        Dim secText As String = m.Value
        ' Clears the text of any HashKey line that is still inside the match, leaving only its
        ' line break.
        secText = Regex.Replace(secText, "^\s*HashKey:.*$", "", RegexOptions.Multiline)
        secText = TrimTrailingBlankLines(secText)
        If Not secText.EndsWith(vbCrLf) Then secText &= vbCrLf
        Return secText
    End Function

    ''' <summary>
    ''' Replaces the first section with that name, or appends the section after exactly one blank
    ''' line, and then tidies the spacing before and after it. An empty existing text gives the
    ''' normalized section followed by one blank line.
    ''' </summary>
    Private Function UpsertIniSection(existingText As String, sectionName As String, newSection As String) As String
        Dim text = NormalizeNewlines(If(existingText, String.Empty))
        Dim normSection = NormalizeIniSection(newSection, sectionName)
        Dim pattern As String = "^\[\s*" & Regex.Escape(sectionName) & "\s*\][\s\S]*?(?=^\[|\z)"
        Dim rx As New Regex(pattern, RegexOptions.Multiline)

        If rx.IsMatch(text) Then
            ' A MatchEvaluator inserts the section text literally, so a "$" in the section content
            ' is not read as a substitution. The count of 1 limits the change to the first match.
            text = rx.Replace(text, Function(m) normSection, 1)
        Else
            ' Legg til bakerst med nøyaktig én tom linje mellom
            If text.Length > 0 AndAlso Not text.EndsWith(vbCrLf) Then text &= vbCrLf
            If text.Length > 0 AndAlso Not text.EndsWith(vbCrLf & vbCrLf) Then text &= vbCrLf '<- én tom linje
            text &= normSection
        End If

        ' Sikre singel trailing newline og fjern evt. ekstra tomlinjer
        text = TrimTrailingBlankLines(text) & vbCrLf

        ' Sikre også én blank linje foran egen seksjon
        text = EnsureOneBlankLineBeforeSection(text, sectionName)

        ' Sikre én (og bare én) blank linje etter seksjonen
        text = EnsureOneBlankLineAfterSection(text, sectionName)

        Return text
    End Function

    Private Function EnsureOneBlankLineBeforeSection(text As String, sectionName As String) As String
        Dim s = NormalizeNewlines(If(text, String.Empty))
        ' Matches a header that follows a single CRLF not itself preceded by CRLF, and adds one
        ' more CRLF there. "x=1\r\n[A]" becomes "x=1\r\n\r\n[A]". A header at the very start, or
        ' one that already has a blank line before it, is left alone.
        Dim rx As New Regex("(?<!\r\n)(\r\n)\[\s*" & Regex.Escape(sectionName) & "\s*\]",
                        RegexOptions.Multiline)
        Return rx.Replace(s, vbCrLf & "$0")
    End Function

    Private Function EnsureOneBlankLineAfterSection(text As String, sectionName As String) As String
        ' Finn hele seksjonen frem til neste [Seksjon] eller slutt
        Dim s = NormalizeNewlines(If(text, String.Empty))
        Dim pattern As String = "^\[\s*" & Regex.Escape(sectionName) & "\s*\][\s\S]*?(?=^\[|\z)"
        Dim rx As New Regex(pattern, RegexOptions.Multiline)

        ' Only the first matching section is rewritten. If that section is the last one, the text
        ' ends with a blank line.
        Return rx.Replace(s, Function(m)
                                 ' Fjern trailing blanke linjer i seksjonsblokken
                                 Dim secText = TrimTrailingBlankLines(m.Value)
                                 ' Vi vet at rx bare matcher når en ny [Seksjon] følger (eller slutten av filen pga. \z).
                                 ' For begge tilfeller vil det være innholdet pluss EN tom linje:
                                 Return secText & vbCrLf & vbCrLf
                             End Function, 1)
    End Function

    ''' <summary>
    ''' The order matters. CRLF is first collapsed to LF so the next step does not double it, lone
    ''' CR then becomes LF, and finally every LF becomes CRLF. "a\rb\nc\r\n" becomes
    ''' "a\r\nb\r\nc\r\n", and Nothing becomes an empty string.
    ''' </summary>
    Private Function NormalizeNewlines(s As String) As String
        If s Is Nothing Then Return String.Empty
        s = s.Replace(vbCrLf, vbLf)
        s = s.Replace(vbCr, vbLf)
        s = s.Replace(vbLf, vbCrLf)
        Return s
    End Function

    ''' <summary>
    ''' Text that does not start with "[" gets the header added in front. If the name is not found
    ''' at the start of any line, every line-start header is renamed to the given name. The result
    ''' ends with one CRLF.
    ''' </summary>
    Private Function NormalizeIniSection(newSection As String, sectionName As String) As String
        Dim s = NormalizeNewlines(newSection).Trim()
        If Not s.StartsWith("[") Then
            s = "[" & sectionName & "]" & vbCrLf & s
        Else
            ' sørg for at første header er [Sectionname]
            Dim firstHdr As String = "^\[\s*" & Regex.Escape(sectionName) & "\s*\]"
            If Not Regex.Match(s, firstHdr, RegexOptions.Multiline).Success Then
                s = Regex.Replace(s, "^\[.*?\]", "[" & sectionName & "]", RegexOptions.Multiline)
            End If
        End If
        s = TrimTrailingBlankLines(s)
        If Not s.EndsWith(vbCrLf) Then s &= vbCrLf
        Return s
    End Function

    ''' <summary>
    ''' Removes every trailing line break, including the last one, so "a\r\n\r\n" becomes "a" and
    ''' callers add back one CRLF when they need it. Trailing spaces are kept.
    ''' </summary>
    Private Function TrimTrailingBlankLines(s As String) As String
        Dim t As String = s
        t = t.Replace(vbCrLf, vbLf)
        While t.EndsWith(vbLf)
            t = t.Substring(0, t.Length - 1)
        End While
        t = t.Replace(vbLf, vbCrLf)
        Return t
    End Function

#End Region

#End Region
End Class
