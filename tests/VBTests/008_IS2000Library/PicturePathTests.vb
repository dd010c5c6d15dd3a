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

    <Fact> Sub Photo_taken_upside_down_is_padded_upright()
        Dim dir = Path.Combine(Path.GetTempPath(), "b008exif" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim jpg As New MemoryStream
            Using b As New Bitmap(20, 20), g = Graphics.FromImage(b)
                g.Clear(Color.Red)
                g.FillRectangle(Brushes.Blue, 0, 10, 20, 10)
                b.Save(jpg, Imaging.ImageFormat.Jpeg)
            End Using
            ' An Exif segment with one entry after the JPEG's start: Orientation (274) = 3, turned by 180 degrees.
            Dim exif As Byte() = {&HFF, &HE1, 0, 34, 69, 120, 105, 102, 0, 0, 73, 73, 42, 0, 8, 0, 0, 0, 1, 0, &H12, 1, 3, 0, 1, 0, 0, 0, 3, 0, 0, 0, 0, 0, 0, 0}
            File.WriteAllBytes(dir & "/up.jpg", jpg.ToArray().Take(2).Concat(exif).Concat(jpg.ToArray().Skip(2)).ToArray())
            Call New IS2000_Library.LibFunctions().ImagePadWidthByAspectRatio(dir & "/up.jpg", dir & "/up.png", 1)
            Using p As New Bitmap(dir & "/up.png")
                Assert.True(p.GetPixel(10, 2).B > 200 AndAlso p.GetPixel(10, 17).R > 200)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
