''' <summary>
''' Lets the user move report names between an available list, filled with six placeholder entries
''' on load, and a display list, shifting the selected item from one box to the other in either
''' direction.
''' </summary>
Public Class frmReports
    Private Sub frmReports_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lstbxReports.Items.Add("One")
        lstbxReports.Items.Add("Two")
        lstbxReports.Items.Add("Three")
        lstbxReports.Items.Add("Four")
        lstbxReports.Items.Add("Five")
        lstbxReports.Items.Add("Six")
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click
        'Add report
        If lstbxReports.SelectedItem IsNot Nothing Then
            ' The item is added before it is removed, because removing it first would clear the
            ' selection and leave nothing to add.
            lstbxDisplay.Items.Add(lstbxReports.SelectedItem)
            lstbxReports.Items.Remove(lstbxReports.SelectedItem)
        End If
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemove.Click
        If lstbxDisplay.SelectedItem IsNot Nothing Then
            lstbxReports.Items.Add(lstbxDisplay.SelectedItem)
            lstbxDisplay.Items.Remove(lstbxDisplay.SelectedItem)
        End If
    End Sub

    ''' <summary>
    ''' End stops the whole application at once, not just this form.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End

    End Sub

    Private Sub cmdShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShow.Click
    End Sub
End Class
