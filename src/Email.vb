Imports System.Net.Mail
Imports System.Threading
Imports System.Timers

Namespace GalvaRa

    ''' <summary>
    ''' Instance members build and send one message directly, retrying on the calling thread. The
    ''' shared StaticSend methods build a message and pass it to a single process-wide batch queue
    ''' instead.
    ''' </summary>
    Public Class Email

#Region "Declarations"
        '--------------------------------------------------------------------------------
        ' Declarations
        '--------------------------------------------------------------------------------

        Private mobjSmtpClient As SmtpClient = Nothing
        Private msSenderName As String = String.Empty
        Private msSenderAddress As String = "Sample Company <noreply@company.example>"
        Private mlstRecipients As New List(Of String)
        Private mlstCCRecipients As New List(Of String)
        Private mlstBCCRecipients As New List(Of String)
        Private msSubject As String = String.Empty
        Private msBody As String = String.Empty
        Private mbHTMLBody As Boolean = False
        Private mlstAttachments As New List(Of Attachment)
        Private mlstResources As New List(Of LinkedResource)

        Private mePriority As MailPriority = MailPriority.Normal

        Private msEmailServer As String = "10.5.1.4"
        Private miEmailServerPort As UInt16 = 25
        Private msEmailServerUsername As String = String.Empty
        Private msEmailServerPassword As String = String.Empty
        Private mbteRetryCount As Byte = 30

        ''' <summary>
        ''' One client is shared by every static send and by the batch. It is replaced whenever the
        ''' static server or port no longer matches it, or when Gmail is forced.
        ''' </summary>
        Private Shared mobjStaticSmtpClient As SmtpClient = Nothing
        Public Shared msStaticDefaultRecipient As String = "admin@company.example"
        Public Shared msStaticSenderAddress As String = "Sample Company <noreply@company.example>"
        Public Shared msStaticEmailServer As String = "10.5.1.4"
        Public Shared miStaticEmailServerPort As UInt16 = 25
        Public Shared msStaticEmailServerUsername As String = String.Empty
        Public Shared msStaticEmailServerPassword As String = String.Empty
        Public Shared mbteStaticRetryCount As Byte = 30

        ' Variables used for the batch emails
        Public Shared mbStaticRunningBatch As Boolean = False
        ''' <summary>
        ''' Messages stay in this queue until sent successfully. The head is always sent first, so a
        ''' message that keeps failing holds back everything queued behind it.
        ''' </summary>
        Public Shared mlstStaticEmailBatch As New List(Of MailMessage)
        ''' <summary>
        ''' Armed only after a batch gives up, to restart sending 15 seconds later on a timer
        ''' thread.
        ''' </summary>
        Private Shared mtmrRestartBatch As New System.Timers.Timer
        ''' <summary>
        ''' Guards the queue and the running flag, which callers and the restart timer share.
        ''' </summary>
        Private Shared ReadOnly mobjBatchLock As New Object
#End Region

