''' <summary>
''' Starts the built program under Mono and Xvfb as its own process, on a fresh registry folder.
''' </summary>
Public Class ProgramTests

    ''' <summary>
    ''' Mono keeps each registry key as a folder, so these paths point at the seeded key and at the
    ''' same key under wow6432node, which the tests also expect the program to fill.
    ''' </summary>
    Private Const KeyFolder As String = "LocalMachine/software/selravio/pdf"
    Private Const Wow6432KeyFolder As String = "LocalMachine/software/wow6432node/selravio/pdf"

    <Fact>
    Public Sub WritesSpoolPathAndDebugToBothViews()
        Dim InstallDir As String = NewFolder()
        Dim Registry As String = RunProgram(InstallDir)

        ' When INSTALLDIR exists, the program creates a spooler folder inside it and writes that
        ' path with backslashes and a trailing backslash.
        Assert.True(IO.Directory.Exists(IO.Path.Combine(InstallDir, "spooler")))
        For Each Key As String In {KeyFolder, Wow6432KeyFolder}
            Dim Values As Dictionary(Of String, String) = ReadValues(Registry, Key)
            Assert.Equal("0", Values("Debug"))
            Assert.Equal(InstallDir & "\spooler\", Values("PrintSpoolPath"))
        Next
    End Sub

    <Fact>
    Public Sub MissingInstallFolderGivesNoSpoolPath()
        ' Nothing creates this subfolder, so the program finds no install folder, yet it still
        ' writes Debug.
        Dim InstallDir As String = IO.Path.Combine(NewFolder(), "missing")
        Dim Registry As String = RunProgram(InstallDir)

        Assert.False(IO.Directory.Exists(InstallDir))
        For Each Key As String In {KeyFolder, Wow6432KeyFolder}
            Dim Values As Dictionary(Of String, String) = ReadValues(Registry, Key)
            Assert.Equal("0", Values("Debug"))
            Assert.False(Values.ContainsKey("PrintSpoolPath"))
        Next
    End Sub

    Private Shared Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Seeds the key with INSTALLDIR and commondir in Mono's registry files, runs the program and
    ''' gives back the registry folder. Mono keeps each key as a folder with a values.xml.
    ''' </summary>
    Private Shared Function RunProgram(ByVal InstallDir As String) As String
        Dim Registry As String = NewFolder()
        Dim Seeded As String = IO.Path.Combine(Registry, KeyFolder)
        IO.Directory.CreateDirectory(Seeded)
        ' Only the default view is seeded, and commondir gets its own empty folder.
        Dim Values As XElement = <values>
                                     <value name="INSTALLDIR" type="string"><%= InstallDir %></value>
                                     <value name="commondir" type="string"><%= NewFolder() %></value>
                                 </values>
        Values.Save(IO.Path.Combine(Seeded, "values.xml"))

        ' xvfb-run -a picks a free display for the Windows Forms program, and -s passes -noreset
        ' to the X server.
        Dim Start As New ProcessStartInfo("xvfb-run", "-a -s -noreset mono """ & GetType(PlainHelperThreadSafe).Assembly.Location & """")
        Start.UseShellExecute = False
        Start.RedirectStandardError = True
        ' Pointing Mono's registry at the new folder keeps each run separate, and MONO_IOMAP=all
        ' lets Mono map backslash paths.
        Start.EnvironmentVariables("MONO_REGISTRY_PATH") = Registry
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        Using Program As Process = Process.Start(Start)
            ' The program must exit on its own within 60000 ms and return 0; otherwise its
            ' standard error becomes the failure message.
            Assert.True(Program.WaitForExit(60000), "the program did not end by itself")
            Assert.True(Program.ExitCode = 0, Program.StandardError.ReadToEnd())
        End Using
        Return Registry
    End Function

    Private Shared Function ReadValues(ByVal Registry As String, ByVal Key As String) As Dictionary(Of String, String)
        Dim Values As XDocument = XDocument.Load(IO.Path.Combine(Registry, Key, "values.xml"))
        ' The value names become the dictionary keys, so a name that appears twice makes
        ' ToDictionary throw.
        Return Values.<values>.<value>.ToDictionary(Function(Value) Value.@name, Function(Value) Value.Value)
    End Function

End Class
