Namespace Services.Thumbnails

    ''' <summary>How an image is fitted into the thumbnail size.</summary>
    Public Enum ThumbnailType
        Shrink
        Crop
        Fill
    End Enum

End Namespace
