' Shows image thumbnails in a virtual-mode ListView, built from a folder, a folder inside a zip
' archive (paths written as archive::entry) or a list of files. Setting OzDirectory or OzSrcFiles
' calls _MakList, which queues the path on _Q_Dir and pulses the background loop. That loop clears
' the control on the UI thread, then starts a thread that collects paths (_GetItem), fills
' _LVIList (_ChkItem), sets VirtualListSize and raises OzMakeListViewCompleted. Each thumbnail is
' made the first time its item is retrieved (_MakTN, scaled by _MakTNImg), cached in _LVIList and
' painted by the owner-draw handler. Selection lives in the _IsSel flags and _SelCnt, which change
' only through _SelItm, and _SndSelEvnt reports it.
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.Threading
Imports Ionic.Zip
Imports System.Runtime.InteropServices
Imports System.Security
Imports OzSPI

Partial Public Class OzTNLV
    Inherits System.Windows.Forms.ListView

#Region "構造体定義"
    ''' <summary>
    ''' One list entry. It is a value type, so changing a field of an item in _LVIList means copying
    ''' the item out (into _WkLVI), editing the copy and storing it back at the same index. _SelItm
    ''' and Me_RetrieveVirtualItem both work this way.
    ''' </summary>
    Public Structure _LVI
        Public _Idx As Integer
        ''' <summary>
        ''' The path exactly as given. It is the key that Equals compares, and it is what drag and
        ''' the completion event report.
        ''' </summary>
        Public _FullPath As String
        ''' <summary>
        ''' Text after the last \ or / of the path. It is the item's label and the string measured
        ''' for _TxtSize.
        ''' </summary>
        Public _FileName As String
        Public _IsSel As Boolean
        Public _IsZip As Boolean
        ''' <summary>
        ''' Set only for archive paths: the part before the first "::" goes here and the rest goes
        ''' to _TgtFile.
        ''' </summary>
        Public _ZipFile As String
        Public _TgtFile As String
        Public _IsLnk As Boolean
        ''' <summary>
        ''' Target of a .lnk file. Selection and current-item events report this instead of
        ''' _FullPath, and the thumbnail is made from it.
        ''' </summary>
        Public _LnkFile As String
        ''' <summary>
        ''' True once a thumbnail has been made and stored in _IcnBMP. While it stays False, each
        ''' retrieval of the item tries again.
        ''' </summary>
        Public _IcnMak As Boolean
        Public _IcnBMP As Bitmap
        Public _LVItm As ListViewItem
        ''' <summary>
        ''' Label size measured when the thumbnail is made. Until then it stays 1x1, and the draw
        ''' code sizes the label box from it.
        ''' </summary>
        Public _TxtSize As SizeF
        Public Sub New(ByVal _File As String)
            _FullPath = _File
            ' Cuts after the last separator of either kind. "C:\pics\a.jpg" gives "a.jpg" and
            ' "D:\x.zip::img\01.png" gives "01.png". A bare name with no separator is used whole.
            If _File.IndexOfAny("\/".ToCharArray) > -1 Then
                _FileName = _File.Substring(_File.LastIndexOfAny("\/".ToCharArray) + 1)
            Else
                _FileName = _File
            End If
            _Idx = 0
            _IsSel = False
            _IsZip = False
            _IsLnk = False
            _IcnMak = False
            _IcnBMP = Nothing
            _ZipFile = ""
            _TgtFile = ""
            _LnkFile = ""
            _TxtSize = New Size(1, 1)
            _LVItm = New ListViewItem(_FileName)
            ' The second column starts with the text "False". Nothing in this class updates it;
            ' selection state is kept in _IsSel.
            _LVItm.SubItems.Add("False")

            ' Splits at the first "::". For example "D:\x.zip::img\01.jpg" gives _ZipFile
            ' "D:\x.zip" and _TgtFile "img\01.jpg". Archive paths are never treated as shortcuts.
            If _File.Contains("::") Then
                _IsZip = True
                _ZipFile = _File.Substring(0, _File.IndexOf("::"))
                _TgtFile = _File.Substring(_File.IndexOf("::") + 2)
            Else
                ' The shortcut is read through Windows Script Host every time an entry is built.
                ' This includes the temporary entries that OzSelectedFile builds only to search
                ' the list.
                If System.IO.Path.GetExtension(_File).ToLower() = ".lnk" Then
                    _IsLnk = True
                    Dim shell As New IWshRuntimeLibrary.WshShellClass
                    Dim shortcut As IWshRuntimeLibrary.IWshShortcut = shell.CreateShortcut(_File)
                    _LnkFile = shortcut.TargetPath
                End If
            End If
        End Sub
        ''' <summary>
        ''' Matches by _FullPath, ignoring case, against another entry or a plain string. This is
        ''' what lets List.IndexOf(New _LVI(path)) find an entry by its path. No other field takes
        ''' part.
        ''' </summary>
        Public Overrides Function Equals(ByVal _Obj As Object) As Boolean
            Dim _Str As String
            If TypeOf _Obj Is _LVI Then
                _Str = DirectCast(_Obj, _LVI)._FullPath
            Else
                _Str = _Obj
            End If
            ' In VB this comparison is also true for Nothing, so a null path and an empty path
            ' both return False.
            If _Str = "" Then
                Return False
            End If
            If _FullPath.ToLower = _Str.ToLower Then
                Return True
            Else
                Return False
            End If
        End Function
    End Structure
    Private Structure NMHDR
        Dim hwndFrom As IntPtr
        Dim idFrom As IntPtr
        Dim code As Integer
    End Structure
    ''' <summary>
    ''' Layout of the shell's file-information record, with fixed character buffers of 260 and 80
    ''' characters marshalled inline.
    ''' </summary>
    Public Structure SHFILEINFO
        Dim hIcon As Integer
        Dim iIcon As Integer
        Dim dwAttributes As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure
    ''' <summary>
    ''' _Dlg and _DlgInt let the worker thread run _BGWSubClr and _SetListSize on the UI thread
    ''' through Control.Invoke.
    ''' </summary>
    Public Delegate Sub _Dlg()
    Public Delegate Sub _DlgInt(ByVal _Int As Integer)
    Public Delegate Sub _DlgIntBool(ByVal _Int As Integer, ByVal _Bool As Boolean)
#End Region

