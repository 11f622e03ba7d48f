' Gathers shared helper routines for a Windows Forms program: version and string handling, input
' validation, file naming, binary serialization, clipboard copying, elevation, browser launching
' and key filtering. Nearly every member is a Shared function that works only on its arguments.
' The clipboard timer is the state that links SecureClipboardCopy to the Tick handler, which later
' clears the clipboard, and the timer's Tag carries the copied text between them. Several helpers
' build on each other: IsPrivateIP and IsPublicIP on IsIP, IsEmail on CanPing, Clone on Serialize
' and Deserialize, and RelaunchSelfAsAdmin on LaunchAsAdmin.
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Imports Microsoft.VisualBasic.FileIO
Namespace GalvaRa
Public Class Common
    ''' <summary>
    ''' One timer serves the whole process, so a second SecureClipboardCopy replaces the pending
    ''' text and restarts the countdown instead of scheduling another clear. Because it is a Windows
    ''' Forms timer, its Tick runs only while a message loop is pumping.
    ''' </summary>
    Private Shared WithEvents mtmrClearClipboard As New Windows.Forms.Timer
    ''' <summary>
    ''' The four display strings line up by position with the first four members of enuBrowserToUse;
    ''' BuiltInIE has no entry here.
    ''' </summary>
    Public Shared msBrowserToUse As String() = {"Default", "Google Chrome", "Mozilla Firefox", "Internet Explorer"}

    ''' <summary>
    ''' The numbers are the DWORD values SetBrowserEmulation writes to the registry, so changing
    ''' them changes what gets written.
    ''' </summary>
    Public Enum enuWebBrowserControlEmulation As Integer
        IE11All = 11001
        IE11 = 11000
        IE10All = 10001
        IE10 = 10000
        IE9All = 9999
        IE9 = 9000
        IE8All = 8888
        IE8 = 8000
        IE7 = 7000
    End Enum

    ''' <summary>
    ''' The value is named after the running executable, ProcessName plus ".exe", and sits under the
    ''' current user's hive. It needs no elevation and applies only to WebBrowser controls hosted by
    ''' this executable.
    ''' </summary>
    Public Shared Sub SetBrowserEmulation(ByVal eBrowserEmulation As enuWebBrowserControlEmulation)
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", System.Diagnostics.Process.GetCurrentProcess().ProcessName & ".exe", CInt(eBrowserEmulation), Microsoft.Win32.RegistryValueKind.DWord)
    End Sub

