''' <summary>
''' Registers and unregisters COM servers and type libraries, either machine-wide or per user.
''' Per-user mode sets OAPERUSERTLIBREG and overrides HKEY_CLASSES_ROOT for the whole process with a
''' key under HKEY_CURRENT_USER, so registry writes made by the loaded code land there. Calling
''' MapHKCLasses2HKCU with "null" removes the override, and the registering methods do this before
''' they return. RegisterServer loads a DLL and calls its self-registration export, RegisterTLib
''' loads a type library and registers or unregisters it, and QuickInvoke calls a parameterless
''' export by name.
''' </summary>
Public Class RegCOMServer
    ''' <summary>
    ''' Predefined key handles and access masks, in the values the Win32 registry functions expect.
    ''' </summary>
    Private Const HKEY_CLASSES_ROOT As Int32 = &H80000000
    Private Const HKEY_CURRENT_USER As Int32 = &H80000001
    Private Const HKEY_LOCAL_MACHINE As Int32 = &H80000002
    Private Const KEY_QUERY_VALUE As Int32 = &H1
    Private Const KEY_READ As Int32 = &H19
    Private Const KEY_ALL_ACCESS As Int32 = &H3F
    Private Const ERROR_SUCCESS As Int16 = 0

    ''' <summary>
    ''' Redirects a predefined key for the calling process; passing 0 as the new key restores the
    ''' default mapping.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("advapi32.dll", SetLastError:=True)> _
    Private Shared Function RegOverridePredefKey(ByVal hkey As Integer, ByVal hnewKey As Integer) As Integer
    End Function
    <System.Runtime.InteropServices.DllImport("oleaut32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, PreserveSig:=False)> _
    Private Shared Function LoadTypeLibEx(ByVal strTypeLibName As String, ByVal regKindValue As RegKind, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)> ByRef typeLib As Object) As Integer
    End Function
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, _
            ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Unicode Function LoadTypeLib Lib "oleaut32.dll" (ByVal szFile As String, ByRef ppTypeLib As System.Runtime.InteropServices.ComTypes.ITypeLib) As Int32
    Private Declare Unicode Function RegisterTypeLib Lib "oleaut32.dll" (ByVal ptlib As System.Runtime.InteropServices.ComTypes.ITypeLib2, ByVal szFullPath As String, ByVal szHelpDir As String) As Int32
    Private Declare Unicode Function UnRegisterTypeLib Lib "oleaut32.dll" (ByRef LibID As Guid, ByVal nVerMajor As Int16, ByVal nVerMinor As Int16, ByVal lCID As Integer, ByVal tSysKind As System.Runtime.InteropServices.ComTypes.SYSKIND) As Int32
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hLibModule As IntPtr) As Integer
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    ''' <summary>
    ''' Used only to call a parameterless native function pointer with zeroed arguments, as in
    ''' RegisterServer.
    ''' </summary>
    Private Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As Integer, ByVal Msg As UInteger, ByVal wParam As UIntPtr, ByVal lParam As IntPtr) As Integer


    ''' <summary>
    ''' Signatures for exports that take no arguments and return an Integer status. QuickInvoke
    ''' invokes them with an empty argument array.
    ''' </summary>
    Private Delegate Function OaEnablePerUserTLibRegistration() As Integer
    Private Delegate Function DllSelfRegister() As Integer

    Private Enum RegKind
        RegKind_Default = 0
        RegKind_Register = 1
        RegKind_None = 2
    End Enum

    ''' <summary>
    ''' Returns True only when RegOverridePredefKey reports success. An empty HKCUSubKey falls back
    ''' to Software\Classes, and "null" in any letter case removes the HKEY_CLASSES_ROOT override
    ''' instead of setting one. The override applies to the whole process until it is removed.
    ''' </summary>
    Public Function MapHKCLasses2HKCU(Optional ByVal HKCUSubKey As String = "Software\Classes") As Boolean
        On Error Resume Next
        Dim myHandle As Integer = 0
        Dim bRet As Boolean
        Dim myRet As Integer = 0
        bRet = False

        If HKCUSubKey = "" Then
            HKCUSubKey = "Software\Classes"
        End If
        If LCase(HKCUSubKey) = "null" Then
            myRet = RegOverridePredefKey(HKEY_CLASSES_ROOT, 0)
            RegCloseKey(myHandle)
            If myRet = ERROR_SUCCESS Then
                bRet = True
            End If
        Else
            ' OAPERUSERTLIBREG is set to "1" for this process before the mapping is made.
            setOAPERUSERTLIBREG(False)
            ' Write access is needed because this key receives every write aimed at
            ' HKEY_CLASSES_ROOT.
            myRet = RegOpenKeyEx(HKEY_CURRENT_USER, HKCUSubKey, 0, KEY_ALL_ACCESS, myHandle)
            If myHandle <> 0 And myRet = ERROR_SUCCESS Then
                myRet = RegOverridePredefKey(HKEY_CLASSES_ROOT, myHandle)
                ' The handle is closed right after the override is set; the mapping stays in
                ' effect until the "null" call.
                RegCloseKey(myHandle)
                If myRet = ERROR_SUCCESS Then
                    bRet = True
                End If
            End If
        End If
        Err.Clear()
        Return bRet
    End Function

    ''' <summary>
    ''' Sets OAPERUSERTLIBREG to "1" at process scope unless it already reads "1" or ForceIT is set,
    ''' and also at user scope when ForAllProcesses is set. It returns True when the process value
    ''' reads back as "1". For example, an unset variable gives Nothing, which compares unequal to
    ''' "1", so the value is written and then checked.
    ''' </summary>
    Private Function setOAPERUSERTLIBREG(Optional ByVal ForAllProcesses As Boolean = False, Optional ByVal ForceIT As Boolean = False) As Boolean
        'provides perUser registration
 
        Dim v As String = ""
        Dim bRet As Boolean = False

        v = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
        If v <> "1" Or ForceIT = True Then
            Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.Process)
            If ForAllProcesses = True Then
                Environment.SetEnvironmentVariable("OAPERUSERTLIBREG", "1", EnvironmentVariableTarget.User)
            End If
            v = ""
            v = Environment.GetEnvironmentVariable("OAPERUSERTLIBREG")
            If v = "1" Then
                bRet = True
            End If
        Else
            bRet = True
        End If
        Return bRet
    End Function

    ''' <summary>
    ''' In register mode the library is loaded with LoadTypeLib and passed to RegisterTypeLib; in
    ''' unregister mode its identity is read from its attributes instead. A missing file or any
    ''' HRESULT other than 0 gives False.
    ''' </summary>
    Private Function RegisterTLib(ByVal strFile As String, ByVal bRegister As Boolean) As Boolean
        Dim pLibAttr As IntPtr
        Dim tLibAttr As System.Runtime.InteropServices.ComTypes.TYPELIBATTR
        Dim hr As Integer
        Dim pTypeLib As System.Runtime.InteropServices.ComTypes.ITypeLib2 = Nothing
        Dim bRet As Boolean
        On Error Resume Next
        Call setOAPERUSERTLIBREG(False)
        ' The override made here is removed again before each return.
        MapHKCLasses2HKCU()

        If My.Computer.FileSystem.FileExists(strFile) = False Then
            Call MapHKCLasses2HKCU("null")
            Return (False)
        Else
            hr = LoadTypeLib(strFile, pTypeLib)

            If hr = 0 Then
                If bRegister Then
                    hr = RegisterTypeLib(pTypeLib, strFile, Nothing)
                    If hr = 0 Then
                        bRet = True
                    Else
                        bRet = False
                    End If
                Else
                    ' GetLibAttr returns a pointer owned by the type library. The structure is
                    ' copied with PtrToStructure first, because ReleaseTLibAttr frees that memory.
                    pTypeLib.GetLibAttr(pLibAttr)
                    tLibAttr = System.Runtime.InteropServices.Marshal.PtrToStructure(pLibAttr, GetType(System.Runtime.InteropServices.ComTypes.TYPELIBATTR))
                    ' The GUID, major and minor version, locale and SYSKIND together select the
                    ' registration entry to remove.
                    hr = UnRegisterTypeLib(tLibAttr.guid, tLibAttr.wMajorVerNum, tLibAttr.wMinorVerNum, tLibAttr.lcid, tLibAttr.syskind)
                    tLibAttr = Nothing
                    pTypeLib.ReleaseTLibAttr(pLibAttr)
                    If hr = 0 Then
                        bRet = True
                    Else
                        bRet = False
                    End If
                End If
            Else
                Call MapHKCLasses2HKCU("null")
                Return (False)
            End If
        End If
        Call MapHKCLasses2HKCU("null")
        Return bRet
    End Function

    ''' <summary>
    ''' Returns True only when the export returns 0. If the DLL or the export cannot be found,
    ''' QuickInvoke gives Nothing, which is not equal to 0.
    ''' </summary>
    Public Function OaEnablePerUserRegistration() As Boolean
        'all HKCR calls are redirected to HKEY_CURRENT_USER\Software\Classes.
        On Error Resume Next
        Return Object.Equals(QuickInvoke("oleaut32.dll", "OaEnablePerUserTLibRegistration", GetType(OaEnablePerUserTLibRegistration)), 0)
    End Function

    ''' <summary>
    ''' Loads FileName, looks up MethodName, wraps the address in a delegate of DelegateFunctionType
    ''' and invokes it with no arguments, so that delegate type must take no parameters. The library
    ''' is freed after the call. Nothing is returned when loading, lookup or invocation fails.
    ''' </summary>
    Private Function QuickInvoke(ByVal FileName As String, ByVal MethodName As String, ByVal DelegateFunctionType As Type) As Object
        On Error Resume Next
        Dim hProc As IntPtr = IntPtr.Zero
        Dim hlib As IntPtr = IntPtr.Zero
        Dim fnc As [Delegate]
        Dim value As Object = Nothing

        hlib = LoadLibrary(FileName)
        If hlib<>IntPtr.Zero Then
            hProc = GetProcAddress(hlib, MethodName)
            If hProc<>IntPtr.Zero Then
                fnc = System.Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(hProc, DelegateFunctionType)
                value = fnc.DynamicInvoke(New Object() {})
            End If
            FreeLibrary(hlib)
        End If

        Return value
    End Function

    'for regsvr32 purposes
    Public Function RegisterServer(ByRef DllServerPath As String, ByRef bRegister As Boolean, Optional ByVal RegisterGlobally As Boolean = True) As Boolean
        Dim hLib As IntPtr
        Dim DllProcAddr As IntPtr
        Dim Res As Boolean
        Dim MapPerformed As Boolean = False
        ' With RegisterGlobally False, HKEY_CLASSES_ROOT is first mapped to
        ' HKEY_CURRENT_USER\Software\Classes so the DLL's registration writes land per user.
        ' MapPerformed records that this mapping must be undone. DllServerPath and bRegister are
        ' ByRef but are never changed.
        If RegisterGlobally = False Then
            Call MapHKCLasses2HKCU()
            MapPerformed = True
        End If
        Try
            ' bRegister selects DllRegisterServer or DllUnregisterServer. The check below tests
            ' hLib first, so a failed load gives False.
            hLib = LoadLibrary(DllServerPath)
            If bRegister Then
                DllProcAddr = GetProcAddress(hLib, "DllRegisterServer")
            Else
                DllProcAddr = GetProcAddress(hLib, "DllUnregisterServer")
            End If

            ' The export is called through CallWindowProc with zeroed arguments, and only a return
            ' of 0 (S_OK) counts as success. A failed load or lookup, or any other value, yields
            ' False.
            If hLib <> IntPtr.Zero AndAlso DllProcAddr <> IntPtr.Zero AndAlso CallWindowProc(DllProcAddr, 0, 0, UIntPtr.Zero, IntPtr.Zero) = 0 Then
                Res = True
            Else
                Res = False
            End If

        Catch ex As Exception
            ' An exception leaves Res False. The mapping is removed here and the flag is cleared,
            ' so Finally does not remove it a second time.
            If MapPerformed = True Then
                MapPerformed = False
                Call MapHKCLasses2HKCU("null")
            End If
        Finally
            Try
                ' The DLL is freed and the mapping undone on every path. The inner Try keeps a
                ' failure in FreeLibrary from skipping the unmapping.
                If hLib <> IntPtr.Zero Then
                    Call FreeLibrary(hLib)
                End If
                If MapPerformed = True Then
                    MapPerformed = False
                    Call MapHKCLasses2HKCU("null")
                End If
            Catch ex2 As Exception
                If MapPerformed = True Then
                    MapPerformed = False
                    Call MapHKCLasses2HKCU("null")
                End If
            End Try
        End Try
        ' A final check before returning; the flag makes sure each mapping is removed exactly
        ' once.
        If MapPerformed Then
            MapPerformed = False
            Call MapHKCLasses2HKCU("null")
        End If

        Return Res
    End Function

End Class
