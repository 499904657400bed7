Option Strict Off
Option Explicit On
Imports System.IO
Imports METracker

Namespace Global.MailEnable

    ''' <summary>
    ''' One message of a day's Activity log that matched modTrackMessage.LocateOrigin's criteria.
    ''' </summary>
    Public Class TrackMessageResult
        Public LogTime As String      ' Date and time of the message's first line in the log
        Public MessageID As String    ' Message ID
        Public Data As String         ' The details of its MAIL and RCPT lines
    End Class

End Namespace

Namespace Global.MailEnable.Administration

    Module modTrackMessage

        ' Activity log lines are tab-separated: date and time, SMTP-IN or SMTP-OU, message ID,
        ' local socket, remote IP, command, its details, response, bytes sent, bytes received.
        Private Const FIELD_LOGTIME As Integer = 0
        Private Const FIELD_DIRECTION As Integer = 1
        Private Const FIELD_MESSAGEID As Integer = 2
        Private Const FIELD_COMMAND As Integer = 5
        Private Const FIELD_DETAILS As Integer = 6

        Public Function GetLogPrefixFromConnectorCode(ByVal ConnectorCode As String) As String

            ' The "SF" connector writes its logs under the "POC" prefix, as in GetFilenameFromDate.
            If ConnectorCode = "SF" Then
                GetLogPrefixFromConnectorCode = "POC"
            Else
                GetLogPrefixFromConnectorCode = ConnectorCode
            End If

        End Function

        Public Function GetAvailableDates(ByVal ConnectorCode As String) As List(Of String)

            ' The yyMMdd dates of the connector's Activity logs, each once, oldest first.
            Dim DateList As New List(Of String)
            Dim sFilename As String
            Dim sDate As String

            ' Mono maps the "\" of a path when it opens a file but not when it lists a folder, so the
            ' folder is given with the platform's own separator.
            For Each sFilename In Directory.GetFiles(Replace(GetLoggingDirectory(ConnectorCode, "Activity"), "\", Path.DirectorySeparatorChar), GetLogPrefixFromConnectorCode(ConnectorCode) & "-Activity-*.log")

                ' "SMTP-Activity-030921w+4.log" and "SMTP-Activity-030921.log" are both of 030921.
                sDate = Left(GetYYMMDDFromActivityFileName(Path.GetFileName(sFilename)), 6)

                If Not DateList.Contains(sDate) Then
                    DateList.Add(sDate)
                End If

            Next

            DateList.Sort()

            Return DateList

        End Function

        Public Function LocateOrigin(ByVal ConnectorCode As String, ByVal StartDate As DateTime, ByVal Sender As String, ByVal Recipient As String, ByVal BacktraceMessage As Boolean) As List(Of TrackMessageResult)

            ' Lists the messages of the day's Activity log whose MAIL details hold the sender and
            ' one of whose RCPT details holds the recipient, without regard to case; an empty
            ' criterion is not applied. Inbound messages (SMTP-IN), or with BacktraceMessage the
            ' messages as they left the outgoing queue (SMTP-OU).
            Dim Results As New List(Of TrackMessageResult)
            Dim Messages As New Dictionary(Of String, TrackMessageResult)
            Dim SenderFound As New HashSet(Of String)
            Dim RecipientFound As New HashSet(Of String)
            Dim Fields() As String
            Dim Message As TrackMessageResult = Nothing
            Dim sDirection As String
            Dim sFilename As String

            If BacktraceMessage Then
                sDirection = "SMTP-OU"
            Else
                sDirection = "SMTP-IN"
            End If

            sFilename = GetLoggingDirectory(ConnectorCode, "Activity") & "\" & GetFilenameFromDate(ConnectorCode, "Activity", StartDate)

            Try

                Using sr As New StreamReader(New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))

                    Do While sr.EndOfStream = False

                        Fields = Split(sr.ReadLine(), vbTab)

                        If UBound(Fields) >= FIELD_DETAILS AndAlso Fields(FIELD_DIRECTION) = sDirection Then

                            ' Results keep the order in which the messages first appear
                            If Not Messages.TryGetValue(Fields(FIELD_MESSAGEID), Message) Then
                                Message = New TrackMessageResult
                                Message.LogTime = Fields(FIELD_LOGTIME)
                                Message.MessageID = Fields(FIELD_MESSAGEID)
                                Message.Data = ""
                                Messages.Add(Message.MessageID, Message)
                                Results.Add(Message)
                            End If

                            Select Case UCase(Fields(FIELD_COMMAND))
                                Case "MAIL"
                                    Message.Data = Trim(Message.Data & " " & Fields(FIELD_DETAILS))
                                    If InStr(1, Fields(FIELD_DETAILS), Sender, CompareMethod.Text) > 0 Then SenderFound.Add(Message.MessageID)
                                Case "RCPT"
                                    Message.Data = Trim(Message.Data & " " & Fields(FIELD_DETAILS))
                                    If InStr(1, Fields(FIELD_DETAILS), Recipient, CompareMethod.Text) > 0 Then RecipientFound.Add(Message.MessageID)
                            End Select

                        End If

                    Loop

                End Using

            Catch

                ' No log for that day: nothing to list

            End Try

            Results.RemoveAll(Function(Result) (Not String.IsNullOrEmpty(Sender) AndAlso Not SenderFound.Contains(Result.MessageID)) OrElse _
                                               (Not String.IsNullOrEmpty(Recipient) AndAlso Not RecipientFound.Contains(Result.MessageID)))

            Return Results

        End Function

        Public Function GetMessageTrace(ByVal StartDate As DateTime, ByVal MessageID As String, ByVal BacktraceMessage As Boolean, ByVal TraceOutput As System.Text.StringBuilder, ByRef EventTraced As Boolean) As Integer

            Dim SourceMessageID As String

            ' An outbound message is traced from the message it was requeued from
            If BacktraceMessage Then

                SourceMessageID = GetSourceMsgIDFromSMTPLogs(StartDate, MessageID)

                If Len(SourceMessageID) > 0 Then
                    TraceOutput.Append("Backtrace: Message ID [" & MessageID & "] was requeued from Message ID [" & SourceMessageID & "]" & vbNewLine & vbNewLine)
                    MessageID = SourceMessageID
                End If

            End If

            GetMessageTrace = WriteMessageTrace(StartDate, MessageID, TraceOutput)

            EventTraced = (TraceOutput.Length > 0)

        End Function

        Public Function GetTransaction(ByVal StartDate As DateTime, ByVal MessageID As String) As String

            ' The lines of the day's SMTP Activity log that hold the message ID
            Dim sresults As String = ""

            GetSMTPOutboundTransactionSMTPLog(StartDate, MessageID, sresults)

            Return sresults.TrimEnd(vbCr, vbLf)

        End Function

    End Module

End Namespace