#Region "Networking"
    Public Shared Function GetHostname() As String
        Return Dns.GetHostName()
    End Function

    ''' <summary>
    ''' Picks the first IPv4 address of this host that is neither loopback nor in the 169.254
    ''' auto-configuration range. First throws InvalidOperationException when nothing is left, for
    ''' example on a machine with only loopback, so callers must be ready for it.
    ''' </summary>
    Public Shared Function GetLocalIPv4() As String
        Return Dns.GetHostEntry(Dns.GetHostName).AddressList.Where(Function(a As System.Net.IPAddress) (a.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a) AndAlso Not a.ToString.StartsWith("169.254.") AndAlso Not a.IsIPv6LinkLocal AndAlso Not a.IsIPv6Multicast AndAlso Not a.IsIPv6SiteLocal)).First.ToString
    End Function
#End Region

    Public Enum enuVersionCompareResult As Short
        LessThan
        GreaterThan
        EqualTo
        Unknown
    End Enum

    ''' <summary>
    ''' The result describes sVersion2 relative to sVersionToCheckAgainst. With "2.0" and "1.5" the
    ''' reference is larger, so LessThan comes back; with "1.5" and "2.0" the result is GreaterThan.
    ''' A string that System.Version cannot parse, such as "1" with a single part or "abc", lands in
    ''' the empty Catch and yields Unknown.
    ''' </summary>
    Public Shared Function CompareVersions(ByVal sVersionToCheckAgainst As String, ByVal sVersion2 As String) As enuVersionCompareResult
        Dim iResult As enuVersionCompareResult = enuVersionCompareResult.Unknown

        Try
            Dim ver1 As System.Version = New System.Version(sVersionToCheckAgainst)
            Dim ver2 As System.Version = New System.Version(sVersion2)

            If ver1 = ver2 Then
                Return enuVersionCompareResult.EqualTo
            ElseIf ver1 > ver2 Then
                Return enuVersionCompareResult.LessThan
            ElseIf ver1 < ver2 Then
                Return enuVersionCompareResult.GreaterThan
            End If
        Catch ex As Exception

        End Try

        Return iResult
    End Function

    Public Shared Function CleanVersion(ByVal sValue As String) As String
        Dim as_Versions() As String = Split(sValue, ".")

        For i = UBound(as_Versions) To 0 Step -1
            If IsNumeric(as_Versions(i)) = True AndAlso CInt(as_Versions(i)) = 0 Then
                as_Versions(i) = ""
            Else
                Exit For
            End If
        Next

        ' Leading zeros of the first part go, but not its last digit, so "0.5" stays "0.5".
        Return Regex.Replace(String.Join(".", as_Versions).TrimEnd("."), "^0+(?=\d)", "").Replace("'", "")
    End Function

#Region "String Checking"
    ''' <summary>
    ''' Compares characters by code, so only space through tilde pass; tabs, newlines and accented
    ''' letters make it False. An empty string gives True because All has nothing to reject.
    ''' </summary>
    Public Shared Function IsAllAscii(ByVal sValue As String) As Boolean
        Return sValue.All(Function(c) c >= Chr(32) And c <= Chr(126))
    End Function

    ''' <summary>
    ''' Applies the same 32 to 126 range as IsAllAscii, but to the value Asc returns, which for
    ''' characters beyond ASCII depends on the current ANSI code page.
    ''' </summary>
    Public Shared Function IsAllPrintable(ByVal sValue As String) As Boolean
        Return sValue.All(Function(c) Asc(c) >= 32 And Asc(c) <= 126)
    End Function

    ''' <summary>
    ''' Returns True as soon as one character lies beyond Latin-1 (a code above 255). So "café"
    ''' gives False, and any CJK character gives True.
    ''' </summary>
    Public Shared Function ContainsUnicodeCharacter(ByVal sValue As String) As Boolean
        Return sValue.Any(Function(c) AscW(c) > 255)
    End Function
#End Region

    ''' <summary>
    ''' Splits on single spaces, capitalizes each word's first letter and lowercases the rest, then
    ''' drops the leading space the loop adds. The common-word list is compared case-sensitively:
    ''' with the flag set, "THE lord of the rings" becomes "The Lord of the Rings", because "THE" is
    ''' not in the list. Consecutive spaces give empty words, which are kept, so the original
    ''' spacing survives.
    ''' </summary>
    Public Shared Function ReturnMixedCase(ByVal sValue As String, Optional ByVal bIgnoreCommonWords As Boolean = False) As String
        'Common words: http://www.ref.sdu.edu/ESSEARCH/commonwords.asp

        If sValue.Contains(" ") = True Then
            Dim sList As String = String.Empty
            For Each s As String In Split(sValue, " ")
                If bIgnoreCommonWords = True AndAlso New String() {"of", "the", "and", "or"}.Contains(s) = True Then
                    sList &= " " & s.ToLower
                Else
                    sList &= " " & Left(s, 1).ToUpper & Mid(s, 2).ToLower
                End If
            Next
            Return sList.Substring(1)
        Else
            Return Left(sValue, 1).ToUpper & Mid(sValue, 2).ToLower
        End If
    End Function

