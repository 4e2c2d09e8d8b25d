' Runs once as a hidden form on load to prepare folders and registry settings for the PDF key,
' then closes itself. It reads the install and common directories from HKLM, falling back to the
' Wow6432Node view, and grants permissions on them through PlainHelper.SetPermissionsAll. When
' printer.WindowsRunningMode reports 64, it creates the key in both registry views, resets Debug
' and derives a spooler folder under the install directory. In every mode it then copies
' PrintSpoolPath into both views and makes sure that folder exists with permissions set.
Imports Microsoft.Win32

Public Class PrinterSettings

    Private Sub PrinterSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Errors are trapped, so a missing key makes OpenSubKey return Nothing and the GetValue
        ' call throw. The assignment is then skipped and the variable keeps its empty start value,
        ' which the fallbacks below rely on.
        On Error Resume Next
        Me.Visible = False
        Dim mypath As String = ""
        Dim commondir As String = ""


        mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", False).GetValue("INSTALLDIR"), String)
        commondir = CType(Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", False).GetValue("commondir"), String)

        ' A key that exists but lacks the value gives Nothing; it is turned into "" to match the
        ' missing-key case.
        If mypath Is Nothing Then
            mypath = ""
        End If

        If commondir Is Nothing Then
            commondir = ""
        End If

        If mypath = "" Then
            mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", False).GetValue("INSTALLDIR"), String)
        End If

        If commondir = "" Then
            commondir = CType(Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", False).GetValue("commondir"), String)
        End If

        PlainHelper.SetPermissionsAll(mypath)
        PlainHelper.SetPermissionsAll(commondir)

        If printer.WindowsRunningMode = 64 Then
            ' Each level is created before the next one is opened for writing, because OpenSubKey
            ' returns Nothing for a key that does not exist yet.
            Registry.LocalMachine.OpenSubKey("Software", True).CreateSubKey("Selravio")
            Registry.LocalMachine.OpenSubKey("Software\Selravio", True).CreateSubKey("PDF")
            Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", True).SetValue("Debug", "0")

            Registry.LocalMachine.OpenSubKey("Software", True).CreateSubKey("Wow6432Node")
            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node", True).CreateSubKey("Selravio")
            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio", True).CreateSubKey("PDF")
            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", True).SetValue("Debug", "0")

            If mypath <> "" Then
                If IO.Directory.Exists(mypath) Then
                    If Microsoft.VisualBasic.Right(mypath, 1) <> "\" Then
                        mypath = mypath & "\"
                    End If
                    ' For example, an install directory C:\App becomes C:\App\spooler\, which is
                    ' stored with the trailing backslash in both views.
                    mypath = mypath & "spooler"
                    If IO.Directory.Exists(mypath) = False Then
                        IO.Directory.CreateDirectory(mypath)
                    End If
                    If Microsoft.VisualBasic.Right(mypath, 1) <> "\" Then
                        mypath = mypath & "\"
                    End If
                    Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)
                    Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)
                End If
            End If
            mypath = ""
            ' The Wow6432Node value takes priority. Whatever is found there, or else in the native
            ' view, is mirrored to both views so they agree.
            mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", False).GetValue("PrintSpoolPath"), String)
            If mypath Is Nothing Then
                mypath = ""
            End If
            If mypath = "" Then
                mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", False).GetValue("PrintSpoolPath"), String)
            End If

            If mypath <> "" Then
                Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)
                Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)

            End If
        End If

        ' This mirroring is repeated for every mode, and here the spool folder is also created if
        ' needed and given permissions.
        mypath = ""
        mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", False).GetValue("PrintSpoolPath"), String)
        If mypath Is Nothing Then
            mypath = ""
        End If
        If mypath = "" Then
            mypath = CType(Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", False).GetValue("PrintSpoolPath"), String)
        End If

        If mypath <> "" Then
            Registry.LocalMachine.OpenSubKey("Software\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)
            Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\Selravio\PDF", True).SetValue("PrintSpoolPath", mypath)
            If IO.Directory.Exists(mypath) = False Then
                IO.Directory.CreateDirectory(mypath)
            End If
            If IO.Directory.Exists(mypath) Then
                PlainHelper.SetPermissionsAll(mypath)
            End If
        End If
        ' Closing the form right after the work keeps it from ever being shown, since it was
        ' hidden at the start.
        Me.Close()
    End Sub
End Class