#Region "Win API 定数"
    Friend Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const OPEN_ALWAYS As Integer = 4
    Private Const PAGE_READONLY As Integer = &H2
    Private Const PAGE_READWRITE As Integer = &H4
    Private Const PAGE_WRITECOPY As Integer = &H8
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const FILE_SHARE_WRITE As Integer = &H2
    Private Const FILE_MAP_COPY As Integer = &H1
    Private Const FILE_MAP_WRITE As Integer = &H2
    Private Const FILE_MAP_READ As Integer = &H4
    Private Const FILE_MAP_ALL_ACCESS As Integer = &HF001F
    ''' <summary>
    ''' SRCCOPY copies source pixels unchanged. COLORONCOLOR makes StretchBlt drop pixels when
    ''' shrinking rather than blend them. _MakTNImg uses both.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020
    Private Const COLORONCOLOR As Integer = &H3
#End Region

#Region "イベント"
    ''' <summary>
    ''' OzSelectedIndexChanged and OzCurrentIndexChanged are raised on the UI thread.
    ''' OzMakeListViewCompleted is raised from the list-building thread, so its handlers must
    ''' marshal to the UI thread before they touch controls.
    ''' </summary>
    Public Event OzSelectedIndexChanged(ByVal sender As Object, ByVal e As OzSelectedIndexChangedEventArgs)
    Public Event OzCurrentIndexChanged(ByVal sender As Object, ByVal e As OzCurrentIndexChangedEventArgs)
    ''' <summary>
    ''' Raised only when a single folder or .zip file is dropped onto the control.
    ''' </summary>
    Public Event OzDirectoryChanged(ByVal sender As Object, ByVal e As OzDirectoryChangedEventArgs)
    Public Event OzMakeListViewCompleted(ByVal sender As Object, ByVal e As OzMakeListViewCompletedEventArgs)
#End Region

#Region "メンバー宣言"
    ''' <summary>
    ''' Scratch copy used for read-modify-write of a value-type entry. It is reused by _SelItm and
    ''' Me_RetrieveVirtualItem.
    ''' </summary>
    Private _WkLVI As _LVI
    ''' <summary>
    ''' Backing store of the virtual list: the entry at index i is ListView item i, and its _Idx
    ''' equals i. The worker thread fills it and the UI thread clears it.
    ''' </summary>
    Private _LVIList As List(Of _LVI)
    ''' <summary>
    ''' The folder or archive path last requested, or the marker "%dummy%" when the items come from
    ''' _SrcFileList.
    ''' </summary>
    Private _SrcDir As String
    Private _SchPath() As String
    ''' <summary>
    ''' Archive and inner folder of the last zip listing. The folder is stored with forward slashes.
    ''' </summary>
    Private _ArcFile As String
    Private _ArcDir As String
    ''' <summary>
    ''' Paths reported by the last _SndSelEvnt, with shortcut targets in place of the .lnk paths. It
    ''' is Nothing when nothing is selected.
    ''' </summary>
    Private _SelFileAry() As String
    Private _ImgMaked() As Boolean
    ''' <summary>
    ''' While True, _SndSelEvnt returns without raising anything.
    ''' </summary>
    Private _Skip As Boolean
    Private _ZipEnb As Boolean
    ''' <summary>
    ''' True from mouse press to release. _MouMov starts a drag only while it is set. A drop that
    ''' arrives during this control's own drag (DoDragDrop is modal) is ignored by Me_DragDrop.
    ''' </summary>
    Private _InDrag As Boolean
    ''' <summary>
    ''' Plugin-decoded formats produce thumbnails only while this is True. The constructor sets it
    ''' to False.
    ''' </summary>
    Private _SpiEnb As Boolean
    Private _ChkBx As Boolean
    Private _MultSel As Boolean
    ''' <summary>
    ''' While True, Me_SelectChanged ignores the native selection changes that _SelItm causes
    ''' itself.
    ''' </summary>
    Private _InSelUpdate As Boolean
    ''' <summary>
    ''' True between MouseDown and MouseUp, so the native selection change that a click causes is
    ''' not mirrored a second time by Me_SelectChanged.
    ''' </summary>
    Private _InPress As Boolean
    Private _PrvSel As Boolean
    Private _Maked As Boolean
    ''' <summary>
    ''' When set, the select-all loop in _SelItm stops early. _SelItm always resets it to False on
    ''' exit.
    ''' </summary>
    Private _Abt As Boolean
    Private _AutoSave As Boolean
    ''' <summary>
    ''' Indices reported by the last _SndSelEvnt, in list order. It is Nothing after an empty
    ''' selection.
    ''' </summary>
    Private _SelIdxAry() As Integer
    ''' <summary>
    ''' _SelCnt counts the entries with _IsSel set. _SelIdx is the last index selected. _PrvSelIdx
    ''' is the anchor that single selection clears before selecting another item. _PrvIdx is the
    ''' last index retrieved and _PrvDrwIdx the last drawn.
    ''' </summary>
    Private _SelCnt, _SelIdx, _PrvSelIdx, _PrvIdx, _PrvDrwIdx As Integer
    ''' <summary>
    ''' Client size, refreshed on Resize. _MW limits the width used to measure labels.
    ''' </summary>
    Private _MW, _MH As Integer
    Private _TNSize As Size
    Private _DftTN, _SelBMPAry() As Bitmap
    Private isInWmPaintMsg As Boolean

    ''' <summary>
    ''' File list given through OzSrcFiles. It is kept by reference, and the worker thread reads it
    ''' when the request is "%dummy%".
    ''' </summary>
    Private _SrcFileList As List(Of String)
    Private _St As DateTime
    ''' <summary>
    ''' No images are added to this list. Its ImageSize only sets the icon slot size that the view
    ''' lays items out with.
    ''' </summary>
    Private _IL As ImageList
    ''' <summary>
    ''' Background of every item, and text colour of selected items.
    ''' </summary>
    Private _BakCol, _SelCol As Color
    ''' <summary>
    ''' Screen position of the last mouse press. _MouMov measures drag distance from it.
    ''' </summary>
    Private _StrPnt As Point
    Private _ColDpth As ColorDepth
    ''' <summary>
    ''' Extensions are lower case with a leading dot and are matched exactly with Array.IndexOf.
    ''' Callers must lower-case an extension before looking it up.
    ''' </summary>
    Private _SPIExtList() As String
    Private _ExtList() As String
    Private _Ptn As String
    Private _Zip As ZipFile
    ''' <summary>
    ''' Archive read options. Entry names are decoded as Shift-JIS.
    ''' </summary>
    Private _Opt As ReadOptions
    Private _SPI As OzSPI.OzSpi
    ''' <summary>
    ''' Request queue between _MakList and the background loop. The stack is also the lock object
    ''' and the Monitor signal, and only the newest request is kept.
    ''' </summary>
    Private _Q_Dir As Stack(Of String)
    ''' <summary>
    ''' Resolves .lnk files in _GetItem.
    ''' </summary>
    Private _Shell As IWshRuntimeLibrary.WshShell
#End Region

#Region "Win API 宣言"
    Declare Function CreateFile Lib "kernel32.dll" Alias "CreateFileA" ( _
        ByVal FileName As String, _
        ByVal desiredAccess As Integer, _
        ByVal ShareMode As Integer, _
        ByVal SecurityAtributes As Integer, _
        ByVal CreateDisposition As Integer, _
        ByVal FlagsAndAttributes As Integer, _
        ByVal TemplateFile As Integer) As Integer

    Declare Function CreateFileMapping Lib "kernel32.dll" Alias "CreateFileMappingA" ( _
        ByVal hFile As Integer, _
        ByVal FileMapingAttributes As Integer, _
        ByVal Protect As Integer, _
        ByVal MaximumSizeHight As Integer, _
        ByVal MaximumSizeLow As Integer, _
        ByVal _Name As String) As Integer

    Declare Function MapViewOfFile Lib "kernel32.dll" ( _
        ByVal hFileMappingObject As Integer, _
        ByVal DesiredAccess As Integer, _
        ByVal FileOffsetHigh As Integer, _
        ByVal FileOffsetLow As Integer, _
        ByVal NumberOfBytesToMap As Integer) As IntPtr

    Declare Function UnmapViewOfFile Lib "kernel32.dll" ( _
        ByVal BaseAddress As IntPtr) As Integer

    Declare Function CloseHandle Lib "kernel32.dll" ( _
        ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' GDI calls that _MakTNImg uses to copy or scale a source bitmap into the thumbnail through
    ''' device contexts.
    ''' </summary>
    Declare Function BitBlt Lib "gdi32.dll" ( _
        ByVal hDestDC As IntPtr, _
        ByVal x As Integer, _
        ByVal y As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer, _
        ByVal hSrcDC As IntPtr, _
        ByVal xSrc As Integer, _
        ByVal ySrc As Integer, _
        ByVal dwRop As Integer) As Long

    Declare Function StretchBlt Lib "gdi32.dll" ( _
        ByVal hdc As IntPtr, _
        ByVal x As Integer, _
        ByVal y As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer, _
        ByVal hSrcDC As IntPtr, _
        ByVal xSrc As Integer, _
        ByVal ySrc As Integer, _
        ByVal nSrcWidth As Integer, _
        ByVal nSrcHeight As Integer, _
        ByVal dwRop As Integer) As Boolean

    Declare Function SetStretchBltMode Lib "gdi32.dll" ( _
        ByVal hdc As IntPtr, _
        ByVal stretchmode As Integer) As Integer

    Declare Function ReleaseDC Lib "user32.dll" ( _
        ByVal hwnd As IntPtr, _
        ByVal hdc As IntPtr) As IntPtr

    Declare Function DeleteDC Lib "gdi32.dll" ( _
        ByVal hdc As IntPtr) As Boolean

    Declare Function DeleteObject Lib "gdi32.dll" ( _
        ByVal hObject As IntPtr) As Integer

    Declare Function SelectObject Lib "gdi32.dll" ( _
        ByVal hDC As IntPtr, _
        ByVal hObject As IntPtr) As IntPtr

    ''' <summary>
    ''' Used with WM_SETREDRAW by _BeginControlUpdate and _EndControlUpdate.
    ''' </summary>
    Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" ( _
        ByVal hWnd As System.Runtime.InteropServices.HandleRef, ByVal msg As Integer, _
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Const WM_MOUSEMOVE As Integer = &H200
    Private Const WM_SETREDRAW As Integer = &HB
    Private Const WM_WINDOWPOSCHANGING As Integer = &H46
#End Region

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Public Overloads Shared Function dummy() As Boolean
        dummy = False
    End Function