#Region "SQL"
    Public Enum enuSQLOperand As Short
        [Like]
        Equal
    End Enum

    ''' <summary>
    ''' For LIKE, wildcards are wrapped in brackets so they match literally: "50%" becomes "50[%]".
    ''' "[" must be escaped first, or the brackets added for "%" and "*" would be escaped again.
    ''' Quotes are doubled for both operands.
    ''' </summary>
    Public Shared Function ReturnSQLSafe(ByVal sValue As String, Optional ByVal eOperand As enuSQLOperand = enuSQLOperand.Like) As String
        If eOperand = enuSQLOperand.Like Then
            sValue = sValue.Replace("[", "[[]")
            sValue = sValue.Replace("%", "[%]")
            sValue = sValue.Replace("*", "[*]")
        End If

        sValue = sValue.Replace("'", "''") ' Double all single quotes to stop SQL injection
        Return sValue
    End Function
#End Region

#Region "Regular Expressions"

    ''' <summary>
    ''' Produces CSV with a header row of the pattern's named groups and one row per match, each
    ''' field quoted with embedded quotes doubled. With pattern "(?&lt;k&gt;\w+)=(?&lt;v&gt;\w+)"
    ''' and input "a=1 b=2", the rows are "k","v" then "a","1" then "b","2". Matching runs on the
    ''' trimmed input with a five-second limit, and exceeding it raises RegexMatchTimeoutException.
    ''' </summary>
    Public Shared Function ConvertRegExToCSV(ByVal sPattern As String, ByVal sInput As String) As String
        Dim rxPattern As New Regex(sPattern, RegexOptions.IgnoreCase Or RegexOptions.SingleLine, TimeSpan.FromSeconds(5))
        ' This collection only decides the empty case; the rows are built from a second Matches
        ' call below.
        Dim mcMatches As MatchCollection = rxPattern.Matches(sInput.Trim())
        Dim sbResults As New Text.StringBuilder

        If mcMatches.Count = 0 Then
            Return String.Empty
        End If


        For Each sHeader In rxPattern.GetGroupNames
            ' Numbered groups, including the whole-match group 0, are skipped, so only named
            ' groups become columns. A pattern without any gives an empty string.
            If IsNumeric(sHeader) = False Then
                sbResults.Append("""" & sHeader.Replace("""", """""") & """,")
            End If
        Next

        ' Drops the comma after the last header. When there are no named groups nothing was
        ' appended, hence the length check.
        If sbResults.Length > 0 Then sbResults.Remove(sbResults.Length - 1, 1)
        sbResults.AppendLine()


        For Each objMatch As Match In rxPattern.Matches(sInput.Trim)
            For Each sGroupName As String In rxPattern.GetGroupNames
                If IsNumeric(sGroupName) = False Then
                    sbResults.Append("""" & objMatch.Groups(sGroupName).Value.Replace("""", """""") & """,")
                End If
            Next
            ' Removes the trailing comma from each row the same way; without named groups the row
            ' is empty and only a line break is added.
            If sbResults(sbResults.Length - 1) = ","c Then sbResults.Remove(sbResults.Length - 1, 1)
            sbResults.AppendLine()
        Next

        ' Trim removes the line break after the final row.
        Return sbResults.ToString.Trim
    End Function
#End Region

    ''' <summary>
    ''' Encodes the text as Windows-1252 and decodes those bytes as UTF-8, which repairs UTF-8 text
    ''' that was read as 1252: "Ã©" gives bytes C3 A9 and comes back as "é". Plain ASCII passes
    ''' unchanged. A 1252 byte above 127 that forms no valid UTF-8 sequence turns into the
    ''' replacement character.
    ''' </summary>
    Public Shared Function NormalizeString(ByVal sValue As String) As String
        Dim byteW1252 As Byte() = System.Text.Encoding.GetEncoding(1252).GetBytes(sValue)
        Dim byteUTF8 As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Unicode, byteW1252)
        Return System.Text.Encoding.Unicode.GetString(byteUTF8)
    End Function

    ''' <summary>
    ''' Short values repeated fewer than ten times use plain concatenation, and anything larger goes
    ''' through a StringBuilder sized up front: "ab" three times gives "ababab". A zero or negative
    ''' count returns an empty string, and Math.Max keeps the capacity from going negative.
    ''' </summary>
    Public Shared Function RepeatString(ByVal sValue As String, Optional ByVal iTimes As Int16 = 1) As String
        Dim sReturn As String = String.Empty

        If iTimes < 10 AndAlso sValue.Length < 5 Then
            For x = 1 To iTimes
                sReturn &= sValue
            Next
        Else
            Dim sb As New Text.StringBuilder(sValue.Length * Math.Max(iTimes, 0))
            For x = 1 To iTimes
                sb.Append(sValue)
            Next
            sReturn = sb.ToString
        End If

        Return sReturn
    End Function

