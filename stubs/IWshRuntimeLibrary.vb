' Stand-in for Windows Script Host's COM library (IWshRuntimeLibrary), which Mono cannot load.
' Only the members OzTNLV calls: CreateShortcut reads the target path from the .lnk file itself
' (the Shell Link format's LinkInfo LocalBasePath).
Namespace IWshRuntimeLibrary
    Public Interface IWshShortcut
        ReadOnly Property TargetPath() As String
    End Interface

    Public Class WshShell
        Public Function CreateShortcut(ByVal PathLink As String) As IWshShortcut
            Return New WshShortcut(PathLink)
        End Function
    End Class

    Public Class WshShellClass
        Inherits WshShell
    End Class

    Friend Class WshShortcut
        Implements IWshShortcut
        Private _Target As String = ""

        Public Sub New(ByVal PathLink As String)
            If Not System.IO.File.Exists(PathLink) Then Exit Sub
            Dim _Dat() As Byte = System.IO.File.ReadAllBytes(PathLink)
            If _Dat.Length < &H4C OrElse BitConverter.ToInt32(_Dat, 0) <> &H4C Then Exit Sub
            Dim _Flags As Integer = BitConverter.ToInt32(_Dat, &H14)
            Dim _Pos As Integer = &H4C
            ' HasLinkTargetIDList: a 2-byte size, then the ID list.
            If (_Flags And 1) <> 0 Then _Pos += 2 + BitConverter.ToUInt16(_Dat, _Pos)
            ' HasLinkInfo: LocalBasePathOffset is at 0x10 inside LinkInfo.
            If (_Flags And 2) = 0 Then Exit Sub
            Dim _Start As Integer = _Pos + BitConverter.ToInt32(_Dat, _Pos + &H10)
            Dim _End As Integer = Array.IndexOf(_Dat, CByte(0), _Start)
            _Target = System.Text.Encoding.Default.GetString(_Dat, _Start, _End - _Start)
        End Sub

        Public ReadOnly Property TargetPath() As String Implements IWshShortcut.TargetPath
            Get
                Return _Target
            End Get
        End Property
    End Class
End Namespace
