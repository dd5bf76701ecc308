Namespace pmMessageBoxes
    ''' <summary>
    ''' The program's message boxes.
    ''' </summary>
    Public Class DialogMgr
        ''' <summary>
        ''' One shared instance, made when the class is first used; Instance always returns it.
        ''' </summary>
        Private Shared ReadOnly mInstance As New DialogMgr

        Public Shared Function Instance() As DialogMgr
            Return mInstance
        End Function

        ''' <summary>
        ''' MessageBox.Show takes the text before the title, the reverse of this method's order.
        ''' </summary>
        Public Sub ErrorBox(ByVal title As String, ByVal text As String)
            MessageBox.Show(text, title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>
        ''' OK to continue, Cancel to stop.
        ''' </summary>
        Public Function ContinueCancelBox(ByVal title As String, ByVal text As String) As DialogResult
            ' Closing the box with Esc or its close button also gives Cancel.
            Return MessageBox.Show(text, title, MessageBoxButtons.OKCancel, MessageBoxIcon.Warning)
        End Function
    End Class
End Namespace