#Region "Validation Functions"
    Public Shared Function IsEmail(ByVal sEmail As String, Optional ByVal bValidateDomain As Boolean = False) As Boolean
        Dim REGEX_EMAIL_PATTERN As New Regex("^[\._a-zA-Z0-9-]+([a-zA-Z0-9-]+)@[a-zA-Z0-9-]+(\.[a-zA-Z0-9-]+)*(\.[a-zA-Z]{2,4})$")
        Dim bIsValid As Boolean = REGEX_EMAIL_PATTERN.IsMatch(sEmail.Trim)

        If bIsValid = True AndAlso bValidateDomain = True Then
            Return CanPing("http://www." & sEmail.Substring(sEmail.IndexOf("@") + 1))
        End If

        Return bIsValid
    End Function

    ''' <summary>
    ''' Accepts dot-separated labels of letters, digits and hyphens that neither start nor end with
    ''' a hyphen. Label and total lengths are not checked, and a dotted quad also matches.
    ''' </summary>
    Public Shared Function IsHostname(ByVal sValue As String) As Boolean
        Dim hostname As New Regex("^(([a-zA-Z0-9]|[a-zA-Z0-9][a-zA-Z0-9\-]*[a-zA-Z0-9])\.)*([A-Za-z0-9]|[A-Za-z0-9][A-Za-z0-9\-]*[A-Za-z0-9])$")
        Return hostname.IsMatch(sValue)
    End Function

    Public Shared Function IsIP(ByVal sValue As String) As Boolean
        Dim ip As New Regex("^(([0-9]|[1-9][0-9]|1[0-9]{2}|2[0-4][0-9]|25[0-5])\.){3}([0-9]|[1-9][0-9]|1[0-9]{2}|2[0-4][0-9]|25[0-5])$")
        Return ip.IsMatch(sValue)
    End Function

    ''' <summary>
    ''' The ranges are 10/8, 127/8 loopback, 172.16 to 172.31, and 192.168. The IsIP check keeps
    ''' strings like "10.foo" from matching on their prefix alone.
    ''' </summary>
    Public Shared Function IsPrivateIP(sValue As String) As Boolean
        Dim privateIP As New Regex("^(?:10|127|172\.(?:1[6-9]|2[0-9]|3[01])|192\.168)\..*")
        Return IsIP(sValue) AndAlso privateIP.IsMatch(sValue)
    End Function

    ''' <summary>
    ''' Anything that is not a valid dotted quad is neither private nor public, so both functions
    ''' return False for a hostname.
    ''' </summary>
    Public Shared Function IsPublicIP(sValue As String) As Boolean
        Return IsIP(sValue) AndAlso Not IsPrivateIP(sValue)
    End Function

    ''' <summary>
    ''' A bare name such as "server1" is prefixed with "\\" so that Uri accepts it as a UNC-style
    ''' address; values containing "://" are kept as they are. The timeout is in milliseconds, and
    ''' any failure, including an unparseable address or an unreachable host, yields False.
    ''' </summary>
    Public Shared Function CanPing(ByVal sAddress As String, Optional ByVal iTimeout As Integer = 500) As Boolean
        Dim bGoodToGo As Boolean = False

        Try
            If sAddress.StartsWith("\\") = False AndAlso sAddress.Contains("://") = False Then
                sAddress = "\\" & sAddress
            End If

            bGoodToGo = My.Computer.Network.Ping(New Uri(sAddress), iTimeout)
        Catch ex As Exception

        End Try

        Return bGoodToGo
    End Function

    ''' <summary>
    ''' This and the next two functions read the entry assembly, the executable that started the
    ''' process, not the library holding this class.
    ''' </summary>
    Public Shared Function GetAssemblyPath() As String
        Return Path.GetDirectoryName(Assembly.GetEntryAssembly().Location)
    End Function

    ''' <summary>
    ''' With the extension, the name comes from the file on disk, such as "App.exe". Without it, the
    ''' name comes from the assembly's identity, which can differ from the file name if the file was
    ''' renamed.
    ''' </summary>
    Public Shared Function GetAssemblyName(Optional ByVal bIncludeExtension As Boolean = True) As String
        If bIncludeExtension = True Then
            Return New FileInfo(Assembly.GetEntryAssembly().Location).Name
        Else
            Return Assembly.GetEntryAssembly().GetName().Name
        End If
    End Function

    Public Shared Function GetAssemblyVersion() As Version
        Return Assembly.GetEntryAssembly().GetName().Version
    End Function
#End Region

