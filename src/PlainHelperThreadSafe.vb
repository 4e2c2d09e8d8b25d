''' <summary>
''' Wraps PlainHelper and StringModule helpers in shared members that trap errors with On Error
''' Resume Next, so a failing helper gives the return type's default (Nothing, 0 or False) instead
''' of an exception. The event-log writers put the managed thread ID in front of the text, and the
''' filtered variant also the process ID, so entries from parallel threads can be told apart. Logge
''' writes plain-text logs to one file per process and thread, which keeps concurrent threads from
''' appending to the same file. The RegistryRW_STR setter is the only member without an error trap.
''' </summary>
Public Class PlainHelperThreadSafe

    Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String
        On Error Resume Next
        ' Clears any earlier Err state first; if the hash call throws, the error is swallowed and
        ' the function returns Nothing.
        Err.Clear()
        Return PlainHelper.GenerateMD5_HEX(strSource)
    End Function

    Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            On Error Resume Next
            ' If the check throws, the getter falls through to End Get and returns False;
            ' IsElevated below behaves the same way.
            Return PlainHelper.IsNumberChar(ToCheck)
        End Get
    End Property

    Public Shared ReadOnly Property IsElevated As Boolean
        Get
            On Error Resume Next
            Return PlainHelper.IsElevated
        End Get
    End Property

    Public Shared Sub WriteEventLog(ByVal Value As String, Optional ByVal AModule As String = "Selravio", Optional ByVal EType As EventLogEntryType = EventLogEntryType.Information, Optional ByVal EventID As Integer = 0)

        'Threadsave gemacht, heisst, Thread-ID dem Text voranstellen
        On Error Resume Next
        ' The thread ID goes in front of the text, so thread 9 logging "started" writes "9:
        ' started". All other arguments pass through unchanged, and a logging failure is
        ' discarded.
        PlainHelper.WriteEventLog(Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, AModule, EType, EventID)
        Err.Clear()
    End Sub


    Public Shared Sub WriteEventLog4Solar(ByVal Value As String, Optional ByVal EventID As Integer = 0)
        'Threadsave gemacht, heisst, Thread-ID dem Text voranstellen
        On Error Resume Next
        ' Only some entries are written. A non-blank Value is logged when EventID is below 1000
        ' (negative IDs included), when it equals 5011, 5050, 9001 or 9002, or when the
        ' lower-cased text contains the lower-cased phrase tested below. For example, ID 42 with
        ' "start" is written, but ID 2000 with the same text is dropped.
        Dim wrt As Boolean = False
        If Trim(Value) <> "" Then
            If EventID < 1000 Then
                wrt = True
            End If
            If EventID = 5011 Then
                wrt = True
            End If
            If InStr(LCase(Value), LCase("Procsessing took")) > 0 Then
                wrt = True
            End If
            If EventID = 9001 Then
                wrt = True
            End If
            If EventID = 9002 Then
                wrt = True
            End If
            If EventID = 5050 Then
                wrt = True
            End If
            If wrt Then
                ' Process ID and thread ID are put in front, as in "1200:9: start". The entry is
                ' written under a fixed source name and the Information type, whatever the caller
                ' intended.
                PlainHelper.WriteEventLog(Process.GetCurrentProcess.Id & ":" & Threading.Thread.CurrentThread.ManagedThreadId & ": " & Value, "Selravio", EventLogEntryType.Information, EventID)
            End If
        End If
        Err.Clear()
    End Sub

    Public Shared Function Str2Double(ByVal InputString As String, Optional ByRef Trouble As Boolean = False) As Double
        On Error Resume Next
        ' Trouble is ByRef, so the flag set by PlainHelper.Str2Double reaches the caller; if the
        ' call throws, the result is 0.
        Return PlainHelper.Str2Double(InputString, Trouble)
    End Function

    Public Shared Function Double2Str(ByVal InputVal As Double, Optional ByVal AfterCommaDigits As Integer = 2) As String
        On Error Resume Next
        Return PlainHelper.Double2Str(InputVal, AfterCommaDigits)
    End Function

    Public Shared ReadOnly Property GUIDstr() As String
        Get
            On Error Resume Next
            Return PlainHelper.GUIDstr
        End Get
    End Property

    Public Shared Property RegistryRW_STR(ByVal Hive As String, Optional ByVal Force32Bit As Boolean = False, Optional ByVal ForceAsDword As Boolean = False) As String
        Get
            On Error Resume Next
            Return PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword)
        End Get

        Set(ByVal value As String)
            ' The setter has no error trap, unlike the getter, so a failed registry write reaches
            ' the caller as an exception.
            PlainHelper.RegistryRW_STR(Hive, Force32Bit, ForceAsDword) = value
        End Set
    End Property

    Public Shared Function Base64ToHEX(ByVal Base64Number As String) As String
        On Error Resume Next
        ' On failure these Base64 wrappers return Nothing for the string and array results and 0
        ' for the Long.
        Return StringModule.Base64ToHEX(Base64Number)
    End Function

    Public Shared Function Base64ToBA(ByVal Base64Number As String) As Byte()
        On Error Resume Next
        Return StringModule.Base64ToBA(Base64Number)
    End Function

    Public Shared Function Base64ToInteger(ByVal Base64Number As String) As Long
        On Error Resume Next
        Return StringModule.Base64ToInteger(Base64Number)
    End Function

    Public Shared ReadOnly Property SecondsFromMidnight() As Long
        Get
            On Error Resume Next

            Return PlainHelper.SecondsFromMidnight
        End Get
    End Property

    ''' <summary>
    ''' Appends one line to a per-thread text file. LogPath only serves to carry a slave name: a
    ''' value with neither a backslash nor a colon, such as "A3", becomes part of the file name.
    ''' </summary>
    Public Shared Function Logge(ByVal was As String, Optional ByVal LogPath As String = "") As Boolean
        'Diese Funktion muss threadsave implementiert werden
        On Error Resume Next
        Dim CompleteLogPath As String = ""
        Dim bRet As Boolean = True
        Dim slave As String = ""

        If LogPath <> "" Then
            'slave splitten, kann mehreren Slaves gleichzeitig aufgerufen werden
            If InStr(LogPath, "\") = 0 Then
                If InStr(LogPath, ":") = 0 Then
                    slave = LogPath
                    LogPath = ""
                End If
            End If
        End If

        ' Whatever was passed, the directory is set here, so logs always go under c:\log.
        LogPath = "c:\log"
        If LogPath <> "" And Trim(was) <> "" Then
            ' Each line is prefixed with the SecondsFromMidnight value and ": "; a blank text
            ' writes nothing at all.
            was = "" & SecondsFromMidnight & ": " & was
            If Right(LogPath, 1) <> "\" Then
                LogPath = LogPath & "\"
            End If
            If IO.Directory.Exists(LogPath) = False Then
                IO.Directory.CreateDirectory(LogPath)
            End If
            If IO.Directory.Exists(LogPath) Then
                'Voll thread-save gemacht, CurrentThread.ManagedThreadId kann 2x in einem Snapshot landen
                'aber nur mit .getDomainId den eindeutigen Wert, aber dazu muesste ein .net appdomain aufgemacht werden.
                If Right(LogPath, 1) <> "\" Then
                    LogPath = LogPath & "\"
                End If
                If Trim(slave) = "" Then
                    ' The file name joins the process and thread IDs. Process 1200 and thread 7
                    ' give 1200_7.txt, or 1200_7_A3.txt with slave "A3", so threads normally write
                    ' to separate files.
                    CompleteLogPath = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & ".txt"
                Else
                    CompleteLogPath = LogPath & Process.GetCurrentProcess.Id & "_" & Threading.Thread.CurrentThread.ManagedThreadId & "_" & slave & ".txt"
                End If
                ' CRLF is added only if it is missing, so a text that already ends in CRLF gets no
                ' blank line after it.
                If Right(was, 2) <> vbCrLf Then
                    was = was & vbCrLf
                End If
                IO.File.AppendAllText(CompleteLogPath, was)
            End If
        End If
        Err.Clear()
        Return bRet
    End Function

    Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
        Get
            On Error Resume Next
            ' The -1 start value is what the getter returns when the underlying call throws,
            ' because the assignment is then skipped.
            Dim oRet As Integer = -1
            oRet = PlainHelper.RandomNumberFromTo(toVal)
            Return oRet
        End Get
    End Property


    Public Shared ReadOnly Property CoreCount() As Integer
        Get
            On Error Resume Next
            Return PlainHelper.CoreCount
        End Get
    End Property

    Public Shared ReadOnly Property MinuteOfDay() As Integer
        Get
            On Error Resume Next
            Return PlainHelper.MinuteOfDay
        End Get
    End Property


End Class
