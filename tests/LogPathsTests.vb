' Where the program reads its logs: modMELogPaths.GetLoggingDirectory and modConfig through the
' registry stand-in of stubs/.
Public Class LogPathsTests

    ''' <summary>
    ''' These are section headers of .reg-style text. UseRegistry writes them to the file named by
    ''' METRACKER_REGISTRY.
    ''' </summary>
    Private Const RootKey As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Mail Enable\Mail Enable]"
    Private Const ConnectorKey As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Mail Enable\Mail Enable\Connectors\SMTP]"
    Private Const TrackerKey As String = "[HKEY_LOCAL_MACHINE\SOFTWARE\Mail Enable\Mail Enable\Applications\METracker]"

    <Fact>
    Public Sub GetLoggingDirectoryTakesTheConnectorsFolderUnlessForced()
        ' The Debug folder comes from the connector's own key. The Activity folder is the root
        ' joined to "\SMTP" with a backslash, even on a forward-slash path.
        UseRegistry(RootKey, """Activity Log Directory""=""/logs/root""", ConnectorKey, """Debug Log File Directory""=""/logs/smtp-debug""")
        Assert.Equal("/logs/smtp-debug", GetLoggingDirectory("SMTP", "Debug"))
        Assert.Equal("/logs/root\SMTP", GetLoggingDirectory("SMTP", "Activity"))

        ' Setting the dword to 1 makes the Debug folder follow the root as well.
        UseRegistry(RootKey, """Activity Log Directory""=""/logs/root""", ConnectorKey, """Debug Log File Directory""=""/logs/smtp-debug""", TrackerKey, """Force Log Locations""=dword:00000001")
        Assert.Equal("/logs/root\SMTP", GetLoggingDirectory("SMTP", "Debug"))
    End Sub

    <Fact>
    Public Sub GetRegistryLongOfAStringValueIsZero()
        ' A value stored as the string "1" reads as 0, while dword 0000000a reads as 10.
        UseRegistry(TrackerKey, """Force Log Locations""=""1""", """Log Days""=dword:0000000a")
        Assert.Equal(0, GetRegistryLong("SOFTWARE\Mail Enable\Mail Enable\Applications\METracker", "Force Log Locations"))
        Assert.Equal(10, GetRegistryLong("SOFTWARE\Mail Enable\Mail Enable\Applications\METracker", "Log Days"))
    End Sub

    <Fact>
    Public Sub GetFilenameFromDateNamesTheConnectorsLog()
        ' The name is the log prefix, the log type and the yyMMdd date, each joined by "-", then
        ' ".log". The connector "SF" takes the "POC" prefix.
        Assert.Equal("SMTP-Debug-260305.log", GetFilenameFromDate("SMTP", "Debug", New Date(2026, 3, 5)))
        Assert.Equal("POC-Activity-261130.log", GetFilenameFromDate("SF", "Activity", New Date(2026, 11, 30)))
    End Sub

End Class
