Namespace Enums
    ''' <summary>
    ''' Members are the lower-case file extensions, so [Enum].TryParse reads an extension as it is written.
    ''' </summary>
Public Enum ImageExtension
    bmp
    gif
    hdp
    jfi
    jfif
    jif
    jpe
    jpeg
    jpg
    jxr
    png
    tif
    tiff
    wdp
    xst
End Enum
End Namespace