#Region "File/Directory Functions"
    ''' <summary>
    ''' Removes the characters Windows forbids in file and folder names, and trailing dots. It then
    ''' turns "&amp;" into "and" and drops apostrophes and commas, so "R&amp;D, Inc." becomes "RandD
    ''' Inc".
    ''' </summary>
    Public Shared Function MakeFolderSafe(ByVal sValue As String) As String
        sValue = sValue.Replace("""", "")
        sValue = sValue.Replace("*", "")
        sValue = sValue.Replace("/", "")
        sValue = sValue.Replace(":", "")
        sValue = sValue.Replace("<", "")
        sValue = sValue.Replace(">", "")
        sValue = sValue.Replace("?", "")
        sValue = sValue.Replace("\", "")
        sValue = sValue.Replace("|", "")
        sValue = sValue.TrimEnd(".")

        sValue = sValue.Replace("&", "and")
        sValue = sValue.Replace("'", "")
        sValue = sValue.Replace(",", "")
        Return sValue
    End Function

    Public Shared Function GetUniquePath(ByVal sBasePath As String, ByVal bCreate As Boolean) As String
        Return GetUniquePath(sBasePath, bCreate, String.Empty)
    End Function

    ''' <summary>
    ''' Draws random eleven-character names from GetRandomFileName with the dot removed. It keeps
    ''' drawing until neither a folder of that name nor a file of that name plus the extension
    ''' exists; an empty extension means a folder is wanted. With bCreate set, it creates the
    ''' folder, or else the empty file and its parent folder. The Throw branches cover a name that
    ''' becomes taken between the check and the creation.
    ''' </summary>
    Public Shared Function GetUniquePath(ByVal sBasePath As String, ByVal bCreate As Boolean, ByVal sExtensionWithDot As String) As String
        Dim sRand As String = Path.GetRandomFileName.Replace(".", "")
        Dim bFinished As Boolean = False

        While bFinished = False
            If (Directory.Exists(Path.Combine(sBasePath, sRand)) = False And File.Exists(Path.Combine(sBasePath, sRand & sExtensionWithDot)) = False) Then
                bFinished = True
            Else
                sRand = Path.GetRandomFileName.Replace(".", "")
            End If
        End While

        If bCreate = True Then
            If sExtensionWithDot = String.Empty Then
                If Directory.Exists(Path.Combine(sBasePath, sRand)) = False Then
                    Directory.CreateDirectory(Path.Combine(sBasePath, sRand))
                Else
                    Throw New Exception("Folder already exists, unable to create: " & Path.Combine(sBasePath, sRand))
                End If
            Else
                If Directory.Exists(sBasePath) = False Then
                    Directory.CreateDirectory(sBasePath)
                End If

                If File.Exists(Path.Combine(sBasePath, sRand & sExtensionWithDot)) = False Then
                    ' Dispose closes the handle File.Create opens, so the caller can open the new
                    ' file at once.
                    File.Create(Path.Combine(sBasePath, sRand & sExtensionWithDot)).Dispose()
                Else
                    Throw New Exception("File already exists, unable to create: " & Path.Combine(sBasePath, sRand & sExtensionWithDot))
                End If
            End If
        End If

        Return Path.Combine(sBasePath, sRand & sExtensionWithDot)
    End Function

    ''' <summary>
    ''' Each unit is used only when the value exceeds one of it, so exactly 1024 bytes prints "1024
    ''' B". GB keeps two decimals, while MB and KB keep none: 5,000,000 bytes is about 4.77 MB and
    ''' prints "5 MB". Math.Round rounds halves to even, so 2560 bytes, which is 2.5 KB, prints "2
    ''' KB".
    ''' </summary>
    Public Shared Function FormatByteSize(ByVal iNumBytes As Long) As String
        Dim sResult As String = String.Empty

        If (iNumBytes / 1073741824) > 1 Then ' GB
            sResult = Math.Round(iNumBytes / 1073741824, 2) & " GB"
        ElseIf (iNumBytes / 1048576) > 1 Then ' MB
            sResult = Math.Round(iNumBytes / 1048576, 0) & " MB"
        ElseIf (iNumBytes / 1024) > 1 Then ' KB
            sResult = Math.Round(iNumBytes / 1024, 0) & " KB"
        Else
            sResult = iNumBytes & " B"
        End If

        Return sResult
    End Function
#End Region

