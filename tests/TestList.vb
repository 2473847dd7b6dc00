' The host's part in the tests: the control on a shown Form, its events recorded, and messages
' pumped while a test waits, because the control raises events from its worker and uses Invoke.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestList
    Inherits OzTNLV
    Implements IDisposable

    Public ReadOnly Heard As New List(Of String)
    Public AllFiles() As String
    Public Completed As Boolean
    Public Selected As OzSelectedIndexChangedEventArgs
    Private ReadOnly _Form As New Form With {.Size = New Size(400, 300), .StartPosition = FormStartPosition.Manual}

    Public Sub New(Optional ByVal _Top As Integer = 0)
        _Form.Location = New Point(0, _Top)
        Dock = DockStyle.Fill
        _Form.Controls.Add(Me)
        _Form.Show()
        Pump(100)
    End Sub

    Private Sub Me_Completed(ByVal sender As Object, ByVal e As OzMakeListViewCompletedEventArgs) Handles Me.OzMakeListViewCompleted
        AllFiles = e.AllFiles
        Completed = True
    End Sub

    Private Sub Me_Current(ByVal sender As Object, ByVal e As OzCurrentIndexChangedEventArgs) Handles Me.OzCurrentIndexChanged
        Heard.Add("current " & e.CurrentIndex & " " & e.CurrentFile)
    End Sub

    Private Sub Me_Selected(ByVal sender As Object, ByVal e As OzSelectedIndexChangedEventArgs) Handles Me.OzSelectedIndexChanged
        Selected = e
        Heard.Add("selected " & If(e.SelectedFile Is Nothing, "", String.Join(",", e.SelectedFile)))
    End Sub

    Private Sub Me_Directory(ByVal sender As Object, ByVal e As OzDirectoryChangedEventArgs) Handles Me.OzDirectoryChanged
        Heard.Add("directory " & e.CurrentDirectory)
    End Sub

    ''' <summary>Runs a request that rebuilds the list, waits for it and lets the items paint.</summary>
    Public Sub Build(ByVal _Request As Action)
        Completed = False
        _Request()
        WaitFor(Function() Completed)
        Pump(300)
    End Sub

    ''' <summary>Lists a new folder of small green PNGs with these names; returns their paths as named.</summary>
    Public Function ShowFolder(ByVal ParamArray _Names() As String) As String()
        Dim _Dir As String = NewFolder()
        Dim _Files() As String = _Names.Select(Function(n) NewImage(Path.Combine(_Dir, n), 8, 8, Color.Green)).ToArray()
        Build(Sub() OzDirectory = _Dir)
        Return _Files
    End Function

    Public Sub WaitFor(ByVal _Cond As Func(Of Boolean))
        Dim _End As DateTime = DateTime.Now.AddSeconds(10)
        While Not _Cond() AndAlso DateTime.Now < _End
            Pump(10)
        End While
        Assert.True(_Cond(), "timed out")
    End Sub

    Public Sub Pump(ByVal _Ms As Integer)
        Dim _End As DateTime = DateTime.Now.AddMilliseconds(_Ms)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop While DateTime.Now < _End
    End Sub

    Public Sub Press(ByVal _Button As MouseButtons, ByVal _Pnt As Point)
        OnMouseDown(New MouseEventArgs(_Button, 1, _Pnt.X, _Pnt.Y, 0))
    End Sub

    Public Sub Mouse(ByVal _Button As MouseButtons, ByVal _Pnt As Point)
        Press(_Button, _Pnt)
        OnMouseUp(New MouseEventArgs(_Button, 1, _Pnt.X, _Pnt.Y, 0))
    End Sub

    Public Sub ClickItem(ByVal _Idx As Integer)
        Dim _Rect As Rectangle = GetItemRect(_Idx)
        Mouse(MouseButtons.Left, New Point(_Rect.X + _Rect.Width \ 2, _Rect.Y + _Rect.Height \ 2))
    End Sub

    Public Sub Drop(ByVal ParamArray _Files() As String)
        OnDragDrop(New DragEventArgs(New DataObject(DataFormats.FileDrop, _Files), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    Public Sub PressKeys(ByVal _Keys As Keys)
        OnKeyUp(New KeyEventArgs(_Keys))
    End Sub

    ''' <summary>Draws item _Idx through the control's own draw event onto a new bitmap, _Top pixels down.</summary>
    Public Function DrawItemImage(ByVal _Idx As Integer, Optional ByVal _Top As Integer = 0) As Bitmap
        Dim _Bmp As New Bitmap(120, 100 + _Top)
        Using _Grp As Graphics = Graphics.FromImage(_Bmp)
            OnDrawItem(New DrawListViewItemEventArgs(_Grp, Items(_Idx), New Rectangle(0, _Top, 120, 100), _Idx, 0))
        End Using
        Return _Bmp
    End Function

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        _Form.Dispose()
    End Sub

    ' Files the tests make for themselves.
    Public Shared Function NewFolder() As String
        Dim _Dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(_Dir)
        Return _Dir
    End Function

    ''' <summary>A PNG of one colour. Not BMP: libgdiplus reads no resolution from BMP files.</summary>
    Public Shared Function NewImage(ByVal _File As String, ByVal _W As Integer, ByVal _H As Integer, ByVal _Col As Color) As String
        Directory.CreateDirectory(Path.GetDirectoryName(_File))
        Using _Bmp As New Bitmap(_W, _H)
            Using _Grp As Graphics = Graphics.FromImage(_Bmp)
                _Grp.Clear(_Col)
            End Using
            _Bmp.Save(_File, Imaging.ImageFormat.Png)
        End Using
        Return _File
    End Function

    ''' <summary>A ZIP holding a red 16x16 PNG under each entry name given.</summary>
    Public Shared Function NewZip(ByVal _Zip As String, ByVal ParamArray _Entries() As String) As String
        Dim _Png() As Byte = File.ReadAllBytes(NewImage(_Zip & ".png", 16, 16, Color.Red))
        Using _Arc As New Ionic.Zip.ZipFile
            For Each _Entry As String In _Entries
                _Arc.AddEntry(_Entry, _Png)
            Next
            _Arc.Save(_Zip)
        End Using
        Return _Zip
    End Function

    ''' <summary>A .lnk file holding only the header and LinkInfo with its LocalBasePath.</summary>
    Public Shared Function NewShortcut(ByVal _File As String, ByVal _Target As String) As String
        Dim _Lnk(&H4C + &H1C - 1) As Byte
        _Lnk(0) = &H4C
        _Lnk(&H14) = 2
        _Lnk(&H4C + &H10) = &H1C
        File.WriteAllBytes(_File, _Lnk.Concat(System.Text.Encoding.Default.GetBytes(_Target & vbNullChar)).ToArray())
        Return _File
    End Function
End Class