#Region "Properties"
        '--------------------------------------------------------------------------------
        ' Properties
        '--------------------------------------------------------------------------------

        ''' <summary>
        ''' The sending name for the email
        ''' </summary>
        Public Property SenderName() As String
            Get
                Return msSenderName
            End Get
            Set(ByVal value As String)
                msSenderName = value
            End Set
        End Property

        ''' <summary>
        ''' The sending email address for the email
        ''' </summary>
        Public Property SenderAddress() As String
            Get
                Return msSenderAddress
            End Get
            Set(ByVal value As String)
                msSenderAddress = value
            End Set
        End Property

        ''' <summary>
        ''' The subject for the email
        ''' </summary>
        Public Property Subject() As String
            Get
                Return msSubject
            End Get
            Set(ByVal value As String)
                msSubject = value
            End Set
        End Property

        ''' <summary>
        ''' The body of the email (sets HTMLBody based on whether the passed value appears to be an HTML string)
        ''' </summary>
        Public Property Body() As String
            Get
                Return msBody
            End Get
            Set(ByVal value As String)
                ' Assigning Body recomputes HTMLBody, so set HTMLBody after Body to override the
                ' guess. AndAlso binds tighter than OrElse, so the test is ("<" and ">") or "<br".
                ' For example "Total < 5 and > 2" counts as HTML, while "a < b" does not. A
                ' Nothing value throws.
                msBody = value

                ' Automatically set whether the body is HTML based on the content of the value
                mbHTMLBody = value.Contains("<") AndAlso (value.Contains("/>") OrElse value.Contains(">")) OrElse
                             value.ToLower.Contains("<br")
            End Set
        End Property

        ''' <summary>
        ''' Whether the email body is HTML or not
        ''' </summary>
        Public Property HTMLBody() As Boolean
            Get
                Return mbHTMLBody
            End Get
            Set(ByVal value As Boolean)
                mbHTMLBody = value
            End Set
        End Property

        ''' <summary>
        ''' Returns a string listing of all the recipients
        ''' </summary>
        Public Property Recipients() As String
            Get
                ' Joins the entries with ";", e.g. the list a@x, b@x gives "a@x;b@x". An empty
                ' list gives an empty string.
                If mlstRecipients.Count = 0 Then Return String.Empty

                Dim sRtn As String = String.Empty

                For Each s As String In mlstRecipients
                    sRtn &= ";" & s
                Next

                Return sRtn.Trim(";")
            End Get
            Set(ByVal value As String)
                ' If the incoming value appears to contain at list one other address
                ' (i.e. has a comma or semicolon), split and add the addresses
                mlstRecipients.Clear()

                ' Setting replaces the whole list. If the text holds any ";", only ";" separates
                ' entries, so "a;b,c" yields "a" and "b,c"; otherwise "," is used. Spaces are
                ' removed before splitting.
                If value.Contains(",") OrElse value.Contains(";") Then
                    ' Trimming the outer separators keeps "a;b;" from producing an empty last
                    ' entry.
                    value = value.Trim(";", ",")
                    For Each sRecipient As String In Split(value.Replace(" ", ""), IIf(value.Contains(";"), ";", ","))
                        If Not mlstRecipients.Contains(sRecipient) Then mlstRecipients.Add(sRecipient.Trim)
                    Next
                Else
                    If Not mlstRecipients.Contains(value) Then mlstRecipients.Add(value.Trim(";", ",").Trim)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a string listing of all the CC recipients
        ''' </summary>
        Public Property CCRecipients() As String
            Get
                If mlstCCRecipients.Count = 0 Then Return String.Empty

                Dim sRtn As String = String.Empty

                For Each s As String In mlstCCRecipients
                    sRtn &= ";" & s
                Next

                Return sRtn.Trim(";")
            End Get
            Set(ByVal value As String)
                ' If the incoming value appears to contain at list one other address
                ' (i.e. has a comma or semicolon), split and add the addresses
                mlstCCRecipients.Clear()

                ' Same splitting rules as Recipients, but empty entries are skipped. Addresses
                ' also present in To are dropped only when Send builds the message.
                If value.Contains(",") OrElse value.Contains(";") Then
                    value = value.Trim(";", ",")
                    For Each sCCRecipient As String In Split(value.Replace(" ", ""), IIf(value.Contains(";"), ";", ","))
                        If Not mlstCCRecipients.Contains(sCCRecipient) AndAlso sCCRecipient <> String.Empty Then mlstCCRecipients.Add(sCCRecipient.Trim)
                    Next
                Else
                    If Not mlstCCRecipients.Contains(value) AndAlso value.Trim <> String.Empty Then mlstCCRecipients.Add(value.Trim(";", ",").Trim)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns a string listing of all the BCC recipients
        ''' </summary>
        Public Property BCCRecipients() As String
            Get
                If mlstBCCRecipients.Count = 0 Then Return String.Empty

                Dim sRtn As String = String.Empty

                For Each s As String In mlstBCCRecipients
                    sRtn &= ";" & s
                Next

                Return sRtn.Trim(";")
            End Get
            Set(ByVal value As String)
                ' If the incoming value appears to contain at list one other address
                ' (i.e. has a comma or semicolon), split and add the addresses
                mlstBCCRecipients.Clear()

                ' Same rules as CCRecipients. Overlaps with To or CC are dropped in Send.
                If value.Contains(",") OrElse value.Contains(";") Then
                    value = value.Trim(";", ",")
                    For Each sBCCRecipient As String In Split(value.Replace(" ", ""), IIf(value.Contains(";"), ";", ","))
                        If Not mlstBCCRecipients.Contains(sBCCRecipient) AndAlso sBCCRecipient <> String.Empty Then mlstBCCRecipients.Add(sBCCRecipient.Trim)
                    Next
                Else
                    If Not mlstBCCRecipients.Contains(value) AndAlso value.Trim <> String.Empty Then mlstBCCRecipients.Add(value.Trim(";", ",").Trim)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Sets the priority for the email
        ''' </summary>
        Public Property Priority() As MailPriority
            Get
                Return mePriority
            End Get

            Set(ByVal value As MailPriority)
                mePriority = value
            End Set
        End Property

        ''' <summary>
        ''' The number of retries to attempt before erroring the Send procedure (retrying about once every minute)
        ''' </summary>
        Public Property RetryCount() As Byte
            Get
                ' RetryCount + 2 attempts are made, with a one-minute wait after each of the first
                ' RetryCount + 1 failures. A value of 30 gives up to 32 attempts and 31 waits; 0
                ' gives 2 attempts. Failures whose message is the "message is being sent" error do
                ' not count toward the limit.
                Return mbteRetryCount
            End Get

            Set(ByVal value As Byte)
                mbteRetryCount = value
            End Set
        End Property
