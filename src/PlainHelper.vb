''' <summary>
''' The helpers behind PlainHelperThreadSafe. These throw on failure; the wrappers swallow it.
''' </summary>
Public Class PlainHelper

    Private Shared ReadOnly Randomizer As New Random()

    ''' <summary>
    ''' Gives Everyone full control of the folder, inherited by its subfolders and files.
    ''' </summary>
    Public Shared Sub SetPermissionsAll(ByVal FolderPath As String)
        Dim acl As Security.AccessControl.DirectorySecurity = IO.Directory.GetAccessControl(FolderPath)
        acl.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(
            New Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.WorldSid, Nothing),
            Security.AccessControl.FileSystemRights.FullControl,
            Security.AccessControl.InheritanceFlags.ContainerInherit Or Security.AccessControl.InheritanceFlags.ObjectInherit,
            Security.AccessControl.PropagationFlags.None,
            Security.AccessControl.AccessControlType.Allow))
        IO.Directory.SetAccessControl(FolderPath, acl)
    End Sub

    Public Shared Function GenerateMD5_HEX(ByVal strSource As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(strSource))).Replace("-", "")
        End Using
    End Function

    Public Shared ReadOnly Property IsNumberChar(ByVal ToCheck As Char) As Boolean
        Get
            Return ToCheck >= "0"c AndAlso ToCheck <= "9"c
        End Get
    End Property

    ''' <summary>
    ''' Whether the current user is an administrator; under Mono, root is.
    ''' </summary>
    Public Shared ReadOnly Property IsElevated As Boolean
        Get
            Return New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
        End Get
    End Property

    ''' <summary>
    ''' Writes an entry to the Application event log under AModule, creating that source when it
    ''' is missing.
    ''' </summary>
    Public Shared Sub WriteEventLog(ByVal Value As String, ByVal AModule As String, ByVal EType As EventLogEntryType, ByVal EventID As Integer)
        If Not EventLog.SourceExists(AModule) Then
            EventLog.CreateEventSource(AModule, "Application")
        End If
        EventLog.WriteEntry(AModule, Value, EType, EventID)
    End Sub

    ''' <summary>
    ''' Reads "," or "." as the decimal separator. A text that is no number gives 0 and sets
    ''' Trouble.
    ''' </summary>
    Public Shared Function Str2Double(ByVal InputString As String, ByRef Trouble As Boolean) As Double
        Dim result As Double = 0
        Trouble = Not Double.TryParse(Replace(InputString, ",", "."), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result)
        Return result
    End Function

    ''' <summary>
    ''' Rounds to AfterCommaDigits and writes "." as the decimal separator, for example 1.236 with
    ''' 2 digits gives "1.24".
    ''' </summary>
    Public Shared Function Double2Str(ByVal InputVal As Double, ByVal AfterCommaDigits As Integer) As String
        Return InputVal.ToString("F" & AfterCommaDigits, Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared ReadOnly Property GUIDstr() As String
        Get
            Return Guid.NewGuid().ToString()
        End Get
    End Property

    ''' <summary>
    ''' Hive is a full value path: root, key and value name, for example
    ''' HKEY_LOCAL_MACHINE\Software\Some\Key\ValueName. Force32Bit opens the 32-bit registry view.
    ''' The getter gives "" when the key or value is missing; the setter creates the key and writes
    ''' a string, or a DWORD when ForceAsDword.
    ''' </summary>
    Public Shared Property RegistryRW_STR(ByVal Hive As String, ByVal Force32Bit As Boolean, ByVal ForceAsDword As Boolean) As String
        Get
            Dim KeyPath As String = "", ValueName As String = ""
            Using Key As RegistryKey = OpenRoot(Hive, Force32Bit, KeyPath, ValueName).OpenSubKey(KeyPath, False)
                If Key Is Nothing Then
                    Return ""
                End If
                Return CStr(Key.GetValue(ValueName, ""))
            End Using
        End Get

        Set(ByVal value As String)
            Dim KeyPath As String = "", ValueName As String = ""
            Using Key As RegistryKey = OpenRoot(Hive, Force32Bit, KeyPath, ValueName).CreateSubKey(KeyPath)
                If ForceAsDword Then
                    Key.SetValue(ValueName, CInt(value), RegistryValueKind.DWord)
                Else
                    Key.SetValue(ValueName, value, RegistryValueKind.String)
                End If
            End Using
        End Set
    End Property

    ''' <summary>
    ''' Opens the root that Hive starts with and splits off the key path and the value name.
    ''' </summary>
    Private Shared Function OpenRoot(ByVal Hive As String, ByVal Force32Bit As Boolean, ByRef KeyPath As String, ByRef ValueName As String) As RegistryKey
        Dim First As Integer = InStr(Hive, "\")
        Dim Last As Integer = InStrRev(Hive, "\")
        KeyPath = Mid(Hive, First + 1, Last - First - 1)
        ValueName = Mid(Hive, Last + 1)
        Dim Root As RegistryHive
        Select Case UCase(Left(Hive, First - 1))
            Case "HKEY_LOCAL_MACHINE"
                Root = RegistryHive.LocalMachine
            Case "HKEY_CURRENT_USER"
                Root = RegistryHive.CurrentUser
            Case "HKEY_CLASSES_ROOT"
                Root = RegistryHive.ClassesRoot
            Case "HKEY_USERS"
                Root = RegistryHive.Users
            Case Else
                Throw New ArgumentException("Unknown registry root in " & Hive)
        End Select
        Return RegistryKey.OpenBaseKey(Root, If(Force32Bit, RegistryView.Registry32, RegistryView.Default))
    End Function

    ''' <summary>
    ''' The seconds since midnight, for example 3725 at 01:02:05.
    ''' </summary>
    Public Shared ReadOnly Property SecondsFromMidnight() As Long
        Get
            Dim Time As DateTime = DateTime.Now
            Return Time.Hour * 3600L + Time.Minute * 60 + Time.Second
        End Get
    End Property

    Public Shared ReadOnly Property MinuteOfDay() As Integer
        Get
            Dim Time As DateTime = DateTime.Now
            Return Time.Hour * 60 + Time.Minute
        End Get
    End Property

    Public Shared ReadOnly Property CoreCount() As Integer
        Get
            Return Environment.ProcessorCount
        End Get
    End Property

    ''' <summary>
    ''' A random whole number from 0 to toVal, both included.
    ''' </summary>
    Public Shared ReadOnly Property RandomNumberFromTo(ByVal toVal As Integer) As Integer
        Get
            SyncLock Randomizer
                Return Randomizer.Next(0, toVal + 1)
            End SyncLock
        End Get
    End Property

End Class
