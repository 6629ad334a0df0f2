''' <summary>
''' Checks the gage reminder and email queue paths. A gage with Reminder set to 1, a next
''' calibration date and a recipient is found by PopulateReminders and is not yet stamped. Its
''' reminder body opens with that date in Date.ToString form and lists the name, description and
''' serial, each on a line ending in CRLF. UpdateReminderSentDate then stamps it, as a reload by ID
''' shows. A queued email is listed by PopulateNotSent with its body, and it leaves the list once
''' MarkAsSent succeeds.
''' </summary>
Public Class GageEmailTests
    <Fact>
    Public Sub GageReminderIsFoundDescribedAndStamped()
        Dim api As New clsQADatabase(True)
        Dim strName As String = "Gage" & Guid.NewGuid.ToString("N")
        Dim g As New QAGage(api.Gages)
        g.Name = strName
        g.Description = "Caliper"
        g.Serial = "SN-7"
        g.NextCalDate = New Date(2030, 5, 6)
        g("Reminder") = 1
        g.ReminderTo = "qa@example.com"
        api.Gages.Add(g)

        Assert.True(api.Gages.PopulateReminders())
        Dim found As QAGage = api.Gages.Cast(Of QAGage).Single(Function(x) x.Name = strName)
        Assert.False(found.ReminderSentDate.HasValue)
        Dim strBody As String = found.GetReminderBody()
        Assert.Contains("Name: " & strName & vbCrLf, strBody)
        Assert.Contains("Description: Caliper" & vbCrLf, strBody)
        Assert.Contains("Serial: SN-7" & vbCrLf, strBody)
        Assert.StartsWith("The following gage requires calibration by " & New Date(2030, 5, 6).ToString, strBody)

        Assert.True(found.UpdateReminderSentDate())
        api.Gages.Populate(found.ID)
        Assert.True(api.Gages.Cast(Of QAGage).Single().ReminderSentDate.HasValue)
    End Sub

    <Fact>
    Public Sub QueuedEmailIsListedUntilMarkedSent()
        Dim api As New clsQADatabase(True)
        Dim strSubject As String = "Mail" & Guid.NewGuid.ToString("N")
        Dim m As New QAEmail(api.Emails)
        m.strSubject = strSubject
        m.EmailTo = "qa@example.com"
        m.EmailFrom = "spc@example.com"
        m.Body = "body"
        m.dteDate = Now
        api.Emails.Add(m)

        Assert.True(api.Emails.PopulateNotSent())
        Dim queued As QAEmail = api.Emails.Cast(Of QAEmail).Single(Function(x) x.strSubject = strSubject)
        Assert.Equal("body", queued.Body)
        Assert.True(queued.MarkAsSent())
        api.Emails.PopulateNotSent()
        Assert.DoesNotContain(api.Emails.Cast(Of QAEmail), Function(x) x.strSubject = strSubject)
    End Sub
End Class