#Region "Serialization/Deserialization"
    ''' <summary>
    ''' Copies the bytes into a second MemoryStream, so the result stays readable after the Using
    ''' block disposes the first. The new stream starts at position 0, and the caller must dispose
    ''' it. The object graph must be serializable, or BinaryFormatter throws.
    ''' </summary>
    Public Shared Function Serialize(ByVal objSerial As Object) As System.IO.Stream
        Dim objBitFormatter As New BinaryFormatter()

        Try
            Using objMemStream As New System.IO.MemoryStream()
                objBitFormatter.Serialize(objMemStream, objSerial)
                Return New System.IO.MemoryStream(objMemStream.ToArray)
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            objBitFormatter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Position is reset to 0 first, so the stream must be seekable. A stream returned by
    ''' Serialize, or one already read, can be passed as it is.
    ''' </summary>
    Public Shared Function Deserialize(ByVal objDeserial As System.IO.Stream) As Object
        Dim objBitFormatter As New BinaryFormatter

        Try
            objDeserial.Position = 0
            Return objBitFormatter.Deserialize(objDeserial)
        Catch ex As Exception
            Throw ex
        Finally
            objBitFormatter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Makes a deep copy by a round trip through Serialize and Deserialize; the result has to be
    ''' cast back to the original type.
    ''' </summary>
    Public Shared Function Clone(ByVal objToClone As Object) As Object
        Return Deserialize(Serialize(objToClone))
    End Function

    ''' <summary>
    ''' Uses the same binary format as Serialize, carried as Base64 text. DeserializeFromBase64
    ''' reverses it, and a malformed string throws FormatException from Convert.
    ''' </summary>
    Public Shared Function SerializeToBase64(ByVal objToSerialize As Object) As String
        Dim binaryFormatter = New BinaryFormatter()
        Try
            Using ms As New MemoryStream()
                binaryFormatter.Serialize(ms, objToSerialize)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            binaryFormatter = Nothing
        End Try
    End Function

    Public Shared Function DeserializeFromBase64(ByVal sBase64String As String) As Object
        Dim binaryFormatter = New BinaryFormatter()
        Try
            Using ms As New MemoryStream(Convert.FromBase64String(sBase64String))
                ms.Position = 0
                Return binaryFormatter.Deserialize(ms)
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            binaryFormatter = Nothing
        End Try
    End Function
#End Region

#Region "Clipboard Stuff"
    ''' <summary>
    ''' Clears the clipboard only if it still holds the text SecureClipboardCopy placed there, so
    ''' anything the user copied in the meantime is left alone. Failures are ignored, and the timer
    ''' is switched off in Finally, so each copy clears the clipboard at most once.
    ''' </summary>
    Private Shared Sub mtmrClearClipboard_Tick(sender As Object, e As EventArgs) Handles mtmrClearClipboard.Tick
        Try
            If Windows.Forms.Clipboard.GetText() = mtmrClearClipboard.Tag.ToString Then
                Windows.Forms.Clipboard.SetDataObject("", False, 10, 100)
            End If
        Catch ex As Exception

        Finally
            mtmrClearClipboard.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Puts the text on the clipboard without keeping it after the program exits, retrying up to 30
    ''' times 100 ms apart while another program holds the clipboard. Disabling the timer before
    ''' setting the interval restarts the countdown; the default of 45 seconds gives 45000 ms.
    ''' Whitespace-only text is ignored.
    ''' </summary>
    Public Shared Sub SecureClipboardCopy(ByVal sText As String, Optional ByVal iClearAfterSeconds As Int16 = 45)
        If sText.Trim = String.Empty Then Exit Sub
        Windows.Forms.Clipboard.SetDataObject(sText, False, 30, 100)

        mtmrClearClipboard.Tag = sText
        mtmrClearClipboard.Enabled = False
        mtmrClearClipboard.Interval = iClearAfterSeconds * 1000
        mtmrClearClipboard.Enabled = True
    End Sub

    ''' <summary>
    ''' Unlike SecureClipboardCopy, this keeps the text after the program exits and schedules no
    ''' clear.
    ''' </summary>
    Public Shared Sub RegularClipboardCopy(ByVal sText As String)
        If sText.Trim = String.Empty Then Exit Sub
        Windows.Forms.Clipboard.SetDataObject(sText, True, 30, 100)
    End Sub
#End Region

