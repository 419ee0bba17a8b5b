Imports AOVPN_Client

''' <summary>One test a job (../shared/JOBS.md), through the program's own code.</summary>
Public Class JobTests
    Public Sub New()
        Harness.Reset()
    End Sub

    Private Shared Sub ServeProfile()
        File.WriteAllText(Path.Combine(Harness.Data, "rasphone.pbk"),
                          "[SELROVEX VPN]" & vbCrLf & "PhoneNumber=vpn.selrovex.example" & vbCrLf & vbCrLf & "[Gjest]" & vbCrLf & "PhoneNumber=gjest" & vbCrLf)
    End Sub

    <Fact>
    Public Sub Job01_StartRunsChecksUpdatesProfileAndLoadsToggles()
        IssueCert(60)
        ServeProfile()
        Settings("VarsleLinjeBrudd") = True
        Settings.Save()
        Using c As New Client()

            WaitUntil(Function() Logg().Contains("del=Ingen"))
            Assert.Contains("Start: PingTarget=", Events())
            Assert.Contains("res=1", Logg())
            Assert.True(File.Exists(Path.Combine(Harness.Pbk, "Hash.key")))
            Assert.Equal("green", c.Light("picUserCertificate"))
            Assert.Equal("green", c.Light("picVpnUpToDate"))
            Assert.Equal("green", c.Light("btnVarsleLinjeBrudd"))
            Assert.Equal("Varsle ved linjebrudd: På", c.Tip("btnVarsleLinjeBrudd"))
            Assert.Equal("grey", c.Light("btnAutoOnOff"))
            Assert.Equal("Sjekk kjøres hvert 15'ende minutt", c.Prop("lblInterval", Function(l) l.Text))
            Assert.False(c.OnUi(Function() CType(c.Get("devBar"), Panel).Visible))
            Assert.True(c.OnUi(Function() CType(c.Get("Notify"), NotifyIcon).Visible))
        End Using
    End Sub

    <Fact>
    Public Sub Job03_CertificateStatus()
        Using c As New Client(start:=False)
            IssueCert(60)
            Assert.True(CBool(c.Call("SjekkCert")))
            Assert.Equal("green", c.Light("picUserCertificate"))
            Assert.Equal("green", c.Light("picUserTrust"))
            Assert.Equal("green", c.Light("picOID"))
            Assert.StartsWith("User certificate (exp: ", c.Prop("lblUserCertificate", Function(l) l.Text))
        End Using
    End Sub
End Class
