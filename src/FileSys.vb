Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Threading
Imports System.Diagnostics
Imports System.Text

Namespace GalvaRa
''' <summary>
''' The retry settings below are shared by every caller in the process.
''' </summary>
Public Class FileSys

    ' Relevant constants
    Public Shared miDeleteRetries As Short = 5
    ''' <summary>
    ''' With the defaults, each delete is tried up to 5 times with 100 ms between tries, about 400
    ''' ms of waiting at most.
    ''' </summary>
    Public Shared miDeleteWaitMS As Integer = 100

#Region "FILE PATH TOOLS"
    ''' <summary>
    ''' Returns the path to the specified file
    ''' </summary>
    ''' <param name="sFile">The file to extract the path from</param>
    Public Shared Function GetPath(ByVal sFile As String) As String
        ' sFile must be absolute; a relative path makes New Uri throw. Any file path, folder or
        ' not, loses its last segment: "C:\My Files\a.txt" gives "C:\My Files" and "C:\Data" gives
        ' "C:\". LocalPath is unescaped, with spaces for %20, and keeps the server of a share.
        Dim objUri As New Uri(sFile)

        ' If the path is a file, get the directory part
        If objUri.IsFile Then objUri = New Uri(Path.GetDirectoryName(objUri.LocalPath))

        Return Path.GetFullPath(objUri.LocalPath)
    End Function

    ''' <summary>
    ''' Deletes the directory at the specified path
    ''' </summary>
    ''' <param name="sPath">The path to be deleted</param>
    ''' <param name="bRecursive">Whether to delete files/directories in the path recursively</param>
    Public Shared Sub DeleteDirectory(ByVal sPath As String, Optional ByVal bRecursive As Boolean = False)
        ' A missing path does nothing. Without bRecursive only an empty directory is removed;
        ' anything else throws.
        If Directory.Exists(sPath) Then
            If bRecursive Then
                ' Recursively delete any subdirectories in the path
                For Each sDir As String In Directory.GetDirectories(sPath)
                    DeleteDirectory(sDir, bRecursive)
                Next

                ' Recursively delete any files in the path
                For Each sFile As String In Directory.GetFiles(sPath)
                    ' Errors are not ignored here, so a file that stays locked after its retries
                    ' stops the whole deletion.
                    DeleteFile(sFile)
                Next
            End If

            If Directory.Exists(sPath) Then
                If Directory.GetFiles(sPath).Count = 0 AndAlso _
                    Directory.GetDirectories(sPath).Count = 0 Then
                    ' Delete the directory (with retries)
                    For iRetry As Short = 1 To miDeleteRetries
                        ' The catch filters run in order. A directory that is already gone counts
                        ' as deleted, "not empty" is rethrown at once and other errors are
                        ' retried. On the last try no filter matches, so the error propagates.
                        Try
                            Directory.Delete(sPath)
                        Catch ex As Exception When Not Directory.Exists(sPath)
                        Catch ex As IOException When ex.Message = "The directory is not empty."
                            Throw ex
                        Catch ex As Exception When iRetry < miDeleteRetries
                            Thread.Sleep(miDeleteWaitMS)
                            Continue For
                        End Try
                        Exit For
                    Next
                Else
                    ' The path is still not empty... throw an exception
                    Throw New Exception(String.Format("The path '{0}' for deletion is not empty!", sPath))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the specified file
    ''' </summary>
    ''' <param name="sPath">The path to the file for deletion</param>
    ''' <param name="bIgnoreErrors">Whether to suppress potential errors that may occur during deletion (i.e. file in use, etc)</param>
    Public Shared Sub DeleteFile(ByVal sPath As String, Optional ByVal bIgnoreErrors As Boolean = False)
        ' A missing file does nothing.
        If File.Exists(sPath) Then
            Try
                ' Delete the file (with retries)
                For iRetry As Short = 1 To miDeleteRetries
                    Try
                        ' Clearing the attributes first lets read-only files be deleted.
                        File.SetAttributes(sPath, FileAttributes.Normal)
                        File.Delete(sPath)
                        Exit For
                    Catch ex As Exception When Not File.Exists(sPath)
                        Exit For
                    Catch ex As Exception When iRetry < miDeleteRetries
                        Thread.Sleep(miDeleteWaitMS)
                    End Try
                Next
            Catch ex As Exception When bIgnoreErrors
                ' Dont do anything.. we purposfully ignore errors
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Wraps a value in quotes so it is passed as a single command-line argument
    ''' </summary>
    Private Shared Function QuoteArgument(ByVal sValue As String) As String
        ' Embedded quotes are dropped, not escaped: a"b becomes "ab", and Nothing becomes "".
        Return """" & If(sValue, String.Empty).Replace("""", String.Empty) & """"
    End Function

    ''' <summary>
    ''' Mounts the path to the specified drive letter
    ''' </summary>
    Public Shared Sub MountPath(ByVal sPath As String, _
                                Optional ByVal sDriveLetter As String = "", _
                                Optional ByVal sUsername As String = "", _
                                Optional ByVal sPassword As String = "", _
                                Optional ByVal bPersistent As Boolean = False)
        ' The exit code is not read. This returns once net ends or after 5 seconds, whichever
        ' comes first.
        Using objProcess As New Process
            Dim sbArguments As New StringBuilder

            objProcess.StartInfo.FileName = "net"

            sbArguments.Append("use ")

            ' Append the drive if it was provided
            If Not String.IsNullOrWhiteSpace(sDriveLetter) Then sbArguments.Append(QuoteArgument(sDriveLetter.Trim.TrimEnd(":"c) & ":") & " ")

            sbArguments.Append(QuoteArgument(sPath))

            ' Append the credentials if they were provided
            If Not String.IsNullOrWhiteSpace(sUsername) Then
                sbArguments.Append(String.Format(" /user:{0} {1}", QuoteArgument(sUsername.Trim()), QuoteArgument(sPassword.Trim())))
            End If

            ' Specify that the drive should be mounted after rebooting if the persistent flag is sent
            If bPersistent Then sbArguments.Append(" /persistent:yes")

            objProcess.StartInfo.Arguments = sbArguments.ToString

            objProcess.StartInfo.CreateNoWindow = True
            objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            objProcess.StartInfo.UseShellExecute = True

            objProcess.Start()

            ' Wait for the process to end - max of 5 seconds
            objProcess.WaitForExit(5000)
        End Using
    End Sub

    ''' <summary>
    ''' Un-mounts the path from the specified drive letter
    ''' </summary>
    Public Shared Sub UnmountPath(ByVal sPathOrDrive As String)
        If Not String.IsNullOrWhiteSpace(sPathOrDrive) Then
            sPathOrDrive = sPathOrDrive.Trim
            ' A bare letter such as "Z" is taken as drive "Z:".
            If sPathOrDrive.Length = 1 Then
                sPathOrDrive &= ":"
            End If

            Using objProcess As New Process
                objProcess.StartInfo.FileName = "net"
                objProcess.StartInfo.Arguments = String.Format("use {0} /delete", QuoteArgument(sPathOrDrive))

                objProcess.StartInfo.CreateNoWindow = False
                objProcess.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                objProcess.StartInfo.UseShellExecute = True

                objProcess.Start()

                ' Polls every 250 ms for up to about 10 seconds, then returns without stopping
                ' net.
                While (Not objProcess.HasExited) AndAlso _
                     (Date.Now.Subtract(objProcess.StartTime).TotalSeconds <= 10)
                    Thread.Sleep(250)
                End While
            End Using
        End If
    End Sub
#End Region

End Class
End Namespace