#Region "Elevation Stuff"
    ''' <summary>
    ''' Checks whether the current Windows identity belongs to the built-in Administrators role; any
    ''' exception gives False.
    ''' </summary>
    Public Shared Function IsRunningAsAdmin() As Boolean
        Dim bIsElevated As Boolean = False

        Try
            Dim identity As System.Security.Principal.WindowsIdentity = System.Security.Principal.WindowsIdentity.GetCurrent()
            Dim principal As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(identity)
            bIsElevated = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
        Catch ex As Exception

        End Try

        Return bIsElevated
    End Function

    ''' <summary>
    ''' Ends the current process only if the elevated copy actually started. If the user declines
    ''' the elevation prompt, LaunchAsAdmin returns False and this process keeps running.
    ''' </summary>
    Public Shared Sub RelaunchSelfAsAdmin(Optional ByVal asArgs() As String = Nothing)
        If Common.LaunchAsAdmin(Process.GetCurrentProcess().MainModule.FileName, asArgs) = True Then
            Process.GetCurrentProcess().Kill()
        End If
    End Sub

    ''' <summary>
    ''' The "runas" verb asks Windows for elevation and needs UseShellExecute. Each argument is
    ''' wrapped in quotes and followed by a space, so the arguments a b and c give "a b" "c" plus a
    ''' trailing space. True means the process started, and with bWaitForExit also that it exited;
    ''' any exception gives False.
    ''' </summary>
    Public Shared Function LaunchAsAdmin(ByVal sFile As String, Optional ByVal asArgs() As String = Nothing, Optional ByVal bWaitForExit As Boolean = False) As Boolean
        Dim oStartInfo As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
        Dim oProcess As System.Diagnostics.Process = Nothing
        Dim bComplete As Boolean = False

        Try
            oStartInfo.UseShellExecute = True
            oStartInfo.WorkingDirectory = New FileInfo(sFile).DirectoryName
            oStartInfo.FileName = sFile

            If asArgs IsNot Nothing Then
                For Each sArg As String In asArgs
                    oStartInfo.Arguments &= """" & sArg & """ "
                Next
            End If

            oStartInfo.Verb = "runas"

            oProcess = System.Diagnostics.Process.Start(oStartInfo)

            If bWaitForExit = True Then
                oProcess.WaitForExit()
            End If

            bComplete = True
        Catch ex As Exception

        Finally
            If oProcess IsNot Nothing Then
                oProcess.Dispose()
                oProcess = Nothing
            End If
        End Try

        Return bComplete
    End Function
