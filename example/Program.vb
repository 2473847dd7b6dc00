' The control's host: one Form with OzTNLV docked to fill it, showing the path given on the command
' line (a folder, archive.zip::, archive.zip::\sub or a .lnk). Each Oz event is printed on one line.
Module Program
    Private WithEvents _List As OzTNLV.OzTNLV

    <STAThread>
    Public Sub Main(ByVal args() As String)
        Dim _Form As New Form With {.Text = "OzTNLV", .Size = New Size(640, 480)}
        _List = New OzTNLV.OzTNLV With {.Dock = DockStyle.Fill}
        _Form.Controls.Add(_List)
        If args.Length > 0 Then _List.OzDirectory = args(0)
        Application.Run(_Form)
    End Sub

    Private Function _Join(ByVal _Items As IEnumerable) As String
        If _Items Is Nothing Then Return ""
        Return String.Join(" | ", _Items.Cast(Of Object))
    End Function

    Private Sub _List_OzMakeListViewCompleted(ByVal sender As Object, ByVal e As OzTNLV.OzMakeListViewCompletedEventArgs) Handles _List.OzMakeListViewCompleted
        Console.WriteLine("OzMakeListViewCompleted: " & _Join(e.AllFiles))
    End Sub

    Private Sub _List_OzCurrentIndexChanged(ByVal sender As Object, ByVal e As OzTNLV.OzCurrentIndexChangedEventArgs) Handles _List.OzCurrentIndexChanged
        Console.WriteLine("OzCurrentIndexChanged: " & e.CurrentIndex & " " & e.CurrentFile)
    End Sub

    Private Sub _List_OzSelectedIndexChanged(ByVal sender As Object, ByVal e As OzTNLV.OzSelectedIndexChangedEventArgs) Handles _List.OzSelectedIndexChanged
        Console.WriteLine("OzSelectedIndexChanged: " & _Join(e.SelectedIndex) & " : " & _Join(e.SelectedFile))
    End Sub

    Private Sub _List_OzDirectoryChanged(ByVal sender As Object, ByVal e As OzTNLV.OzDirectoryChangedEventArgs) Handles _List.OzDirectoryChanged
        Console.WriteLine("OzDirectoryChanged: " & e.CurrentDirectory)
    End Sub
End Module
