Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports Xunit

''' <summary>
''' Tests two parts of the signing program without a pad attached: building the pad layout from a
''' font family and given sizes, and resizing a saved image in place. The image test writes a red
''' PNG to a temp file, resizes it, then checks the file's header and sample pixels.
''' </summary>
Public Class FennoRixTests

    <Fact>
    Public Sub initializePad_CarriesFontsOfTheGivenFamilyAndTheLayout()
        Dim sFontFamily As String = FontFamily.GenericSansSerif.Name
        Using form As New frmFirma("", "Firma qui", sFontFamily, "Titolo", "Chi", "Perché")
            ' The three font sizes 16, 22 and 32, the line positions 300, 360 and 390 and the
            ' button width 110 come back in the fields asserted below.
            Dim pad As frmFirma.structPad = form.initializePad("STU-500", 300, 360, 390, 16, 22, 32, 110)
            Assert.Equal("STU-500", pad.Model)
            Assert.Equal({sFontFamily, sFontFamily, sFontFamily}, {pad.TextFont.Name, pad.ButtonFont.Name, pad.SigLineFont.Name})
            Assert.Equal({16.0F, 22.0F, 32.0F}, {pad.TextFont.Size, pad.ButtonFont.Size, pad.SigLineFont.Size})
            Assert.Equal({FontStyle.Regular, FontStyle.Bold, FontStyle.Regular}, {pad.TextFont.Style, pad.ButtonFont.Style, pad.SigLineFont.Style})
            Assert.Equal({300, 360, 390, 110}, {pad.SignatureLineY, pad.WhoY, pad.whyY, pad.buttonWith})
        End Using
    End Sub

    <Fact>
    Public Sub resizeImage_FitsTheImageOntoAWhiteCanvasAndOverwritesItAsBmp()
        Dim sPath As String = Path.GetTempFileName()
        Using source As New Bitmap(400, 200)
            Using g As Graphics = Graphics.FromImage(source)
                g.Clear(Color.Red)
            End Using
            source.Save(sPath, ImageFormat.Png)
        End Using

        modGraphicFunc.resizeImage(sPath, 200, 150, 400, 200)

        ' The first two bytes "BM" mark a BMP file, so the PNG at sPath was overwritten in another
        ' format.
        Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(File.ReadAllBytes(sPath), 0, 2))
        Using result As New Bitmap(sPath)
            Assert.Equal(New Size(200, 150), result.Size)
            ' Drawn 200 x 100 at y 25: white above and below, red between.
            For Each y As Integer In {0, 22, 128, 149}
                ' Rows 22 and 128 lie a few pixels outside the red band, which keeps edge
                ' smoothing out of these checks.
                Assert.Equal(Color.White.ToArgb(), result.GetPixel(100, y).ToArgb())
            Next
            For Each y As Integer In {27, 75, 122}
                Assert.Equal(Color.Red.ToArgb(), result.GetPixel(100, y).ToArgb())
            Next
        End Using
        File.Delete(sPath)
    End Sub

End Class
