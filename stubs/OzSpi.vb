' Stand-in for the Susie plug-in host OzSPI.OzSpi, whose Windows plug-ins cannot load here.
' GetPicture decodes the file with System.Drawing instead.
Namespace OzSPI
    Public Class OzSpi
        Public Function GetPicture(ByVal _File As String) As Bitmap
            Return New Bitmap(_File)
        End Function
    End Class
End Namespace
