#Region "Imports"
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
#End Region

Partial Public Class AOVPN_Client
    Inherits Form

#Region "  1, Definere funksjoner og variabler"
    '===========================================================================================

    Private Async Function HentRemoteHashKeyAsync() As Task
        FinnFilHashKey()
        Dim html As String = Await http.GetStringAsync($"{My.Settings.VpnRequestUrl}/Default.aspx?u={Net.WebUtility.UrlEncode(CertUN)}&m={Net.WebUtility.UrlEncode(CertMA)}&h={FilHashKey}")
        ' Pulls a 64-character alphanumeric value from the hidden field hdnRespA. [^>]*? keeps
        ' the match inside that field's tag, so an empty value is never taken from the next field.
        Dim matchA = Regex.Match(html, "id\s*=\s*['""]?hdnRespA['""]?[^>]*?value\s*=\s*['""]?([A-Za-z0-9]{64})['""]?", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim matchB = Regex.Match(html, "id\s*=\s*['""]?hdnRespB['""]?[^>]*?value\s*=\s*['""]?([A-Za-z0-9]{64})['""]?", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        ' A missing match becomes "", which fails IsValidKey64 and sends the run to the
        ' bootstrap fallback.
        Dim hashA As String = If(matchA.Success, matchA.Groups(1).Value, "")
        Dim hashB As String = If(matchB.Success, matchB.Groups(1).Value, "")
        ' If this text appears anywhere in the page, the fallback path runs even when hashA
        ' and hashB match.
        Dim isBackupDown As Boolean = html.IndexOf("Services is down", StringComparison.OrdinalIgnoreCase) >= 0

        ' Sjekk om vi kan bruke Respons.aspx (hashA == hashB)
        If IsValidKey64(hashA) AndAlso hashA = hashB AndAlso Not isBackupDown Then
            ' Fullverifisert – bruk som før
            RemoteHashKey = hashA
            ' Sjekker om hashA er forskjellig fra den som er lagret i filen, og oppdaterer filen om nødvendig
            If RemoteHashKey = FilHashKey Then
                picVpnUpToDate.Image = My.Resources.Green_16
                TT.SetToolTip(picVpnUpToDate, "HashKey er verifisert og oppdatert.")
                PostLogg(FilHashKey, RemoteHashKey, My.Computer.Name, CertUN, "2", OIDFunnet, "")

            Else
                ' Vi har en gyldig fullverifisert RemoteHashKey (hash A == hash B)
                ' men denne er ny – last ned og oppdater PBK

                picVpnUpToDate.Image = My.Resources.Yellow_16
                TT.SetToolTip(picVpnUpToDate, "Ny HashKey mottatt – oppdaterer PBK.")
                ' Last ned og oppdater VPN-oppsett basert på ny hash; a failed download or merge
                ' leaves Hash.key as it was, so the next run tries again.
                If Await LastNedNyPBKAsync(RemoteHashKey) Then
                    ' Oppdater lokal hash i fil
                    SkrivFilHashKey(RemoteHashKey)
                    picVpnUpToDate.Image = My.Resources.Green_16
                    TT.SetToolTip(picVpnUpToDate, "PBK er oppdatert.")
                End If
            End If
        Else
            TT.SetToolTip(picVpnUpToDate, "Kan ikke verifisere remote hash – forsøker gjenoppretting.")
            picVpnUpToDate.Image = My.Resources.red_16
            ' Fallback til Backend.aspx med autoritativ bootstrap
            Try

                ' Any exception in the fallback is swallowed by the empty Catch, so the red
                ' icon and tooltip set above stay visible.
                Dim autoritativHash = Await HentRemoteKeyBootstrapAsync()

                If IsValidKey64(autoritativHash) Then
                    ' Oppdater remote hash umiddelbart

                    RemoteHashKey = autoritativHash

                    ' FilHashKey is the value read by FinnFilHashKey at the start of this
                    ' method.
                    If autoritativHash = FilHashKey Then
                        picVpnUpToDate.Image = My.Resources.Green_16
                        TT.SetToolTip(picVpnUpToDate, "HashKey verifisert via bootstrap.")
                        PostLogg(FilHashKey, autoritativHash, My.Computer.Name, CertUN, "2", OIDFunnet, "")
                    ElseIf Await LastNedNyPBKAsync(autoritativHash) Then
                        SkrivFilHashKey(autoritativHash)
                        picVpnUpToDate.Image = My.Resources.Green_16
                        TT.SetToolTip(picVpnUpToDate, "PBK gjenopprettet med autoritativ hash.")
                        ' PostLogg status codes as used here: "2" means already current, "1"
                        ' means the PBK was written, and "0" means failure.
                        PostLogg(FilHashKey, autoritativHash, My.Computer.Name, CertUN, "1", OIDFunnet, "")

                    End If
                Else
                    TT.SetToolTip(picVpnUpToDate, "Kunne ikke verifisere eller gjenopprette HashKey.")
                End If
            Catch
            End Try
        End If

    End Function
    '====== Last ned ny PBK-seksjon fra respons.aspx og flett den inn i lokal PBK
    ' True when the PBK holds the downloaded section; False when the download or merge failed.
    Private Async Function LastNedNyPBKAsync(remoteKey As String) As Task(Of Boolean)
        ' Logging til logg/event under utviklingsfasen
        Dim maskinNavn As String = My.Computer.Name
        If Debug Then
            txtLogg.Text &= vbCrLf & "4:   Start Nedlasting (async, merge-in-place)"
        End If
        ' --- enkel sanity ---
        If String.IsNullOrWhiteSpace(remoteKey) OrElse remoteKey.Length <> 64 OrElse remoteKey.Contains(" ") Then
            If Debug Then
                txtLogg.Text &= vbCrLf & "4-0: RemoteHashKey er ugyldig."
            End If
            ' The check rejects anything that is not exactly 64 characters with no spaces,
            ' before any network call is made.
            LogEvent("PBK: Ugyldig remote hash mottatt: " & remoteKey, EventLogEntryType.Warning, 1109)
            Return False
        End If
        ' For logging: hva var lokal hash før merge?
        Dim prevKey As String = FilHashKey
        ' prevKey is captured before the merge so every event below reports the old hash next
        ' to the new one.
        LogEvent($"PBK: Starter nedlasting (merge). GammelHash={prevKey}, NyRemote={remoteKey}", EventLogEntryType.Information, 1100)
        Try
            Dim url = $"{My.Settings.VpnRequestUrl}/respons.aspx?h={remoteKey}&u={Net.WebUtility.UrlEncode(CertUN)}&m={Net.WebUtility.UrlEncode(maskinNavn)}"
            Dim newPbkText As String
            ' ResponseContentRead buffers the whole body before the Using block disposes the
            ' response.
            Using resp = Await http.GetAsync(url, HttpCompletionOption.ResponseContentRead)
                ' A non-2xx status throws here and is handled by the general catch, which logs
                ' event 1103.
                resp.EnsureSuccessStatusCode()
                newPbkText = Await resp.Content.ReadAsStringAsync()
            End Using
            ' An empty or whitespace-only body counts as a failed download.
            If String.IsNullOrWhiteSpace(newPbkText) Then Throw New InvalidDataException("Tom PBK-respons fra server.")
            ' --- Merge logic ---
            Dim sectionName = "SELROVEX VPN"
            ' Only the [SELROVEX VPN] section is taken from the download. Any other sections
            ' in the server file are ignored.
            Dim serverSection = ExtractIniSection(newPbkText, sectionName)
            If String.IsNullOrWhiteSpace(serverSection) Then
                Throw New InvalidDataException($"Nedlastet PBK inneholder ikke seksjonen [{sectionName}].")
            End If
            ' Sørg for at PBK-filen finnes
            EnsurePbkFileExists(pbkSti)
            ' Les nåværende PBK (vi bevarer encoding ved skriving)
            Dim pbkEncoding As Encoding = Nothing
            ' The encoding found here is reused when writing, so the file keeps its original
            ' encoding.
            Dim currentPbk As String = ReadAllTextPreserveEncoding(pbkSti, pbkEncoding)
            ' A null read is treated as an empty file, so the upsert creates the section from
            ' scratch.
            If currentPbk Is Nothing Then currentPbk = String.Empty
            ' Rent "upsert": erstatt/ sett inn seksjonen, ikke rør resten
            Dim mergedPbk = UpsertIniSection(currentPbk, sectionName, serverSection)

            ' Hvis ingenting endrer seg - info om det til bruker
            If String.Equals(NormalizeNewlines(currentPbk), NormalizeNewlines(mergedPbk), StringComparison.Ordinal) Then
                ' The comparison above normalizes newlines, so a difference only in line
                ' endings does not trigger a write.
                TT.SetToolTip(picVpnUpToDate, "HashKey er verifisert og oppsett er allerede oppdatert")
                picVpnUpToDate.Image = My.Resources.Green_16
                PostLogg(FilHashKey, remoteKey, maskinNavn, CertUN, "2", OIDFunnet, "")
                If Debug Then
                    txtLogg.Text &= vbCrLf & "4-6: Ingen endring i PBK etter merge (allerede oppdatert)."
                End If
            Else
                ' Atomisk skriv (bevarer encoding) + skriv til logg
                WriteAllTextAtomicPreserveEncoding(pbkSti, mergedPbk, pbkEncoding)

                ' Strengere rengjøring etter skriving (fjerner dobble/innrykk rundt FilHashKey)
                RemoveHashKeyNoiseFromPbk(pbkSti)

                ' Logg etter merge
                LogAfterMerge(sectionName)
                PostLogg(FilHashKey, remoteKey, maskinNavn, CertUN, "1", OIDFunnet, "")
                TT.SetToolTip(picVpnUpToDate, "Ny [SELROVEX VPN]-seksjon er skrevet til PBK")
                picVpnUpToDate.Image = My.Resources.Green_16
                LogEvent($"PBK: Merge OK. GammelHash={prevKey}, NyHash={remoteKey}", EventLogEntryType.Information, 1101)
            End If
            Return True
        Catch ex As TaskCanceledException
            ' Timeout (treg mobil/internett eller ingen internett ETTER tilkobling)
            ' Siden vi er tilkoblet VPN ved dette punktet,
            ' antar vi at forespørselen feiler fordi serveren svarer for tregt.
            ShowOutageUI("Tidsavbrudd ved nedlasting/merge av PBK.", False)
            ' An HttpClient timeout surfaces as TaskCanceledException. This catch must stay
            ' ahead of the general Exception catch, or it would never be reached.
            LogEvent($"PBK: Tidsavbrudd (merge). GammelHash={prevKey}, NyHash={remoteKey}. Feil={ex.Message}", EventLogEntryType.Warning, 1102)
            PostLogg(FilHashKey, remoteKey, maskinNavn, CertUN, "0", OIDFunnet, "")
        Catch ex As Exception
            If Debug Then
                txtLogg.Text &= vbCrLf & "4-99: Merge feilet: " & ex.Message
            End If
            LogEvent($"PBK: Merge FEILET. GammelHash={prevKey}, NyHash={remoteKey}. Feil={ex.Message}", EventLogEntryType.Error, 1103)
            PostLogg(FilHashKey, remoteKey, maskinNavn, CertUN, "0", OIDFunnet, "")
        End Try
        Return False
    End Function
    ' === DEBUG TIMER FOR ONE TIME ROUND ===

    Private Async Sub tmrConn_Tick(sender As Object, e As EventArgs) Handles tmrConn.Tick
        ' The timer is disabled while awaiting so ticks cannot overlap when a check takes
        ' longer than the interval.
        tmrConn.Enabled = False
        Try
            Await GuardConnectivityOrInformAsync()
        Finally
            ' The Finally block re-enables the timer even when the connectivity check throws.
            tmrConn.Enabled = True
        End Try
    End Sub
    Private Async Function RunDebugOnceAsync() As Task
        ' Debug er allerede i gang? – ikke start flere samtidige runder
        If _debugRunning Then
            ' This stops a second debug round from starting while one is still in progress.
            Return
        End If

        _debugRunning = True
        ' The stop flag is cleared so a stop request from an earlier round does not abort this
        ' one.
        _cancelDebug = False

        ' Start debug-sesjonen
        BeginDebugSession()

        Try
            AppendLine("=== DEBUG START " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ===")
            AppendLine("=== Trykk CTRL+E for å stoppe ===")

            ' Sjekk tilkoblingsstatus
            Dim cState = Await CheckConnectivityAsync()
            LogDbg("Tilkoblingsstatus: " & cState.ToString())

            ' The stop flag is checked between steps. Exit Function still runs the Finally
            ' block, so EndDebugSession is always called.
            If _cancelDebug Then Exit Function

            ' Neste runder
            SjekkCert()
            If _cancelDebug Then Exit Function
            SjekkPBK()
            If _cancelDebug Then Exit Function
            ' DebugNic is true only for the duration of the VPNRunning call.
            DebugNic = True
            VPNRunning()
            DebugNic = False
            If _cancelDebug Then Exit Function

            ' === Vi har nå forutsetningene klare for spørringen som henter RemoteKey ===
            Await HentRemoteHashKeyAsync()

            If _cancelDebug Then Exit Function
            AppendLine("=== DEBUG FERDIG (én runde) ===")
        Finally
            ' Uansett: stopp debug når runden er fullført (selv-stopp)
            EndDebugSession()
        End Try
    End Function

#End Region

End Class
