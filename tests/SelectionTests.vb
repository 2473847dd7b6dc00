' Jobs 6, 7, 9 and 10: selection by click, keys, native change and code.
Public Class SelectionTests
    Private Shared Function Native(ByVal _List As TestList) As Integer()
        ' Sorted so that the comparisons do not depend on the order in which SelectedIndices
        ' returns the indices.
        Return _List.SelectedIndices.Cast(Of Integer).OrderBy(Function(i) i).ToArray()
    End Function

    <Fact>
    Public Sub Click_TogglesAnItem_CurrentFirst_SingleSelectionClearsThePrevious()
        Using _List As New TestList
            Dim _F() As String = _List.ShowFolder("a.png", "b.png", "c.png")
            _List.ClickItem(0)
            _List.ClickItem(1)
            ' Each click reports the current item before the selection, and in single selection
            ' the second click leaves only index 1.
            Assert.Equal({"current 0 " & _F(0), "selected " & _F(0), "current 1 " & _F(1), "selected " & _F(1)}, _List.Heard)
            Assert.Equal({1}, _List.Selected.SelectedIndex)
            ' Clicking the already selected item again clears it: no selected file, and nothing
            ' selected natively.
            _List.ClickItem(1)
            Assert.Null(_List.Selected.SelectedFile)
            Assert.Empty(Native(_List))
        End Using
    End Sub

    <Fact>
    Public Sub MultiSelect_SelectAllAndUnSelectAll_OnlyInMultipleSelection()
        Using _List As New TestList
            _List.ShowFolder("a.png", "b.png", "c.png")
            _List._SelectAll()
            ' Without OzMultiSelect, _SelectAll selects nothing.
            Assert.Empty(Native(_List))
            _List.OzMultiSelect = True
            _List._SelectAll()
            Assert.Equal({0, 1, 2}, Native(_List))
            _List._UnSelectAll()
            Assert.Empty(Native(_List))
        End Using
    End Sub

    <Fact>
    Public Sub MultiSelect_CtrlAInsertAndRightClickOffAnItem_SelectAllOrClearAll()
        Using _List As New TestList
            _List.ShowFolder("a.png", "b.png", "c.png")
            _List.OzMultiSelect = True
            ' PressKeys raises only OnKeyUp, so Ctrl+A is expected to act on key release.
            _List.PressKeys(Keys.Control Or Keys.A)
            Assert.Equal({0, 1, 2}, Native(_List))
            _List.PressKeys(Keys.Insert)
            Assert.Empty(Native(_List))
            ' (390,290) is near the bottom-right of the 400x300 form, away from the three items:
            ' with nothing selected a right click there selects all.
            _List.Mouse(MouseButtons.Right, New Point(390, 290))
            Assert.Equal({0, 1, 2}, _List.Selected.SelectedIndex)
            _List.ClickItem(1)
            ' With one item selected, the same right click clears the whole selection instead.
            _List.Mouse(MouseButtons.Right, New Point(390, 290))
            Assert.Null(_List.Selected.SelectedIndex)
            Assert.Empty(Native(_List))
        End Using
    End Sub

    <Fact>
    Public Sub NativeSelectionChange_IsMirroredAndReported()
        Using _List As New TestList
            Dim _F() As String = _List.ShowFolder("a.png", "b.png", "c.png")
            _List.ClickItem(0)
            ' Selecting through the native item must be mirrored, and in single selection it drops
            ' index 0.
            _List.Items(2).Selected = True
            Assert.Equal({_F(2)}, _List.Selected.SelectedFile)
            Assert.Equal({2}, Native(_List))
        End Using
    End Sub

    <Fact>
    Public Sub SelectedFile_SelectsTheListedPathsAndReadsThemBack()
        Using _List As New TestList
            Dim _F() As String = _List.ShowFolder("a.png", "b.png", "c.png")
            _List.OzSelectedFile = {Path.Combine(Path.GetTempPath(), "missing.png")}
            Assert.Empty(Native(_List))
            _List.OzMultiSelect = True
            ' The paths are given in the order 2, 0 but are read back in index order.
            _List.OzSelectedFile = {_F(2), _F(0)}
            Assert.Equal({0, 2}, Native(_List))
            Assert.Equal({_F(0), _F(2)}, _List.OzSelectedFile)
            ' In multiple selection, assigning {_F(1)} adds to the existing selection, giving 0, 1
            ' and 2.
            _List.OzSelectedFile = {_F(1)}
            Assert.Equal({0, 1, 2}, Native(_List))
            Assert.Equal({0, 1, 2}, _List.Selected.SelectedIndex)
        End Using
    End Sub
End Class
