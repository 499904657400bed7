Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.Win32
Imports System.IO
Imports MailEnable.Administration

Module modMain

    ''' <summary>
    ''' One entry per requeued copy found in the debug log. GetRouteInformationFromSMTPLogs fills
    ''' only MessageID and TargetDomain.
    ''' </summary>
    Public Structure MERoute
        Dim MessageID As String       ' Message ID for this conenctor code
        Dim ConnectorCode As String   ' 3 diginit connector code if for list direct to queues. Blank for smtp
        Dim MessageDate As String     ' Date of activity
        Dim RouteData As String       ' A string representing the full log text (used for debugging)
        Dim TargetDomain As String    ' The domain the message is being routed to
        Dim EventDate As String       ' DateTime of the event in the logs.
    End Structure

    Public Function ConvertYYMMDDToDate(ByVal sDate As String) As Date

        '*************************************************************************************
        '*
        '* Function          : ConvertYYMMDDToDate
        '*
        '* Date created      : Thu Jul 17 17:40:12 2003
        '*
        '* Description       : Convert a YYMMDD representation of a date into a DATE
        '*
        '* Parameters        : sDate  - YYMMDD as a string
        '*
        '* Returns           : sDate Converted to a DATE
        '*
        '*************************************************************************************
        'Created: Thu Jul 17 17:40:12 2003
        'Modified: Thu Jul 17 17:40:13 2003
        '

        Dim sYear As Short
        Dim sDay As Short
        Dim sMonth As Short

        On Error Resume Next

        '-------------------------------------------------------------------------------
        ' Work out the year
        '-------------------------------------------------------------------------------
        sYear = 2000 + (CInt(Mid(sDate, 1, 2)))
        sMonth = CInt(Mid(sDate, 3, 2))
        sDay = CInt(Mid(sDate, 5, 2))

        ' DateSerial rolls out-of-range parts forward, e.g. month 13 becomes January of the next
        ' year. Parse errors are suppressed, so malformed input returns a date rather than
        ' raising.
        ConvertYYMMDDToDate = DateSerial(sYear, sMonth, sDay)


    End Function


    Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String

        '*************************************************************************************
        '*
        '* Function          : GetListItem
        '*
        '* Date created      : Sat Aug 23 11:01:00 2003
        '*
        '* Description       : Gets an item from a list (where list separator is defined)
        '*
        '* Parameters        : ItemList - Item List
        '*                     Delimiter - Delimiter value
        '*                     ItemNumber - Item Number (1 based)
        '*
        '*************************************************************************************
        'Created: Sat Aug 23 11:01:01 2003
        'Modified: Sat Aug 23 11:01:01 2003
        '
        Dim Results() As String

        On Error Resume Next

        ' ItemNumber is 1-based. GetListItem("SMTP-Activity-030921.log", "-", 3) gives
        ' "030921.log". An index past the end is swallowed and returns Nothing.
        Results = Split(ItemList, Delimiter)


        ' Get the list result
        GetListItem = Results(ItemNumber - 1)

    End Function

    Public Function GetDateFromFileName(ByRef FileName As String) As Date

        '*************************************************************************************
        '*
        '* Function          : GetDateFromFileName
        '*
        '* Date created      : Thu Oct 09 10:33:49 2003
        '*
        '* Description       : Gets the date the yymmddd parer of the activity log filename
        '*
        '* Parameters        : Filename
        '*
        '* Returns           : Filename Date
        '*
        '*************************************************************************************
        'Created: Thu Oct 09 10:33:49 2003
        'Modified: Thu Oct 09 10:33:49 2003

        ' Gets the date from the activity log file name (SMTP-Activity-030921w+4.log);
        ' OR (SMTP-Activity-021124.log)
        Dim sDate As String

        ' "SMTP-Activity-030921w+4.log" yields "030921w+4". Only its first six characters are read
        ' by ConvertYYMMDDToDate, so the suffix is ignored.
        sDate = GetYYMMDDFromActivityFileName(FileName)

        ' Convert to a date
        GetDateFromFileName = ConvertYYMMDDToDate(sDate)

    End Function


    Function LeadingZeros(ByRef ExpectedLen As Short, ByRef ActualLen As Short) As String
        '-----------------------------------------------------------------------------
        ' Return the leading zero's if required
        '-----------------------------------------------------------------------------
        ' [in]      ExpectedLen, how long is the string to be
        '           ActualLen, how long is the string
        '-----------------------------------------------------------------------------
        On Error Resume Next

        ' A negative count raises inside New String and is suppressed. The result is then Nothing,
        ' which concatenates as "", so values already long enough get no padding.
        LeadingZeros = New String("0"c, ExpectedLen - ActualLen)

    End Function

    Public Function GetYYMMDDFromActivityFileName(ByRef FileName As String) As String

        Dim sDate As String

        ' Gets the date from the activity log file name (SMTP-Activity-030921w+4.log);
        ' OR (SMTP-Activity-021124.log)

        If InStr(1, FileName, "Activity") > 0 Then
            ' The date is the third "-" separated field, cut at the first ".". A name with fewer
            ' than three fields gives Nothing.
            sDate = GetListItem(FileName, "-", 3)
            sDate = GetListItem(sDate, ".", 1)
        Else
            sDate = GetListItem(FileName, "-", 3)
            sDate = GetListItem(sDate, ".", 1)
        End If

        GetYYMMDDFromActivityFileName = sDate


    End Function

    Public Function GetFilenameFromDate(ByVal ConnectorName As String, ByVal LogType As String, ByVal LogDate As DateTime) As String

        '*************************************************************************************
        '*
        '* Function          : GetFilenameFromDate
        '*
        '* Date created      : Thu Jul 17 17:40:45 2003
        '*
        '* Description       : Format similar to Activity-030921.log
        '*                     From a filename, generate the connector activity log file for this DATE
        '*
        '* Parameters        : Connector name
        '*                     Date
        '*                     Log Type
        '*
        '*************************************************************************************
        'Created: Thu Jul 17 17:40:46 2003
        'Modified: Thu Jul 17 17:40:46 2003

        Dim file As String
        Dim szMonth As String
        Dim szDay As String
        Dim szYear As String

        Dim LeadingZeroLen As Short
        Dim StringLen As Short

        ' Take into account single digit months
        LeadingZeroLen = 2
        ' Assumes a year from 2000 on: 2003 gives "3", padded to "03".
        StringLen = Len(CStr(Year(LogDate) - 2000))

        '-------------------------------------------------------------------------------
        ' Y2K Patch
        '-------------------------------------------------------------------------------
        szYear = LeadingZeros(LeadingZeroLen, StringLen) & ((Year(LogDate) - 2000))

        LeadingZeroLen = 2
        StringLen = Len(CStr(Month(LogDate)))

        '-------------------------------------------------------------------------------
        ' Y2K Patch
        '-------------------------------------------------------------------------------
        szMonth = LeadingZeros(LeadingZeroLen, StringLen) & Month(LogDate)

        LeadingZeroLen = 2
        StringLen = Len(CStr(VB.Day(LogDate)))

        '-------------------------------------------------------------------------------
        ' Y2K Patch
        '-------------------------------------------------------------------------------
        szDay = LeadingZeros(LeadingZeroLen, StringLen) & VB.Day(LogDate)

        ' The "SF" connector writes its logs under the "POC" prefix. Other connectors use their
        ' own name.
        If ConnectorName = "SF" Then
            file = "POC-" + LogType + "-" + szYear + szMonth + szDay + ".log"
        Else
            ' ("SMTP", "Debug", 21 Sep 2003) gives "SMTP-Debug-030921.log".
            file = ConnectorName + "-" + LogType + "-" + szYear + szMonth + szDay + ".log"
        End If

        GetFilenameFromDate = file

    End Function

    Function GetSMTPOutboundTransactionSMTPLog(ByVal StartDate As System.DateTime, _
                                             ByVal SourceMessageID As String, _
                                             ByRef sresults As String) As Integer

        Dim slogLine As String
        Dim sr As StreamReader
        Dim f As FileStream
        Dim sFilename As String

        ' Extract information from the MAIL Enable SMTP Outbound Queue Logs

        sFilename = GetLoggingDirectory("SMTP", "Activity") & "\" & GetFilenameFromDate("SMTP", "Activity", StartDate)

        ' Open file
        On Error Resume Next
        f = New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        sr = New StreamReader(f)

        ' if error, return 0
        If Err.Number <> 0 Then
            GetSMTPOutboundTransactionSMTPLog = 0
            Exit Function
        End If
        On Error GoTo 0

        Do While sr.EndOfStream = False

            slogLine = sr.ReadLine()

            ' The match is a case-sensitive substring test anywhere in the line. An empty ID
            ' matches every line, because InStr returns 1 for an empty search string.
            If InStr(1, slogLine, SourceMessageID) Then
                ' Lines are appended to whatever sresults already holds. Callers clear it before
                ' each call.
                sresults = sresults & slogLine & vbCrLf
            End If
        Loop

        sr.Close()
        f.Close()

        ' The test covers the accumulated text, so content passed in also counts as a hit.
        If Len(sresults) > 0 Then
            GetSMTPOutboundTransactionSMTPLog = 1
        Else
            GetSMTPOutboundTransactionSMTPLog = 0
        End If

    End Function

    Public Function GetConnectorQueueDirectory(ByVal ConnectorName As String, _
                                              ByVal QueueName As String) As String


        ' The result is root\ConnectorName\QueueName, built from the connector root registry
        ' value.
        GetConnectorQueueDirectory = GetQueueDirectory() & "\" & ConnectorName & "\" & QueueName

    End Function

    Public Function GetNumRoutes(ByRef MERoutes() As MERoute) As Integer

        Dim ret As Integer
        Dim lSize As Integer

        ret = 0


        ' On error, there are zero elements in the array
        On Error Resume Next

        ' UBound raises on an array that was never dimensioned, so that case counts as zero
        ' routes. A UBound of 2 means 3 routes.
        lSize = UBound(MERoutes)

        If Err.Number = 0 Then
            ret = lSize + 1
        End If

        ' Must be unitialized (we trap any errors here)
        On Error Resume Next

        GetNumRoutes = ret


    End Function

    Public Function GetRouteInformationFromSMTPLogs(ByVal StartDate As System.DateTime, _
                                                    ByVal SourceMessageID As String, _
                                                    ByRef MERoutes() As MERoute) As Integer
        '*************************************************************************************
        '*
        '* Function          : GetRouteInformationFromSMTPLogs
        '*
        '* Date created      : Thu Jul 17 17:40:24 2003
        '*
        '* Description       : Tracks and traces ME Messages through the system, returns
        '*                     details for the new queues etc.
        '*
        '*                     For example, the original ID may be 46411dc6f7514a9db8d045596ef43e3b
        '*                     This function would return ID's like 4123642207240129 after
        '*                     resubmission to queues.
        '*
        '* Parameters        : StartDate - Start date (GMT) for the original SMTP event
        '*                     MessageID - Original Source MEssage ID
        '*
        '* Returns           : MERoutes - An array of routes, one per requeued message.
        '*                     The return code is 1 if any routes were found, otherwise 0
        '*
        '*************************************************************************************
        'Created: Thu Jul 17 17:40:25 2003
        'Modified: Thu Jul 17 17:40:25 2003

        Dim slogLine As String
        Dim lCount As Integer
        Dim lDCount As Integer


        Dim f As FileStream
        Dim sr As StreamReader
        Dim sFilename As String


        ' Extract information from the MAIL Enable SMTP Queue Debug Logs

        ' Calculate first IIS file required
        sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

        Try
            ' Open file
            f = New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(f)

            ' if error, return 0
            If Err.Number <> 0 Then
                GetRouteInformationFromSMTPLogs = 0
                Exit Function
            End If

            Do While sr.EndOfStream = False

                slogLine = sr.ReadLine()

                ' Look for the original ID in the DEBUG logs and related lines in the debug logs
                '
                ' current187] requeued as [ebdba9d4848a42c3abfd18cc1521541a].
                ' ebdba9d4848a42c3abfd18cc1521541a] target domain [domain]
                '
                ' ME-I0034: [current187] added message to list with id [current188].]
                ' ME-I0035: [  598] begining multi domain list delivery for message [current188].]
                ' ME-I0035: [  598] begining multi domain list delivery target domain [domain].]
                ' ME-I0036: [  598] finished multi domain list delivery for message [c:\win2kroot\mailroot\queues\connectors\SMTP\delivery\current187].]
                ' ME-I0032: [ 8812] start processing archived delivery message [current187].]
                ' ME-I0035: [ 8812] begining multi domain list delivery for message [c:\win2kroot\mailroot\queues\connectors\SMTP\delivery\current188].]
                ' ME-I0035: [ 8812] begining multi domain list delivery target domain [domain].]
                '
                ' Also look for multiple instances of message IDS (the SMTP Inbound connector processes one SMTP inbound message ID at a time,
                ' and depending upon the number of recepients, creates a MessageID per domain (and resusbmits to the MTA).
                '
                ' for example, the original ID may be 46411dc6f7514a9db8d045596ef43e3b

                ' 499] return message to recipients (arrivalhost: t@x.y).]
                ' 499] end generation of result message to recipients.]
                ' 499] requeued as [46489edccfd849c691d8d4ed615d81e5].
                '
                ' 46489edccfd849c691d8d4ed615d81e5] sent to remote domain. (arrivalhost: z@z.y.)]
                ' 46489edccfd849c691d8d4ed615d81e5] delivered to remote domain.]
                ' 499] end processing delivery message.]


                If InStr(1, slogLine, "[" & SourceMessageID & "]", vbBinaryCompare) Then

                    ' Now we have to look for ME-I0018 lines because the destination is broken
                    ' up into multi-lines.
                    If InStr(1, slogLine, "ME-I0018:", vbBinaryCompare) <> 0 Then

                        ' Every matching ME-I0018 line adds one route, even when it has neither
                        ' marker below. That route's fields then stay empty.
                        lDCount = lDCount + 1
                        ' lDCount starts at 0 on each call, so the caller's array is overwritten
                        ' from index 0 and resized to the number of hits, in log order.
                        ReDim Preserve MERoutes(lDCount - 1)
                        ' Just get the ID section

                        ' First of all, get the requeued if this is a split message
                        If InStr(1, slogLine, "requeued as [", vbBinaryCompare) > 1 Then
                            ' Get Message ID
                            MERoutes(lDCount - 1).MessageID = Mid(slogLine, InStr(1, slogLine, "requeued as [", vbBinaryCompare) + Len("requeued as ["))
                            MERoutes(lDCount - 1).MessageID = GetListItem(MERoutes(lDCount - 1).MessageID, "]", 1)
                        End If

                        ' Get the targetdomain
                        If InStr(1, slogLine, "target domain [", vbBinaryCompare) > 1 Then
                            ' first parse past the target domain, and then parse the domain by "]"

                            ' Get target domain
                            MERoutes(lDCount - 1).TargetDomain = Mid(slogLine, InStr(1, slogLine, "target domain [", vbBinaryCompare) + Len("target domain ["))
                            MERoutes(lDCount - 1).TargetDomain = GetListItem(MERoutes(lDCount - 1).TargetDomain, "]", 1)
                        End If

                        ' The return value is only a found flag (1 or 0). The route count comes
                        ' from GetNumRoutes.
                        lCount = 1

                    End If


                End If

            Loop


            sr.Close()
            f.Close()

        Catch

        End Try

        ' A missing file or read error is swallowed. Routes already collected are kept and the
        ' flag reflects them.
        GetRouteInformationFromSMTPLogs = lCount

    End Function

    Public Function GetSourceMsgIDFromSMTPLogs(ByVal StartDate As System.DateTime, _
                                             ByVal SourceMessageID As String) As String


        ' Called in the case of a resbmit.  The SourceMessage ID provided is from the new message
        ' (resbumitted).  The StartDateTime is a date for the filename to help the function find the first
        ' match in the queue logs.
        '
        ' This function is needed because METracker supports both SMTP resubmission within the SMTP connector
        ' and recreating the SMTP transaction within the METracker utility.
        '
        ' For example, use resubmission within the SMTP connector on message ID 46489edccfd849c691d8d4ed615d81e5:-
        '
        ' 46489edccfd849c691d8d4ed615d81e5] sent to remote domain. (arrivalhost: z@z.y.)]       <-- Original message ID
        ' 46489edccfd849c691d8d4ed615d81e5] delivered to remote domain.]
        ' 499] end processing delivery message.]
        '
        ' 699] return message to recipients (arrivalhost: t@x.y).]
        ' 699] end generation of result message to recipients.]
        ' 699] requeued as [46489edccfd849c691d8d4ed615d81e5].                                  <-- NEW message, would normally use this new message
        '
        ' In the above example, we should also be calling the function on the message 46489edccfd849c691d8d4ed615d81e5,
        ' which has been requeued within the SMTP Connector as 46489edccfd849c691d8d4ed615d81e5.
        '


        Dim slogline As String
        Dim sResult As String


        Dim f As FileStream
        Dim sr As StreamReader
        Dim sFilename As String


        '----------------------------------------------------------------------------------------
        ' Default the return result to empty
        '----------------------------------------------------------------------------------------
        sResult = ""


        ' Extract information from the MAIL Enable SMTP Queue Debug Logs


        ' Calculate first IIS file required
        sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

        Try
            '----------------------------------------------------------------------------------------
            ' Open file, find the original message ID, if its there, get the original ID from 
            ' the requeued as output from SMTP connector (it should be in brackets)
            '----------------------------------------------------------------------------------------
            f = New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(f)

            Do While sr.EndOfStream = False

                slogline = sr.ReadLine()

                ' The requeued ID must match exactly, including the closing bracket. Only the
                ' first such line in the file is used.
                If InStr(1, slogline, "requeued as [" & SourceMessageID & "]", vbBinaryCompare) Then

                    Dim nIndx As Integer
                    Dim nIndxE As Integer

                    ' we know that we have requeued as for this message ID. Lets carry on down the chain using the original
                    ' ID. For example:-
                    ' 0000] requeued as [18cd06971a164cfc9382f6ddb402a043].]

                    ' We will get the the 18cd06971a164cfc9382f6ddb402a043 part

                    ' first, take past the ME-I0018 entry
                    nIndx = InStr(1, slogline, "ME-I0018: [", vbBinaryCompare)

                    If nIndx > 1 Then
                        ' move past the ME-I0018 entry
                        nIndx = nIndx + Len("ME-I0018: [")

                        ' now find the closing "]"
                        nIndxE = InStr(nIndx + 1, slogline, "]", vbBinaryCompare)

                        ' parse the string
                        ' [499] return message to recipients (arrivalhost: t@x.y).]
                        ' [499] end generation of result message to recipients.]
                        ' [499] requeued as [46489edccfd849c691d8d4ed615d81e5].

                        If nIndxE > 1 Then
                            sResult = Mid(slogline, nIndx, nIndxE - nIndx)
                            Exit Do
                        End If
                    End If
                End If

            Loop

            sr.Close()
            f.Close()

        Catch

        End Try

        ' An empty string means no match, no readable file, or an error while reading.
        GetSourceMsgIDFromSMTPLogs = sResult


    End Function

    Public Function GetDebugInformationFromSMTPLogs(ByVal StartDate As System.DateTime, _
                                            ByVal SourceMessageID As String, _
                                             ByRef sResults As String) As Integer
        '*************************************************************************************
        '*
        '* Function          : GetDebugInformationFromSMTPLogs
        '*
        '* Date created      : Thu Jul 17 17:40:38 2003
        '*
        '* Description       : Extracts all lines for a given message ID
        '*
        '* Parameters        : StartDate - Start date
        '*                     MessageID - Message ID
        '*
        '*************************************************************************************
        'Created: Thu Jul 17 17:40:39 2003
        'Modified: Thu Jul 17 17:40:39 2003

        Dim slogLine As String
        Dim lCount As Integer

        Dim f As FileStream
        Dim sr As StreamReader
        Dim sFilename As String

        lCount = 0


        ' Extract information from the MAIL Enable SMTP Queue Debug Logs

        ' Calculate first IIS file required
        sFilename = GetLoggingDirectory("SMTP", "Debug") & "\" & GetFilenameFromDate("SMTP", "Debug", StartDate)

        Try
            ' Open file
            f = New FileStream(sFilename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            sr = New StreamReader(f)

            ' if error, return 0
            If Err.Number <> 0 Then
                GetDebugInformationFromSMTPLogs = 0
                Exit Function
            End If

            Do While sr.EndOfStream = False

                slogLine = sr.ReadLine()

                ' Look for the original ID in the DEBUG logs and related lines in the debug logs
                '
                ' [current187] requeued as [ebdba9d4848a42c3abfd18cc1521541a].
                ' [ebdba9d4848a42c3abfd18cc1521541a] target domain [domain]
                '
                If InStr(1, slogLine, SourceMessageID, vbBinaryCompare) Then
                    ' Appends to the caller's buffer. The return value reflects only matches found
                    ' in this call.
                    sResults = sResults & slogLine & vbCrLf
                    lCount = 1
                End If
            Loop

            sr.Close()
            f.Close()

        Catch

        End Try

        ' Any error is swallowed, and lines gathered before it are still returned.
        GetDebugInformationFromSMTPLogs = lCount

    End Function

    Function WriteMessageTrace(ByVal AcLogTime As Date, ByVal MessageID As String, ByVal TraceOutput As System.Text.StringBuilder) As Integer

        ' Writes what the trace window shows for one day's logs: the Fork/Split line, then a
        ' Queued line, the outbound delivery lines and the debug lines for each route. Returns
        ' the number of routes, 0 when the message was not requeued that day.

        Dim sresults As String
        Dim nReturn As Integer
        Dim Routes() As MERoute
        Dim lNumR As Integer
        Dim i As Integer

        ' Only the day's debug log is searched for the split. Later lookups for its routes
        ' reuse the same AcLogTime, so they read only that day's files.
        If GetRouteInformationFromSMTPLogs(AcLogTime, MessageID, Routes) = 1 Then

            ' This counts matched ME-I0018 lines, which can include routes with no requeued
            ' ID.
            lNumR = GetNumRoutes(Routes)

            TraceOutput.Append("Fork/Split: Message ID [" & MessageID & "] requeued/split into " & lNumR & " messages for delivery to target domains." & vbNewLine)

            For i = 0 To lNumR - 1

                ' output ME debug log information from the SMTP queue (connector)
                TraceOutput.Append(Routes(i).EventDate & " Queued: Message ID [" & MessageID & "] queued for delivery to the domain [" & Routes(i).TargetDomain & "] at the SMTP Outbound Queue with a new Message ID of [" & Routes(i).MessageID & "]" & vbNewLine & vbNewLine)

                ' output ME activity log information from the SMTP queue (connector)
                sresults = ""
                nReturn = GetSMTPOutboundTransactionSMTPLog(AcLogTime, Routes(i).MessageID, sresults)
                If nReturn = 1 Then

                    TraceOutput.Append("Status: SMTP Outbound Delivery details for Message ID [" & Routes(i).MessageID & "] to domain [" & Routes(i).TargetDomain & "] follow below: " & vbNewLine)

                    TraceOutput.Append(sresults & vbCrLf)


                End If

                ' output debug lines relaying to this message ID
                sresults = ""
                nReturn = GetDebugInformationFromSMTPLogs(AcLogTime, Routes(i).MessageID, sresults)
                If nReturn = 1 Then

                    TraceOutput.Append(vbCrLf & "Debug delivery information for Message ID [" & MessageID & "] " & vbNewLine)
                    TraceOutput.Append(sresults & vbCrLf)

                End If
            Next i

        End If

        WriteMessageTrace = lNumR

    End Function

    Sub SetTraceOutput(ByVal sString As String)

        frmTrace.txtTrace.Text = ""

    End Sub

    Sub WriteTraceOutput(ByVal sString As String)

        ' Text is appended with no separator, so callers supply their own line breaks.
        frmTrace.txtTrace.Text = frmTrace.txtTrace.Text & sString


    End Sub

    Sub ShowTraceOutput()

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        ' ShowDialog blocks until the trace window is closed, so Main ends only after the user
        ' dismisses it.
        frmTrace.ShowDialog()

    End Sub

    Sub Main()


        Dim nResult As Integer
        Dim nFirstDateMinus As Short
        Dim bContinue As Boolean

        Dim WasOutput As Boolean

        Dim Params() As String

        Dim TraceText As System.Text.StringBuilder
        Dim AcLogTime As Date
        Dim Link As String
        Dim MessageID As String

        WasOutput = False

        ' With no command line the interactive form is shown, and End terminates the program when
        ' it closes.
        If Len(Command()) <= 0 Then
            frmMain.ShowDialog()
            End
        End If

        ' Arguments are split on single spaces. Fewer than two tokens exits silently, and a double
        ' space yields an empty MessageID.
        Params = Split(Command(), " ")

        If UBound(Params) < 1 Then
            End
        End If

        Link = Params(0)
        MessageID = Params(1)

        ' Perform backtrace if required
        nFirstDateMinus = 0

        If InStr(1, UCase(Command()), "/BACKTRACE") > 1 Then

        End If

        ' Get the current date/time
        bContinue = True


        Do While bContinue

            ' Get the current date
            AcLogTime = ConvertYYMMDDToDate(VB6.Format(DateAdd(DateInterval.Day, nFirstDateMinus, Now()), "YYMMDD"))

            TraceText = New System.Text.StringBuilder
            nResult = WriteMessageTrace(AcLogTime, MessageID, TraceText)

            If nResult > 0 Then

                WriteTraceOutput(TraceText.ToString())
                WasOutput = True

                ' break out of the while loop
                bContinue = False

            Else

                ' Each "Yes" moves one more day back, with no lower limit. "No" ends the loop with
                ' nothing shown if no day matched.
                If MsgBox("Could not find the start point in the logs for this message for date " & AcLogTime & ". Do you wish to search the previous days logs?", vbQuestion Or vbYesNo, "Warning") = vbYes Then
                    nFirstDateMinus = nFirstDateMinus - 1
                Else
                    bContinue = False
                End If

            End If
        Loop

        ' The trace window opens only when at least one split was written.
        If WasOutput Then
            ShowTraceOutput()
        End If

    End Sub

End Module
