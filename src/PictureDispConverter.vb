Imports System.Drawing

''' <summary>
''' Turns a button or ribbon picture into the stdole.IPictureDisp that Office takes. The picture is
''' handed back as a bitmap handle in an object of its own, since AxHost.GetIPictureDispFromPicture
''' needs COM.
''' </summary>
Friend Class PictureDispConverter
    Public Shared Function ToIPictureDisp(ByVal image As Image) As stdole.IPictureDisp
        Using copy As New Bitmap(image)
            Return New PictureDisp(copy.GetHbitmap())
        End Using
    End Function

    Private Class PictureDisp
        Implements stdole.IPictureDisp

        Private ReadOnly hBitmap As IntPtr

        Public Sub New(ByVal hBitmap As IntPtr)
            Me.hBitmap = hBitmap
        End Sub

        Public ReadOnly Property Handle As IntPtr Implements stdole.IPictureDisp.Handle
            Get
                Return hBitmap
            End Get
        End Property
    End Class
End Class
