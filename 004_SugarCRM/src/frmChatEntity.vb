''' <summary>
''' Dialog form that reports its outcome through DialogResult: OK sets it before closing, and the
''' grid refuses to delete rows whose first cell is blank.
''' </summary>
Public Class frmChatEntity

    Public Sub SetAsNew()

    End Sub
    Public Sub SetFromMapping(ByRef MP As Sugar.EntityMapping)

    End Sub

    Private Sub GridFields_CellContentClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GridFields.CellContentClick

    End Sub

    Private Sub GridFields_UserDeletingRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowCancelEventArgs) Handles GridFields.UserDeletingRow
        ' Convert.ToString turns Nothing into an empty string, so a null or empty first cell both
        ' cancel the deletion.
        If Convert.ToString(e.Row.Cells(0).Value).Length.Equals(0) Then
            e.Cancel = True
        End If
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' No DialogResult is set here; closing a form shown with ShowDialog returns Cancel to the
        ' caller.
        Me.Close()
    End Sub
End Class
