' Windows Forms dialog around a field grid that blocks the user from deleting rows whose first
' cell is blank, with OK and Cancel both closing the form.
Imports MSD2011
Public Class frmChatEntity
    Public Sub SetAsNew()

    End Sub
    Public Sub SetFromMapping(ByRef MP As EntityMapping)

    End Sub
    Private Sub GridFields_CellContentClick(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles GridFields.CellContentClick

    End Sub

    Private Sub GridFields_UserDeletingRow(sender As Object, e As System.Windows.Forms.DataGridViewRowCancelEventArgs) Handles GridFields.UserDeletingRow
        ' OrElse short-circuits, so ToString is only called when the first cell holds a value;
        ' Nothing or an empty string cancels the deletion.
        If e.Row.Cells(0).Value Is Nothing OrElse e.Row.Cells(0).Value.ToString.Length = 0 Then
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Closing here is the same as Cancel, with no values read back from the grid.
    ''' </summary>
    Private Sub btnOK_Click(sender As System.Object, e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
