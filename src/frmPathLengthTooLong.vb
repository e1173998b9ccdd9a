''' <summary>
''' Sets the form to 378 pixels high while the details box is checked, and 230 otherwise.
''' </summary>
Public Class frmPathLengthTooLong

    Private Sub chkDetails_CheckedChanged(sender As Object, e As EventArgs) Handles chkDetails.CheckedChanged
        If chkDetails.Checked Then
            Me.Height = 378
        Else
            Me.Height = 230
        End If
    End Sub
End Class