#End Region

#Region "Shared Functions"
        '--------------------------------------------------------------------------------
        ' Shared Functions
        '--------------------------------------------------------------------------------

        ''' <summary>
        ''' Sends an email without needing an instance of the class
        ''' </summary>
        ''' <param name="sFromName">The name from which the email appears to be sent</param>
        ''' <param name="sToAddress">The recipients of the email</param>
        ''' <param name="sSubject">The subject of the email</param>
        ''' <param name="sBody">The body of the email (can be a HTML or plain-text string)</param>
        ''' <param name="sFromEmail">The email from which the email appears to be sent</param>
        ''' <param name="ePriority">The priority of the email</param>
        ''' <param name="bForceGmail">Whether to override the default email service and forcibly use GMail for sending the email (does nothing if the client is already configured to use GMail)</param>
        Public Shared Sub StaticSendEmail(ByVal sFromName As String, _
                                          ByVal sToAddress As String, _
                                          ByVal sSubject As String, _
                                          ByVal sBody As String, _
                                          Optional ByVal sFromEmail As String = "", _
                                          Optional ByVal ePriority As MailPriority = MailPriority.Normal, _
                                          Optional ByVal bForceGmail As Boolean = False)
            ' Nothing is passed for the attachments, which the callee treats as no attachments.
            StaticSendEmailWithAttachments(sFromName, sToAddress, sSubject, sBody, Nothing, sFromEmail, ePriority, bForceGmail)
        End Sub

        ''' <summary>
        ''' Sends an email without needing an instance of the class (with a single attachment)
        ''' </summary>
        ''' <param name="sFromName">The name from which the email appears to be sent</param>
        ''' <param name="sToAddress">The recipients of the email</param>
        ''' <param name="sSubject">The subject of the email</param>
        ''' <param name="sBody">The body of the email (can be a HTML or plain-text string)</param>
        ''' <param name="objAttachment">The attachment to be sent with the email</param>
        ''' <param name="sFromEmail">The email from which the email appears to be sent</param>
        ''' <param name="ePriority">The priority of the email</param>
        ''' <param name="bForceGmail">Whether to override the default email service and forcibly use GMail for sending the email (does nothing if the client is already configured to use GMail)</param>
        Public Shared Sub StaticSendEmailWithAttachment(ByVal sFromName As String, _
                                                        ByVal sToAddress As String, _
                                                        ByVal sSubject As String, _
                                                        ByVal sBody As String, _
                                                        ByVal objAttachment As Attachment, _
                                                        Optional ByVal sFromEmail As String = "", _
                                                        Optional ByVal ePriority As MailPriority = MailPriority.Normal, _
                                                        Optional ByVal bForceGmail As Boolean = False)
            ' A Nothing attachment leaves the list empty, so the message goes out with no
            ' attachment.
            Dim lstAttachments As New List(Of Attachment)
            If objAttachment IsNot Nothing Then lstAttachments.Add(objAttachment)
            StaticSendEmailWithAttachments(sFromName, sToAddress, sSubject, sBody, lstAttachments, sFromEmail, ePriority, bForceGmail)
        End Sub

        ''' <summary>
        ''' Sends an email without needing an instance of the class
        ''' </summary>
        ''' <param name="sFromName">The name from which the email appears to be sent</param>
        ''' <param name="sToAddress">The recipients of the email</param>
        ''' <param name="sSubject">The subject of the email</param>
        ''' <param name="sBody">The body of the email (can be a HTML or plain-text string)</param>
        ''' <param name="lstAttachments">A list of attachments to be sent with the email</param>
        ''' <param name="sFromEmail">The email from which the email appears to be sent</param>
        ''' <param name="ePriority">The priority of the email</param>
        ''' <param name="bForceGmail">Whether to override the default email service and forcibly use GMail for sending the email (does nothing if the client is already configured to use GMail)</param>
        Public Shared Sub StaticSendEmailWithAttachments(ByVal sFromName As String, _
                                                         ByVal sToAddress As String, _
                                                         ByVal sSubject As String, _
                                                         ByVal sBody As String, _
                                                         ByVal lstAttachments As List(Of Attachment), _
                                                         Optional ByVal sFromEmail As String = "", _
                                                         Optional ByVal ePriority As MailPriority = MailPriority.Normal, _
                                                         Optional ByVal bForceGmail As Boolean = False)
            ' The message is not sent here but queued. If no batch is running, this call sends the
            ' whole queue on the calling thread, with its retries and minute-long waits, and may
            ' rethrow a send failure. If a batch is already running, it returns at once.
            Dim objEmail As New MailMessage

            ' Create the client if it does not exist yet, or if the server settings
            ' have changed since we last used it
            If mobjStaticSmtpClient Is Nothing OrElse Not mobjStaticSmtpClient.Host = msStaticEmailServer OrElse Not mobjStaticSmtpClient.Port = miStaticEmailServerPort Then
                ' When Gmail is forced, the server client is not built here; the next block
                ' supplies the Gmail client.
                If Not bForceGmail Then
                    mobjStaticSmtpClient = New SmtpClient(msStaticEmailServer, miStaticEmailServerPort)
                    mobjStaticSmtpClient.Timeout = 120 * 1000
                End If
            End If
            ' The Gmail client stays in use for later calls. It is replaced only when a call
            ' without bForceGmail finds that its host differs from msStaticEmailServer and
            ' rebuilds the server client.
            If bForceGmail AndAlso (mobjStaticSmtpClient Is Nothing OrElse Not mobjStaticSmtpClient.Host = "smtp.gmail.com") Then
                mobjStaticSmtpClient = New SmtpClient("smtp.gmail.com", 587)
                mobjStaticSmtpClient.Credentials = New Net.NetworkCredential("YOUR_GMAIL_ADDRESS", "YOUR_GMAIL_PASSWORD")
                mobjStaticSmtpClient.EnableSsl = True
                mobjStaticSmtpClient.Timeout = 120 * 1000
            End If

            ' Set up the addressing
            If sFromEmail = String.Empty Then
                ' An empty sFromEmail falls back to the shared default sender address. sFromName
                ' is the display name in both cases.
                objEmail.From = New MailAddress(msStaticSenderAddress, sFromName)
            Else
                objEmail.From = New MailAddress(sFromEmail, sFromName)
            End If

            objEmail.Subject = sSubject             ' Set the subject
            objEmail.Priority = ePriority           ' Set the priority

            ' Automatically determine whether we're sending an HTML body
            If sBody.Contains("<") AndAlso (sBody.Contains("/>") OrElse sBody.Contains(">")) OrElse _
                            sBody.ToLower.Contains("<br") Then
                objEmail.IsBodyHtml = True
                ' CRLF pairs become line breaks only when the body looks like HTML. For example
                ' "Hi<b>!</b>" & vbCrLf & "Bye" becomes "Hi<b>!</b><br/>Bye". A lone LF is left as
                ' it is.
                sBody = sBody.Replace(Chr(13) & Chr(10), "<br/>")
            End If
            objEmail.Body = sBody                   ' Set the body

            ' Set up credentials if necessary
            If msStaticEmailServerUsername <> String.Empty Then
                ' Set the credentials for the email server
                mobjStaticSmtpClient.Credentials = New Net.NetworkCredential(msStaticEmailServerUsername, _
                                                                             msStaticEmailServerPassword)
            End If

            ' Set up recipients
            sToAddress = sToAddress.Trim(";", ",")
            ' Same splitting rules as the Recipients property. An empty entry, as in "a;;b",
            ' reaches New MailAddress, which throws.
            If sToAddress.Contains(",") OrElse sToAddress.Contains(";") Then
                ' If the incoming value appears to contain at list one other address
                ' (i.e. has a comma or semicolon), split and add the addresses
                For Each sRecipient As String In Split(sToAddress.Replace(" ", ""), _
                                                       IIf(sToAddress.Contains(";"), ";", ","))
                    If Not objEmail.To.Contains(New MailAddress(sRecipient)) Then objEmail.To.Add(sRecipient.Trim)
                Next
            Else
                ' A blank address sends to msStaticDefaultRecipient rather than failing.
                If sToAddress.Trim = String.Empty Then
                    objEmail.To.Add(msStaticDefaultRecipient)
                Else
                    objEmail.To.Add(sToAddress.Trim)
                End If
            End If

            ' Make sure we have recipients
            If objEmail.To.Count = 0 Then Throw New Exception("No recipients specified for email!")

            ' If we have any attachments, add them
            If lstAttachments IsNot Nothing Then
                ' The attachments now belong to the queued message. The batch disposes them after
                ' a successful send, so the caller must not reuse them.
                For Each objAttachment As Attachment In lstAttachments
                    objEmail.Attachments.Add(objAttachment)
                Next
            End If

            ' Add the email to the batch
            AddEmailToBatch(objEmail)
        End Sub
