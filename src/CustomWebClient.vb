Imports System.Net
Imports System.Threading.Tasks
Imports System.Timers
Namespace GalvaRa.Networking
Public Class CustomWebClient
    Inherits WebClient

    Private miTimeoutSeconds As Integer = 3
    Private mbDebug As Boolean = False

    ''' <summary>
    ''' Number of seconds this client will wait before throwing a timeout exception
    ''' </summary>
    ''' <returns></returns>
    Public Property TimeoutSeconds As Integer
        Get
            Return miTimeoutSeconds
        End Get
        Set(value As Integer)
            miTimeoutSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Create a new CustomWebClient object
    ''' </summary>
    ''' <param name="iTimeoutSeconds">Number of seconds this instance will wait before throwing Timeout Exceptions</param>
    Public Sub New(Optional iTimeoutSeconds As Integer = 3)

        miTimeoutSeconds = iTimeoutSeconds

    End Sub

    ''' <summary>
    ''' Inject our timeout value into the HttpWebRequest pipeline used by this client
    ''' </summary>
    ''' <param name="address"></param>
    ''' <returns></returns>
    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest

        Dim objRequest = MyBase.GetWebRequest(address)

        ' this is the only way to prevent an overnight totally hung server request
        objRequest.Timeout = CInt(TimeSpan.FromSeconds(miTimeoutSeconds).TotalMilliseconds)
        ' Timeout bounds the wait for the response and ReadWriteTimeout bounds each stream read or
        ' write; the cast needs an http or https address.
        CType(objRequest, HttpWebRequest).ReadWriteTimeout = CInt(TimeSpan.FromSeconds(miTimeoutSeconds).TotalMilliseconds)

        Return objRequest

    End Function

    ''' <summary>
    ''' For use on metered wifi connections e.g hotspot
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="data"></param>
    ''' <param name="iTimeoutSeconds"></param>
    ''' <returns></returns>
    Public Async Function UploadStringTaskAsyncWithTimeout(address As String, data As String, Optional iTimeoutSeconds As Integer = -1) As Task(Of String)

        ' An empty method makes the other overload call the form without a method, leaving
        ' WebClient's default.
        Return Await UploadStringTaskAsyncWithTimeout(address, "", data, iTimeoutSeconds)

    End Function

    ''' <summary>
    ''' This method will cancel itself if the server cannot complete the request within waiting period
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="method"></param>
    ''' <param name="data"></param>
    ''' <param name="iTimeoutSeconds"></param>
    ''' <returns></returns>
    Public Async Function UploadStringTaskAsyncWithTimeout(address As String, method As String, data As String, Optional iTimeoutSeconds As Integer = -1) As Task(Of String)

        ' -1 means use the instance timeout, so it cannot be passed as an explicit value.
        If iTimeoutSeconds = -1 Then iTimeoutSeconds = miTimeoutSeconds

        Dim sResult As String = String.Empty
        ' The interval is in milliseconds, so 3 seconds gives 3000; this timer ticks on a
        ' thread-pool thread and repeats unless disabled.
        Dim timer = New Timer(TimeSpan.FromSeconds(iTimeoutSeconds).TotalMilliseconds)
        Dim handler As ElapsedEventHandler = Sub(sender As Object, e As ElapsedEventArgs)
                                                 ' Stop and unhook first so a tick cancels at most
                                                 ' once; CancelAsync aborts whatever operation the
                                                 ' client is running, so the awaited call ends with
                                                 ' an exception.
                                                 timer.Enabled = False
                                                 RemoveHandler timer.Elapsed, handler
                                                 CancelAsync()
                                             End Sub

        Try
            AddHandler timer.Elapsed, handler

            ' Armed before the request starts, so connecting counts toward the limit.
            timer.Enabled = True
            If method = String.Empty Then
                sResult = Await UploadStringTaskAsync(address, data)
            Else
                sResult = Await UploadStringTaskAsync(address, method, data)
            End If
        Finally
            ' Always stop the timer so a late tick cannot cancel a later request made on this
            ' client.
            RemoveHandler timer.Elapsed, handler
            timer.Enabled = False
        End Try

        Return sResult

    End Function

    ''' <summary>
    ''' This method will cancel itself if the server cannot complete the request within waiting period
    ''' </summary>
    ''' <param name="address"></param>
    ''' <param name="iTimeoutSeconds"></param>
    ''' <returns></returns>
    Public Async Function DownloadStringTaskAsyncWithTimeout(address As String, Optional iTimeoutSeconds As Integer = -1) As Task(Of String)

        If iTimeoutSeconds = -1 Then iTimeoutSeconds = miTimeoutSeconds

        Dim sResult As String = String.Empty
        Dim timer = New Timer(TimeSpan.FromSeconds(iTimeoutSeconds).TotalMilliseconds)
        Dim handler As ElapsedEventHandler = Sub(sender As Object, e As ElapsedEventArgs)
                                                 timer.Enabled = False
                                                 RemoveHandler timer.Elapsed, handler
                                                 CancelAsync()
                                             End Sub

        Try
            AddHandler timer.Elapsed, handler

            timer.Enabled = True
            sResult = Await DownloadStringTaskAsync(address)
        Finally
            timer.Enabled = False
            RemoveHandler timer.Elapsed, handler
        End Try

        Return sResult

    End Function

End Class
End Namespace
