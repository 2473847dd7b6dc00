' Jobs 8, 11, 12 and 13: how items are drawn, and files dropped in and dragged out.
Public Class LookAndDragTests
    ''' <summary>
    ''' Counts the pixels in _Rect that _Match accepts; Right and Bottom are exclusive, so a 13x13
    ''' box at (0,35) visits x 0 to 12 and y 35 to 47.
    ''' </summary>
    Private Shared Function Count(ByVal _Bmp As Bitmap, ByVal _Rect As Rectangle, ByVal _Match As Func(Of Color, Boolean)) As Integer
        Dim _N As Integer = 0
        For _X As Integer = _Rect.Left To _Rect.Right - 1
            For _Y As Integer = _Rect.Top To _Rect.Bottom - 1
                If _Match(_Bmp.GetPixel(_X, _Y)) Then _N += 1
            Next
        Next
        Return _N
    End Function

    <Fact>
    Public Sub Draw_SelectedNameInOzSelectedColor_OnOzBackColor()
        Using _List As New TestList
            _List.ShowFolder("a.png")
            _List.OzSelectedColor = Color.Blue
            _List.OzBackColor = Color.Yellow
            _List.ClickItem(0)
            Dim _Bmp As Bitmap = _List.DrawItemImage(0)
            ' (119,99) is the bottom-right pixel of the 120x100 item bounds, so the background is
            ' expected to fill the bounds to their very edge.
            Assert.Equal(Color.Yellow.ToArgb(), _Bmp.GetPixel(119, 99).ToArgb())
            ' Strongly blue pixels, taken to be the selected name's text, are looked for only from
            ' row 32 down to the bottom of the bounds.
            Assert.NotEqual(0, Count(_Bmp, New Rectangle(0, 32, 120, 68), Function(c) c.B > 180 AndAlso c.R < 60 AndAlso c.G < 60))
        End Using
    End Sub

    <Fact>
    Public Sub CheckBox_IsDrawnPerItem_CheckedWhenSelected()
        ' Ink is any pixel that is not white, so a count of 0 means every pixel of the 13x13 box
        ' was painted white.
        Dim _Box As New Rectangle(0, 35, 13, 13)
        Dim _Ink As Func(Of Color, Boolean) = Function(c) c.ToArgb() <> Color.White.ToArgb()
        Using _List As New TestList
            _List.ShowFolder("a.png")
            Assert.Equal(0, Count(_List.DrawItemImage(0), _Box, _Ink))
            _List.OzCheckBox = True
            Dim _Unchecked As Integer = Count(_List.DrawItemImage(0), _Box, _Ink)
            _List.ClickItem(0)
            Dim _Checked As Integer = Count(_List.DrawItemImage(0), _Box, _Ink)
            Assert.NotEqual(0, _Unchecked)
            ' Selecting the item must add a check mark, so the checked box shows more ink than the
            ' unchecked one.
            Assert.True(_Checked > _Unchecked, "no check mark")

            ' An item with no thumbnail keeps its check box inside its own bounds.
            Dim _Txt As String = Path.Combine(TestList.NewFolder(), "b.txt")
            File.WriteAllText(_Txt, "")
            _List.Build(Sub() _List.OzSrcFiles = New List(Of String) From {_Txt})
            ' Drawn 50 pixels down, the box is looked for at (0,50), which shows it follows the
            ' item's bounds rather than a fixed top.
            Assert.NotEqual(0, Count(_List.DrawItemImage(0, 50), New Rectangle(0, 50, 13, 13), _Ink))
        End Using
    End Sub

    <Fact>
    Public Sub Drop_AZipBecomesTheDirectory_FilesBecomeTheList()
        Dim _Dir As String = TestList.NewFolder()
        Dim _Zip As String = TestList.NewZip(Path.Combine(_Dir, "arc.zip"), "a.png")
        Dim _Img As String = TestList.NewImage(Path.Combine(_Dir, "a.png"), 16, 16, Color.Red)
        Using _List As New TestList
            _List.Build(Sub() _List.Drop(_Zip))
            ' A dropped archive is reported as the new directory and then listed like "arc.zip::".
            Assert.Equal("directory " & _Zip, _List.Heard(0))
            Assert.Equal({_Zip.Replace("/", "\") & "::\a.png"}, _List.AllFiles)

            ' missing.png is never created, so only _Img is expected to survive into the list.
            _List.Build(Sub() _List.Drop(_Img, Path.Combine(_Dir, "missing.png")))
            Assert.Equal({_Img}, _List.AllFiles)
        End Using
    End Sub

    <Fact>
    Public Sub Drag_CarriesTheSelectedFilesToAnotherControl_NotBackToItself()
        ' _Dst's form is placed at y 400, below _Src's form at y 0, so screen point (200,500)
        ' falls on _Dst.
        Using _Src As New TestList, _Dst As New TestList(400)
            Dim _File As String = _Src.ShowFolder("a.png")(0)
            _Src.ClickItem(0)
            ' The item's centre is turned into screen coordinates because xdotool moves the real
            ' pointer.
            Dim _Rect As Rectangle = _Src.RectangleToScreen(_Src.GetItemRect(0))
            Dim _X As Integer = _Rect.X + _Rect.Width \ 2, _Y As Integer = _Rect.Y + _Rect.Height \ 2
            ' A bare move over the items first, then a press on the selected item, a move with the
            ' button held and a release over the other control: real pointer events, from xdotool.
            Dim _Xdo As Process = Process.Start("xdotool", String.Format(
                "mousemove 300 200 sleep 0.2 mousemove {0} {1} sleep 0.2 mousedown 1 sleep 0.3 mousemove {2} {3} " &
                "sleep 0.3 mousemove 200 500 sleep 0.3 mousemove 210 510 sleep 0.3 mouseup 1", _X, _Y, _X + 20, _Y + 20))
            ' Waits for _Dst to finish building the list from the drop, then for xdotool's
            ' remaining steps to end.
            _Dst.WaitFor(Function() _Dst.Completed)
            _Xdo.WaitForExit()
            Assert.Equal({_File}, _Dst.AllFiles)

            _Src.Heard.Clear()
            _Src.Press(MouseButtons.Left, _Src.PointToClient(New Point(_X, _Y)))
            _Src.Drop(Path.GetDirectoryName(_File))
            ' A press on _Src followed by a drop onto _Src itself is expected to raise no event at
            ' all.
            Assert.Empty(_Src.Heard)
        End Using
    End Sub
End Class
