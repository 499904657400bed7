' Stand-in for the members of the VB6 compatibility library (Microsoft.VisualBasic.Compatibility)
' that METracker calls; that library is not to be had off Windows.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ' VB6 reads the date letters of a style without regard to case ("YYMMDD"); .NET's own
        ' format strings take lower-case y and d, so those are lowered before handing on.
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            Return Microsoft.VisualBasic.Strings.Format(Expression, Style.Replace("Y", "y").Replace("D", "d"))
        End Function

        Public Function TwipsToPixelsX(ByVal X As Double) As Double
            Return X * ScreenDpi(True) / 1440
        End Function

        Public Function TwipsToPixelsY(ByVal Y As Double) As Double
            Return Y * ScreenDpi(False) / 1440
        End Function

        Public Function PixelsToTwipsX(ByVal X As Double) As Double
            Return X * 1440 / ScreenDpi(True)
        End Function

        Public Function PixelsToTwipsY(ByVal Y As Double) As Double
            Return Y * 1440 / ScreenDpi(False)
        End Function

        ' 1440 twips make an inch, so at 96 dpi a pixel is 15 twips.
        Private Function ScreenDpi(ByVal Horizontal As Boolean) As Single
            Using Screen As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(System.IntPtr.Zero)
                If Horizontal Then Return Screen.DpiX Else Return Screen.DpiY
            End Using
        End Function

    End Module

End Namespace
