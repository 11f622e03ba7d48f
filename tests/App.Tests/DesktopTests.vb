Imports System.IO
Imports System.Windows.Forms
Imports GalvaRa
Imports Xunit

Public Class DesktopTests

    ''' <summary>
    ''' Pumps this thread's messages, which runs its WinForms timers, for the given time
    ''' </summary>
    Private Shared Sub PumpFor(ByVal dblSeconds As Double)
        ' Sleeping between DoEvents calls keeps the loop from spinning, while timers still fire on
        ' this thread.
        Dim oWatch = Stopwatch.StartNew()
        While oWatch.Elapsed.TotalSeconds < dblSeconds
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub ClipboardCopiesAreKeptOrCleared()
        Common.RegularClipboardCopy("kept text")
        ' A copy of only whitespace is ignored, leaving the earlier text on the clipboard.
        Common.RegularClipboardCopy("  ")
        Assert.Equal("kept text", Clipboard.GetText())

        Common.SecureClipboardCopy("secret", 1)
        Assert.Equal("secret", Clipboard.GetText())
        ' The secure copy lasts about its one second: it is still there at half a second and
        ' cleared by one and a half.
        PumpFor(0.5)
        Assert.Equal("secret", Clipboard.GetText())
        PumpFor(1)
        Assert.Equal("", Clipboard.GetText())

        Common.SecureClipboardCopy("second secret", 1)
        ' A later regular copy is not wiped when the secure copy's timer fires.
        Common.RegularClipboardCopy("copied since")
        PumpFor(1.5)
        Assert.Equal("copied since", Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub LaunchAsAdminStartsAndWaits()
        Dim sFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "galvara-launch-" & Guid.NewGuid().ToString("N"))).FullName
        Dim sScript = Path.Combine(sFolder, "record.sh")
        Try
            ' The script writes each argument followed by a bar, so an argument holding a space
            ' shows as one.
            File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "sleep 1; printf '%s|' ""$@"" > ""$(dirname ""$0"")/args.txt""" & vbLf)
            Process.Start("chmod", "+x " & sScript).WaitForExit()
            Assert.True(Common.LaunchAsAdmin(sScript, {"one arg", "two"}, True))
            Assert.Equal("one arg|two|", File.ReadAllText(Path.Combine(sFolder, "args.txt")))
            ' A missing file gives False rather than an exception.
            Assert.False(Common.LaunchAsAdmin(Path.Combine(sFolder, "missing.sh")))
        Finally
            Directory.Delete(sFolder, True)
        End Try
    End Sub

End Class
