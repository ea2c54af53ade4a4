Imports System.IO
Imports PrilaTor
Imports Xunit

' Runs against the SMTP stand-in that stubs/start runs on 127.0.0.1:2525.
Public Class MailTests

    ''' <summary>
    ''' Splits the whole mail log at each "Incoming connection from" marker, so each piece holds one
    ''' SMTP session, and returns the one piece whose headers carry the subject. Single throws when
    ''' no piece or more than one piece matches, so each test needs a subject that no other message
    ''' uses.
    ''' </summary>
    Private Shared Function Received(ByVal subject As String) As String
        Dim log As String = File.ReadAllText("/tmp/prilator-stubs/mail.log")
        Return log.Split(New String() {"Incoming connection from"}, StringSplitOptions.None).Single(Function(s) s.Contains("Subject: " & subject))
    End Function

    <Fact>
    Public Sub SendEMailDeliversWithTheConfiguredFrom()
        ' A fresh GUID subject keeps this message unique in the shared log across tests and
        ' repeated runs, which Received depends on.
        Dim subject As String = Guid.NewGuid().ToString()
        Assert.True(Audit.SendEMail("jsmith@hm.example", subject, "Report ready"))
        Dim message As String = Received(subject)
        Assert.Contains("To: jsmith@hm.example", message)
        Assert.Contains("From: backend@hm.example", message)
        Assert.Contains("Report ready", message)
    End Sub

    <Fact>
    Public Sub SendEMailSendsToCCAndBCC()
        Dim subject As String = Guid.NewGuid().ToString()
        Assert.True(Audit.SendEMail("jsmith@hm.example", subject, "Body", "alee@hm.example", "mbrown@hm.example"))
        Dim message As String = Received(subject)
        Assert.Contains("RCPT TO:<alee@hm.example>", message)
        Assert.Contains("RCPT TO:<mbrown@hm.example>", message)
        ' The BCC address must appear among the envelope RCPT TO lines but nowhere from the log's
        ' MESSAGE FOLLOWS marker onward, so it is absent from the delivered headers and body.
        Assert.DoesNotContain("mbrown@hm.example", message.Substring(message.IndexOf("MESSAGE FOLLOWS")))
    End Sub

    <Fact>
    Public Sub SendEMailReturnsFalseWhenTheServerCannotBeReached()
        ' The process-wide Default settings instance is fetched by reflection and changed in
        ' memory, so the Finally block must restore the server or later tests in the same run
        ' would fail to send.
        Dim settings As Configuration.ApplicationSettingsBase = Type.GetType("PrilaTor.My.MySettings, PrilaTor").GetProperty("Default").GetValue(Nothing)
        settings("SMTP_SERVER") = "127.0.0.2"
        Try
            ' An unreachable server is expected to come back as False, not as an exception.
            Assert.False(Audit.SendEMail("jsmith@hm.example", "Unsent", "Body"))
        Finally
            settings("SMTP_SERVER") = "127.0.0.1"
        End Try
    End Sub

    <Fact>
    Public Sub SendEMailThrowsForAMalformedAddress()
        ' A malformed address, unlike an unreachable server, is expected to throw; ThrowsAny also
        ' accepts subclasses of FormatException.
        Assert.ThrowsAny(Of FormatException)(Function() Audit.SendEMail("not an address", "Subject", "Body"))
    End Sub

End Class
