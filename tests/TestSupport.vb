Imports System.IO

' The tests share the registry stand-in's settings file (an environment variable) and the forms.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport

    ' Messages of the sample logs in stubs/sample/SMTP: one from alice@example.com split to
    ' example.org and example.net, its first outbound copy, and one from dave@example.net that
    ' was never requeued.
    Public Const SplitMessage As String = "6f1e2d3c4b5a49688778695a4b3c2d1e"
    Public Const FirstRoute As String = "9a8b7c6d5e4f40312233445566778899"
    Public Const SecondRoute As String = "0c1d2e3f4a5b46c7d8e9fa0b1c2d3e4f"
    Public Const LocalMessage As String = "3b4c5d6e7f8041929aabbccddeeff001"

    ' Points the registry stand-in at a new log folder holding the sample logs under each of
    ' the given dates, and returns the folder.
    Function UseSampleLogs(ByVal ParamArray Dates() As Date) As String
        Dim Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim Sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "sample", "SMTP")
        Directory.CreateDirectory(Path.Combine(Root, "SMTP"))
        For Each LogDate As Date In Dates
            For Each LogType As String In {"Activity", "Debug"}
                File.Copy(Path.Combine(Sample, "SMTP-" & LogType & "-261201.log"), Path.Combine(Root, "SMTP", "SMTP-" & LogType & "-" & LogDate.ToString("yyMMdd") & ".log"))
            Next
        Next
        UseRegistry("[HKEY_LOCAL_MACHINE\SOFTWARE\Mail Enable\Mail Enable]", """Activity Log Directory""=""" & Root & """")
        Return Root
    End Function

    Sub UseRegistry(ByVal ParamArray Lines() As String)
        Dim RegistryFile As String = Path.GetTempFileName()
        File.WriteAllLines(RegistryFile, Lines)
        Environment.SetEnvironmentVariable("METRACKER_REGISTRY", RegistryFile)
    End Sub

    ' Runs Open and shuts the window that it opens (the trace window through its Close button),
    ' returning that window's caption and, for the trace window, its text.
    Function CloseWindowOpenedBy(ByVal Open As Action) As String
        Dim Seen As String = Nothing
        Dim Watch As New Timer With {.Interval = 50}
        AddHandler Watch.Tick, Sub()
                                   Dim Opened As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                   If TypeOf Opened Is frmMain Then Return
                                   Watch.Stop()
                                   Seen = Opened.Text
                                   If TypeOf Opened Is frmTrace Then
                                       Seen &= vbLf & DirectCast(Opened, frmTrace).txtTrace.Text
                                       DirectCast(Opened, frmTrace).cmdClose.PerformClick()
                                   Else
                                       Opened.Close()
                                   End If
                               End Sub
        Watch.Start()
        Open()
        Watch.Stop()
        Return Seen
    End Function

End Module
