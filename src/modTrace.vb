' Supplies the queue root directory from the connectors registry key, and returns a fixed
' placeholder string if the lookup raises an error.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module modTrace
    Public MEStatsIsLicensed As Integer

    Function GetQueueDirectory() As String

        Dim sRoot As String

        On Error GoTo Error_Handler

        sRoot = GetRegistryString("SOFTWARE\Mail Enable\Mail Enable\Connectors", "Connector Root Directory", "")


        GetQueueDirectory = sRoot

        Exit Function

Error_Handler:
        Err.Clear()

        ' GetConnectorQueueDirectory appends connector and queue names to this value, so on
        ' failure its paths are built from this placeholder.
        GetQueueDirectory = "Default Value"

    End Function

End Module
