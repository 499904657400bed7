Imports System.IO
Imports MailEnable.Administration

' The rules of modTrackMessage that the window's jobs rest on, on the sample logs of stubs/.
Public Class TrackMessageTests

    ''' <summary>
    ''' The sample logs are copied under this date's name.
    ''' </summary>
    Private Shared ReadOnly LogDate As New Date(2026, 12, 1)

    ''' <summary>
    ''' Joins the IDs of the inbound results with spaces in their listed order, giving "" when
    ''' nothing matches.
    ''' </summary>
    Private Shared Function Located(ByVal Sender As String, ByVal Recipient As String, Optional ByVal OnDate As Date = Nothing) As String
        ' An optional Date cannot default to a Shared field, so the default Date stands for
        ' LogDate.
        If OnDate = Nothing Then OnDate = LogDate
        Return String.Join(" ", modTrackMessage.LocateOrigin("SMTP", OnDate, Sender, Recipient, False).Select(Function(Result) Result.MessageID))
    End Function

    <Fact>
    Public Sub LocateOriginMatchesEachCriterionWithoutCaseInItsOwnLines()
        UseSampleLogs(LogDate)
        ' InStr with CompareMethod.Text matches regardless of case.
        Assert.Equal(SplitMessage, Located("ALICE@Example.COM", ""))
        ' The sender of the split message is of example.com too, but only RCPT lines count here.
        Assert.Equal(LocalMessage, Located("", "@example.com"))
        ' Both criteria must hold for the same message, and alice's message has no RCPT for erin.
        Assert.Equal("", Located("alice@", "erin@"))
        ' The next day has no file, and the swallowed open failure yields an empty list.
        Assert.Equal("", Located("alice@", "", LogDate.AddDays(1)))
    End Sub

    <Fact>
    Public Sub GetAvailableDatesListsEachDayOnceOldestFirst()
        Dim Folder As String = Path.Combine(UseSampleLogs(LogDate, LogDate.AddDays(-40)), "SMTP")
        ' The "w+4" file shares a day with the plain one, because only the first six characters of
        ' the date are kept.
        File.WriteAllText(Path.Combine(Folder, "SMTP-Activity-261201w+4.log"), "")
        ' A POC-prefixed file does not match the SMTP connector's pattern.
        File.WriteAllText(Path.Combine(Folder, "POC-Activity-261202.log"), "")
        Assert.Equal({"261022", "261201"}, modTrackMessage.GetAvailableDates("SMTP"))
    End Sub

    <Fact>
    Public Sub GetMessageTraceOfAMessageNeverRequeuedTracesTheMessageItself()
        UseSampleLogs(LogDate)
        Dim TraceOutput As New System.Text.StringBuilder
        Dim Traced As Boolean
        ' With Backtrace set, an inbound message has no source ID, so no Backtrace line is added
        ' and the trace starts at the split.
        Assert.Equal(2, modTrackMessage.GetMessageTrace(LogDate, SplitMessage, True, TraceOutput, Traced))
        Assert.True(Traced)
        Assert.StartsWith("Fork/Split: Message ID [" & SplitMessage & "]", TraceOutput.ToString())

        TraceOutput.Clear()
        ' EventTraced is TraceOutput.Length > 0, so an empty trace gives False.
        Assert.Equal(0, modTrackMessage.GetMessageTrace(LogDate, LocalMessage, False, TraceOutput, Traced))
        Assert.False(Traced)
    End Sub

    <Fact>
    Public Sub GetTransactionOfAMessageNotInTheLogIsEmpty()
        UseSampleLogs(LogDate)
        ' sresults stays "", and TrimEnd leaves it empty.
        Assert.Equal("", modTrackMessage.GetTransaction(LogDate, "0000000000000000"))
    End Sub

End Class
