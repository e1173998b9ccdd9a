''' <summary>
''' Moves each selected file in lvFiles into the "Retry" or "Ignore" group, depending on which
''' button is pressed; pressing again reassigns it.
''' </summary>
Public Class frmFileNotCopied

    Private Sub cmdRetry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRetry.Click
        Dim it As ListViewItem
        For Each it In lvFiles.SelectedItems
            ' The group is looked up by its key, so a group with this name must already exist in
            ' lvFiles.
            it.Group = lvFiles.Groups("Retry")
        Next it
    End Sub

    Private Sub cmdIgnore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdIgnore.Click
        Dim it As ListViewItem
        For Each it In lvFiles.SelectedItems
            it.Group = lvFiles.Groups("Ignore")
        Next it
    End Sub
End Class
