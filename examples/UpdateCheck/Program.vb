Imports GalvaRa

''' <summary>
''' What a program does at its start to keep itself up to date: UpdateCheck baseUrl subfolder
''' </summary>
Module Program
    Sub Main(ByVal asArgs() As String)
        If asArgs.Length <> 2 Then
            Console.WriteLine("Usage: UpdateCheck <baseUrl> <subfolder>")
            Return
        End If

        Dim oUpdate As New AutoUpdate(asArgs(1), asArgs(0))

        ' An installer that an earlier check downloaded is started, and this program ends
        If oUpdate.InstallUpdate() Then
            Console.WriteLine("Started the installer of an update; ending.")
            Return
        End If

        Console.WriteLine("Version {0}; checking {1}", oUpdate.AssemblyVersion, oUpdate.FullVersionFilePathWithFile)
        If oUpdate.CheckForUpdate().Result Then
            Console.WriteLine("An update was downloaded; it installs at the next start.")
        Else
            Console.WriteLine("No update was downloaded.")
        End If
    End Sub
End Module
