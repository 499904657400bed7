' Shows trace text in a text box and keeps that box and its Close button fitted to the window each
' time the window is resized.
Imports MailEnable.Administration
Imports MailEnable.Forms
Imports Microsoft.VisualBasic.Compatibility

Friend Class frmTrace
	Inherits System.Windows.Forms.Form
	
	Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
		Close()
	End Sub
	
	Private Sub frmTrace_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
		
		On Error Resume Next
		
		' Sizes are worked out in twips and converted back to pixels, so the box stays 280 twips
		' narrower than the window.
		txtTrace.Width = CInt(VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(Me.Width) - 280))
		
		txtTrace.Height = CInt(VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(Me.Height) - VB6.PixelsToTwipsY(cmdClose.Height) - 850))
		
		cmdClose.Left = CInt(VB6.TwipsToPixelsX(VB6.PixelsToTwipsX(Me.Width) - VB6.PixelsToTwipsX(cmdClose.Width) - 200))
		
		' The button's top is taken from the box height plus 250 twips, so the button moves down
		' as the box grows.
		cmdClose.Top = CInt(VB6.TwipsToPixelsY(VB6.PixelsToTwipsY(txtTrace.Height) + 250))
		
	End Sub
	
	Private Sub frmTrace_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		
	End Sub
End Class
