Namespace CSAImaging
    ''' <summary>
    ''' The program's own TIFF helper; ConvertImagesDorvevo creates one and calls nothing on it.
    ''' </summary>
    Public Class TIFFUtility
    End Class
End Namespace
