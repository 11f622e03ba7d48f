Imports System.IO
Imports System.Windows.Forms
Imports GalvaRa
Imports Xunit

''' <summary>
''' Serializable is needed because the test below turns an instance into text through Serialize and
''' reads it back; the public field is the content that equality compares.
''' </summary>
<Serializable>
Public Class PersonModel
    Inherits BaseModel
    Public Name As String
End Class

''' <summary>
''' OtherModel has the same shape and field value as PersonModel, so a false Equals against it can
''' come only from the type differing.
''' </summary>
<Serializable>
Public Class OtherModel
    Inherits BaseModel
    Public Name As String
End Class

Public Class CommonTests

    <Fact>
    Public Sub Crc32GivesTheStandardCheckValue()
        ' CBF43926 is the well-known CRC-32 check value for the ASCII digits 1 to 9. An empty
        ' input must give zero rather than throw.
        Assert.Equal(&HCBF43926UI, Checksum.ComputeCRC32Checksum(Text.Encoding.ASCII.GetBytes("123456789")))
        Assert.Equal(0UI, Checksum.ComputeCRC32Checksum(New Byte() {}))
    End Sub

    <Fact>
    Public Sub BaseModelComparesTypeAndContent()
        Dim a As New PersonModel With {.Name = "Ann"}
        Dim b As New PersonModel With {.Name = "Ann"}
        Assert.True(a.Equals(b))
        ' The = and <> operators must agree with Equals, so two separate instances with equal
        ' content count as equal.
        Assert.True(a = b)
        b.Name = "Bob"
        Assert.False(a.Equals(b))
        Assert.True(a <> b)
        Assert.False(a.Equals(New OtherModel With {.Name = "Ann"}))
        Assert.False(a.Equals(Nothing))
        Assert.Equal("Ann", CType(Common.DeserializeFromBase64(a.Serialize()), PersonModel).Name)
    End Sub

    <Fact>
    Public Sub SerializationRoundTripsAndClones()
        Dim original As New List(Of String) From {"one", "two"}
        Assert.Equal(original, CType(Common.Deserialize(Common.Serialize(original)), List(Of String)))
        Assert.Equal(original, CType(Common.DeserializeFromBase64(Common.SerializeToBase64(original)), List(Of String)))
        Dim copy = CType(Common.Clone(original), List(Of String))
        Assert.Equal(original, copy)
        Assert.NotSame(original, copy)
    End Sub

    <Fact>
    Public Sub VersionsCompareAndClean()
        ' The result tells where the second version stands relative to the first: 1.5 against 2.0
        ' is LessThan, and swapping the two gives GreaterThan.
        Assert.Equal(Common.enuVersionCompareResult.LessThan, Common.CompareVersions("2.0", "1.5"))
        Assert.Equal(Common.enuVersionCompareResult.GreaterThan, Common.CompareVersions("1.5", "2.0"))
        Assert.Equal(Common.enuVersionCompareResult.EqualTo, Common.CompareVersions("1.5.0", "1.5.0"))
        ' Versions with a different count of parts are not compared at all, so 1 against 1.0 is
        ' Unknown rather than EqualTo.
        Assert.Equal(Common.enuVersionCompareResult.Unknown, Common.CompareVersions("1", "1.0"))
        Assert.Equal("1.2", Common.CleanVersion("1.2.0.0"))
        Assert.Equal("1.0.3", Common.CleanVersion("01.0.3'"))
        Assert.Equal("0.5", Common.CleanVersion("0.5"))
    End Sub

    <Fact>
    Public Sub StringChecksAndReshaping()
        Assert.True(Common.IsAllAscii("Az ~"))
        Assert.False(Common.IsAllAscii("a" & vbTab))
        Assert.True(Common.IsAllPrintable("Az ~"))
        Assert.False(Common.IsAllPrintable("é"))
        ' The expectations leave a character like é out of this check and count the euro sign in.
        Assert.False(Common.ContainsUnicodeCharacter("é"))
        Assert.True(Common.ContainsUnicodeCharacter("€"))
        ' With True, small joining words after the first stay lower case; without it every word is
        ' capitalised. The rest of each word is lowered, and runs of spaces are kept.
        Assert.Equal("Lord of the Rings", Common.ReturnMixedCase("lord of the rings", True))
        Assert.Equal("Lord Of The Rings", Common.ReturnMixedCase("lORD of the rings"))
        Assert.Equal("Hello", Common.ReturnMixedCase("hELLO"))
        Assert.Equal("Lord  of the Rings", Common.ReturnMixedCase("lord  of the rings", True))
        Assert.Equal("", Common.ReturnMixedCase(""))
        ' Text that was UTF-8 but was read as single-byte characters is turned back, so the
        ' two-character form becomes one é.
        Assert.Equal("é", Common.NormalizeString("Ã©"))
        Assert.Equal("ababab", Common.RepeatString("ab", 3))
        Assert.Equal(60, Common.RepeatString("abcdef", 10).Length)
        Assert.Equal("", Common.RepeatString("ab", 0))
        ' In the default LIKE mode, %, * and an opening bracket are each wrapped in brackets and
        ' quotes are doubled. With the Equal operand only the quotes are doubled.
        Assert.Equal("50[%][*][[]a]''", Common.ReturnSQLSafe("50%*[a]'"))
        Assert.Equal("50%''", Common.ReturnSQLSafe("50%'", Common.enuSQLOperand.Equal))
        ' Colons, slashes, question marks and trailing dots are dropped, and an ampersand becomes
        ' the word and.
        Assert.Equal("ab and c", Common.MakeFolderSafe("a:b/ & c?.."))
        ' Exactly 1024 still shows in bytes. Larger sizes switch unit and are rounded, 1536 bytes
        ' to 2 KB, while 1.5 GB keeps its decimal.
        Assert.Equal("1024 B", Common.FormatByteSize(1024))
        Assert.Equal("2 KB", Common.FormatByteSize(1536))
        Assert.Equal("3 MB", Common.FormatByteSize(3 * 1048576L))
        Assert.Equal("1.5 GB", Common.FormatByteSize(1610612736L))
    End Sub

    <Fact>
    Public Sub RegexMatchesBecomeCsv()
        ' Named groups become the quoted header row and each match becomes a quoted row. Embedded
        ' quotes are doubled, and the value's trailing space is gone.
        Dim sCsv = Common.ConvertRegExToCSV("(?<key>\w+)=(?<value>[^;]*)", " a=1;B=say ""hi"" ")
        Assert.Equal("""key"",""value""" & vbCrLf & """a"",""1""" & vbCrLf & """B"",""say """"hi""""""", sCsv.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
        ' No match gives an empty string, and so does a pattern without named groups even when it
        ' matches.
        Assert.Equal("", Common.ConvertRegExToCSV("(?<key>\d+)", "none"))
        Assert.Equal("", Common.ConvertRegExToCSV("\d+", "a1 b22"))
    End Sub

    <Fact>
    Public Sub AddressesAreValidated()
        Assert.True(Common.IsEmail("john.doe@mail.example.com"))
        Assert.False(Common.IsEmail("a@b"))
        Assert.False(Common.IsEmail("j@example.com"))
        Assert.True(Common.IsHostname("my-host.example"))
        Assert.False(Common.IsHostname("-bad.example"))
        Assert.True(Common.IsIP("192.168.1.254"))
        Assert.False(Common.IsIP("256.1.1.1"))
        ' 172.16 lies inside the private block and 172.32 just outside it; link-local 169.254 is
        ' not counted as private.
        Assert.True(Common.IsPrivateIP("172.16.0.1"))
        Assert.False(Common.IsPrivateIP("172.32.0.1"))
        Assert.False(Common.IsPrivateIP("169.254.1.1"))
        Assert.True(Common.IsPublicIP("8.8.8.8"))
        Assert.False(Common.IsPublicIP("10.0.0.1"))
        Assert.False(Common.IsPublicIP("10.999"))
        Assert.True(Common.CanPing("127.0.0.1"))
        Assert.True(Common.CanPing("\\127.0.0.1"))
        Assert.False(Common.CanPing(Nothing))
    End Sub

    <Fact>
    Public Sub MachineAndProgramFacts()
        Dim entry = Reflection.Assembly.GetEntryAssembly()
        Assert.Equal(Net.Dns.GetHostName(), Common.GetHostname())
        Dim ip = Net.IPAddress.Parse(Common.GetLocalIPv4())
        Assert.Equal(Net.Sockets.AddressFamily.InterNetwork, ip.AddressFamily)
        Assert.False(Net.IPAddress.IsLoopback(ip))
        Assert.Equal(Path.GetDirectoryName(entry.Location), Common.GetAssemblyPath())
        ' GetAssemblyName includes the file extension by default and gives the bare assembly name
        ' with False.
        Assert.Equal(Path.GetFileName(entry.Location), Common.GetAssemblyName())
        Assert.Equal(entry.GetName().Name, Common.GetAssemblyName(False))
        Assert.Equal(entry.GetName().Version, Common.GetAssemblyVersion())
        Assert.Equal(Environment.UserName = "root", Common.IsRunningAsAdmin())
        Assert.True(Common.ProcessIsRunning(Process.GetCurrentProcess().ProcessName))
        Assert.False(Common.ProcessIsRunning("no-such-process-galvara"))
    End Sub

    <Fact>
    Public Sub UniquePathsAreCreated()
        Dim sBase = Path.Combine(Path.GetTempPath(), "galvara-unique-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sBase)
        Try
            Dim sFolder = Common.GetUniquePath(sBase, True)
            Assert.True(Directory.Exists(sFolder))
            Assert.Equal(11, Path.GetFileName(sFolder).Length)
            ' The sub folder does not exist yet, so GetUniquePath must create the missing parent
            ' before it makes the file with the given extension.
            Dim sFile = Common.GetUniquePath(Path.Combine(sBase, "sub"), True, ".txt")
            Assert.True(File.Exists(sFile))
            Assert.EndsWith(".txt", sFile)
            Dim sUnmade = Common.GetUniquePath(sBase, False, ".txt")
            Assert.False(File.Exists(sUnmade) OrElse Directory.Exists(sUnmade))
        Finally
            Directory.Delete(sBase, True)
        End Try
    End Sub

    <Fact>
    Public Sub EnumBecomesDataTable()
        Dim dt = Common.ConvertEnumToDataTable(GetType(DayOfWeek))
        Assert.Equal(7, dt.Rows.Count)
        Assert.Equal("Monday", dt.Rows(1)("Name"))
        Assert.Equal("1", dt.Rows(1)("Value"))
        ' Given names replace member names by position and limit the rows to their count, so two
        ' names give two rows.
        dt = Common.ConvertEnumToDataTable(GetType(DayOfWeek), {"Sun", "Mon"})
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("Mon", dt.Rows(1)("Name"))
        Assert.Equal("1", dt.Rows(1)("Value"))
    End Sub

    <Fact>
    Public Sub HandleKeyLetsOnlyAllowedKeysThrough()
        Dim Suppressed = Function(eKey As Keys, eType As Common.enuHandleKeyType, bControlOps As Boolean)
                             Dim e As New KeyEventArgs(eKey)
                             Common.HandleKey(e, eType, bControlOps)
                             Return e.SuppressKeyPress
                         End Function
        Assert.True(Suppressed(Keys.A, Common.enuHandleKeyType.NumericOnly, True))
        Assert.False(Suppressed(Keys.D5, Common.enuHandleKeyType.NumericOnly, True))
        Assert.False(Suppressed(Keys.NumPad5, Common.enuHandleKeyType.NumericOnly, True))
        Assert.True(Suppressed(Keys.NumPad5, Common.enuHandleKeyType.AlphaOnly, True))
        Assert.True(Suppressed(Keys.D5, Common.enuHandleKeyType.AlphaOnly, True))
        Assert.True(Suppressed(Keys.D1 Or Keys.Shift, Common.enuHandleKeyType.NumericOnly, True))
        Assert.False(Suppressed(Keys.A Or Keys.Shift, Common.enuHandleKeyType.AlphaOnly, True))
        Assert.False(Suppressed(Keys.A, Common.enuHandleKeyType.AlphaNumericOnly, True))
        ' With control operations allowed, Ctrl+C passes even a numeric filter; Backspace passes
        ' even when they are not allowed.
        Assert.False(Suppressed(Keys.C Or Keys.Control, Common.enuHandleKeyType.NumericOnly, True))
        Assert.False(Suppressed(Keys.Back, Common.enuHandleKeyType.AlphaOnly, False))
    End Sub

    <Fact>
    Public Sub BrowserEmulationIsWrittenToTheRegistry()
        Common.SetBrowserEmulation(Common.enuWebBrowserControlEmulation.IE10All)
        ' IE10All is expected as 10001, stored under the running process's exe name in the current
        ' user's feature control key.
        Assert.Equal(10001, Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", Process.GetCurrentProcess().ProcessName & ".exe", Nothing))
    End Sub

    <Fact>
    Public Sub ReleaseComObjectClearsTheReference()
        Dim obj As Object = New Text.StringBuilder
        ' The variable is passed by reference and cleared, even though it holds no COM object.
        Common.ReleaseComObject(obj)
        Assert.Null(obj)
    End Sub

    <Fact>
    Public Sub NetworkConnectionIsSeen()
        Assert.True(Networking.ConnectedToInternet(Nothing))
        Assert.True(Networking.ConnectedToInternet("127.0.0.1"))
    End Sub

End Class