#End Region

    ''' <summary>
    ''' Builds a two-column table of names and values for an enum. Values come from GetValues, each
    ''' stored as Int16, so the members must fit that range. Display names pair with values by
    ''' position: for enuSQLOperand the rows are ("Like", 0) and ("Equal", 1). Fewer display names
    ''' than members give fewer rows, and more throw IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function ConvertEnumToDataTable(ByVal objEnum As System.Type, Optional ByVal asDisplayName() As String = Nothing) As DataTable
        Dim asValue() As String = Nothing
        Dim aoValue() As Int16 = {}
        Dim oDataTable As New DataTable
        Dim iValueCount As Int16 = -1

        For Each i As Object In System.Enum.GetValues(objEnum)
            ' Grows the array by one slot per value, so it ends with exactly as many entries as
            ' the enum has values.
            ReDim Preserve aoValue(aoValue.Count()) ' Resize array
            aoValue(aoValue.Count() - 1) = i
        Next

        If asDisplayName Is Nothing Then
            asValue = [Enum].GetNames(objEnum)
            iValueCount = asValue.Count
        Else
            asValue = asDisplayName
            iValueCount = asDisplayName.Count
        End If

        oDataTable.Columns.Add("Name")
        oDataTable.Columns.Add("Value")
        For j As Int16 = 0 To iValueCount - 1
            oDataTable.Rows.Add(New Object() {asValue(j), aoValue(j)})
        Next

        Return oDataTable
    End Function

    Public Enum enuBrowserToUse As Short
        DefaultBrowser
        GoogleChrome
        MozillaFirefox
        InternetExplorer
        BuiltInIE
    End Enum

    ''' <summary>
    ''' DefaultBrowser, and any member without its own case including BuiltInIE, goes to
    ''' Process.Start with the address alone, which hands it to the shell's default handler. Chrome
    ''' and Firefox are looked for at fixed install paths, 32-bit Program Files first, and a message
    ''' box appears instead of a launch when none is found. Internet Explorer is started without any
    ''' check.
    ''' </summary>
    Public Shared Sub LaunchWebsite(ByVal eBrowserToUse As enuBrowserToUse, ByVal sWebsite As String)
        ' Keeps the part after the last backslash, so "DOMAIN\name" yields "name", and a name
        ' without a backslash is kept whole. It is used only for the per-user Firefox path.
        Dim sLocalUser As String = My.User.Name.Substring(My.User.Name.LastIndexOf("\") + 1)

        Select Case eBrowserToUse
            Case enuBrowserToUse.DefaultBrowser ' Open in whatever is considered the default browser on Windows
                Process.Start(sWebsite)
            Case enuBrowserToUse.GoogleChrome
                If File.Exists("C:\Program Files (x86)\Google\Chrome\Application\chrome.exe") = True Then
                    Process.Start("C:\Program Files (x86)\Google\Chrome\Application\chrome.exe", sWebsite)
                ElseIf File.Exists("C:\Program Files\Google\Chrome\Application\chrome.exe") = True Then
                    Process.Start("C:\Program Files\Google\Chrome\Application\chrome.exe", sWebsite)
                Else
                    MessageBox.Show("Chrome browser location could not be found!", "Browser Not Found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Case enuBrowserToUse.MozillaFirefox
                If File.Exists("C:\Program Files (x86)\Mozilla Firefox\firefox.exe") = True Then
                    Process.Start("C:\Program Files (x86)\Mozilla Firefox\firefox.exe", sWebsite)
                ElseIf File.Exists("C:\Program Files\Mozilla Firefox\firefox.exe") = True Then
                    Process.Start("C:\Program Files\Mozilla Firefox\firefox.exe", sWebsite)
                ElseIf File.Exists("C:\Users\" & sLocalUser & "\AppData\Local\Mozilla Firefox\firefox.exe") = True Then
                    Process.Start("C:\Users\" & sLocalUser & "\AppData\Local\Mozilla Firefox\firefox.exe", sWebsite)
                Else
                    MessageBox.Show("Firefox browser location could not be found!", "Browser Not Found", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End If
            Case enuBrowserToUse.InternetExplorer
                Process.Start("C:\Program Files\Internet Explorer\iexplore.exe", sWebsite)
            Case Else
                Process.Start(sWebsite)
        End Select
    End Sub

    ' Use this function to properly release ComObject
    Public Shared Sub ReleaseComObject(ByRef obj As Object)
        ' Clears the caller's variable through ByRef even when the release fails, for example on
        ' an object that is not a COM object.
        Try
            Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch ex As Exception

        Finally
            obj = Nothing
        End Try
    End Sub

    Public Shared Function ProcessIsRunning(ByVal sProcessName As String) As Boolean
        ' Expects the name without ".exe", because GetProcessesByName matches against ProcessName.
        Return Process.GetProcessesByName(sProcessName).Count() > 0
    End Function

    Public Enum enuHandleKeyType
        NumericOnly
        AlphaOnly
        AlphaNumericOnly
    End Enum

    ''' <summary>
    ''' Works on KeyDown arguments: setting SuppressKeyPress stops the character from reaching the
    ''' control. Ctrl with C, X, V or A passes when bAllowedControlOperations is set. Other Ctrl
    ''' combinations are judged like plain keys, so Ctrl+B passes in AlphaOnly but not in
    ''' NumericOnly. Editing and navigation keys always pass.
    ''' </summary>
    Public Shared Sub HandleKey(ByRef e As KeyEventArgs, ByVal eHandleType As enuHandleKeyType, Optional bAllowedControlOperations As Boolean = True)
        Dim sAllowedChars As String = String.Empty
        Dim sAllowedControlCodes As String = "CXVA" ' Copy, Cut, Paste, Select All
        Dim oAllowedKeys As Keys() = {Keys.Back, Keys.Delete, Keys.Left, Keys.Right, Keys.Home, Keys.End, Keys.Enter, Keys.ControlKey}

        If eHandleType = enuHandleKeyType.NumericOnly OrElse eHandleType = enuHandleKeyType.AlphaNumericOnly Then
            sAllowedChars &= "0123456789"
            ' Keypad digits have key codes outside "0" to "9", so they are allowed through the key
            ' list rather than the character list.
            oAllowedKeys = oAllowedKeys.Concat({Keys.NumPad0, Keys.NumPad1, Keys.NumPad2, Keys.NumPad3, Keys.NumPad4, Keys.NumPad5, Keys.NumPad6, Keys.NumPad7, Keys.NumPad8, Keys.NumPad9}).ToArray
        End If

        ' Letter keys have the codes of the capitals whatever the case typed; the codes of the
        ' small letters are those of keypad and function keys.
        If eHandleType = enuHandleKeyType.AlphaOnly OrElse eHandleType = enuHandleKeyType.AlphaNumericOnly Then
            sAllowedChars &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        End If

        If e.Control = True AndAlso bAllowedControlOperations = True AndAlso (sAllowedControlCodes.Contains(Chr(e.KeyCode)) OrElse e.KeyCode = Keys.ControlKey) Then
            ' Do nothing
        ElseIf (sAllowedChars.Contains(Chr(e.KeyCode)) = True AndAlso Not (e.Shift AndAlso Char.IsDigit(Chr(e.KeyCode)))) OrElse Array.IndexOf(oAllowedKeys, e.KeyCode) <> -1 Then
            ' Allowed character or key; Shift turns a digit key into a symbol such as "!"
        Else
            e.SuppressKeyPress = True
        End If
    End Sub
End Class
End Namespace
