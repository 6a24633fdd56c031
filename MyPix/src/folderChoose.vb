' Folder picker: the combo box lists the top-level folders, the list box lists the selected
' folder's subfolders, and choosing a subfolder writes the joined path to the registry value that
' Main's ListPictures reads.
Imports System.IO
Imports Microsoft.Win32

Public Class folderChoose

    Private Sub folderChoose_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            Dim sfold As String
            For Each sfold In Directory.GetDirectories(Path.DirectorySeparatorChar)
                ComboBox1.Items.Add(sfold)
            Next
            ' Selecting the first entry raises SelectedIndexChanged, so the list box is filled at
            ' once; an empty root throws here and is swallowed.
            ComboBox1.SelectedItem = ComboBox1.Items(0)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

        Try
            ListBox1.Items.Clear()
            Dim sfold As String
            For Each sfold In Directory.GetDirectories(ComboBox1.SelectedItem)
                ' The parent path is removed but the leading separator kept, so "\Media\Camera"
                ' shows as "\Camera" and joining both restores the full path.
                ListBox1.Items.Add(sfold.Replace(ComboBox1.SelectedItem, ""))
            Next
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged

        Try
            Dim rk = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\CalleBex\Widgets\MyPix")
            ' Saved on every list selection, so no confirm button is needed; the last entry chosen
            ' before closing takes effect.
            rk.SetValue("MyPictures", ComboBox1.SelectedItem & ListBox1.SelectedItem)
            rk.Close()
            rk = Nothing
        Catch ex As Exception

        End Try

    End Sub
End Class