#End Region

#Region "Batch Email Methods"
        '--------------------------------------------------------------------------------
        ' Batch Email Methods
        '--------------------------------------------------------------------------------

        ''' <summary>
        ''' Adds an email to the email batch
        ''' </summary>
        ''' <param name="objMail">The email to add</param>
        Public Shared Sub AddEmailToBatch(ByRef objMail As MailMessage)
            ' The message is appended to the shared queue. Sending starts here only when no batch
            ' is already running.
            SyncLock mobjBatchLock
                mlstStaticEmailBatch.Add(objMail)
            End SyncLock
            If Not mbStaticRunningBatch Then SendBatch()
        End Sub

        ''' <summary>
        ''' Begins to send all the emails in the buffer and keeps going until the buffer is empty.
        ''' </summary>
        Private Shared Sub SendBatch()
            ' Counts failures for the current head message only, and returns to 0 after each
            ' successful send.
            Dim bteRetries As Byte = 0

            Dim objMail As MailMessage = Nothing
            Dim bMailSuccessful As Boolean = False
            Dim bStartBatch As Boolean = False

            Thread.Sleep(100)

            ' The flag is checked and set in one step, so only one caller runs the batch.
            SyncLock mobjBatchLock
                bStartBatch = Not mbStaticRunningBatch
                mbStaticRunningBatch = True
            End SyncLock

            If bStartBatch Then

                ' Always takes item 0, so messages go out in the order they were queued.
                Do Until mlstStaticEmailBatch.Count = 0
                    bMailSuccessful = False
                    objMail = Nothing

                    Try
                        objMail = mlstStaticEmailBatch(0)
                        mobjStaticSmtpClient.Send(objMail)
                        bMailSuccessful = True
                    Catch ex As Exception When bteRetries <= mbteStaticRetryCount
                        ' Retry the send (but only if the exception was not a nested system-initiated error
                        If Not ex.Message.Contains("This operation cannot be performed while a message is being sent.") Then bteRetries += 1

                        ' The minute's wait blocks whichever thread is running the batch,
                        ' including a caller of StaticSendEmail.
                        Thread.Sleep(60 * 1000)
                    Catch ex As Exception When bteRetries > mbteStaticRetryCount
                        ' We've hit our maximum number of retries... re-throw the exception
                        If mlstStaticEmailBatch.Count > 0 Then
                            ' Set the timer object
                            mtmrRestartBatch.Interval = 15 * 1000
                            ' The handler is attached on every give-up and removed again in
                            ' mtmrRestartBatch_Elapsed. Without that removal, copies would pile up
                            ' and one tick would run the restart once per attached copy.
                            AddHandler mtmrRestartBatch.Elapsed, AddressOf mtmrRestartBatch_Elapsed
                            mtmrRestartBatch.Enabled = True
                        End If

                        objMail = Nothing
                        mbStaticRunningBatch = False
                        ' The failed message is left at the head of the queue, so the restart
                        ' tries it first again with a fresh retry count.
                        Throw
                    Finally
                        ' Only a successful send removes and disposes the message; on failure it
                        ' stays queued.
                        If bMailSuccessful AndAlso objMail IsNot Nothing Then
                            bteRetries = 0

                            SyncLock mobjBatchLock
                                mlstStaticEmailBatch.Remove(objMail)
                            End SyncLock

                            For Each objAttachment As Attachment In objMail.Attachments
                                objAttachment.Dispose()
                            Next

                            objMail.Dispose()
                        End If
                    End Try
                Loop

                objMail = Nothing
                mbStaticRunningBatch = False
            End If
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread, not the thread that queued the mail. On .NET Framework,
        ''' System.Timers.Timer suppresses exceptions thrown from Elapsed handlers, so a send
        ''' failure here reaches no caller.
        ''' </summary>
        Private Shared Sub mtmrRestartBatch_Elapsed(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                ' AutoReset keeps its default of True, so the timer is disabled and unhooked
                ' before sending. Otherwise it would tick again every 15 seconds while this batch
                ' is still retrying.
                mtmrRestartBatch.Enabled = False
                RemoveHandler mtmrRestartBatch.Elapsed, AddressOf mtmrRestartBatch_Elapsed
                If Not mbStaticRunningBatch AndAlso mlstStaticEmailBatch.Count > 0 Then
                    SendBatch()
                End If
            Finally
                ' A batch that gave up again has re-armed the timer to retry, and keeps it.
                If Not mtmrRestartBatch.Enabled Then
                    mtmrRestartBatch.Enabled = False
                    RemoveHandler mtmrRestartBatch.Elapsed, AddressOf mtmrRestartBatch_Elapsed
                End If
            End Try
        End Sub
#End Region

#Region "Class Functions"
        '--------------------------------------------------------------------------------
        ' Class Functions
        '--------------------------------------------------------------------------------

        ''' <summary>
        ''' Initializes the email with no information, and leaves the server setup discretely
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes the email with no information
        ''' </summary>
        Public Sub New(ByVal sEmailServer As String, _
                       ByVal iServerPort As UInt16, _
                       Optional ByVal sServerUsername As String = "", _
                       Optional ByVal sServerPassword As String = "")
            ' These settings serve every Send on this instance. Credentials are applied only when
            ' the username is not empty.
            msEmailServer = sEmailServer
            miEmailServerPort = iServerPort
            msEmailServerUsername = sServerUsername
            msEmailServerPassword = sServerPassword

            mobjSmtpClient = New SmtpClient(msEmailServer, miEmailServerPort)
        End Sub

        ''' <summary>
        ''' Sends the email
        ''' </summary>
        Public Sub Send()
            ' Builds a new MailMessage from the fields on every call. Recipients, subject and body
            ' stay set afterwards, so Send can be repeated.
            Dim objEmail As MailMessage = Nothing
            Dim bSuccess As Boolean = False
            Dim bteRetries As Byte = 0

            Try
                objEmail = New MailMessage

                ' Create the client if it does not exist yet, or if the server settings
                ' have changed since we last used it
                If (mobjSmtpClient Is Nothing) OrElse Not mobjSmtpClient.Host = msEmailServer OrElse Not mobjSmtpClient.Port = miEmailServerPort Then
                    ' With the parameterless constructor the client is first built here, with a
                    ' two-minute timeout.
                    mobjSmtpClient = New SmtpClient(msEmailServer, miEmailServerPort)
                    mobjSmtpClient.Timeout = 120 * 1000
                End If

                ' Set up the addressing
                objEmail.From = New MailAddress(msSenderAddress, msSenderName)
                objEmail.Subject = msSubject
                objEmail.Body = msBody
                objEmail.IsBodyHtml = mbHTMLBody

                ' Set up credentials if necessary
                If msEmailServerUsername <> String.Empty Then
                    ' Set the credentials for the email server
                    mobjSmtpClient.Credentials = New Net.NetworkCredential(msEmailServerUsername, _
                                                                           msEmailServerPassword)
                End If

                ' Set up recipients
                For Each sRecipient As String In mlstRecipients
                    objEmail.To.Add(sRecipient.Trim)
                Next
                For Each sCCRecipient As String In mlstCCRecipients
                    ' Duplicates across lists are matched by exact, case-sensitive string
                    ' comparison, so "A@x" in To and "a@x" in CC are both sent.
                    If Not mlstRecipients.Contains(sCCRecipient) Then objEmail.CC.Add(sCCRecipient.Trim)
                Next
                For Each sBCCRecipient As String In mlstBCCRecipients
                    If Not mlstRecipients.Contains(sBCCRecipient) AndAlso _
                       Not mlstCCRecipients.Contains(sBCCRecipient) Then objEmail.Bcc.Add(sBCCRecipient.Trim)
                Next

                ' Make sure we have recipients
                If objEmail.To.Count = 0 Then Throw New Exception("No recipients specified for email!")

                ' Add any attachments
                If mlstAttachments.Count <> 0 Then
                    For Each objAttachment As Attachment In mlstAttachments
                        objEmail.Attachments.Add(objAttachment)
                    Next
                End If

                ' Add any resources
                If mlstResources.Count <> 0 Then
                    ' Whenever resources are added, an HTML view of the body is attached
                    ' regardless of HTMLBody, and the resources are placed on that view.
                    Dim objHTMLView As AlternateView = AlternateView.CreateAlternateViewFromString(objEmail.Body, Nothing, System.Net.Mime.MediaTypeNames.Text.Html)

                    For Each objResource As LinkedResource In mlstResources
                        objHTMLView.LinkedResources.Add(objResource)
                    Next

                    objEmail.AlternateViews.Add(objHTMLView)
                End If

                ' Set the priority
                objEmail.Priority = mePriority

                ' Send the email
                bSuccess = False
                bteRetries = 0
                ' Follows the retry rule described on RetryCount. Each wait blocks the calling
                ' thread for a minute.
                Do Until bSuccess
                    Try
                        mobjSmtpClient.Send(objEmail)
                        bSuccess = True
                    Catch ex As Exception When bteRetries <= mbteRetryCount
                        ' Retry the send (but only if the exception was not a nested system-initiated error
                        If Not ex.Message.Contains("This operation cannot be performed while a message is being sent.") Then bteRetries += 1

                        Thread.Sleep(60 * 1000)
                    Catch ex As Exception When bteRetries > mbteRetryCount
                        Throw
                    End Try
                Loop
            Catch ex As Exception
                Throw
            Finally
                ' Runs after success or failure. The attachments and linked resources given to
                ' this instance are disposed here, so another send from this instance needs fresh
                ' ones.
                If objEmail IsNot Nothing Then
                    For Each objAttachment As Attachment In objEmail.Attachments
                        objAttachment.Dispose()
                    Next

                    If objEmail.AlternateViews.Count <> 0 Then
                        For Each objResource As LinkedResource In objEmail.AlternateViews(0).LinkedResources
                            objResource.Dispose()
                        Next
                    End If

                    objEmail.Dispose()
                    objEmail = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Adds a recipient to the list of recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to add</param>
        Public Sub AddRecipient(ByVal sEmailAddress As String)
            ' Duplicates are checked on the exact string. There is no splitting or trimming here,
            ' though Send trims each address.
            If Not mlstRecipients.Contains(sEmailAddress) Then _
                mlstRecipients.Add(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Adds a recipient to the list of CC recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to add</param>
        Public Sub AddCCRecipient(ByVal sEmailAddress As String)
            If Not mlstCCRecipients.Contains(sEmailAddress) Then _
                mlstCCRecipients.Add(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Adds a recipient to the list of BCC recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to add</param>
        Public Sub AddBCCRecipient(ByVal sEmailAddress As String)
            If Not mlstBCCRecipients.Contains(sEmailAddress) Then _
                mlstBCCRecipients.Add(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Removes a recipient from the list of recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to remove</param>
        Public Sub RemoveRecipient(ByVal sEmailAddress As String)
            mlstRecipients.Remove(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Removes a recipient from the list of CC recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to remove</param>
        Public Sub RemoveCCRecipient(ByVal sEmailAddress As String)
            mlstCCRecipients.Remove(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Removes a recipient from the list of BCC recipients
        ''' </summary>
        ''' <param name="sEmailAddress">The email address of the recipient to remove</param>
        Public Sub RemoveBCCRecipient(ByVal sEmailAddress As String)
            mlstBCCRecipients.Remove(sEmailAddress)
        End Sub

        ''' <summary>
        ''' Adds an attachment to the email
        ''' </summary>
        ''' <param name="objAttachment">The attachment to add (use Attach.FileToAttachment to get the proper attachment for a file)</param>
        Public Sub AddAttachment(ByVal objAttachment As Attachment)
            mlstAttachments.Add(objAttachment)
        End Sub

        ''' <summary>
        ''' Adds a resource for embedment to an email
        ''' </summary>
        ''' <param name="objResource">The linked resource to add</param>
        Public Sub AddResource(ByVal objResource As LinkedResource)
            mlstResources.Add(objResource)
        End Sub

        ''' <summary>
        ''' Removes all recipients from the email
        ''' </summary>
        Public Sub ClearRecipients()
            mlstRecipients.Clear()
            mlstCCRecipients.Clear()
            mlstBCCRecipients.Clear()
        End Sub

        ''' <summary>
        ''' Removes all attachments from the email
        ''' </summary>
        Public Sub ClearAttachments()
            mlstAttachments.Clear()
        End Sub

        ''' <summary>
        ''' Removes all linked resources from the email
        ''' </summary>
        Public Sub ClearResources()
            mlstResources.Clear()
        End Sub

        ''' <summary>
        ''' Clears all data from the email except the various SMTP server information (resting all message information)
        ''' </summary>
        Public Sub ClearEmail()
            ' Sender, subject, body, priority and server settings are kept.
            ClearRecipients()
            ClearAttachments()
            ClearResources()
        End Sub

        ''' <summary>
        ''' Resets everything in the email to the initialzed state (resetting all information)
        ''' </summary>
        Public Sub Reset()
            ClearEmail()
            msSenderName = String.Empty
            ' The default sender address is not restored. SenderAddress must be set again before
            ' Send, or New MailAddress fails on the empty string.
            msSenderAddress = String.Empty
            msSubject = String.Empty
            msBody = String.Empty
            mbHTMLBody = False
            mePriority = MailPriority.Normal
        End Sub
#End Region

    End Class

End Namespace
