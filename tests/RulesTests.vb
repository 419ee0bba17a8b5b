Imports System.Text

''' <summary>The rules the profile update (job 6) rests on.</summary>
Public Class RulesTests
    Implements IClassFixture(Of RulesTests.Fixture)

    Public Class Fixture
        Implements IDisposable
        ''' <summary>
        ''' One Client is shared by every test in this class through the class fixture and disposed
        ''' once after the last of them has run.
        ''' </summary>
        Public ReadOnly Client As New Client(start:=False)
        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Dispose()
        End Sub
    End Class

    Private ReadOnly c As Client
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own freshly named temp folder
    ''' and files never collide between tests.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Public Sub New(f As Fixture)
        c = f.Client
        Directory.CreateDirectory(folder)
    End Sub

    ''' <summary>
    ''' Forwards a call through the shared client and casts its result to String for text
    ''' comparisons.
    ''' </summary>
    Private Function S(name As String, ParamArray args As Object()) As String
        Return CStr(c.Call(name, args))
    End Function

    <Fact>
    Public Sub ExtractIniSection_TakesOneSectionWithoutHashKeyLines()
        ' The HashKey line is dropped and copying stops at the next header, so section B never
        ' leaks into the result.
        Assert.Equal("[A]" & vbCrLf & "x=1" & vbCrLf, S("ExtractIniSection", "[A]" & vbCrLf & "x=1" & vbCrLf & "HashKey: k" & vbCrLf & "[B]" & vbCrLf & "y=2", "A"))
        ' LF-only input still comes back with CRLF endings and a final CRLF, even though the
        ' source text had none.
        Assert.Equal("[A]" & vbCrLf & "x=1" & vbCrLf, S("ExtractIniSection", "[B]" & vbLf & "y=2" & vbLf & "[A]" & vbLf & "x=1", "A"))
        Assert.Equal("", S("ExtractIniSection", "[B]" & vbCrLf & "y=2", "A"))
    End Sub

    <Fact>
    Public Sub UpsertIniSection_ReplacesOrAppendsWithOneBlankLine()
        Dim existing = "[Other]" & vbCrLf & "a=1" & vbCrLf & vbCrLf & "[SELROVEX VPN]" & vbCrLf & "old=1" & vbCrLf & vbCrLf & "[Third]" & vbCrLf & "c=3" & vbCrLf
        ' Only the body of the matching section changes, and the blank line before Third is kept.
        Dim merged = S("UpsertIniSection", existing, "SELROVEX VPN", "[SELROVEX VPN]" & vbCrLf & "new=2")
        Assert.Equal(existing.Replace("old=1", "new=2"), merged)
        ' Upserting the same content again must give identical text.
        Assert.Equal(merged, S("UpsertIniSection", merged, "SELROVEX VPN", "[SELROVEX VPN]" & vbCrLf & "new=2"))
        ' A missing section is appended after exactly one blank line, with its header added to the
        ' bare body.
        Assert.Equal("[Other]" & vbCrLf & "a=1" & vbCrLf & vbCrLf & "[SELROVEX VPN]" & vbCrLf & "b=2" & vbCrLf & vbCrLf,
                     S("UpsertIniSection", "[Other]" & vbCrLf & "a=1", "SELROVEX VPN", "b=2"))
    End Sub

    <Fact>
    Public Sub NormalizeNewlinesAndTrimTrailingBlankLines()
        ' Lone CR and lone LF both become CRLF.
        Assert.Equal("a" & vbCrLf & "b" & vbCrLf & "c" & vbCrLf, S("NormalizeNewlines", "a" & vbCrLf & "b" & vbCr & "c" & vbLf))
        Assert.Equal("x", S("TrimTrailingBlankLines", "x" & vbCrLf & vbCrLf))
        ' Only the final line break goes here, and the line holding a space survives.
        Assert.Equal("x" & vbCrLf & " ", S("TrimTrailingBlankLines", "x" & vbCrLf & " " & vbCrLf))
    End Sub

    <Fact>
    Public Sub ReadAndWriteKeepTheEncodingAndABackup()
        ' UTF-8 with BOM, UTF-16 LE with BOM, and UTF-8 without BOM.
        For Each enc In {New UTF8Encoding(True), Encoding.Unicode, New UTF8Encoding(False)}
            Dim file = Path.Combine(folder, "rasphone.pbk")
            Dim old = enc.GetPreamble().Concat(enc.GetBytes("[A]" & vbCrLf & "navn=Ærlig")).ToArray()
            IO.File.WriteAllBytes(file, old)
            ' args stays an array so that whatever the read call leaves in its second slot can be
            ' handed on to the write call.
            Dim args As Object() = {file, Nothing}
            Assert.Equal("[A]" & vbCrLf & "navn=Ærlig", CStr(c.Call("ReadAllTextPreserveEncoding", args)))
            c.Call("WriteAllTextAtomicPreserveEncoding", file, "[B]" & vbCrLf & "ø=1", args(1))
            Assert.Equal(enc.GetPreamble().Concat(enc.GetBytes("[B]" & vbCrLf & "ø=1")).ToArray(), IO.File.ReadAllBytes(file))
            ' The backup holds the previous bytes exactly, preamble included.
            Assert.Equal(old, IO.File.ReadAllBytes(file & ".bak"))
        Next
    End Sub

    <Fact>
    Public Sub RemoveHashKeyNoiseFromPbk_DropsKeysAndExtraBlankLines()
        Dim file = Path.Combine(folder, "rasphone.pbk")
        ' The indented HashKey line is still removed, and the four CRLFs leave three blank lines
        ' to collapse.
        IO.File.WriteAllText(file, "[A]" & vbCrLf & "  HashKey: abc" & vbCrLf & "x=1" & vbCrLf & vbCrLf & vbCrLf & vbCrLf & "[B]" & vbCrLf)
        c.Call("RemoveHashKeyNoiseFromPbk", file)
        Dim text = IO.File.ReadAllText(file)
        Assert.DoesNotContain("HashKey", text)
        Assert.EndsWith("x=1" & vbCrLf & vbCrLf & "[B]" & vbCrLf, text)
        ' With no change to make, a second run must not create a backup.
        IO.File.Delete(file & ".bak")
        c.Call("RemoveHashKeyNoiseFromPbk", file)
        Assert.False(IO.File.Exists(file & ".bak"))
    End Sub

    <Fact>
    Public Sub IsValidKey64_TakesExactly64LettersOrDigits()
        ' Thirty-two letters plus thirty-two digits give 64 characters.
        Dim key = New String("A"c, 32) & New String("9"c, 32)
        Assert.True(CBool(c.Call("IsValidKey64", key)))
        Assert.False(CBool(c.Call("IsValidKey64", key.Substring(1))))
        ' The length is right at 64, but the hyphen is not a letter or digit.
        Assert.False(CBool(c.Call("IsValidKey64", key.Substring(1) & "-")))
        ' Wrapping Nothing in an array sends one null argument instead of a null argument list.
        Assert.False(CBool(c.Call("IsValidKey64", New Object() {Nothing})))
    End Sub
End Class
