' Implements a Windows Forms message-tracking window for the SMTP connector. On load it fills the
' date drop-down from the available log dates. A search passes the chosen date and the sender or
' recipient to modTrackMessage.LocateOrigin and lists the matches in ResultsList, storing each
' message ID in the row's Tag. The trace and transaction actions read that Tag and the selected
' date back out to query modTrackMessage. SetControlsState runs after load, after each search and
' after every selection change, so the buttons follow whether a date and a result row are
' selected.
Imports MailEnable.Administration
Imports MailEnable.Forms
Public Class frmMain

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Default to SMTP connector
        ListAvailableDates("SMTP")

        'Make sure controls are in correct state
        SetControlsState()

    End Sub

    ''' <summary>
    ''' Clears the drop-down and refills it with the dates returned for the given connector. Any
    ''' exception is swallowed, which can leave the list empty or only partly filled. With no
    ''' selection, SetControlsState keeps the search button disabled.
    ''' </summary>
    Private Sub ListAvailableDates(ByRef sConnector As String)

        Try

            Dim LogDate As String
            'Clear current dates
            DateInput.Items.Clear()

            'Get the new ones
            Dim DateList As List(Of String) = MailEnable.Administration.modTrackMessage.GetAvailableDates(sConnector)

            'Add the dates to the date selection drop down
            For Each LogDate In DateList

                ' Inserting at index 0 reverses the returned order. For example, A, B, C appear as
                ' C, B, A, so index 0 holds the last date returned.
                DateInput.Items.Insert(0, LogDate)

            Next

            'If we actually found some dates, select the newest one
            If DateInput.Items.Count > 0 Then
                DateInput.SelectedIndex = 0
            End If

        Catch ex As Exception

            'Nothing to do here

        End Try

    End Sub

    Private Sub SetControlsState()

        ' A search needs a selected date because GetSelectedDate parses SelectedItem. Tracing and
        ' showing a transaction need a selected row because they read its Tag.
        Me.SearchButton.Enabled = (Me.DateInput.SelectedIndex >= 0)
        Me.ShowTransactionButton.Enabled = (Me.ResultsList.SelectedItems.Count > 0)
        Me.TraceMessageButton.Enabled = (Me.ResultsList.SelectedItems.Count > 0)

    End Sub

    ''' <summary>
    ''' Builds the name as prefix-type-date.log. The prefix comes from the connector code, and the
    ''' date is written as two-digit year, month and day, so it matches the format GetSelectedDate
    ''' parses.
    ''' </summary>
    Private Function GetFilenameFromDate(ByVal ConnectorName As String, ByVal LogType As String, ByVal LogDate As DateTime) As String

        Return String.Format("{0}-{1}-{2}.log", MailEnable.Administration.modTrackMessage.GetLogPrefixFromConnectorCode(ConnectorName), LogType, LogDate.ToString("yyMMdd"))

    End Function

    ''' <summary>
    ''' Column one is the log time, followed by the message ID and data subitems. The ID is also
    ''' stored in Tag so the trace handlers can read it without knowing column positions. Returns
    ''' Nothing if building the row fails, and PerformSearch skips that row.
    ''' </summary>
    Private Function AddItemToSourceList(ByVal LogTime As String, ByVal MessageID As String, ByVal sData As String) As ListViewItem

        Dim FileItem As ListViewItem = Nothing

        Try

            FileItem = New ListViewItem(LogTime)
            FileItem.Tag = MessageID
            FileItem.SubItems.Add(MessageID)
            FileItem.SubItems.Add(sData)

        Catch ex As Exception

            FileItem = Nothing

        End Try

        Return FileItem

    End Function

    ''' <summary>
    ''' Returns 1 when any row was listed. Otherwise it falls off the end and returns the Integer
    ''' default of 0, which SearchButton_Click treats as no match.
    ''' </summary>
    Private Function PerformSearch(ByVal sConnectorCode As String, ByVal StartDate As DateTime, ByVal Sender As String, ByVal Recipient As String, Optional ByVal BacktraceMessage As Boolean = False) As Integer

        Dim TraceResults As List(Of MailEnable.TrackMessageResult)

        TraceResults = MailEnable.Administration.modTrackMessage.LocateOrigin(sConnectorCode, StartDate, Sender, Recipient, BacktraceMessage)
        ResultsList.Items.Clear()
        ' Suspends redrawing while rows are added. EndUpdate below must always follow.
        ResultsList.BeginUpdate()

        ' Rows are gathered first and added with a single AddRange, not one Add per result.
        Dim ResultsListItems As New List(Of ListViewItem)
        Dim TraceResult As MailEnable.TrackMessageResult
        Dim ListItem As ListViewItem

        For Each TraceResult In TraceResults
            ListItem = AddItemToSourceList(TraceResult.LogTime, TraceResult.MessageID, TraceResult.Data)
            If (Not ListItem Is Nothing) Then
                ResultsListItems.Add(ListItem)
            End If
        Next

        If ResultsListItems.Count > 0 Then
            ResultsList.Items.AddRange(ResultsListItems.ToArray)
        End If

        ResultsList.EndUpdate()

        If ResultsList.Items.Count > 0 Then
            Return 1
        End If

    End Function

    ''' <summary>
    ''' Reads the SMTP Debug log for the given date line by line and stops at the first line
    ''' containing "requeued as [SourceMessageID]". It returns the bracketed ID that follows
    ''' "ME-I0018: [" on that line, or an empty string if there is no such line or the file cannot
    ''' be read.
    ''' </summary>
    Private Function GetSourceMsgIDFromSMTPLogs(ByVal StartDate As Date, ByVal SourceMessageID As String) As String

        Dim LogLine As String
        Dim NewMessageID As String
        Dim FilePath As String

        FilePath = modMELogPaths.GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

        NewMessageID = ""

        Try

            ' FileShare.ReadWrite allows the file to be opened while another process still has it
            ' open for writing.
            Using oFile As New System.IO.StreamReader(System.IO.File.Open(FilePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite))
                Dim StartPos As Integer
                Dim EndPos As Integer

                While (Not oFile.EndOfStream) AndAlso (String.IsNullOrEmpty(NewMessageID))

                    LogLine = oFile.ReadLine

                    If InStr(1, LogLine, "requeued as [" & SourceMessageID & "]") Then
                        StartPos = InStr(1, LogLine, "ME-I0018: [")
                        If StartPos > 1 Then
                            ' InStr positions start at 1. For "T ME-I0018: [ABC] requeued as
                            ' [XYZ]", the marker starts at 3 and has length 11, so StartPos
                            ' becomes 14. The next "]" is at 17, and Mid(14, 3) gives "ABC".
                            StartPos = StartPos + Len("ME-I0018: [")
                            EndPos = InStr(StartPos + 1, LogLine, "]")
                            If EndPos > 1 Then
                                NewMessageID = Mid(LogLine, StartPos, EndPos - StartPos)
                            End If
                        End If
                    End If

                End While

            End Using

        Catch ex As Exception

            NewMessageID = ""

        End Try

        Return NewMessageID

    End Function

    Private Function GetSelectedDate() As DateTime
        ' Expects the drop-down item to be a yyMMdd string and parses it with the invariant
        ' culture. It throws if nothing is selected or the text does not match that format.
        Return DateTime.ParseExact(CStr(DateInput.SelectedItem), "yyMMdd", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SearchButton.Click

        ' At least one of sender and recipient must be given; either one alone is enough.
        If String.IsNullOrEmpty(Me.SenderInput.Text) AndAlso String.IsNullOrEmpty(Me.RecipientInput.Text) Then

            MessageBox.Show( _
                "You must enter either a sender or recipient in order to track a message.", _
                "Search Criteria Required", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error)

        Else

            ' The button stays disabled and the wait cursor shows while the search runs. Both are
            ' restored afterwards, and SetControlsState then re-evaluates the buttons because the
            ' results list has been replaced.
            Me.SearchButton.Enabled = False
            Cursor.Current = Cursors.WaitCursor

            If PerformSearch("SMTP", GetSelectedDate, Me.SenderInput.Text, Me.RecipientInput.Text, Me.BacktraceCheckBox.Checked) = 0 Then

                MessageBox.Show("Could not find messages matching the criteria specified", _
                    "No Matching Messages", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Information)

            End If

            Cursor.Current = Cursors.Default
            Me.SearchButton.Enabled = True

            SetControlsState()

        End If

    End Sub

    Private Sub DateInput_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DateInput.SelectedIndexChanged

        SetControlsState()

    End Sub

    Private Sub TraceSelectedMessage()

        Dim OriginMessageID As String
        Dim TrackerOutput As New System.Text.StringBuilder

        Dim OriginDate As DateTime

        If ResultsList.SelectedItems.Count > 0 Then

            OriginMessageID = ""
            Cursor.Current = Cursors.WaitCursor

            ' From here on, errors do not throw. Execution continues to the next statement with
            ' Err set, and Err.Number decides between tracing and reporting the error. The setting
            ' stays active for the rest of the procedure, so errors in GetMessageTrace or in the
            ' dialog are also passed over.
            On Error Resume Next

            OriginDate = GetSelectedDate()
            OriginMessageID = CStr(ResultsList.SelectedItems(0).Tag)
            If Err.Number = 0 Then
                Dim bEventTraced As Boolean = False
                Dim transactCount As Integer
                ' GetMessageTrace writes into TrackerOutput and bEventTraced and returns a count.
                ' The dialog opens only when the count is non-zero and bEventTraced is True. A
                ' non-zero count with bEventTraced False shows nothing.
                transactCount = MailEnable.Administration.modTrackMessage.GetMessageTrace(OriginDate, OriginMessageID, BacktraceCheckBox.Checked, TrackerOutput, bEventTraced)
                If transactCount = 0 Then

                    MessageBox.Show("Unable to trace message. Message does not seem to have been routed through MailEnable queues.", "Unable To Trace Message", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else

                    If bEventTraced Then

                        Dim oTextDisp As New MailEnable.Forms.TextMessageDialog("Message Trace", TrackerOutput.ToString)
                        oTextDisp.ShowDialog()

                    End If

                End If
                Cursor.Current = Cursors.Default

            Else

                Cursor.Current = Cursors.Default
                MsgBox("Unable to process selected origin. Error (" & Err.Number & ") " & Err.Description, MsgBoxStyle.Information, "MailEnable Message Tracking Utility")

            End If

        End If

    End Sub

    Private Sub TraceMessageButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TraceMessageButton.Click

        TraceSelectedMessage()

    End Sub

    ''' <summary>
    ''' Activating a row, for example by double-click or Enter, runs the same trace as the Trace
    ''' button.
    ''' </summary>
    Private Sub ResultsList_ItemActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResultsList.ItemActivate

        TraceSelectedMessage()

    End Sub

    Private Sub ResultsList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResultsList.SelectedIndexChanged

        SetControlsState()

    End Sub

    ''' <summary>
    ''' Fetches the transaction text for the selected date and the message ID in the row's Tag. An
    ''' empty result is reported as not found. Any exception during the lookup is shown in a message
    ''' box instead of propagating.
    ''' </summary>
    Private Sub ShowTransactionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShowTransactionButton.Click

        Dim OriginMessageID As String
        Dim TrackerOutput As System.Text.StringBuilder
        Dim TrackerResult As String
        Dim OriginDate As DateTime

        If ResultsList.SelectedItems.Count > 0 Then

            TrackerResult = ""

            Try

                TrackerOutput = New System.Text.StringBuilder
                Cursor.Current = Cursors.WaitCursor

                OriginDate = GetSelectedDate()

                OriginMessageID = CStr(ResultsList.SelectedItems(0).Tag)

                TrackerResult = MailEnable.Administration.modTrackMessage.GetTransaction(OriginDate, OriginMessageID)

                If String.IsNullOrEmpty(TrackerResult) Then

                    MessageBox.Show("Unable to locate message details in from selected origin.", "Unable To Locate Message", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Else

                    TrackerOutput.Append(TrackerResult & ControlChars.CrLf)

                    Dim oTextDisp As New MailEnable.Forms.TextMessageDialog("Message Trace", TrackerOutput.ToString)
                    oTextDisp.ShowDialog()

                End If

                Cursor.Current = Cursors.Default

            Catch ex As Exception

                MessageBox.Show("Unable to process selected origin. Error: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End Try

        End If

    End Sub
End Class
