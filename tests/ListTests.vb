' Jobs 1 to 5: what the control lists, and the thumbnails it draws.
Public Class ListTests
    ''' <summary>
    ''' Compares colours as packed ARGB integers, because Color equality also weighs whether a
    ''' colour is a named one, so Color.Red would not equal the same colour read back from a bitmap.
    ''' </summary>
    Private Shared Function Pixel(ByVal _Bmp As Bitmap, ByVal _X As Integer, ByVal _Y As Integer) As Integer
        Return _Bmp.GetPixel(_X, _Y).ToArgb()
    End Function

    <Fact>
    Public Sub Folder_ListsItsFilesSorted()
        Using _List As New TestList
            Dim _Given() As String = _List.ShowFolder("c.png", "a.png", "b.png")
            ' The files are made in the order c, a, b, so _Given is {c, a, b}, and sorted by name
            ' that is {_Given(1), _Given(2), _Given(0)}.
            Dim _Want() As String = {_Given(1), _Given(2), _Given(0)}
            Assert.Equal(_Want, _List.AllFiles)
            ' The list carried by the completion event and the OzAllFiles property must agree.
            Assert.Equal(_Want, _List.OzAllFiles)

            ' A folder whose name holds square brackets must still list its one file under its
            ' exact path.
            Dim _Img As String = TestList.NewImage(Path.Combine(TestList.NewFolder(), "x[1]", "a.png"), 8, 8, Color.Green)
            _List.Build(Sub() _List.OzDirectory = Path.GetDirectoryName(_Img))
            Assert.Equal({_Img}, _List.AllFiles)
        End Using
    End Sub

    <Fact>
    Public Sub Folder_ThumbnailIsScaledIntoItsSizeAndCentred()
        Dim _Dir As String = TestList.NewFolder()
        TestList.NewImage(Path.Combine(_Dir, "wide.png"), 200, 100, Color.Red)
        Using _List As New TestList
            ' A 200x100 image scaled into 32x32 with its shape kept becomes 32x16, centred so rows
            ' 8 to 23 hold it: pixel (16,16) is red and pixel (16,2) is still transparent.
            _List.OzThumbnailSize = New Size(32, 32)
            _List.Build(Sub() _List.OzDirectory = _Dir)
            _List.ClickItem(0)
            ' Selected is the last selection event the host heard, and SelectedBitmap(0) is the
            ' thumbnail of the first selected item.
            Dim _Bmp As Bitmap = _List.Selected.SelectedBitmap(0)
            Assert.Equal(New Size(32, 32), _Bmp.Size)
            Assert.Equal(Color.Red.ToArgb(), Pixel(_Bmp, 16, 16))
            Assert.Equal(0, _Bmp.GetPixel(16, 2).A)
        End Using
    End Sub

    <Fact>
    Public Sub ThumbsFolder_IsUsedInsteadOfTheSource()
        Dim _Dir As String = TestList.NewFolder()
        TestList.NewImage(Path.Combine(_Dir, "a.png"), 32, 32, Color.Blue)
        ' The source is blue and its namesake under thumbs is red, so a red thumbnail shows the
        ' thumbs copy was read.
        TestList.NewImage(Path.Combine(_Dir, "thumbs", "a.png"), 32, 32, Color.Red)
        Using _List As New TestList
            _List.Build(Sub() _List.OzDirectory = _Dir)
            _List.ClickItem(0)
            Assert.Equal(Color.Red.ToArgb(), Pixel(_List.Selected.SelectedBitmap(0), 16, 16))
        End Using
    End Sub

    <Fact>
    Public Sub FileList_ReportsTheFirstPathAsGiven()
        Dim _Dir As String = TestList.NewFolder()
        Dim _B As String = TestList.NewImage(Path.Combine(_Dir, "b.png"), 8, 8, Color.Green)
        Dim _A As String = TestList.NewImage(Path.Combine(_Dir, "a.png"), 8, 8, Color.Green)
        Dim _Given As New List(Of String) From {_B, _A}
        Using _List As New TestList
            _List.Build(Sub() _List.OzSrcFiles = _Given)
            ' The first current event reports index 0 with the first path in the order given (_B),
            ' while AllFiles comes back sorted as {_A, _B}.
            Assert.Equal("current 0 " & _B, _List.Heard(0))
            Assert.Equal({_A, _B}, _List.AllFiles)

            ' The same list, changed by its owner, is given again.
            _Given.Remove(_B)
            _List.Build(Sub() _List.OzSrcFiles = _Given)
            Assert.Equal({_A}, _List.AllFiles)
        End Using
    End Sub

    <Fact>
    Public Sub Zip_ListsTheImagesDirectlyInTheFolderAndDecodesThem()
        ' Only a.png and b.png sit at the archive's root; sub/d.png is in a folder and notes.txt
        ' is not an image, so neither is expected.
        Dim _Zip As String = TestList.NewZip(Path.Combine(TestList.NewFolder(), "arc.zip"), "b.png", "a.png", "sub/d.png", "notes.txt")
        ' Listed paths use backslashes throughout, including the archive part, and each entry
        ' follows "::\".
        Dim _Arch As String = _Zip.Replace("/", "\")
        Using _List As New TestList
            _List.Build(Sub() _List.OzDirectory = _Zip & "::")
            Assert.Equal({_Arch & "::\a.png", _Arch & "::\b.png"}, _List.AllFiles)
            _List.ClickItem(0)
            ' Every entry holds NewZip's red PNG, so red here means the entry was decoded from
            ' inside the archive.
            Assert.Equal(Color.Red.ToArgb(), Pixel(_List.Selected.SelectedBitmap(0), 16, 16))

            _List.Build(Sub() _List.OzDirectory = _Zip & "::\sub")
            Assert.Equal({_Arch & "::\sub\d.png"}, _List.AllFiles)

            _List.OzEnableZip = False
            _List.Build(Sub() _List.OzDirectory = _Zip & "::")
            ' Build still returns, so the completion event was raised; with OzEnableZip off it
            ' carries no list at all.
            Assert.Null(_List.AllFiles)
        End Using
    End Sub

    <Fact>
    Public Sub Shortcut_ToAFolderListsIt_ToAFileReportsItsTarget()
        Dim _Dir As String = TestList.NewFolder()
        Dim _Img As String = TestList.NewImage(Path.Combine(_Dir, "a.png"), 32, 32, Color.Red)
        Dim _ToDir As String = TestList.NewShortcut(Path.Combine(TestList.NewFolder(), "dir.lnk"), _Dir)
        Dim _ToImg As String = TestList.NewShortcut(Path.Combine(TestList.NewFolder(), "img.lnk"), _Img)
        Using _List As New TestList
            _List.Build(Sub() _List.OzDirectory = _ToDir)
            Assert.Equal({_Img}, _List.AllFiles)

            ' A list holding one .lnk to an image: clicking it must report the target's path in
            ' both events, not the path of the .lnk.
            _List.Build(Sub() _List.OzSrcFiles = New List(Of String) From {_ToImg})
            ' Cleared after the build, so only the click's own events are left to compare.
            _List.Heard.Clear()
            _List.ClickItem(0)
            Assert.Equal({"current 0 " & _Img, "selected " & _Img}, _List.Heard)
            Assert.Equal(Color.Red.ToArgb(), Pixel(_List.Selected.SelectedBitmap(0), 16, 16))
        End Using
    End Sub
End Class
