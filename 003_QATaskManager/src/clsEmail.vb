Imports MIMENO
''' <summary>
''' Sends the queued e-mails (EmailTrail rows not yet sent) with System.Net.Mail, which takes its
''' server or pickup folder from the config file's system.net/mailSettings.
''' </summary>
Friend Class clsEmail
    Private mMgr As clsQATaskManager

    ''' <summary>
    ''' The manager is only used here as the log sink.
    ''' </summary>
    Sub New(ByRef cMgr As clsQATaskManager)
        mMgr = cMgr
    End Sub

    ''' <summary>
    ''' Each e-mail is marked sent once it is handed over. One that fails is logged and stays queued
    ''' for the next run.
    ''' </summary>
    Public Sub SendEmails()
        Dim api As New clsQADatabase(False)
        Dim strError As String = ""
        If api.GetDatabaseFromConfig = False Then
            mMgr.Log("SPCServer::SendEmails - Error connecting to database")
            Exit Sub
        End If
        If api.Emails.PopulateNotSent(strError) = False Then
            mMgr.Log("Error in SPCServer::SendEmails: " & strError, api)
            Exit Sub
        End If

        Dim smtp As New System.Net.Mail.SmtpClient
        ' Mono's SmtpClient takes only the network settings from mailSettings, so the delivery method
        ' and pickup folder are applied here.
        Dim cfg As System.Net.Configuration.SmtpSection = System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp")
        smtp.DeliveryMethod = cfg.DeliveryMethod
        smtp.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
        Dim email As QAEmail
        For Each email In api.Emails
            Try
                smtp.Send(New System.Net.Mail.MailMessage(email.EmailFrom, email.EmailTo, email.strSubject, email.Body))
                email.MarkAsSent()
                mMgr.Log("SendEmails: " & email.strSubject & " sent to " & email.EmailTo, api, 1)
            Catch ex As Exception
                mMgr.Log("Error in SPCServer::SendEmails: " & email.strSubject & " to " & email.EmailTo & ": " & ex.Message, api)
            End Try
        Next
    End Sub
End Class
