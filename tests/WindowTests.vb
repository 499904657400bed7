' What the window does, through frmMain as Sub Main shows it, on the sample logs of stubs/.
Public Class WindowTests

    ''' <summary>
    ''' This is the date whose name the sample logs are copied under.
    ''' </summary>
    Private Shared ReadOnly LogDate As New Date(2026, 12, 1)

    ''' <summary>
    ''' Show returns at once, unlike ShowDialog, so the test can drive the form's controls.
    ''' </summary>
    Private Shared Function ShowWindow() As frmMain
        Dim Window As New frmMain
        Window.Show()
        Return Window
    End Function

    ''' <summary>
    ''' Returns Nothing when the search opens no window. Otherwise it returns the caption of the
    ''' window that opened, such as a message box.
    ''' </summary>
    Private Shared Function Search(ByVal Window As frmMain, ByVal Sender As String, ByVal Recipient As String, Optional ByVal Backtrace As Boolean = False) As String
        Window.SenderInput.Text = Sender
        Window.RecipientInput.Text = Recipient
        Window.BacktraceCheckBox.Checked = Backtrace
        Return CloseWindowOpenedBy(AddressOf Window.SearchButton.PerformClick)
    End Function

    Private Shared Function ListedMessages(ByVal Window As frmMain) As String
        ' Column 1 holds the message ID.
        Return String.Join(" ", Window.ResultsList.Items.Cast(Of ListViewItem).Select(Function(Item) Item.SubItems(1).Text))
    End Function

    ''' <summary>
    ''' Clearing the selection first leaves only the chosen item selected. The item is found by its
    ''' Tag, which holds the message ID.
    ''' </summary>
    Private Shared Function OpenFromResult(ByVal Window As frmMain, ByVal MessageID As String, ByVal Button As Button) As String
        Window.ResultsList.SelectedItems.Clear()
        Window.ResultsList.Items.Cast(Of ListViewItem).First(Function(Item) CStr(Item.Tag) = MessageID).Selected = True
        Return CloseWindowOpenedBy(AddressOf Button.PerformClick)
    End Function

    <Fact>
    Public Sub StartListsTheLogDatesNewestFirstAndSelected()
        UseSampleLogs(LogDate.AddDays(-1), LogDate)
        Using Window As frmMain = ShowWindow()
            ' The dates are listed newest first, the reverse of GetAvailableDates' order, with the
            ' first one selected.
            Assert.Equal({"261201", "261130"}, Window.DateInput.Items.Cast(Of String))
            Assert.Equal(0, Window.DateInput.SelectedIndex)
            Assert.True(Window.SearchButton.Enabled)
        End Using

        ' With no dates, the folder is empty, so nothing is listed and Search stays disabled.
        UseSampleLogs()
        Using Window As frmMain = ShowWindow()
            Assert.Equal(0, Window.DateInput.Items.Count)
            Assert.False(Window.SearchButton.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SearchListsTheMatchingInboundMessages()
        UseSampleLogs(LogDate)
        Using Window As frmMain = ShowWindow()
            ' Nothing here means the search showed no message box, only the list.
            Assert.Null(Search(Window, "alice@", ""))
            Assert.Equal(SplitMessage, ListedMessages(Window))
            ' Column 2 shows the MAIL and RCPT details joined by single spaces: one FROM, then
            ' each TO in log order.
            Assert.Equal("FROM:<alice@example.com> TO:<bob@example.org> TO:<carol@example.net>", Window.ResultsList.Items(0).SubItems(2).Text)

            Assert.Null(Search(Window, "", "erin@"))
            Assert.Equal(LocalMessage, ListedMessages(Window))

            Assert.Null(Search(Window, "alice@", "carol@"))
            Assert.Equal(SplitMessage, ListedMessages(Window))

            ' Both criteria empty gives one message box, and criteria that match nothing give
            ' another.
            Assert.Equal("Search Criteria Required", Search(Window, "", ""))
            Assert.Equal("No Matching Messages", Search(Window, "nobody@", ""))
        End Using
    End Sub

    <Fact>
    Public Sub BacktraceSearchListsTheOutboundMessages()
        UseSampleLogs(LogDate)
        Using Window As frmMain = ShowWindow()
            Assert.Null(Search(Window, "alice@", "", True))
            ' A backtrace search lists the SMTP-OU copies in the order they first appear.
            Assert.Equal(FirstRoute & " " & SecondRoute, ListedMessages(Window))
        End Using
    End Sub

    <Fact>
    Public Sub TraceMessageShowsTheRoutesOfTheMessage()
        UseSampleLogs(LogDate)
        Using Window As frmMain = ShowWindow()
            ' "@example" matches the senders of both messages, so either one can be picked.
            Search(Window, "@example", "")
            Dim Trace As String = OpenFromResult(Window, SplitMessage, Window.TraceMessageButton)
            Assert.StartsWith("Message Trace" & vbLf & "Fork/Split: Message ID [" & SplitMessage & "] requeued/split into 2 messages", Trace)
            Assert.Contains("queued for delivery to the domain [example.net] at the SMTP Outbound Queue with a new Message ID of [" & SecondRoute & "]", Trace)
            Assert.Contains("Status: SMTP Outbound Delivery details for Message ID [" & FirstRoute & "]", Trace)
            Assert.Contains("[" & SecondRoute & "] delivered to remote domain.", Trace)

            ' The message that was never requeued produces no trace output, which the window
            ' reports with this caption.
            Assert.Equal("Unable To Trace Message", OpenFromResult(Window, LocalMessage, Window.TraceMessageButton))

            Search(Window, "alice@", "", True)
            ' Tracing an outbound copy first resolves the message it was requeued from. The
            ' Backtrace line then comes ahead of that message's own trace.
            Trace = OpenFromResult(Window, SecondRoute, Window.TraceMessageButton)
            Assert.StartsWith("Message Trace" & vbLf & "Backtrace: Message ID [" & SecondRoute & "] was requeued from Message ID [" & SplitMessage & "]", Trace)
            Assert.Contains("Fork/Split: Message ID [" & SplitMessage & "]", Trace)
        End Using
    End Sub

    <Fact>
    Public Sub ShowTransactionShowsTheActivityLinesOfTheMessage()
        UseSampleLogs(LogDate)
        Using Window As frmMain = ShowWindow()
            Search(Window, "dave@", "")
            Dim Transaction() As String = Split(OpenFromResult(Window, LocalMessage, Window.ShowTransactionButton), vbLf)
            Assert.Equal("Message Trace", Transaction(0))
            Assert.Equal(4, Transaction.Count(Function(Line) Line.Contains(vbTab & LocalMessage & vbTab)))
        End Using
    End Sub

End Class
