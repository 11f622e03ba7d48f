' A stand-in installer for the AutoUpdate tests: it records the arguments it was started with.
Module Program
    Sub Main(ByVal asArgs() As String)
        IO.File.WriteAllText(Reflection.Assembly.GetEntryAssembly().Location & ".args", String.Join(" ", asArgs))
    End Sub
End Module
