Imports System.ComponentModel
Imports System.IO
Imports GalvaRa.Networking
Namespace GalvaRa
  ''' <summary>
  ''' Downloads and launches newer versions of the running application. Call CheckForUpdate first:
  ''' it compares the server's version file with AssemblyVersion and saves the installer beside the
  ''' assembly. InstallUpdate can then run that saved installer if it is newer.
  ''' </summary>
  Public Class AutoUpdate
    ''' <summary>
    ''' Both methods use this as the baseline, and an update is taken only when a version is
    ''' strictly greater than it.
    ''' </summary>
    Public Property AssemblyVersion As System.Version = Common.GetAssemblyVersion()

    Public Property BaseApplicationPath As String = "https://www.updates.example/apps"
    Public Property AppSubfolder As String = String.Empty
    Public Property InstallerExe As String = "install.exe"
    Public Property VersionFile As String = "version.txt"

    Public ReadOnly Property FullAppPath As String
      Get
        ' Joins the parts with "/", so subfolder "tool" gives ".../apps/tool". An empty subfolder
        ' leaves a trailing "/", and the installer and version URLs then contain "//".
        Return String.Join("/", {Me.BaseApplicationPath, Me.AppSubfolder})
      End Get
    End Property
    Public ReadOnly Property FullInstallerPathWithInstaller As String
      Get
        Return String.Join("/", {Me.FullAppPath, Me.InstallerExe})
      End Get
    End Property
    Public ReadOnly Property FullVersionFilePathWithFile As String
      Get
        Return String.Join("/", {Me.FullAppPath, Me.VersionFile})
      End Get
    End Property


    Private ReadOnly Property LocalInstallerPath As String
      Get
        ' The downloaded installer is stored in the assembly's folder under the assembly name plus
        ' "_install.exe".
        Return Path.Combine(Common.GetAssemblyPath(), Common.GetAssemblyName(False) & "_install.exe")
      End Get
    End Property
    Private ReadOnly Property LocalRunningInstallerPath As String
      Get
        ' InstallUpdate moves the installer here before starting it, which frees
        ' LocalInstallerPath. The next InstallUpdate call deletes this copy.
        Return Path.Combine(Common.GetAssemblyPath(), Common.GetAssemblyName(False) & "_install_running.exe")
      End Get
    End Property

    Public Sub New(ByVal sAppSubfolder As String, Optional ByVal sBaseInstallerPath As String = "", Optional ByVal sInstallerExe As String = "", Optional ByVal sVersionFile As String = "")

      ' Lowercases the subfolder and strips backslashes from both ends, then whitespace.
      Me.AppSubfolder = sAppSubfolder.ToLower.Trim("\").Trim

      If Not String.IsNullOrWhiteSpace(sBaseInstallerPath) Then
        ' Only trailing backslashes are removed here, and a blank argument keeps the default URL.
        Me.BaseApplicationPath = sBaseInstallerPath.ToLower.TrimEnd("\").Trim
      End If

      If Not String.IsNullOrWhiteSpace(sInstallerExe) Then
        Me.InstallerExe = sInstallerExe.ToLower.Trim
      End If

      If Not String.IsNullOrWhiteSpace(sVersionFile) Then
        Me.VersionFile = sVersionFile.ToLower.Trim
      End If

    End Sub

    Public Function InstallUpdate() As Boolean
      Try
        If File.Exists(LocalInstallerPath) Then
          If File.Exists(LocalRunningInstallerPath) Then FileSys.DeleteFile(LocalRunningInstallerPath, False)

          ' Reads the version from the file's version resource. A missing version skips
          ' installation, and the method returns False.
          Dim sInstallFileVer As String = FileVersionInfo.GetVersionInfo(LocalInstallerPath).FileVersion

          If Not String.IsNullOrWhiteSpace(sInstallFileVer) Then
            ' Malformed version text throws here, and the catch below turns that into False.
            Dim verInstallerVersion As Version = New Version(sInstallFileVer)

            If verInstallerVersion > Me.AssemblyVersion Then
              File.Move(LocalInstallerPath, LocalRunningInstallerPath)

              Process.Start(LocalRunningInstallerPath, "/silent")

              ' True means an installer process was started.
              Return True
            Else
              FileSys.DeleteFile(LocalInstallerPath, False)
            End If
          End If
        End If
      Catch ex As Exception

      End Try
      Return False
    End Function

    Public Async Function CheckForUpdate() As Task(Of Boolean)
      Dim bResult As Boolean = False

      ' When this check fails, the method returns before contacting the server.
      If Not ConnectedToInternet(Nothing) Then Return False

      Try
        Using oWebClient = New Networking.CustomWebClient(3)
          Dim sCurrentVersion As String
          Dim verCurrentServerVersion As System.Version

          'get current version
          oWebClient.TimeoutSeconds = 2

          sCurrentVersion = Await oWebClient.DownloadStringTaskAsync(New Uri(Me.FullVersionFilePathWithFile))

          ' Trimming removes newlines so that both the Version parse and the exact string
          ' comparison below can succeed.
          sCurrentVersion = sCurrentVersion.Trim

          If Not String.IsNullOrWhiteSpace(sCurrentVersion) Then
            verCurrentServerVersion = New Version(sCurrentVersion)

            If verCurrentServerVersion > Me.AssemblyVersion Then
              'there's a newer version
              If File.Exists(LocalInstallerPath) Then
                Try
                  If FileVersionInfo.GetVersionInfo(Me.LocalInstallerPath).FileVersion Is Nothing OrElse sCurrentVersion <> FileVersionInfo.GetVersionInfo(Me.LocalInstallerPath).FileVersion.Trim Then
                    FileSys.DeleteFile(LocalInstallerPath, False)
                  End If
                Catch ex As Exception
                  ' If the version cannot be read, the file is still deleted so that a fresh copy
                  ' is downloaded.
                  FileSys.DeleteFile(LocalInstallerPath, True)
                End Try
              End If

              ' This runs when the installer was never downloaded or was just deleted, and it
              ' allows a much longer timeout than the version check.
              If Not File.Exists(Me.LocalInstallerPath) Then
                '..get it
                oWebClient.TimeoutSeconds = 120
                Await oWebClient.DownloadFileTaskAsync(Me.FullInstallerPathWithInstaller, Me.LocalInstallerPath)
              End If

              ' A failed download throws before this line, so the result stays False.
              bResult = True
            End If
          End If

        End Using

      Catch ex As Exception

      End Try

      Return bResult
    End Function

  End Class

End Namespace
