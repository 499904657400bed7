Namespace Global.MailEnable.Forms

    ''' <summary>
    ''' The trace window (a text box and a Close button) showing a given caption and text.
    ''' </summary>
    Friend Class TextMessageDialog
        Inherits Global.METracker.frmTrace

        Public Sub New(ByVal Title As String, ByVal Message As String)

            MyBase.New()

            Me.Text = Title
            Me.txtTrace.Text = Message

        End Sub

    End Class

End Namespace
