Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class LogUtilTests

    ''' <summary>
    ''' The log is opened with FileShare.ReadWrite so it can be read while the logger may still hold
    ''' it open for writing. The file accumulates across tests and runs, so only lines containing
    ''' the marker are kept.
    ''' </summary>
    Private Shared Function LogLines(ByVal marker As String) As String()
        Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "prilator.log")
        Using reader As New StreamReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd().Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Contains(marker)).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub WritesErrorInformationAndWarningAtTheirLevels()
        ' A fresh GUID per test keeps lines from earlier runs, or from the other test writing to
        ' the same file, out of the match.
        Dim marker As String = Guid.NewGuid().ToString()
        PrilaTor.LogUtil.WriteToLog("App", "error " & marker, EventLogEntryType.Error)
        PrilaTor.LogUtil.WriteToLog("App", "info " & marker, EventLogEntryType.Information)
        PrilaTor.LogUtil.WriteToLog("App", "warn " & marker, EventLogEntryType.Warning)
        Dim lines As String() = LogLines(marker)
        Assert.Equal(3, lines.Length)
        ' ERROR lines carry extra text between the level and the source, hence the regex. INFO and
        ' WARN lines are compared exactly after TrimEnd removes a trailing carriage return.
        Assert.Matches(New Regex("^ERROR \S.* App, error " & marker), lines(0))
        Assert.Equal("INFO App, info " & marker, lines(1).TrimEnd())
        Assert.Equal("WARN App, warn " & marker, lines(2).TrimEnd())
    End Sub

    <Fact>
    Public Sub DropsOtherEntryTypes()
        Dim marker As String = Guid.NewGuid().ToString()
        ' Both audit lines contain the marker too, so getting back a single line, the Information
        ' one, shows that both were dropped and that logging still works afterwards.
        PrilaTor.LogUtil.WriteToLog("App", marker, EventLogEntryType.SuccessAudit)
        PrilaTor.LogUtil.WriteToLog("App", marker, EventLogEntryType.FailureAudit)
        PrilaTor.LogUtil.WriteToLog("App", "after " & marker, EventLogEntryType.Information)
        Assert.Equal(New String() {"INFO App, after " & marker}, LogLines(marker).Select(Function(l) l.TrimEnd()).ToArray())
    End Sub

End Class
