' Finds an engine directory override and an install folder, each function returning the first
' candidate that exists on disk, without its trailing backslashes, or Nothing. The override comes
' from an environment variable, then a current-user registry value; the install folder comes from
' the uninstall registry entry, then a Program Files path.
Imports Microsoft.Win32

Public NotInheritable Class CutSimLocator
    Private Sub New()
    End Sub

    Public Shared Function GetEngineDirOverride() As String
        ' A failed environment read is swallowed so the registry lookup still runs.
        Try
            Dim engineDir = Environment.GetEnvironmentVariable("CUTSIM_ENGINE_DIR")
            If Not String.IsNullOrEmpty(engineDir) AndAlso IO.Directory.Exists(engineDir) Then
                Return engineDir.TrimEnd("\"c)
            End If
        Catch
        End Try
        Try
            Using devKey = Registry.CurrentUser.OpenSubKey("Software\CIM-Tech\CutSim")
                ' A missing key ends the search with Nothing.
                If devKey Is Nothing Then Return Nothing
                Dim engineDir = TryCast(devKey.GetValue("EngineDir"), String)
                If Not String.IsNullOrEmpty(engineDir) AndAlso IO.Directory.Exists(engineDir) Then
                    Return engineDir.TrimEnd("\"c)
                End If
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    Public Shared Function GetInstallFolder() As String
        ' The 64-bit view is tried first, so its entry wins when both views have one.
        For Each v As RegistryView In New RegistryView() {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using hklm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, v)
                    Using uninst = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall\CutSim")
                        If uninst Is Nothing Then Continue For
                        Dim path = TryCast(uninst.GetValue("InstallLocation"), String)
                        If Not String.IsNullOrEmpty(path) AndAlso IO.Directory.Exists(path) Then
                            Return path.TrimEnd("\"c)
                        End If
                    End Using
                End Using
            Catch
            End Try
        Next
        ' Used only when neither registry view yields an existing InstallLocation.
        Dim fallback = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "CIM-Tech.com, Inc", "Cutsim")
        If IO.Directory.Exists(fallback) Then Return fallback
        Return Nothing
    End Function
End Class
