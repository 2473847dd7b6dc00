Partial Class OzTNLV
    Inherits System.Windows.Forms.ListView

    Private components As System.ComponentModel.IContainer
    Friend WithEvents _BGW As System.ComponentModel.BackgroundWorker

    Private Sub InitializeComponent()
        Try
            Me.components = New System.ComponentModel.Container
            Me._BGW = New System.ComponentModel.BackgroundWorker
            Me.SuspendLayout()
            '
            '_BGW
            '
            Me._BGW.WorkerReportsProgress = True
            Me._BGW.WorkerSupportsCancellation = True
            Me.VirtualMode = False
            Me.VirtualListSize = 0
            Me.View = System.Windows.Forms.View.LargeIcon
            Me.AllowDrop = True
            Me.MultiSelect = False
            Me.ShowItemToolTips = True
            Me.HideSelection = False
            Me.OwnerDraw = True

            Me.OzColorDeapth = ColorDepth.Depth16Bit
            Me.OzCheckBox = False
            Me.OzThumbnailSize = New Size(32, 32)
            Me.OzMultiSelect = False
            Me.OzEnableZip = True
            Me.OzBackColor = Color.White
            Me.OzSelectedColor = Color.Red

            Me.ResumeLayout(False)
            Me.PerformLayout()
        Catch ex As Exception
            _LogOut(ex)
        End Try
    End Sub

End Class