#Region "プロパティ"
    ''' <summary>
    ''' The setter only queues a rebuild, so the items are not present yet when it returns.
    ''' OzMakeListViewCompleted reports when they are. _GetItem accepts a folder, a .zip file,
    ''' archive::folder, or a .lnk pointing to a folder.
    ''' </summary>
    Public Property OzDirectory() As String
        Get
            Return _SrcDir : End Get
        Set(ByVal value As String)
            Try
                _SrcDir = value
                ' Emptying the file list means a later "%dummy%" request cannot bring back files
                ' from an earlier OzSrcFiles call.
                _SrcFileList.Clear()
                _MakList()
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The list held before is emptied unless the same instance is passed again. The new list is
    ''' stored by reference, and "%dummy%" tells the worker to read it instead of a folder.
    ''' </summary>
    Public WriteOnly Property OzSrcFiles() As List(Of String)
        Set(ByVal value As List(Of String))
            Try
                If value IsNot _SrcFileList Then _SrcFileList.Clear()
                _SrcFileList = value
                _SrcDir = "%dummy%"
                _MakList()
                If _SrcFileList.Count > 0 Then
                    ' Raised at once, before the asynchronous build finishes, with the first path
                    ' in the caller's order.
                    Dim _CurArgs As New OzCurrentIndexChangedEventArgs
                    _CurArgs.CurrentIndex = 0
                    _CurArgs.CurrentFile = _SrcFileList(0)
                    RaiseEvent OzCurrentIndexChanged(Me, _CurArgs)
                End If
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Paths of all entries in list order. With no entries it returns a one-element array holding
    ''' "" rather than Nothing.
    ''' </summary>
    Public ReadOnly Property OzAllFiles() As String()
        Get
            Dim _FileList(0) As String
            Try '配列の１個目がnullのままだとValue取得する場合にNullReferenceExceptionを投げる
                _FileList(0) = ""
                If _LVIList.Count > 0 Then
                    ' ReDim throws away the placeholder, so with 3 entries the result holds
                    ' exactly those 3 paths.
                    ReDim _FileList(_LVIList.Count - 1)
                    For _idx As Integer = 0 To _LVIList.Count - 1
                        _FileList(_idx) = _LVIList.Item(_idx)._FullPath
                    Next
                End If
            Catch ex As Exception
                _LogOut(ex)
            End Try
            Return _FileList
        End Get
    End Property
    ''' <summary>
    ''' Returns what the last _SndSelEvnt stored, or the array given to the setter, which may differ
    ''' from the real selection until the next event.
    ''' </summary>
    Public Property OzSelectedFile() As String()
        Get
            Return _SelFileAry
        End Get
        Set(ByVal value As String())
            Dim _Idx, _TopIdx As Integer
            Dim _File As String
            Try
                ' Ignored while the list is empty. Matching paths are added to the selection
                ' without clearing the rest (in single selection the earlier item is cleared, as a
                ' click does), the view scrolls to the first match in the order given, and the
                ' selection is reported.
                If _LVIList.Count > 0 Then
                    _SelFileAry = value
                    _TopIdx = -1
                    If _SelFileAry.Length > 0 Then
                        For Each _File In _SelFileAry
                            '例外が発生するので、先に検索処理
                            _Idx = _LVIList.IndexOf(New _LVI(_File))
                            If _Idx > -1 Then
                                ' In single selection the previous anchor is cleared first, as a
                                ' click does, so after several matches only the last one stays
                                ' selected.
                                If Not _MultSel AndAlso _PrvSelIdx <> -1 AndAlso _PrvSelIdx <> _Idx Then _SelItm(_PrvSelIdx, False)
                                _PrvSelIdx = _Idx
                                _SelItm(_Idx, True)
                                If _TopIdx = -1 Then
                                    _TopIdx = _Idx
                                End If
                            End If
                        Next
                        If _TopIdx > -1 Then
                            EnsureVisible(_TopIdx)
                            _SndSelEvnt()
                        End If
                    End If
                End If
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Changing the mode clears every selection through _SelItm(-2, False) and raises no selection
    ''' event.
    ''' </summary>
    Public Property OzMultiSelect() As Boolean
        Get
            Return _MultSel
        End Get
        Set(ByVal value As Boolean)
            Try
                _MultSel = value
                MultiSelect = _MultSel
                If _LVIList.Count > 0 Then
                    _SelItm(-2, False)
                End If
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    Public Property OzEnableZip() As Boolean
        Get
            Return _ZipEnb
        End Get
        Set(ByVal value As Boolean)
            _ZipEnb = value
        End Set
    End Property
    ''' <summary>
    ''' Clears every selection in the same way as OzMultiSelect, without raising a selection event.
    ''' </summary>
    Public Property OzCheckBox() As Boolean
        Get
            Return _ChkBx
        End Get
        Set(ByVal value As Boolean)
            Try
                _ChkBx = value
                If _LVIList.Count > 0 Then
                    _SelItm(-2, False)
                End If
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    Public Property OzAutoSaveThumbnail() As Boolean
        Get
            Return _AutoSave
        End Get
        Set(ByVal value As Boolean)
            _AutoSave = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning a new ImageList changes the item layout. Thumbnails already cached keep the size
    ''' they were made at; only ones made afterwards use the new size.
    ''' </summary>
    Public Property OzThumbnailSize() As Size
        Get
            Return _TNSize
        End Get
        Set(ByVal value As Size)
            Try
                _TNSize = value
                _IL = New ImageList
                _IL.ImageSize = _TNSize
                LargeImageList = _IL
                Me.Invalidate()
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Me_BackColorChanged also overwrites this value, so whichever of BackColor and OzBackColor is
    ''' set last wins.
    ''' </summary>
    Public Property OzBackColor() As Color
        Get
            Return _BakCol
        End Get
        Set(ByVal value As Color)
            _BakCol = value
        End Set
    End Property
    Public Property OzSelectedColor() As Color
        Get
            Return _SelCol
        End Get
        Set(ByVal value As Color)
            _SelCol = value
        End Set
    End Property
    ''' <summary>
    ''' The value is only stored here.
    ''' </summary>
    Public Property OzColorDeapth() As ColorDepth
        Get
            Return _ColDpth
        End Get
        Set(ByVal value As ColorDepth)
            Try
                ' A value of zero is ignored, and the previous depth is kept.
                If value = 0 Then Exit Property
                _ColDpth = value
            Catch ex As Exception
                _LogOut(ex)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Selects every entry only in multi-select mode with items present. No selection event is
    ''' raised; call _SndSelEvnt or read the flags afterwards.
    ''' </summary>
    Public Sub _SelectAll()
        Try
            If _MultSel AndAlso _LVIList.Count > 0 Then
                _SelItm(-2, True)
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    Public Sub _UnSelectAll()
        Try
            If _MultSel AndAlso _LVIList.Count > 0 Then
                _SelItm(-2, False)
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' The worker loop starts last, after _Q_Dir and the other state it reads exist, and then waits
    ''' for the first _MakList.
    ''' </summary>
    Public Sub New()
        ' この呼び出しは、Windows フォーム デザイナに必要です。
        InitializeComponent()
        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        _LVIList = New List(Of _LVI)
        _SrcFileList = New List(Of String)
        ' Splits PATH at ';' into single directories.
        _SchPath = System.Environment.GetEnvironmentVariable("PATH").Split(";"c)
        _MsDx()
        _SelCnt = 0
        _SelIdx = -1
        _PrvSelIdx = -1
        _PrvIdx = -1
        _Abt = False
        _Skip = False
        _ZipEnb = True
        _SpiEnb = False
        ' Starts as a one-element array so that Me_SelectChanged's length checks have something to
        ' read before any selection event.
        _SelIdxAry = New Integer() {-1}
        _ArcFile = ""
        _ArcDir = ""
        _BakCol = Color.White
        _SelCol = Color.Red
        _StrPnt = New Point(0, 0)
        ' OzAutoSaveThumbnail only stores and returns this value.
        _AutoSave = True

        ' ".bmp" is in both lists. _MakTN checks _ExtList first, so bitmaps are loaded directly
        ' and never through the plugin.
        _ExtList = New String() {".jpeg", ".jpg", ".png", ".tiff", ".bmp"}
        'http://spi4dotnet.sourceforge.jp/#capability
        _SPIExtList = New String() {".bmp", ".pcx", ".dat"}
        _Ptn = "(^FDXX)(.{2,2})(0000$)"
        _St = DateTime.Now


        '-----DDS関連-----
        _Q_Dir = New Stack(Of String)
        _BGW = New BackgroundWorker
        _Opt = New ReadOptions
        _Opt.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
        _Shell = New IWshRuntimeLibrary.WshShell
        _BGW.RunWorkerAsync()
    End Sub
    Private Sub _MsDx()
    End Sub
#End Region

#Region "アイテム取得・サムネ作成"
    ''' <summary>
    ''' Resets all selection tracking, then replaces any pending request with _SrcDir and pulses the
    ''' worker. The worker runs the build later on other threads, not inside this call.
    ''' </summary>
    Private Sub _MakList()
        Try
            ' With no folder and no file list there is nothing to build, so the current items and
            ' selection stay as they are.
            If _SrcDir = "" AndAlso _SrcFileList.Count = 0 Then Exit Sub
            _SelCnt = 0
            _SelIdx = -1
            _PrvSelIdx = -1
            _PrvIdx = -1
            _PrvDrwIdx = -1
            _Maked = False
            ReDim _SelIdxAry(0)

            ' Clearing before Push keeps only this request. Pulse wakes the worker waiting in
            ' Monitor.Wait, which resumes once Monitor.Exit releases the lock.
            If Monitor.TryEnter(_Q_Dir) Then
                _Q_Dir.Clear()
                _Q_Dir.Push(_SrcDir)
                Monitor.Pulse(_Q_Dir)
                Monitor.Exit(_Q_Dir)
            End If

        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills _LVIList with one entry per path, in the order given. _Idx is the entry's position.
    ''' </summary>
    Private Sub _ChkItem(ByVal _Files() As String)
        Try
            For Each _File As String In _Files
                Dim _Item As New _LVI(_File)
                ' _Idx is the count before Add, so it equals the new entry's position. The caller
                ' sorts the paths first, so indices follow sorted order.
                _Item._Idx = _LVIList.Count
                _LVIList.Add(_Item)
            Next
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Returns candidate paths for one request, or Nothing when the path is missing, zip support is
    ''' off, nothing matches, or an error occurs. Only archive listings are filtered by extension. A
    ''' folder listing returns every file, and files without a supported format simply get no
    ''' thumbnail.
    ''' </summary>
    Private Function _GetItem(ByVal _Path As String) As String()
        Dim _Idx As Integer = -1
        Dim _RetAry() As String
        Dim _Ext As String
        Try
            _RetAry = Nothing
            ' A plain .zip path stands for the archive's root.
            If _Path.ToLower.EndsWith(".zip") Then _Path &= "::"
            If _Path.Contains("::") Then 'zipファイルは専用処理
                If Not _ZipEnb Then
                    Return Nothing
                End If
                _ArcFile = _Path.Substring(0, _Path.IndexOf("::"))
                ' Zip entry names use forward slashes, so the inner folder is converted to match.
                ' For example "D:\a.zip::\img" gives _ArcDir "/img".
                _ArcDir = _Path.Substring(_Path.IndexOf("::") + 2).Replace("\", "/") '全て／に統一
                Using _Zip As ZipFile = ZipFile.Read(_ArcFile, _Opt)
                    If _Zip IsNot Nothing Then
                        For Each _Entry As ZipEntry In _Zip
                            If _Entry Is Nothing OrElse _Entry.IsDirectory Then Continue For
                            ' The leading "/" makes root-level entries start with a separator,
                            ' just as _ArcDir does when it names a folder.
                            Dim _EntryPath As String = "/" & _Entry.FileName
                            If _EntryPath <> "" AndAlso _EntryPath.StartsWith(_ArcDir) Then
                                '_ArcDirと一致フォルダーの直下の場合
                                If _EntryPath.IndexOf("/", _ArcDir.Length + 1) = -1 Then
                                    _EntryPath = _EntryPath.Substring(_ArcDir.Length)
                                    _Ext = System.IO.Path.GetExtension(_Entry.FileName)
                                    If Array.IndexOf(_ExtList, _Ext) > -1 Then
                                        _Idx += 1
                                        ' The array grows by one slot for each match, and it stays
                                        ' Nothing when no entry matches.
                                        ReDim Preserve _RetAry(_Idx)
                                        _RetAry(_Idx) = (_ArcFile & "::" & _ArcDir & _EntryPath).Replace("/", "\")
                                    End If
                                End If
                            End If
                        Next
                    End If
                End Using
            Else
                _Ext = System.IO.Path.GetExtension(_Path).ToLower
                ' Only a shortcut that points to an existing folder is followed. A shortcut to a
                ' file, or a broken one, gives Nothing.
                If _Ext = ".lnk" Then
                    If Not System.IO.File.Exists(_Path) Then
                        Return Nothing
                    Else
                        Dim shortcut As IWshRuntimeLibrary.IWshShortcut = _Shell.CreateShortcut(_Path)
                        If System.IO.Directory.Exists(shortcut.TargetPath) Then
                            _Path = shortcut.TargetPath
                        Else
                            Return Nothing
                        End If
                    End If
                End If
                If Not System.IO.Directory.Exists(_Path) Then Return Nothing
                _RetAry = System.IO.Directory.GetFiles(_Path)
            End If
            Return _RetAry
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Picks the source for one thumbnail. A same-named file in a "thumbs" subfolder is used first,
    ''' then archive entries, directly loadable formats and plugin formats, in that order. Any other
    ''' extension, or any failure, gives Nothing.
    ''' </summary>
    Private Function _MakTN(ByVal _SrcFile As String) As Bitmap
        Dim _Ext, _TNFile As String
        Try
            ' Ordinary paths must exist. Archive paths are checked only when the archive is
            ' opened.
            If Not _SrcFile.Contains("::") AndAlso Not System.IO.File.Exists(_SrcFile) Then Return Nothing

            ' "C:\pics\a.jpg" is replaced by "C:\pics\thumbs\a.jpg" when that file exists.
            _TNFile = System.IO.Path.GetDirectoryName(_SrcFile) & "\thumbs\" & System.IO.Path.GetFileName(_SrcFile)
            If System.IO.File.Exists(_TNFile) Then _SrcFile = _TNFile

            ' Lower-casing here lets ".JPG" match the lower-case lists.
            _Ext = System.IO.Path.GetExtension(_SrcFile).ToLower

            If _SrcFile.IndexOf("::") > -1 Then
                Return _MakeFromZip(_SrcFile)
            End If

            If Array.IndexOf(_ExtList, _Ext) > -1 Then
                Return _MakeFromFile(_SrcFile)
            End If
            If Array.IndexOf(_SPIExtList, _Ext) > -1 Then
                Return _MakeFromSPI(_SrcFile)
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' The entry is extracted into memory and copied into a new Bitmap. The copy no longer needs
    ''' the stream, so the stream and the archive can be disposed before scaling.
    ''' </summary>
    Private Function _MakeFromZip(ByVal _SrcFile As String) As Bitmap
        Dim _TgtFile, _ZipFile As String
        Dim _RetBMP As Bitmap
        Try
            _RetBMP = Nothing
            _ZipFile = _SrcFile.Substring(0, _SrcFile.IndexOf("::"))
            _TgtFile = _SrcFile.Substring(_SrcFile.IndexOf("::") + 2)

            Using _Zip As ZipFile = ZipFile.Read(_ZipFile, _Opt)
                ' An entry name that is not found gives Nothing here, and the method then returns
                ' Nothing.
                Dim _Entry As ZipEntry = _Zip(_TgtFile)
                If _Entry IsNot Nothing Then
                    Using _SRC As New IO.MemoryStream
                        _Entry.Extract(_SRC)
                        ' Extract leaves the stream at its end, and it must be rewound before the
                        ' image is decoded.
                        _SRC.Position = 0
                        Using _Img As Image = System.Drawing.Image.FromStream(_SRC)
                            _RetBMP = New Bitmap(_Img)
                        End Using
                    End Using
                End If
            End Using
            If _RetBMP IsNot Nothing Then
                ' The full-size copy is disposed once _MakTNImg has returned its own new thumbnail
                ' bitmap.
                Using _RetBMP
                    Return _MakTNImg(_RetBMP)
                End Using
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Redraws the decoded image into a fresh bitmap so that nothing depends on the file stream
    ''' after the Using blocks close it.
    ''' </summary>
    Private Function _MakeFromFile(ByVal _SrcFile As String) As Bitmap
        Dim _Wdth, _Hght As Integer
        Dim _RetBMP As Bitmap
        Try
            _RetBMP = Nothing
            If _RetBMP Is Nothing Then
                Using _FS As New IO.FileStream(_SrcFile, IO.FileMode.Open, IO.FileAccess.Read)
                    ' The two False arguments turn off embedded colour management and full
                    ' validation of the image data on load.
                    Using _SRC As Image = System.Drawing.Image.FromStream(_FS, False, False)
                        If _SRC Is Nothing Then Return Nothing
                        _Wdth = _SRC.Width
                        _Hght = _SRC.Height
                        _RetBMP = New Bitmap(_Wdth, _Hght)
                        ' Matching the source resolution makes DrawImage(_SRC, 0, 0) draw pixel
                        ' for pixel instead of rescaling by DPI.
                        _RetBMP.SetResolution(_SRC.HorizontalResolution, _SRC.VerticalResolution)
                        Using _tGrp As Graphics = Graphics.FromImage(_RetBMP)
                            _tGrp.DrawImage(_SRC, 0, 0)
                        End Using
                    End Using
                End Using
            End If

            If _RetBMP IsNot Nothing Then
                Using _RetBMP
                    Return _MakTNImg(_RetBMP)
                End Using
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Plugin formats give a thumbnail only when _SpiEnb is True. Otherwise this returns Nothing
    ''' and the item is drawn without an image.
    ''' </summary>
    Private Function _MakeFromSPI(ByVal _SrcFile As String) As Bitmap
        Dim _RetBMP As Bitmap
        Try
            _RetBMP = Nothing
            If _SpiEnb Then
                _RetBMP = New Bitmap(_SPI.GetPicture(_SrcFile))
                If _RetBMP IsNot Nothing Then
                    Return _MakTNImg(_RetBMP)
                End If
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Fits the source inside _TNSize, keeping its aspect ratio, and centres it on a transparent
    ''' bitmap. With a 120x90 thumbnail and an 800x600 source: landscape, so _DW is 120, _DH is
    ''' 600*120/800 = 90, and the offset is 0,0. With a 300x600 source: _DH is 90, _DW is 300*90/600
    ''' = 45, and _DX is (120-45)/2 = 37.5, which is stored as 38.
    ''' </summary>
    Private Function _MakTNImg(ByVal _SrcBMP As Bitmap) As Bitmap
        Dim _RetBMP As Bitmap
        Dim _hBMP, _sdc, _tdc, _OldObj As IntPtr
        Dim _SW, _SH, _TW, _TH As Integer
        Dim _DW, _DH As Integer
        Dim _ZM As Single
        Dim _DX, _DY As Integer
        Try
            If _SrcBMP Is Nothing Then Return Nothing
            _TW = _TNSize.Width
            _TH = _TNSize.Height
            _RetBMP = New Bitmap(_TW, _TH)
            Using _SrcGrp As Graphics = Graphics.FromImage(_SrcBMP)
                Using _TGrp As Graphics = Graphics.FromImage(_RetBMP)
                    _TGrp.Clear(Color.Transparent)
                    _SW = _SrcBMP.Width
                    _SH = _SrcBMP.Height
                    _DW = _TW
                    _DH = _TH
                    ' Floating-point division. A ratio above 1 means landscape, so the width is
                    ' fitted; a square or portrait image has its height fitted.
                    If _SW / _SH > 1 Then
                        _ZM = _DW / _SW
                        _DH = (_SH * _DW) / _SW
                    Else
                        _ZM = _DH / _SH
                        _DW = (_SW * _DH) / _SH
                    End If
                    _DX = (_TW - _DW) / 2
                    _DY = (_TH - _DH) / 2
                    ' While a Graphics object's HDC is out, that Graphics cannot be drawn on. Both
                    ' HDCs are released before the Using blocks dispose them.
                    _sdc = _SrcGrp.GetHdc()
                    _tdc = _TGrp.GetHdc()
                    ' GetHbitmap makes a separate GDI bitmap. Selecting it into the source DC
                    ' gives BitBlt and StretchBlt pixels to read.
                    _hBMP = _SrcBMP.GetHbitmap()
                    _OldObj = SelectObject(_sdc, _hBMP)
                    ' A zoom of exactly 1 means the fitted side already matches, so a plain copy
                    ' replaces the stretch.
                    If _ZM = 1 Then
                        BitBlt(_tdc, _DX, _DY, _DW, _DH, _sdc, 0, 0, SRCCOPY)
                    Else
                        SetStretchBltMode(_tdc, COLORONCOLOR)
                        StretchBlt(_tdc, _DX, _DY, _DW, _DH, _sdc, 0, 0, _SW, _SH, SRCCOPY)
                    End If
                    ' SelectObject returns the object it replaces. Selecting the old object back
                    ' returns _hBMP, which is the handle deleted here.
                    DeleteObject(SelectObject(_sdc, _OldObj))
                    _SrcGrp.ReleaseHdc(_sdc)
                    _TGrp.ReleaseHdc(_tdc)
                End Using
            End Using
            If _RetBMP IsNot Nothing Then
                Return _RetBMP
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
        Return Nothing
    End Function
#End Region

#Region "水準器(イベント)"
    ''' <summary>
    ''' Rebuilds the index, path and bitmap arrays by scanning _LVIList in index order, so they
    ''' follow list order, not click order. With items 2 and 5 selected, SelectedIndex is {2, 5}.
    ''' When nothing is selected all three arrays are Nothing, and the event is still raised.
    ''' </summary>
    Private Sub _SndSelEvnt()
        Dim _idx As Integer = -1
        Try
            If _Skip Then Exit Sub
            If _SelCnt = 0 Then
                _SelIdxAry = Nothing
                _SelFileAry = Nothing
                _SelBMPAry = Nothing
            Else
                ReDim _SelIdxAry(0)
                ReDim _SelFileAry(0)
                ReDim _SelBMPAry(0)
                For Each _Item As _LVI In _LVIList
                    If _Item._IsSel Then
                        _idx += 1
                        ReDim Preserve _SelIdxAry(_idx)
                        ReDim Preserve _SelFileAry(_idx)
                        ReDim Preserve _SelBMPAry(_idx)
                        _SelIdxAry(_idx) = _Item._Idx
                        If _Item._IsLnk Then
                            ' Shortcuts are reported by their target.
                            _SelFileAry(_idx) = _Item._LnkFile
                        Else
                            _SelFileAry(_idx) = _Item._FullPath
                        End If
                        ' The cached thumbnail is passed by reference. It is Nothing for items
                        ' that have not been retrieved yet.
                        _SelBMPAry(_idx) = _Item._IcnBMP
                    End If
                Next
            End If
            Dim _Args As New OzSelectedIndexChangedEventArgs
            _Args.SelectedIndex = _SelIdxAry
            _Args.SelectedFile = _SelFileAry
            _Args.SelectedBitmap = _SelBMPAry
            RaiseEvent OzSelectedIndexChanged(Me, _Args)
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "DDS関連"
    ''' <summary>
    ''' Loop on the background worker. Unless a request is already queued, it sleeps in Monitor.Wait
    ''' until _MakList pulses, takes the newest path and starts a fresh thread to build the list.
    ''' Cancellation is checked only when the loop wakes, so it is seen after the next pulse.
    ''' </summary>
    Private Sub _BGW_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles _BGW.DoWork
        Try
            Dim _Abort As Boolean
            Dim _Dir As String
            Dim _Thd As Thread = Nothing

            Do
                ' Cancellation is the only way out of the loop.
                If _BGW.CancellationPending Then
                    _Abort = True
                    e.Cancel = True
                    Return
                End If
                ' When the lock is taken elsewhere, the loop goes straight round again.
                If Monitor.TryEnter(_Q_Dir) Then
                    ' Wait releases the lock while it sleeps and holds it again when it returns
                    ' after a Pulse.
                    If _Q_Dir.Count = 0 Then Monitor.Wait(_Q_Dir)
                    If _Q_Dir.Count > 0 Then
                        ' Pop takes the newest request, and Clear drops any older ones that are
                        ' still queued.
                        _Dir = _Q_Dir.Pop.Trim
                        _Q_Dir.Clear()
                        If _Dir <> "" Then
                            Try
                                ' A build still running for an earlier request is stopped and
                                ' joined before the list is cleared, so two builders never fill
                                ' _LVIList at the same time.
                                If _Thd IsNot Nothing AndAlso _Thd.IsAlive Then
                                    _Thd.Abort()
                                    _Thd.Join()
                                End If
                            Catch ex As Exception
                                _LogOut(ex)
                            End Try
                            'test.Invoke: _BGWSubWkの終了を待ってクリアしたいので、begininvokeだと同期が駄目。
                            If Me.InvokeRequired Then
                                Me.Invoke(New _Dlg(AddressOf _BGWSubClr))
                            Else
                                _BGWSubClr()
                            End If
                            ' Each request gets its own thread, and the path travels as the
                            ' thread's start parameter.
                            _Thd = New Threading.Thread(AddressOf _BGWSubWk)
                            _Thd.Start(_Dir)
                        End If
                    End If
                    Monitor.Exit(_Q_Dir)
                End If
            Loop While Not _Abort
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the UI thread before each build and leaves an empty control in virtual mode.
    ''' </summary>
    Private Sub _BGWSubClr()
        Try
            ' The item collection can't be changed once VirtualMode is on.
            If Not VirtualMode Then Items.Clear()
            ' The size drops to zero before _LVIList is emptied, so the view cannot ask for items
            ' that no longer exist.
            VirtualListSize = 0 'インデックス フィールドを作成する場合に再入禁止
            _LVIList.Clear()
            VirtualMode = True
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs on its own thread for one request. "%dummy%" copies the caller's file list; any other
    ''' path goes through _GetItem. The paths are sorted with the default string comparer, the list
    ''' is filled, and the virtual size is set on the UI thread. The completion event is raised from
    ''' this thread with every path, or with Nothing when nothing was found.
    ''' </summary>
    Private Sub _BGWSubWk(ByVal _Parm As Object)
        Dim _itmAry(0), _AllFiles() As String
        Dim _idx As Integer = -1
        Dim _Str As String = _Parm

        Try
            If _Str = "" Then Exit Sub

            If _Str = "%dummy%" AndAlso _SrcFileList.Count > 0 Then
                ReDim _itmAry(_SrcFileList.Count - 1)
                For Each _File As String In _SrcFileList
                    _idx += 1
                    _itmAry(_idx) = _File
                Next
            Else
                _itmAry = _GetItem(_Str)
            End If
            _AllFiles = Nothing
            ' An empty result, or one whose first path is empty, builds nothing, but the
            ' completion event is still raised with AllFiles set to Nothing.
            If _itmAry IsNot Nothing AndAlso _itmAry.Length > 0 AndAlso _itmAry(0) <> "" Then
                Array.Sort(_itmAry)
                _ChkItem(_itmAry)
                If _LVIList.Count > 0 Then
                    If Me.InvokeRequired Then
                        ' Invoke waits for the UI thread. Once the size is set, the view starts
                        ' asking for items through RetrieveVirtualItem.
                        Me.Invoke(New _DlgInt(AddressOf _SetListSize), _LVIList.Count)
                    Else
                        _SetListSize(_LVIList.Count)
                    End If

                    ReDim _AllFiles(_LVIList.Count - 1)
                    ' While a selection update holds _InSelUpdate, the completion event is not raised
                    ' for this build.
                    If _InSelUpdate Then Exit Sub
                    _idx = -1
                    For Each _Item As _LVI In _LVIList
                        _idx += 1
                        _AllFiles(_idx) = _Item._FullPath
                    Next
                End If
            End If
            Dim _evnt As New OzMakeListViewCompletedEventArgs
            _evnt.AllFiles = _AllFiles
            RaiseEvent OzMakeListViewCompleted(Me, _evnt)
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only a control already switched to virtual mode by _BGWSubClr takes the new size.
    ''' </summary>
    Private Sub _SetListSize(ByVal _FLCnt As Integer)
        Try
            If VirtualMode Then
                VirtualListSize = _FLCnt
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "描画制御"
    ''' <summary>
    ''' WM_SETREDRAW with 0 stops the control repainting, and _EndControlUpdate sends 1 to resume.
    ''' Calls must be paired, or the control stays frozen.
    ''' </summary>
    Private Sub _BeginControlUpdate(ByVal _Ctrl As Control)
        Try
            Dim _Hdl As New System.Runtime.InteropServices.HandleRef(_Ctrl, _Ctrl.Handle)
            SendMessage(_Hdl, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    Private Sub _EndControlUpdate(ByVal _Ctrl As Control)
        Try
            Dim _Hdl As New System.Runtime.InteropServices.HandleRef(_Ctrl, _Ctrl.Handle)
            SendMessage(_Hdl, WM_SETREDRAW, New IntPtr(1), IntPtr.Zero)
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region


#Region "メソッド・サブルーチン"
    ''' <summary>
    ''' Every handler in the class catches its exceptions and sends them here. Failures show only in
    ''' debug output, and the method returns its default value.
    ''' </summary>
    Public Sub _LogOut(ByVal _OutEx As Exception)
        Debug.WriteLine(_OutEx.ToString)
    End Sub
#End Region

#Region "メッセージフック"
    ''' <summary>
    ''' Sends WM_MOUSEMOVE to _MouMov instead of the base handler, and passes every other message to
    ''' the base WndProc.
    ''' </summary>
    Public Sub _dummy(ByVal m As System.Windows.Forms.Message)
        Try
            If m.Msg = WM_MOUSEMOVE Then
                _MouMov()
            Else
                MyBase.WndProc(m)
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "描画処理"
    ''' <summary>
    ''' Paints one item from _LVIList, not from the native selection. It fills the background,
    ''' centres the thumbnail, then draws the check box and the label in the selected or black
    ''' colour. With bounds X=100, width 130 and a 120-pixel bitmap, the image sits at X=105. A
    ''' 60-pixel label without a check box starts at X=135.
    ''' </summary>
    Private Sub Me_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawListViewItemEventArgs) Handles Me.DrawItem
        Dim _CBPnt As Point
        Try
            Dim _TxtBrs As System.Drawing.Brush = Brushes.Black
            Dim _BrsBck As New SolidBrush(_BakCol)
            Dim _BrsSel As New SolidBrush(_SelCol)
            Dim _IsSel As Boolean = _LVIList.Item(e.ItemIndex)._IsSel
            Dim _Idx As Integer = e.ItemIndex
            Dim _sz As SizeF = _LVIList.Item(e.ItemIndex)._TxtSize
            Dim _Grp As Graphics = e.Graphics
            Dim _TxtY, _DrY, _DrX, _CBX, _CBY, _TxtX As Integer
            Dim _bmp As System.Drawing.Bitmap

            _PrvDrwIdx = _Idx
            _PrvSel = _IsSel
            _bmp = _LVIList(_Idx)._IcnBMP
            _Grp.FillRectangle(_BrsBck, e.Bounds)

            If _bmp IsNot Nothing Then
                If Alignment = ListViewAlignment.Top Then
                    _DrX = e.Bounds.X + CInt((e.Bounds.Width - _bmp.Width) / 2)
                    _DrY = e.Bounds.Y
                    _CBX = e.Bounds.X
                    ' Top alignment puts the image at the item's top edge, with the check box and
                    ' label 3 pixels below it. Other alignments add 8 pixels above the image and 5
                    ' below it.
                    _CBY = _DrY + _bmp.Height + 3
                    If _ChkBx Then
                        _TxtX = _CBX + 13
                        ' The label never starts left of X=21 in Top alignment with check boxes,
                        ' so it clears the check box even for items at the control's left edge.
                        If _TxtX < 21 Then
                            _TxtX = 21
                        End If
                    Else
                        _TxtX = e.Bounds.X + CInt((e.Bounds.Width - _sz.Width) / 2)
                    End If
                    _CBPnt = New Point(_CBX, _CBY)
                Else
                    _DrX = e.Bounds.X + CInt((e.Bounds.Width - _bmp.Width) / 2)
                    _DrY = e.Bounds.Y + 8
                    _CBX = e.Bounds.X
                    _CBY = _DrY + _bmp.Height + 5
                    If _ChkBx Then
                        _TxtX = _CBX + 13
                    Else
                        If _sz.Width > e.Bounds.Width Then
                            _TxtX = _CBX
                        Else
                            _TxtX = _CBX + CInt((e.Bounds.Width - _sz.Width) / 2)
                        End If
                    End If
                    _CBPnt = New Point(_CBX, _CBY)
                End If
                _TxtY = _CBY
                _Grp.DrawImage(_bmp, _DrX, _DrY, _bmp.Width, _bmp.Height)
            Else
                ' Without a thumbnail, the check box and the name start at the item's top-left corner.
                _CBPnt = e.Bounds.Location
                _TxtY = e.Bounds.Y
                _TxtX = e.Bounds.X + If(_ChkBx, 13, 0)
            End If

            If _ChkBx Then
                If _IsSel Then
                    CheckBoxRenderer.DrawCheckBox(_Grp, _CBPnt, VisualStyles.CheckBoxState.CheckedNormal)
                Else
                    CheckBoxRenderer.DrawCheckBox(_Grp, _CBPnt, VisualStyles.CheckBoxState.UncheckedNormal)
                End If
            End If

            If _IsSel Then
                _TxtBrs = _BrsSel
            Else
                _TxtBrs = Brushes.Black
            End If
            Dim _W, _H As Integer
            Dim _TxtRect As RectangleF
            ' In Left alignment, a label wider than the space beside it gets a box of the
            ' available width and three lines high, so DrawString wraps it. Otherwise the box is
            ' the measured size plus 2 pixels of width.
            If (Alignment = ListViewAlignment.Left AndAlso Not _ChkBx AndAlso _sz.Width > e.Bounds.Width) OrElse (Alignment = ListViewAlignment.Left AndAlso _ChkBx AndAlso _sz.Width > e.Bounds.Width - 13) Then
                If _ChkBx Then
                    _W = e.Bounds.Width - 13
                Else
                    _W = e.Bounds.Width
                End If
                _H = _sz.Height * 3
            Else
                _W = _sz.Width + 2
                _H = _sz.Height
            End If
            _TxtRect = New RectangleF(_TxtX, _TxtY, _W, _H)
            _Grp.DrawString(e.Item.Text, e.Item.Font, _TxtBrs, _TxtRect)
            ' Only the two brushes made here are disposed. _TxtBrs points at one of them or at the
            ' shared Brushes.Black.
            _BrsBck.Dispose()
            _BrsSel.Dispose()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "アイコン作成"
    ''' <summary>
    ''' Hands the view the entry's stored ListViewItem. The first time an index is retrieved it also
    ''' makes and caches its thumbnail and label size.
    ''' </summary>
    Private Sub Me_RetrieveVirtualItem(ByVal sender As Object, ByVal e As System.Windows.Forms.RetrieveVirtualItemEventArgs) Handles Me.RetrieveVirtualItem
        Dim _Idx As Integer
        Dim _sz As SizeF
        Dim _Bmp As Bitmap
        Try
            If _LVIList Is Nothing OrElse _LVIList.Count = 0 Then Exit Sub
            _Idx = e.ItemIndex
            e.Item = _LVIList.Item(_Idx)._LVItm
            ' Returns early for a repeat request of the same index. It also returns early when the
            ' last selected index equals the anchor, this item already has a thumbnail, and its
            ' selection matches that of the last item drawn.
            If _Idx = _PrvIdx OrElse (_SelIdx > -1 AndAlso _SelIdx = _PrvSelIdx AndAlso _LVIList.Item(_Idx)._IcnMak AndAlso _LVIList.Item(_Idx)._IsSel = _PrvSel) Then
                Exit Sub
            End If

            _PrvIdx = _Idx
            If Not _LVIList.Item(_Idx)._IcnMak Then
                ' A shortcut's thumbnail comes from its target file.
                If _LVIList.Item(_Idx)._IsLnk Then
                    _Bmp = _MakTN(_LVIList.Item(_Idx)._LnkFile)
                Else
                    _Bmp = _MakTN(_LVIList.Item(_Idx)._FullPath)
                End If
                ' When no thumbnail can be made, _IcnMak stays False, so the next retrieval of
                ' this index tries again.
                If _Bmp IsNot Nothing Then
                    _WkLVI = _LVIList.Item(_Idx)
                    _WkLVI._IcnMak = True
                    _WkLVI._IcnBMP = _Bmp
                    Using _Grp As Graphics = Graphics.FromImage(_Bmp)
                        If _ChkBx Then
                            ' The label wraps within the client width minus 21 pixels with check
                            ' boxes, or minus 7 without, up to 100 pixels high. A 400-pixel-wide
                            ' control measures labels within 379 pixels.
                            _sz = _Grp.MeasureString(_WkLVI._FileName, e.Item.Font, New SizeF(_MW - 21, 100))
                        Else
                            _sz = _Grp.MeasureString(_WkLVI._FileName, e.Item.Font, New SizeF(_MW - 7, 100))
                        End If
                    End Using
                    _WkLVI._TxtSize = _sz
                    ' Writes the edited copy back, because the entry in the list is a separate
                    ' value.
                    _LVIList.Item(_Idx) = _WkLVI
                End If
            End If

        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "キー入力"
    ''' <summary>
    ''' In multi-select mode, Ctrl+A or Insert toggles the whole list: with nothing selected,
    ''' everything is selected; with anything selected, everything is cleared. No selection event is
    ''' raised.
    ''' </summary>
    Private Sub Me_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try
            If _MultSel AndAlso _LVIList.Count > 0 Then
                If ((e.KeyCode = Keys.A) AndAlso (e.Modifiers = Keys.Control)) OrElse e.KeyCode = Keys.Insert Then
                    If _SelCnt = 0 Then
                        _SelItm(-2, True)
                    Else
                        _SelItm(-2, False)
                    End If
                End If
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "ドラッグ処理"
    ''' <summary>
    ''' Only file drops are accepted, and always as a copy.
    ''' </summary>
    Private Sub Me_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
        Try
            If e.Data.GetDataPresent(DataFormats.FileDrop) Then
                e.Effect = DragDropEffects.Copy
            Else
                e.Effect = DragDropEffects.None
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One dropped folder or .zip file opens it as the source and raises OzDirectoryChanged. Any
    ''' other drop becomes a file list of the dropped paths that exist as files or contain "::".
    ''' Dropping "C:\pics" lists that folder, while dropping "a.jpg" and "missing.png" lists only
    ''' a.jpg.
    ''' </summary>
    Private Sub Me_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
        Dim _Files() As String
        Try
            If _InDrag Then Exit Sub
            _Files = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
            If _Files.Length > 0 Then
                Dim _FSys As String
                _FSys = _Files(0)
                ' A single .lnk file is not opened as a folder here. It falls through to the
                ' file-list branch.
                If _Files.Length = 1 AndAlso (_FSys.ToLower.EndsWith(".zip") OrElse System.IO.Directory.Exists(_FSys)) Then
                    OzDirectory = _FSys
                    Dim _DirArgs As New OzDirectoryChangedEventArgs
                    _DirArgs.CurrentDirectory = _FSys
                    RaiseEvent OzDirectoryChanged(Me, _DirArgs)
                Else
                    Dim _Lst As New List(Of String)
                    For Each _Str As String In _Files
                        If _Str.Contains("::") OrElse System.IO.File.Exists(_Str) Then
                            _Lst.Add(_Str)
                        End If
                    Next
                    OzSrcFiles = _Lst
                End If
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "マウス入力"
    ''' <summary>
    ''' Takes focus when the pointer enters, so keys such as Ctrl+A reach the control without a
    ''' click.
    ''' </summary>
    Private Sub Me_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
        Try
            Focus()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Records a press: where it began, in screen coordinates, and that a drag may follow. The
    ''' native selection change of the click is left to Me_MouseUp.
    ''' </summary>
    Private Sub Me_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Try
            _StrPnt = Cursor.Position
            _InDrag = True
            _InPress = True
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' A left click on an item toggles its _IsSel flag. In single selection, selecting a new item
    ''' first clears the anchor; for example, with item 3 selected, clicking item 7 clears 3 and
    ''' selects 7. The anchor moves only when an item is selected. A right click anywhere toggles
    ''' the whole list in multi-select mode, and a left click on empty space does nothing.
    ''' </summary>
    Private Sub Me_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim _Idx As Integer
        Dim _IsSel As Boolean
        Try
            _InDrag = False
            If e.Button = Windows.Forms.MouseButtons.Left AndAlso GetItemAt(e.X, e.Y) IsNot Nothing Then
                _Idx = GetItemAt(e.X, e.Y).Index
                _IsSel = _LVIList.Item(_Idx)._IsSel

                If Not _IsSel Then
                    If Not _MultSel AndAlso _PrvSelIdx <> -1 AndAlso _PrvSelIdx <> _Idx Then
                        _SelItm(_PrvSelIdx, False)
                    End If
                    _PrvSelIdx = _Idx
                End If
                _SelItm(_Idx, Not _IsSel)
                EnsureVisible(_Idx)
                Invalidate()
                Dim _CurArgs As New OzCurrentIndexChangedEventArgs
                _CurArgs.CurrentIndex = _Idx
                ' The current-item event reports a shortcut's target, just as the selection event
                ' does.
                If _LVIList.Item(_Idx)._IsLnk Then
                    _CurArgs.CurrentFile = _LVIList.Item(_Idx)._LnkFile
                Else
                    _CurArgs.CurrentFile = _LVIList.Item(_Idx)._FullPath
                End If
                RaiseEvent OzCurrentIndexChanged(Me, _CurArgs)
                _SndSelEvnt()
            Else
                If _MultSel AndAlso _LVIList.Count > 0 AndAlso Not _InSelUpdate AndAlso e.Button = Windows.Forms.MouseButtons.Right Then
                    If _SelCnt = 0 Then
                        _SelItm(-2, True)
                    Else
                        _SelItm(-2, False)
                    End If
                    _SndSelEvnt()
                End If
            End If
        Catch ex As Exception
            _LogOut(ex)
        Finally
            ' Clearing the flag in Finally means Me_SelectChanged resumes mirroring even if the
            ' click handling threw.
            _InPress = False
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the native selection into the _IsSel flags when it changes by keyboard or code. Only
    ''' the first selected index is considered, and its flag is toggled. The native changes that
    ''' _SelItm makes itself (_InSelUpdate) are not mirrored back.
    ''' </summary>
    Private Sub Me_SelectChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
        Dim _Idx, _mIdx, _TIdx As Integer
        Dim _IsSel As Boolean
        Try
            If _InPress OrElse _InSelUpdate Then Exit Sub
            ' When the native selection empties and exactly one index was last reported, that
            ' index is cleared.
            If SelectedIndices.Count = 0 Then
                If _SelIdxAry Is Nothing OrElse _SelIdxAry.Length = 0 Then Exit Sub
                _Idx = -1
                If _SelIdxAry.Length = 1 Then
                    _Idx = _SelIdxAry(0)
                ElseIf _SelIdxAry.Length + 1 = SelectedIndices.Count Then
                    For Each _TIdx In _SelIdxAry
                        If Not SelectedIndices.Contains(_TIdx) Then
                            _Idx = _TIdx
                            Exit For
                        End If
                    Next
                Else
                    Exit Sub
                End If
                If _Idx <> -1 Then _SelItm(_Idx, False)
                _SndSelEvnt()
            ElseIf SelectedIndices.Count > 0 Then
                ' Only the first native index is used. The state recorded in _LVIList decides
                ' whether it is now selected or cleared.
                _mIdx = SelectedIndices.Item(0)
                With _LVIList.Item(_mIdx)
                    _IsSel = Not ._IsSel
                End With
                If _IsSel Then
                    If Not _MultSel AndAlso _PrvSelIdx > -1 AndAlso _PrvSelIdx <> _mIdx Then
                        _SelItm(_PrvSelIdx, False)
                    End If
                    _SelIdx = _mIdx
                    _PrvSelIdx = _SelIdx
                End If
                _SelItm(_mIdx, _IsSel)
                EnsureVisible(_mIdx)
                _SndSelEvnt()
            Else
                Exit Sub
            End If
            Invalidate()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    Private Sub Me_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' The width is stored for later label measurement in Me_RetrieveVirtualItem.
            _MW = ClientSize.Width
            _MH = ClientSize.Height
            Invalidate()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' The only place where _IsSel and _SelCnt change after an entry is built. _Idx -2 sets every
    ''' entry to _Val, a valid index sets one entry, and -1 or an out-of-range index is ignored. The
    ''' flags, _SelCnt and the native SelectedIndices are changed together while the control is
    ''' disabled and not redrawn. No selection event is raised, so callers call _SndSelEvnt.
    ''' </summary>
    Private Sub _SelItm(ByVal _Idx As Integer, ByVal _Val As Boolean)
        Try
            If _Idx < -2 OrElse _Idx = -1 OrElse _Idx >= _LVIList.Count Then
                Exit Sub
            End If
            If _Idx = -2 Then
                ' The native selection and the count are reset first, then rebuilt. With 5 entries
                ' and _Val True, _SelCnt ends at 5 and SelectedIndices holds 0 to 4; with False
                ' both end empty.
                SelectedIndices.Clear()
                _SelCnt = 0
                If _LVIList.Count > 0 Then
                    ' _InSelUpdate marks a selection update in progress. The right-click toggle and
                    ' the completion list check it.
                    _InSelUpdate = True
                    Me.Enabled = False
                    BeginUpdate()
                    Cursor = Cursors.WaitCursor
                    For _ItmIdx As Integer = 0 To _LVIList.Count - 1
                        ' Checked on every item. The Finally block resets _Abt, so it stops only
                        ' the current call.
                        If _Abt Then Exit For
                        _WkLVI = _LVIList.Item(_ItmIdx)
                        _WkLVI._IsSel = _Val
                        _WkLVI._LVItm.Selected = _Val
                        _LVIList(_ItmIdx) = _WkLVI
                        If _Val Then
                            SelectedIndices.Add(_ItmIdx)
                            _SelCnt += 1
                        End If
                    Next
                    Cursor = Cursors.Arrow
                    ' After a bulk change the view scrolls back to the first item.
                    EnsureVisible(0)
                    EndUpdate()
                    Me.Enabled = True
                    Focus()
                    _InSelUpdate = False
                End If
            Else
                _WkLVI = _LVIList.Item(_Idx)
                ' Setting a flag to the state it already has returns early, so calling _SelItm(4,
                ' True) twice still counts only one selection.
                If _WkLVI._IsSel = _Val Then
                    Exit Sub
                End If
                _InSelUpdate = True
                Me.Enabled = False
                BeginUpdate()
                Cursor = Cursors.WaitCursor
                If _Val Then
                    _SelCnt += 1
                    _SelIdx = _Idx
                Else
                    _SelCnt -= 1
                End If
                If _Val Then
                    ' The IndexOf guards keep the native collection from getting a duplicate
                    ' index, or a removal of one it does not hold.
                    If SelectedIndices.IndexOf(_Idx) = -1 Then
                        SelectedIndices.Add(_Idx)
                    End If
                Else
                    If SelectedIndices.IndexOf(_Idx) > -1 Then
                        SelectedIndices.Remove(_Idx)
                    End If
                End If
                _WkLVI._IsSel = _Val
                _LVIList(_Idx) = _WkLVI
                Cursor = Cursors.Arrow
                EnsureVisible(_Idx)
                EndUpdate()
                Me.Enabled = True
                Focus()
                _InSelUpdate = False
            End If
        Catch ex As Exception
            _LogOut(ex)
        Finally
            _Abt = False
        End Try
    End Sub
    ''' <summary>
    ''' A drag starts only while a press on the control is held, after the pointer moves more than
    ''' 8 pixels from _StrPnt in screen coordinates. The array is sized by _SelCnt, so the count must equal the number of set _IsSel
    ''' flags.
    ''' </summary>
    Private Sub _MouMov()
        Dim _Files() As String
        Dim _Dat As System.Windows.Forms.DataObject
        Dim _Idx As Integer
        Dim _Pos As Point
        Try
            ' A mouse button must still be held as well as _InDrag being set. This covers a
            ' release that MouseUp did not see.
            If Not _InDrag OrElse Control.MouseButtons = Windows.Forms.MouseButtons.None Then Exit Sub
            ReDim _Files(0)
            _Idx = -1
            _Pos = Cursor.Position
            If Math.Abs(_StrPnt.X - _Pos.X) > 8 OrElse Math.Abs(_StrPnt.Y - _Pos.Y) > 8 Then
                If _SelCnt > 0 Then
                    ReDim _Files(_SelCnt - 1)
                    For Each _Item As _LVI In _LVIList
                        If _Item._IsSel Then
                            _Idx += 1
                            _Files(_Idx) = _Item._FullPath
                        End If
                    Next
                    ' Drags the _FullPath of each selected entry, so a shortcut is dragged as the
                    ' .lnk file and an archive entry as its archive::entry path. Both copy and
                    ' move are offered to the target.
                    _Dat = New DataObject(DataFormats.FileDrop, _Files)
                    DoDragDrop(_Dat, DragDropEffects.Copy Or DragDropEffects.Move)
                End If
            End If
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
#End Region

#Region "プロパティ変更"
    ''' <summary>
    ''' Keeps _BakCol in step with BackColor, so the item background follows the control's own
    ''' colour whenever that changes.
    ''' </summary>
    Private Sub Me_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        Try
            _BakCol = BackColor
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    Private Sub Me_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseHover
        Try
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Every mouse move inside the control checks whether a drag should start.
    ''' </summary>
    Private Sub Me_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        _MouMov()
    End Sub
#End Region

End Class
