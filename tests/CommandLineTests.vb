' "METracker.exe <link> <message id>": what Sub Main does with a message found in today's logs.
Public Class CommandLineTests

    ''' <summary>
    ''' Builds the log time from today's date through the VB6-style Format with an upper-case
    ''' "YYMMDD" style. It only comes out as six yyMMdd digits because Support.Format lowers the Y
    ''' and D letters before formatting.
    ''' </summary>
    <Fact>
    Public Sub TraceShowsTheSplitOfTodaysMessageInTheTraceWindow()
        Dim AcLogTime As Date = ConvertYYMMDDToDate(Microsoft.VisualBasic.Compatibility.VB6.Format(Now(), "YYMMDD"))
        ' The sample logs are copied under today's name only, so no other day has a log.
        Dim Root As String = UseSampleLogs(Today)
        Dim TraceText As New System.Text.StringBuilder

        ' The split message traces to its two routes, so the count is 2. The previous day has no
        ' logs, so its count is 0, and its output is thrown away.
        Assert.Equal(2, WriteMessageTrace(AcLogTime, SplitMessage, TraceText))
        Assert.Equal(0, WriteMessageTrace(AcLogTime.AddDays(-1), SplitMessage, New System.Text.StringBuilder))
        WriteTraceOutput(TraceText.ToString())
        ' CloseWindowOpenedBy returns the caption, a vbLf and the window's text, so the caption
        ' "Message Trace Result" leads the expected text.
        Dim Shown As String = CloseWindowOpenedBy(AddressOf ShowTraceOutput)

        Assert.StartsWith("Message Trace Result" & vbLf & "Fork/Split: Message ID [" & SplitMessage & "] requeued/split into 2 messages for delivery to target domains.", Shown)
        ' Each pair holds a target domain and the new outbound message ID expected for it.
        For Each Route As String() In {({"example.org", FirstRoute}), ({"example.net", SecondRoute})}
            Assert.Contains(" Queued: Message ID [" & SplitMessage & "] queued for delivery to the domain [" & Route(0) & "] at the SMTP Outbound Queue with a new Message ID of [" & Route(1) & "]", Shown)
            Assert.Contains("Status: SMTP Outbound Delivery details for Message ID [" & Route(1) & "] to domain [" & Route(0) & "] follow below: ", Shown)
            Assert.Contains(vbTab & "SMTP-OU" & vbTab & Route(1) & vbTab, Shown)
            Assert.Contains("ME-I0041: [" & Route(1) & "] delivered to remote domain.", Shown)
        Next
        ' Closing the window through its Close button leaves the default frmTrace instance hidden.
        Assert.False(Global.METracker.My.MyProject.Forms.frmTrace.Visible)

        ' Without the day's Activity log the routes are still traced, with no outbound status.
        IO.File.Delete(IO.Path.Combine(Root, "SMTP", "SMTP-Activity-" & Today.ToString("yyMMdd") & ".log"))
        ' Clearing the builder means only the second run's text is checked.
        TraceText.Clear()
        Assert.Equal(2, WriteMessageTrace(AcLogTime, SplitMessage, TraceText))
        ' This line still appears with the Activity log gone, so it is not read from that file.
        Assert.Contains("ME-I0041: [" & SecondRoute & "] delivered to remote domain.", TraceText.ToString())
        Assert.DoesNotContain("Status: SMTP Outbound Delivery", TraceText.ToString())
    End Sub

End Class
