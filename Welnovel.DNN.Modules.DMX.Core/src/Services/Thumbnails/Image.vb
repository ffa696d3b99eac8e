' Decodes one bitmap from a stream and writes a resized copy of it to another stream in a chosen
' image format. The constructor records the image's width, height and height-to-width ratio.
' ResizeImage computes a target size for one of three modes, draws the original into a new 32-bit
' bitmap with high-quality bicubic interpolation, and saves it. Scale, NewWidth and NewHeight keep
' the figures from the latest resize, so they carry over between calls. Dispose releases the
' decoded bitmap, after which ResizeImage can no longer draw it.
Imports System.Web
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Namespace Services.Thumbnails

    Public Class Image

        ''' <summary>
        ''' These keys are compared case-insensitively by the string overload of ResizeImage. Any
        ''' other key, the JPEG one included, falls through to JPEG.
        ''' </summary>
        Public Const glbJpegFileType As String = "File.Jpg"
        Public Const glbPngFileType As String = "File.Png"
        Public Const glbGifFileType As String = "File.Gif"
        Public Const glbTiffFileType As String = "File.Tiff"

        Private _thisImage As Bitmap
        Private _imgFormat As ImageFormat
        Private _originalHeight As Integer, _originalWidth As Integer
        Private _imgRatio As Single
        Private _newHeight As Integer, _newWidth As Integer
        ''' <summary>
        ''' Set by ResizeImage in Crop and Shrink modes; Fill leaves the value from the previous
        ''' call.
        ''' </summary>
        Private _scale As Double


        ''' <summary>
        ''' The stream must hold image data that Bitmap can decode; the format and dimensions read
        ''' here drive every later resize.
        ''' </summary>
        Public Sub New(InImageStream As Stream)
            _thisImage = New Bitmap(InImageStream)
            _imgFormat = _thisImage.RawFormat
            _originalWidth = _thisImage.Width
            _originalHeight = _thisImage.Height
            ' Floating division of height by width, so an image 200 high and 400 wide gives 0.5.
            _imgRatio = Convert.ToSingle(OriginalHeight / OriginalWidth)

        End Sub

        ''' <summary>
        ''' Resizes an image
        ''' </summary>
        ''' <param name="OutImageStream">Output Stream, presumably response.OutputStream</param>
        ''' <param name="MaxWidth">Maximum allowable width for the image</param>
        ''' <param name="MaxHeight">Maximum allowable height for the image</param>
        ''' <param name="ImgType">Typeof thumbnail requested ie CROP, FILL OR SHRINK</param>
        Public Sub ResizeImage(ByRef OutImageStream As Stream, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal ImgType As ThumbnailType, ByVal formatEntryType As String)
            ' Compares the lowercased key with the lowercased constants, so "FILE.PNG" and
            ' "file.png" both give PNG, then hands off to the ImageFormat overload.
            Select Case formatEntryType.ToLower
                Case glbGifFileType.ToLower
                    ResizeImage(OutImageStream, MaxWidth, MaxHeight, ImgType, ImageFormat.Gif)
                    Exit Select
                Case glbPngFileType.ToLower
                    ResizeImage(OutImageStream, MaxWidth, MaxHeight, ImgType, ImageFormat.Png)
                    Exit Select
                Case glbTiffFileType.ToLower
                    ResizeImage(OutImageStream, MaxWidth, MaxHeight, ImgType, ImageFormat.Tiff)
                    Exit Select
                Case Else
                    ResizeImage(OutImageStream, MaxWidth, MaxHeight, ImgType, ImageFormat.Jpeg)
                    Exit Select
            End Select
        End Sub

        ''' <summary>
        ''' Crop and Fill always produce exactly MaxWidth by MaxHeight, while Shrink keeps the
        ''' aspect ratio and never enlarges beyond the original size.
        ''' </summary>
        Public Sub ResizeImage(ByRef OutImageStream As Stream, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer, ByVal ImgType As ThumbnailType, format As ImageFormat)
            Try
                Dim newImage As Bitmap = Nothing
                Dim newGraphic As Graphics = Nothing
                Select Case ImgType
                    Case ThumbnailType.Crop
                        'with crop type of of resizing the aspect ratio of the image is maintained
                        'the image is resized to a width or height such that the image completely fills the display region. 
                        'Excess is trimmed from the center of the image.
                        Dim intXOffset As Boolean = False
                        ' Crop takes the larger of the two axis scales so the scaled image covers
                        ' the whole box. For 400x200 into 100x100 the scales are 0.25 by width and
                        ' 0.5 by height, so Scale becomes 0.5 and the overflow is horizontal.
                        Scale = MaxWidth / OriginalWidth
                        If MaxHeight / OriginalHeight > Scale Then
                            Scale = MaxHeight / OriginalHeight
                            intXOffset = True
                        End If
                        NewHeight = MaxHeight
                        NewWidth = MaxWidth

                        'return newly created image
                        newImage = New Bitmap(NewWidth, NewHeight, PixelFormat.Format32bppRgb)
                        newGraphic = Graphics.FromImage(newImage)
                        newGraphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        newGraphic.SmoothingMode = SmoothingMode.AntiAlias
                        If intXOffset Then
                            ' Centers the overflow: in the example above the scaled width is
                            ' 400*0.5=200, so xInset is (200-100)/2=50, and drawing at x=-50
                            ' leaves the middle 100 pixels visible.
                            Dim xInset As Integer = Convert.ToInt32((Scale * OriginalWidth - MaxWidth) / 2)
                            newGraphic.DrawImage(_thisImage, -(1 * xInset), 0, Convert.ToInt32(OriginalWidth * Scale), NewHeight)
                        Else
                            ' The same centering applies vertically when width drives the scale.
                            ' For example, 200x400 into 100x100 gives Scale 0.5, a scaled height
                            ' of 200 and a yInset of 50.
                            Dim yInset As Integer = Convert.ToInt32((Scale * OriginalHeight - MaxHeight) / 2)
                            newGraphic.DrawImage(_thisImage, 0, -(1 * yInset), NewWidth, Convert.ToInt32(OriginalHeight * Scale))
                        End If

                        newGraphic.Dispose()
                        Exit Select

                    ' Fill stretches the whole image to exactly MaxWidth by MaxHeight, so the
                    ' aspect ratio changes whenever the box ratio differs from the original's.
                    Case ThumbnailType.Fill
                        NewHeight = MaxHeight
                        NewWidth = MaxWidth

                        'return newly created image
                        newImage = New Bitmap(NewWidth, NewHeight, PixelFormat.Format32bppRgb)
                        newGraphic = Graphics.FromImage(newImage)
                        newGraphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        newGraphic.SmoothingMode = SmoothingMode.AntiAlias
                        newGraphic.DrawImage(_thisImage, 0, 0, NewWidth, NewHeight)
                        newGraphic.Dispose()
                        Exit Select

                    Case ThumbnailType.Shrink
                        'with shrink image resize the image is resized to either maxwidth or max height
                        ' and the aspect ratio is maintained 
                        Scale = MaxWidth / OriginalWidth
                        ' Shrink takes the smaller axis scale so the result fits inside the box.
                        ' For 400x200 into 100x100 the scales are 0.25 and 0.5, so 0.25 wins and
                        ' the output is 100x50.
                        If MaxHeight / OriginalHeight < Scale Then
                            'width is the constrained dimention
                            Scale = MaxHeight / OriginalHeight
                        End If
                        ' A scale above 1 would enlarge the image, so it is clamped and the
                        ' original size kept. For 50x40 into 100x100 the scales are 2 and 2.5, and
                        ' the output stays 50x40.
                        If Scale > 1 Then
                            Scale = 1
                            'original image smaller than specified thumbnail
                            NewHeight = OriginalHeight
                            NewWidth = OriginalWidth
                        Else
                            ' Convert.ToInt32 rounds to the nearest integer, with ties going to
                            ' even, so fractional sizes are rounded rather than truncated.
                            NewHeight = Convert.ToInt32(OriginalHeight * Scale)
                            NewWidth = Convert.ToInt32(OriginalWidth * Scale)
                        End If
                        newImage = New Bitmap(NewWidth, NewHeight, PixelFormat.Format32bppRgb)
                        newGraphic = Graphics.FromImage(newImage)
                        newGraphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        newGraphic.SmoothingMode = SmoothingMode.AntiAlias
                        newGraphic.DrawImage(_thisImage, 0, 0, NewWidth, NewHeight)
                        newGraphic.Dispose()
                        Exit Select

                End Select

                ' Saving happens once after the Select, in the format passed in, and the new
                ' bitmap is disposed right after. The source bitmap stays loaded for further
                ' calls.
                newImage.Save(OutImageStream, format)
                newImage.Dispose()

            Catch ex As Exception
                ' Any failure is rethrown as a plain Exception carrying only the original message,
                ' so the original exception type and stack trace are not passed on.
                Throw New Exception(ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Errors while disposing are swallowed, so a second call, made when _thisImage is already
        ''' Nothing, returns quietly.
        ''' </summary>
        Public Sub Dispose()
            Try
                _thisImage.Dispose()
                _thisImage = Nothing
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' The original size properties are writable; changing them alters later scale calculations
        ''' without changing the bitmap that is drawn.
        ''' </summary>
        Public Property OriginalWidth() As Integer
            Get
                Return _originalWidth
            End Get
            Set(ByVal value As Integer)
                _originalWidth = value
            End Set
        End Property

        Public Property OriginalHeight() As Integer
            Get
                Return _originalHeight
            End Get
            Set(ByVal value As Integer)
                _originalHeight = value
            End Set
        End Property

        Public Property Scale() As Double
            Get
                Return _scale
            End Get
            Set(ByVal value As Double)
                _scale = value
            End Set
        End Property

        Public Property NewHeight() As Integer
            Get
                Return _newHeight
            End Get
            Set(ByVal value As Integer)
                _newHeight = value
            End Set
        End Property

        Public Property NewWidth() As Integer
            Get
                Return _newWidth
            End Get
            Set(ByVal value As Integer)
                _newWidth = value
            End Set
        End Property
    End Class

End Namespace
