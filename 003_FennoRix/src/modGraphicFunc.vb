Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Module modGraphicFunc

    ''' <summary>
    ''' Fits the image at sFilePath onto a white canvasWidth x canvasHeight bitmap and overwrites
    ''' the same file as BMP. The scale comes from originalWidth and originalHeight, not from the
    ''' file's own size. Example: a 400 x 200 original on a 200 x 150 canvas gives ratio 0.5, drawn
    ''' 200 x 100 at (0, 25).
    ''' </summary>
    Public Sub resizeImage(sFilePath As String, canvasWidth As Integer, canvasHeight As Integer, originalWidth As Integer, originalHeight As Integer)
        Dim sourceImage As System.Drawing.Image = System.Drawing.Image.FromFile(sFilePath)
        Dim thumb As System.Drawing.Image = New System.Drawing.Bitmap(canvasWidth, canvasHeight)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(thumb)
        g.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        g.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
        g.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality

        'figure out the ratio 
        Dim ratioX As Double = canvasWidth / originalWidth
        'New width/old width 
        Dim ratioY As Double = canvasHeight / originalHeight
        'New height/old height 
        'use whichever multiplier is smaller 
        Dim ratio As Double = IIf(ratioX < ratioY, ratioX, ratioY)
        'now we can get the new height and width 
        Dim newHeight As Integer = Convert.ToInt32(originalHeight * ratio)
        Dim newWidth As Integer = Convert.ToInt32(originalWidth * ratio)
        'Now calculate the X,Y position of the upper-left corner 
        '(one of these will always be zero) 

        Dim posX As Integer = Convert.ToInt32((canvasWidth - (originalWidth * ratio)) / 2)
        Dim posY As Integer = Convert.ToInt32((canvasHeight - (originalHeight * ratio)) / 2)
        ' Clearing to white fills the borders and any transparent pixels of the source.
        g.Clear(Color.White)
        g.DrawImage(sourceImage, posX, posY, newWidth, newHeight)
        g.Dispose()

        ' Image.FromFile keeps the file locked until disposed, so the source must be released
        ' before saving over the same path.
        sourceImage.Dispose()
        thumb.Save(sFilePath, Imaging.ImageFormat.Bmp)
        thumb.Dispose()
    End Sub

End Module
