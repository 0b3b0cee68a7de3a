' Re-encodes any readable image as PNG, recording its pixel size and a new GUID Content-ID that
' HTML refers to through cid:.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class EmailImage

    Public Property ContentID As String

    Public Property MimeType As String

    Public Property Width As Int32

    Public Property Height As Int32

    Public Property Contents As Byte()

    Public Sub New(ByVal abytData As Byte())

        ContentID = Guid.NewGuid().ToString()

        ' The input stream stays open until the bitmap is saved, because an image loaded from a
        ' stream may read from it throughout its life.
        Using msInput As New MemoryStream(abytData)
            Using bmpImage As Bitmap = DirectCast(Image.FromStream(msInput), Bitmap)
                Using msOutput As New MemoryStream

                    bmpImage.Save(msOutput, ImageFormat.Png)

                    MimeType = "image/png"
                    Width = bmpImage.Width
                    Height = bmpImage.Height
                    Contents = msOutput.ToArray()

                End Using
            End Using
        End Using

    End Sub

End Class
