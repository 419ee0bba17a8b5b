' Checks the state of the VPN client for the current Windows user and reflects the results in
' status icons, tooltips and, when Debug is on, in txtLogg. SjekkCert looks for a matching,
' unexpired user certificate and a verifying root certificate. If no valid user certificate is
' found, it deletes the local Hash.key and rasphone.pbk. SjekkPBK then sees a missing phone book
' and shows it as red. The checks share form-level fields (CertUN, CertMA, FilHashKey, OIDFunnet,
' DL, pbkSti) that the logging and download code read later. SjekkPBK sets pbkSti, and
' SLETTESHentNyPBK depends on it, so SjekkPBK has to run before the download.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

Partial Public Class AOVPN_Client
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Toggles the keep-awake preference and saves it at once, so the choice survives a restart,
    ''' then re-applies it through ApplyKeepAwakeAccordingToPower.
    ''' </summary>
    Private Sub btnNoSleepOnOff_Click(sender As Object, e As EventArgs) Handles btnNoSleepOnOff.Click
        KeepAwake = Not KeepAwake                                                ' bytt status
        My.Settings.KeepAwake = KeepAwake
        My.Settings.Save()
        btnNoSleepOnOff.Image = If(KeepAwake, My.Resources.on_24, My.Resources.off_24)
        ApplyKeepAwakeAccordingToPower()
    End Sub


    ''' <summary>
    ''' Returns True only when a usable user certificate and a verifying root certificate were both
    ''' found. As side effects it refreshes CertUN, CertMA, DL and OIDFunnet and clears FilHashKey.
    ''' </summary>
    Private Function SjekkCert() As Boolean

        Dim sjekkOK As Boolean = False
        Dim collection As New X509Certificate2Collection()
        Dim UserCertFunnet As Boolean = False
        Dim RotCertFunnet As Boolean = False

        Dim UN As String = My.User.Name.ToLower
        Dim AktivBruker As String = My.User.CurrentPrincipal.Identity.Name.ToLower
        ' Strips the domain part of the login name, so "DOMAIN\ola" becomes "ola". That short name
        ' is then matched as "ola@" inside the certificate subject.
        If UN.Contains("\") Then
            UN = UN.Split("\")(1)
        End If

        ' Clears the shared fields first, so values from an earlier run never survive a failed
        ' check.
        CertUN = ""
        CertMA = ""
        FilHashKey = ""
        OIDFunnet = "0"

        'Tilbakestill bildene FØR feilsjekking:
        picUserCertificate.Image = My.Resources.red_16
        ' Resets both icons to red before searching, so a green from a previous run cannot hide a
        ' certificate that has since disappeared.
        picUserTrust.Image = My.Resources.red_16

        lblUserCertificate.Text = "User certificate"


        'Hent opp sertifikater på bruker
        Dim MyCertStore = New X509Store(StoreName.My, StoreLocation.CurrentUser)
        MyCertStore.Open(OpenFlags.ReadOnly)

        ' Placeholder expiry far in the past. If reading NotAfter fails, DaysToExpire comes out
        ' negative and the certificate is treated as expired.
        Dim CertTilUtlop As Date = New Date(1900, 1, 1, 12, 0, 0) 'minimal date-verdi
        Dim DaysToExpire As Long = 0

        'sjekk userCert
        UserCertFunnet = False

        Dim RotCertStore As X509Store
        ' Only the first certificate that is still valid is used, because UserCertFunnet = True
        ' excludes the rest. An expired match leaves the flag False, so later matches are still
        ' examined and overwrite the label.
        For Each UserCert As X509Certificate2 In MyCertStore.Certificates

            With UserCert
                If _
                    UserCertFunnet = False _
                    AndAlso .IssuerName.Name.ToLower.Contains("calvario-adcs-ca") _
                    And .SubjectName.Name.ToLower.Contains("calvario") _
                    And .SubjectName.Name.ToLower.Contains(UN & "@") Then

                    'Finn OID om tilgjengelig
                    If HarSterkAutentiseringKombinert(UserCert) = True Then
                        ' OIDFunnet is kept as the string "1" or "0" because it is passed on as
                        ' text, for example to PostLogg.
                        OIDFunnet = "1"
                        picOID.Image = My.Resources.Green_16
                    Else
                        OIDFunnet = "0"
                        picOID.Image = My.Resources.red_16
                        If Debug = True Then
                            txtLogg.Text &= (vbNewLine & "OID for sterk autentisering ikke funnet")
                        End If
                    End If

                    Try
                        CertTilUtlop = .NotAfter
                    Catch caexp As Exception
                        Console.Write(caexp.Message)
                    End Try

                    'Brukerperson
                    CertUN = .SubjectName.Name.Split(" ")(1).Replace(",", "")
                    CertUN = CertUN.ToLower.Replace("cn=", "")
                    'Maskinnavn
                    CertMA = .SubjectName.Name.Split(" ")(0).Replace(",", "")
                    CertMA = CertMA.ToLower.Replace("e=", "")

                    ' Counts whole days from now to expiry and stores them in DL as text. For
                    ' example, expiry 10 days ahead gives 10, which lands in the yellow branch
                    ' below.
                    DaysToExpire = DateDiff(DateInterval.Day, Now(), CertTilUtlop)
                    DL = DaysToExpire.ToString
                    ' More than 30 days left is green and counts as found. From 1 to 30 days is
                    ' yellow but still counts as found. Zero or fewer days is red and does not
                    ' count.
                    If DaysToExpire > 30 Then
                        UserCertFunnet = True
                        picUserCertificate.Image = My.Resources.Green_16
                        lblUserCertificate.Text = "User certificate (" & "exp: " & CertTilUtlop.ToShortDateString & ")"
                        TT.SetToolTip(lblUserCertificate, .SubjectName.Name & vbNewLine & "Days to expire: " & DaysToExpire & "")
                    ElseIf DaysToExpire > 0 Then
                        UserCertFunnet = True
                        picUserCertificate.Image = My.Resources.Yellow_16
                        lblUserCertificate.Text = "User certificate (" & "exp: " & CertTilUtlop.ToShortDateString & ")"
                        TT.SetToolTip(lblUserCertificate, .SubjectName.Name & vbNewLine & "Days to expire: " & DaysToExpire & "")
                    Else
                        UserCertFunnet = False
                        picUserCertificate.Image = My.Resources.red_16
                        lblUserCertificate.Text = "User certificate (" & "exp: " & CertTilUtlop.ToShortDateString & ")"
                        TT.SetToolTip(lblUserCertificate, .SubjectName.Name & vbNewLine & "Expired " & DaysToExpire & " days ago")
                    End If

                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a    USER CERT")
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-1: FriendlyName: " & .FriendlyName.ToLower)
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-2: IssuerName: " & .IssuerName.Name.ToLower)
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-3: SubjectName E: " & .SubjectName.Name.Split(" ")(0).Replace(",", ""))
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-4: SubjectName CN: " & .SubjectName.Name.Split(" ")(1).Replace(",", ""))
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-5: Exp.Date: " & .NotAfter)
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-6: Verify: " & .Verify().ToString())
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-7: SerialNumber: " & .SerialNumber.ToString())
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1a-8: Days left: " & DaysToExpire.ToString())
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "*******************************************")
                    End If

                End If

            End With
        Next
        ' The store is closed here and a new one is opened below, because the root check reads a
        ' different store (Root rather than My).
        MyCertStore.Close()



        ' Without a valid user certificate, the stored hash and phone book are removed. SjekkPBK
        ' will then report the VPN as missing rather than offer an entry that cannot authenticate.
        If UserCertFunnet = False Then
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1a    USER CERT")
            End If
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1a-0: No VALID cert found")
            End If

            'Hvis det ikke finnes gyldig usercert: 
            'A: slett eksisterende Hash.key hvis det finnes
            'B: slett eksisterende rasphone.pbk - hvis det finnes
            Dim FilHash As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Network\Connections\Pbk\Hash.key"
            Dim pbkSti As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Network\Connections\Pbk\rasphone.pbk"

            'slett FilHash hvis eksisterer
            If My.Computer.FileSystem.FileExists(FilHash) Then
                My.Computer.FileSystem.DeleteFile(FilHash)
                If Debug = True Then
                    txtLogg.Text &= (vbNewLine & "1a-1: FileHasKey fil slettet: " & FilHash)
                End If
            End If

            'slett rasphone.pbk hvis eksisterer
            If My.Computer.FileSystem.FileExists(pbkSti) Then
                My.Computer.FileSystem.DeleteFile(pbkSti)
                If Debug = True Then
                    txtLogg.Text &= (vbNewLine & "1a-2: rasphone.pbk slettet: " & pbkSti)
                End If
            End If

            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "*******************************************")
            End If

        End If


        'Sjekk rotsertifikater
        RotCertStore = New X509Store(StoreName.Root, StoreLocation.CurrentUser)
        RotCertStore.Open(OpenFlags.ReadOnly)

        ' Any root certificate that passes Verify and whose issuer begins with the expected CA
        ' common name turns trust green. Nothing resets it within the loop, so a single match is
        ' enough.
        For Each RotCert As X509Certificate2 In RotCertStore.Certificates

            CertTilUtlop = RotCert.NotAfter
            DaysToExpire = DateDiff(DateInterval.Day, Now(), CertTilUtlop)

            With RotCert
                If _
                    .Verify _
                    And .IssuerName.Name.ToLower.StartsWith("cn=" & "calvario-adcs-ca,") Then

                    picUserTrust.Image = My.Resources.Green_16
                    RotCertFunnet = True

                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1b:   ROT CERT")
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1b-1: SubjectName: " & .SubjectName.Name)
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1b-2: SerialNumber: " & .SerialNumber.ToString())
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "1b-3: Days left: " & DaysToExpire.ToString())
                    End If
                    If Debug = True Then
                        txtLogg.Text &= (vbNewLine & "*******************************************")
                    End If


                End If
            End With

        Next
        RotCertStore.Close()

        If UserCertFunnet = False Then
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1b:   USER CERT")
            End If
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1b-0: No VALID user cert found")
            End If
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "*******************************************")
            End If
        End If


        ' - 1c: No VALID root cert
        If RotCertFunnet = False Then
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1c:   ROT CERT")
            End If
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "1c-0: No VALID root cert found")
            End If
            If Debug = True Then
                txtLogg.Text &= (vbNewLine & "*******************************************")
            End If
        End If


        ' Both conditions must hold. A valid user certificate alone is not enough without the
        ' trusted root.
        If UserCertFunnet = True And RotCertFunnet = True Then
            sjekkOK = True
        Else
            sjekkOK = False
        End If

        Return sjekkOK

    End Function

    Private Sub SjekkPBK()
        ' Reloads FilHashKey first, so the debug output further down reflects the file as it is
        ' now.
        FinnFilHashKey()
        ' Stores the path in the shared pbkSti field, which SLETTESHentNyPBK later uses as its
        ' download target.
        pbkSti = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
        "Microsoft\Network\Connections\Pbk\rasphone.pbk")

        Dim pbkOK As Boolean = False
        If Debug Then LogDbg("2: PBK-sjekk")

        ' 1) Finnes filen?
        If Not My.Computer.FileSystem.FileExists(pbkSti) Then
            ' X finnes ikke
            picVPNExisit.Image = My.Resources.red_16
            TT.SetToolTip(lblVPNExisit, "VPN finnes ikke (rasphone.pbk mangler).")
            ' Without a phone book the running state cannot be judged, so it is shown grey instead
            ' of red.
            picVPNRunning.Image = My.Resources.Grey_16
            If Debug Then LogDbg("2-0: PBK mangler")
            If Debug Then LogDbg(New String("*"c, 43))
            Exit Sub
        End If

        ' 2) Inneholder [SELROVEX VPN]?
        picVPNExisit.Image = My.Resources.Yellow_16 ' default gult mens vi undersøker
        ' Starts in yellow so that a read error, which leaves pbkOK False, ends in the "exists but
        ' not verified" state instead of green.
        TT.SetToolTip(lblVPNExisit, "VPN finnes, men er ikke verifisert som 'SELROVEX VPN'.")

        Try
            ' Les linje-for-linje: billig og trygg for store filer
            For Each line In File.ReadLines(pbkSti)
                ' Matches the section header anywhere in a line, ignoring case, and stops at the
                ' first hit.
                If line.IndexOf("[SELROVEX VPN]", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    pbkOK = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            If Debug Then LogDbg("2-2: Klarte ikke å lese PBK: " & ex.Message)
        End Try

        ' 3) Evaluering
        If pbkOK Then
            picVPNExisit.Image = My.Resources.Green_16
            TT.SetToolTip(lblVPNExisit, "VPN finnes og er verifisert som 'SELROVEX VPN'.")
            If Debug Then
                LogDbg("2-3: PBK finnes – verifisert 'SELROVEX VPN'")
                ' Hint om filhash-status (valgfritt)
                If Not String.IsNullOrWhiteSpace(FilHashKey) Then
                    LogDbg("2-4: Lokal Hash.key: " & FilHashKey)
                Else
                    LogDbg("2-4: Lokal Hash.key mangler")
                End If
            End If
        Else
            picVPNExisit.Image = My.Resources.Yellow_16
            TT.SetToolTip(lblVPNExisit, "VPN finnes, men inneholder ikke en oppføring for 'SELROVEX VPN'.")
            If Debug Then LogDbg("2-3: PBK finnes, men er ikke 'SELROVEX VPN'")
        End If

        If Debug Then LogDbg(New String("*"c, 43))
    End Sub


    ''' <summary>
    ''' Downloads a new phone book from the request service, passing RemoteHashKey, CertUN and the
    ''' machine name in the query string. Any failure is swallowed, so callers get no signal either
    ''' way.
    ''' </summary>
    Private Sub SLETTESHentNyPBK()

        Dim MN As String = My.Computer.Name

        Try

            'Last ned remote pbk
            Dim strURL As String = "https://vpnrequest.selrovex.example/default.aspx?h=" & RemoteHashKey & "&u=" & CertUN & "&m=" & MN
            ' FilTemp resolves to the same full path as the rename target "rasphone.pbk.tmp"
            ' below, because RenameFile keeps the file in its folder. Deleting FilTemp first
            ' clears a leftover from an earlier run so the rename can succeed.
            Dim FilTemp As String = pbkSti & ".tmp"
            Dim fraFil As String = "rasphone.pbk.tmp"


            With My.Computer.FileSystem
                If .FileExists(FilTemp) Then
                    .DeleteFile(FilTemp)
                End If
                If .FileExists(pbkSti) Then
                    ' Moves the current phone book aside before downloading over pbkSti. The
                    ' download creates a fresh file instead of writing into the existing one.
                    .RenameFile(pbkSti, fraFil)
                End If

                Try
                    Using wcMyPbk As WebClient = New WebClient()
                        wcMyPbk.DownloadFile(strURL, pbkSti)
                    End Using
                    ' After a successful download the backup is discarded and the result is
                    ' reported through PostLogg, with "1" as its fifth argument.
                    If .FileExists(FilTemp) Then .DeleteFile(FilTemp)
                    PostLogg(FilHashKey, RemoteHashKey, MN, CertUN, "1", OIDFunnet, "")

                Catch ex As Exception
                    Try
                        ' On a failed download, tries to rename the backup back to rasphone.pbk.
                        ' Any error during that restore is ignored.
                        FilTemp = pbkSti & ".tmp"
                        fraFil = "rasphone.pbk"
                        .RenameFile(FilTemp, fraFil)
                    Catch ex2 As Exception

                    End Try
                End Try

            End With

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Leaves FilHashKey empty when Hash.key is missing. Otherwise every line overwrites it, so the
    ''' last line wins, upper-cased and trimmed. A blank last line therefore yields an empty key
    ''' even if earlier lines had content.
    ''' </summary>
    Private Sub FinnFilHashKey()
        FilHashKey = ""

        With My.Computer.FileSystem
            If .FileExists(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Network\Connections\Pbk\Hash.key") Then

                Dim lines() As String = File.ReadAllLines(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Network\Connections\Pbk\Hash.key")
                For Each line As String In lines
                    line = line.ToUpper
                    FilHashKey = line.Trim
                Next

            End If
        End With

    End Sub

    ''' <summary>
    ''' Replaces Hash.key with KeyString as UTF-8. GetBytes never includes the byte-order mark, so
    ''' the file holds only the encoded text.
    ''' </summary>
    Private Sub SkrivFilHashKey(KeyString As String)

        Dim sti As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Microsoft\Network\Connections\Pbk\Hash.key"

        'Slett Hash.key dersom den finnes 
        If My.Computer.FileSystem.FileExists(sti) Then
            My.Computer.FileSystem.DeleteFile(sti)
        End If

        Dim objFile As IO.FileStream
        ' File.Create would truncate an existing file anyway. The delete above is only a separate
        ' step before the new file is created.
        objFile = IO.File.Create(sti)
        Dim byteText() As Byte
        byteText = New System.Text.UTF8Encoding(True).GetBytes(KeyString)
        objFile.Write(byteText, 0, byteText.Length)
        objFile.Close()

    End Sub

    ''' <summary>
    ''' Returns False as soon as any character is not a letter, by the Char.IsLetter test, so
    ''' digits, spaces and punctuation all fail. An empty or Nothing string has length 0, skips the
    ''' loop and returns True.
    ''' </summary>
    Private Function KunBokstaver(Tekst As String) As Boolean
        'Alle bokstaver er OK
        'Tall er IKKE OK
        'Andre tegn er IKKE OK

        Dim KunBok As Boolean = True

        ' Mid is 1-based, so the loop runs from 1 to Len(Tekst). Each one-character string is
        ' handed to Char.IsLetter as a Char.
        For i As Integer = 1 To Len(Tekst)
            If Not Char.IsLetter(Mid(Tekst, i, 1)) Then
                KunBok = False
            End If
        Next

        Return KunBok
    End Function


End Class
