''' <summary>
''' Checks the PlainHelperThreadSafe wrappers over the PlainHelper helpers against Mono's registry,
''' current folder and event log. Several Facts fix what a wrapper returns when the helper under it
''' throws (Nothing, 0 or -1), so callers can rely on those failure values. Facts that touch shared
''' places use a new GUID-named key or temporary folder, so one run does not read another run's
''' leftovers.
''' </summary>
Public Class PlainHelperThreadSafeTests

    <Fact>
    Public Sub GenerateMD5_HEXGivesTheDigest()
        ' The expected text is upper-case hex with no dashes, which is what PlainHelper's
        ' BitConverter.ToString call gives once the dashes are removed.
        Assert.Equal("900150983CD24FB0D6963F7D28E17F72", PlainHelperThreadSafe.GenerateMD5_HEX("abc"))
    End Sub

    <Fact>
    Public Sub IsNumberCharTakesDigitsOnly()
        Assert.True(PlainHelperThreadSafe.IsNumberChar("0"c))
        Assert.True(PlainHelperThreadSafe.IsNumberChar("9"c))
        Assert.False(PlainHelperThreadSafe.IsNumberChar("/"c))
        Assert.False(PlainHelperThreadSafe.IsNumberChar(":"c))
    End Sub

    <Fact>
    Public Sub Str2DoubleAndDouble2StrReadEachOther()
        Dim Trouble As Boolean = False
        ' "1,5" becomes "1.5" before it is parsed with the invariant culture, so a comma works as
        ' the decimal separator.
        Assert.Equal(1.5, PlainHelperThreadSafe.Str2Double("1,5", Trouble))
        Assert.False(Trouble)
        ' No digit count is passed here, and the expected "1.24" is 1.236 rounded to two digits
        ' with "." as the separator.
        Assert.Equal("1.24", PlainHelperThreadSafe.Double2Str(1.236))
        Assert.Equal(1.24, PlainHelperThreadSafe.Str2Double(PlainHelperThreadSafe.Double2Str(1.236)))

        Assert.Equal(0, PlainHelperThreadSafe.Str2Double("abc", Trouble))
        Assert.True(Trouble)
    End Sub

    <Fact>
    Public Sub RegistryRW_STRWritesStringsAndDwords()
        Dim Key As String = "Software\ConfigurePrinterSettingsTests\" & Guid.NewGuid().ToString()
        PlainHelperThreadSafe.RegistryRW_STR("HKEY_CURRENT_USER\" & Key & "\Text") = "spool"
        PlainHelperThreadSafe.RegistryRW_STR("HKEY_CURRENT_USER\" & Key & "\Number", ForceAsDword:=True) = "42"

        Assert.Equal("spool", PlainHelperThreadSafe.RegistryRW_STR("HKEY_CURRENT_USER\" & Key & "\Text"))
        ' The value is stored as a DWORD, and PlainHelper's getter turns the stored number back
        ' into "42" with CStr.
        Assert.Equal("42", PlainHelperThreadSafe.RegistryRW_STR("HKEY_CURRENT_USER\" & Key & "\Number"))
        Using Written As RegistryKey = Registry.CurrentUser.OpenSubKey(Key)
            Assert.Equal(RegistryValueKind.DWord, Written.GetValueKind("Number"))
        End Using

        ' The getter swallows a failure; the setter lets it through.
        Assert.Null(PlainHelperThreadSafe.RegistryRW_STR("NOROOT\Key\Value"))
        ' The ArgumentException comes from OpenRoot, whose Select Case has no match for NOROOT.
        Assert.Throws(Of ArgumentException)(Sub() PlainHelperThreadSafe.RegistryRW_STR("NOROOT\Key\Value") = "x")
    End Sub

    <Fact>
    Public Sub Base64ConversionsDecodeTheBytes()
        Assert.Equal(New Byte() {1, 2}, PlainHelperThreadSafe.Base64ToBA("AQI="))
        Assert.Equal("0102", PlainHelperThreadSafe.Base64ToHEX("AQI="))
        ' The bytes 01 02 give the hex "0102", which read in base 16 is 1 × 256 + 2 = 258.
        Assert.Equal(258L, PlainHelperThreadSafe.Base64ToInteger("AQI="))

        ' "!!" is not valid Base64, so decoding throws, and the wrappers return Nothing and 0.
        Assert.Null(PlainHelperThreadSafe.Base64ToHEX("!!"))
        Assert.Equal(0L, PlainHelperThreadSafe.Base64ToInteger("!!"))
    End Sub

    <Fact>
    Public Sub RandomNumberFromToStaysInRangeAndFailsWithMinusOne()
        Dim Seen As New HashSet(Of Integer)
        For i As Integer = 1 To 200
            Seen.Add(PlainHelperThreadSafe.RandomNumberFromTo(2))
        Next
        Assert.Equal({0, 1, 2}, Seen.OrderBy(Function(n) n))
        ' With -5 the helper calls Random.Next(0, -4), which throws because the lower bound is
        ' above the upper one; the wrapper returns -1 instead.
        Assert.Equal(-1, PlainHelperThreadSafe.RandomNumberFromTo(-5))
    End Sub

    ''' <summary>
    ''' Logge's c:\log is no folder here: Mono takes "c:\log\..." as plain names in the current
    ''' folder, so the test runs from a temporary folder.
    ''' </summary>
    <Fact>
    Public Sub LoggeAppendsALinePerCall()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(Folder)
        Dim Before As String = Environment.CurrentDirectory
        ' Changing the current folder puts the relative names Mono derives inside Folder, and the
        ' Finally block restores it for the other tests.
        Environment.CurrentDirectory = Folder
        Try
            Assert.True(PlainHelperThreadSafe.Logge("first", "A"))
            PlainHelperThreadSafe.Logge("second" & vbCrLf, "A")
            PlainHelperThreadSafe.Logge(" ", "A")
        Finally
            Environment.CurrentDirectory = Before
        End Try

        ' Each file name holds the process id, the managed thread id and the module name, so the
        ' search matches the end of the name in any subfolder.
        Dim Name As String = Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & "_A.txt"
        Dim Logged As String = IO.Directory.GetFiles(Folder, "*", IO.SearchOption.AllDirectories).Single(Function(File) File.EndsWith(Name))
        Dim Lines() As String = IO.File.ReadAllText(Logged).Split({vbCrLf}, StringSplitOptions.None)
        ' Three parts after the split on CrLf show that the CrLf already in "second" adds no blank
        ' line, and that the " " call writes nothing.
        Assert.Equal(3, Lines.Length)
        Assert.Matches("^\d+: first$", Lines(0))
        Assert.Matches("^\d+: second$", Lines(1))
        Assert.Equal("", Lines(2))
    End Sub

    ''' <summary>
    ''' With MONO_EVENTLOG_TYPE=local:FOLDER, Mono writes each entry as a file under FOLDER.
    ''' </summary>
    <Fact>
    Public Sub WriteEventLogAndItsFilter()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder)
        Dim Thread As String = Threading.Thread.CurrentThread.ManagedThreadId & ": "

        PlainHelperThreadSafe.WriteEventLog("plain", "ConfigurePrinterSettingsTests", EventLogEntryType.Warning, 7)
        ' An entry with id 1500 and plain text is filtered out, while id 5011 and any text
        ' containing "PROCSESSING TOOK" are written.
        PlainHelperThreadSafe.WriteEventLog4Solar("dropped", 1500)
        PlainHelperThreadSafe.WriteEventLog4Solar("kept by id", 5011)
        PlainHelperThreadSafe.WriteEventLog4Solar("PROCSESSING TOOK long", 1500)

        Dim Entries As String = String.Join("|", IO.Directory.GetFiles(Folder, "*.log", IO.SearchOption.AllDirectories).Select(Function(File) IO.File.ReadAllText(File)))
        Assert.Contains("Source: ConfigurePrinterSettingsTests", Entries)
        Assert.Contains(Thread & "plain", Entries)
        Assert.Contains(Process.GetCurrentProcess.Id & ":" & Thread & "kept by id", Entries)
        Assert.Contains(Thread & "PROCSESSING TOOK long", Entries)
        Assert.DoesNotContain("dropped", Entries)
    End Sub

    <Fact>
    Public Sub MachineAndClockValues()
        Assert.NotEqual(PlainHelperThreadSafe.GUIDstr, PlainHelperThreadSafe.GUIDstr)
        Assert.True(Guid.TryParse(PlainHelperThreadSafe.GUIDstr, Nothing))
        Assert.Equal(Environment.UserName = "root", PlainHelperThreadSafe.IsElevated)
        Assert.Equal(Environment.ProcessorCount, PlainHelperThreadSafe.CoreCount)

        Dim Seconds As Long = PlainHelperThreadSafe.SecondsFromMidnight
        ' CLng rounds TotalSeconds to the nearest whole number and the clock can tick between the
        ' two reads, so a small gap either way is allowed.
        Assert.InRange(CLng(DateTime.Now.TimeOfDay.TotalSeconds) - Seconds, -1L, 2L)
        ' For example, 3725 seconds gives minute 62, and because MinuteOfDay is read later it may
        ' already be 63.
        Assert.InRange(PlainHelperThreadSafe.MinuteOfDay - Seconds \ 60, 0L, 1L)
    End Sub

End Class
