Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module modMELogPaths
    ' Common code to allow users to choose to override the default ME installation choices for the location of various logs
    ' and other directories.
    Function GetModuleRegistryRoot(ByVal sModule As String) As String
        '------------------------------------------------------------------------------------------
        ' Get the root registry key for the module (dependent upon module)
        '------------------------------------------------------------------------------------------
        ' Paramters:    sModule - The module name (mtamsgs, mtalbl etc.)
        ' Returns:      Registry Root
        '------------------------------------------------------------------------------------------
        Select Case sModule.ToUpper
            ' sModule is upper-cased first, so this match ignores case. The Case Else path keeps
            ' the caller's casing: "SMTP" gives ...\Connectors\SMTP.
            Case "MTA"
                GetModuleRegistryRoot = "SOFTWARE\Mail Enable\Mail Enable\Agents\MTA"
            Case "MTAFILTER"
                GetModuleRegistryRoot = "SOFTWARE\Mail Enable\Mail Enable\Agents\MTA\Filters\MTAFILTER"
            ' MEAVGEN shares the MTAFILTER key rather than having one of its own.
            Case "MEAVGEN"
                GetModuleRegistryRoot = "SOFTWARE\Mail Enable\Mail Enable\Agents\MTA\Filters\MTAFILTER"
            Case Else
                GetModuleRegistryRoot = "SOFTWARE\Mail Enable\Mail Enable\Connectors" & "\" & sModule
        End Select
    End Function
    Public Function GetLoggingDirectory(ByVal Service As String, ByVal LogType As String) As String

        '*************************************************************************************
        '*
        '* Function          : GetLoggingDirectory
        '*
        '* Date created      : Thu Jul 24 14:03:40 2003
        '*
        '* Parameters        : Service  - Service to return location for (MTA, IMAP, POP)
        '*                     Log Type - ACTIVITY, DEBUG or W3C
        '*
        '* Returns           : Logging directory
        '*
        '*************************************************************************************
        'Created: Thu Jul 24 14:03:40 2003
        'Modified: Thu Jul 24 14:03:40 2003
        '

        Dim sLoggingLocation As String = String.Empty
        Dim sRegistryKey As String = String.Empty
        Dim bForceLogLocation As Boolean


        Try
            ' LogType is matched case-sensitively, so "Activity" is recognised but "ACTIVITY" is
            ' not. "Report" reads the same registry value as "Activity".
            Select Case LogType
                Case "Activity"
                    sRegistryKey = "Activity Log Directory"
                Case "Debug"
                    sRegistryKey = "Debug Log File Directory"
                Case "W3C"
                    sRegistryKey = "W3C Logging Directory"
                Case "Report"
                    sRegistryKey = "Activity Log Directory"
            End Select

            ' An unrecognised LogType leaves the key empty, and the function then returns an empty
            ' string.
            If Not String.IsNullOrEmpty(sRegistryKey) Then

                '-------------------------------------------------------------------------------
                ' First check if the registry key is over-ride
                '-------------------------------------------------------------------------------
                bForceLogLocation = GetRegistryLong("SOFTWARE\Mail Enable\Mail Enable\Applications\METracker", _
                                           "Force Log Locations") <> 0


                '-------------------------------------------------------------------------------
                ' Get the trace directory path
                '-------------------------------------------------------------------------------
                If Not bForceLogLocation Then
                    ' When Force Log Locations is non-zero this per-module lookup is skipped, so
                    ' the default below is always used.
                    sLoggingLocation = GetRegistryString(GetModuleRegistryRoot(Service), _
                                               sRegistryKey, "")
                End If

                '-------------------------------------------------------------------------------
                ' If the trace directory is still empty, use the default
                '-------------------------------------------------------------------------------
                If String.IsNullOrEmpty(sLoggingLocation) Then
                    ' The default is the global activity root plus the service name, whatever the
                    ' log type. A root of R with Service "SMTP" gives R\SMTP.
                    sLoggingLocation = GetRegistryString("SOFTWARE\Mail Enable\Mail Enable", "Activity Log Directory", "") & _
                          "\" & Service
                End If
            End If

        Catch ex As Exception

        End Try

        ' Any exception is swallowed, so callers get whatever path was built so far, possibly
        ' empty.
        Return sLoggingLocation

    End Function

End Module
