''' <summary>
''' ‚ú‚  ‘I‘ðŽž‚ÌƒCƒxƒ“ƒg
''' </summary>
Public Class OzSelectedIndexChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' ‘I‘ð‚³‚ê‚½fileî•ñ’lƒNƒ‰ƒX : ‘I‘ðindex
    ''' </summary>
    Private vIdx() As Integer
    ''' <summary>
    ''' ‘I‘ð‚³‚ê‚½fileî•ñ’lƒNƒ‰ƒX : ‘I‘ðfilename
    ''' </summary>
    Private vFile() As String
    ''' <summary>
    ''' ‘I‘ð‚³‚ê‚½fileî•ñ’lƒNƒ‰ƒX : ‘I‘ðimage
    ''' </summary>
    Private vImg() As Bitmap

    ''' <summary>
    ''' The setter keeps the caller's array reference without copying it, so later changes to that
    ''' array show through this getter. Nothing checks its length against SelectedFile or
    ''' SelectedBitmap.
    ''' </summary>
    Public Property SelectedIndex() As Integer()
        Get
            ' This returns Nothing until a value has been assigned.
            Return vIdx
        End Get
        Set(ByVal value As Integer())
            vIdx = value
        End Set
    End Property

    ''' <summary>
    ''' Like SelectedIndex, the array is stored and returned by reference, with any Nothing entries
    ''' kept as given.
    ''' </summary>
    Public Property SelectedFile() As String()
        Get
            Return vFile
        End Get
        Set(ByVal value As String())
            vFile = value
        End Set
    End Property

    ''' <summary>
    ''' Bitmaps are held by reference, and this class never disposes them.
    ''' </summary>
    Public Property SelectedBitmap() As Bitmap()
        Get
            Return vImg
        End Get
        Set(ByVal value As Bitmap())
            vImg = value
        End Set
    End Property
End Class

''' <summary>
''' current index•ÏXŽž
''' </summary>
Public Class OzCurrentIndexChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' current index
    ''' </summary>
    Private vIdx As Integer
    ''' <summary>
    ''' current filename
    ''' </summary>
    Private vFile As String

    ''' <summary>
    ''' When never set, this reads 0, which cannot be told apart from a real index of 0.
    ''' </summary>
    Public Property CurrentIndex() As Integer
        Get
            Return vIdx
        End Get
        Set(ByVal value As Integer)
            vIdx = value
        End Set
    End Property

    ''' <summary>
    ''' This is Nothing until assigned, and the string is not checked against CurrentIndex.
    ''' </summary>
    Public Property CurrentFile() As String
        Get
            Return vFile
        End Get
        Set(ByVal value As String)
            vFile = value
        End Set
    End Property
End Class

''' <summary>
''' current directory•ÏXŽž
''' </summary>
Public Class OzDirectoryChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' current directory
    ''' </summary>
    Private vDir As String

    ''' <summary>
    ''' The path is stored as given, with no normalization or existence check.
    ''' </summary>
    Public Property CurrentDirectory() As String
        Get
            Return vDir
        End Get
        Set(ByVal value As String)
            vDir = value
        End Set
    End Property
End Class

''' <summary>
''' makelistview result
''' </summary>
Public Class OzMakeListViewCompletedEventArgs
    Inherits EventArgs

    Private vFile() As String

    ''' <summary>
    ''' The array is shared by reference and is Nothing until set.
    ''' </summary>
    Public Property AllFiles() As String()
        Get
            Return vFile
        End Get
        Set(ByVal value As String())
            vFile = value
        End Set
    End Property
End Class
