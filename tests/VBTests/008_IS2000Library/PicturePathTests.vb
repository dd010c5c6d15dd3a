' IS2000_Library's picture jobs on GDI+, with the paths of db/setup.sh.
Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class PicturePathTests
    <Fact> Sub Thumbnail_and_BMP_to_JPG()
        Dim L As New IS2000_Library.LibFunctions
        L.init()
        Dim photos = L.LocalPath & "/Data/Graphics/Photos/"
        Dim dir = Path.Combine(Path.GetTempPath(), "b008pic" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Using b As New Bitmap(40, 30)
                b.Save(photos & "h29pic.jpg", Imaging.ImageFormat.Jpeg)
                b.Save(dir & "/pic_1.bmp", Imaging.ImageFormat.Bmp)
            End Using
            L.Create_Thumbnail("h29pic.jpg")
            Using t = Image.FromFile(photos & "Thumbnails/h29pic.jpg")
                Assert.Equal(100, t.Width)
            End Using
            ' A path written the Windows way, as the callers build them.
            Assert.True(L.ConvertBMPtoJPG(dir & "\pic_1.bmp"))
            Assert.Equal(Imaging.ImageFormat.Jpeg, Image.FromFile(dir & "/pic_1.jpg").RawFormat)
        Finally
            File.Delete(photos & "h29pic.jpg")
            File.Delete(photos & "Thumbnails/h29pic.jpg")
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
