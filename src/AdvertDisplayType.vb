''' <summary>
''' Distinguishes whether an advert is shown as an image or a video.
''' </summary>
Public Enum AdvertDisplayType
    Image
    Video
End Enum
