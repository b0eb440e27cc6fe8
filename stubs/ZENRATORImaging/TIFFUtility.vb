' Stand-in for TIFFUtility of the outside ZENRATORImaging library (not available here): splits a
' multi-page TIFF into one TIFF file per page with System.Drawing (GDI+; libgdiplus under Mono).
Namespace Global.ZENRATORImaging
    Public Class TIFFUtility

        ''' <summary>
        ''' Writes page N (from 1) of sourceFile to outFolder as "baseName-NNNN.tif", the names the
        ''' image routines then look for. Each page is copied to its own bitmap, because libgdiplus
        ''' saves every frame of a multi-page image; files go through streams so Mono's path mapping
        ''' (MONO_IOMAP) applies to them.
        ''' </summary>
        Public Sub SplitMultiPageTiff(ByVal sourceFile As String, ByVal baseName As String, ByVal outFolder As String)
            Using src As New System.IO.FileStream(sourceFile, System.IO.FileMode.Open, System.IO.FileAccess.Read),
                  img As System.Drawing.Image = System.Drawing.Image.FromStream(src)
                Dim page = System.Drawing.Imaging.FrameDimension.Page
                For i = 0 To img.GetFrameCount(page) - 1
                    img.SelectActiveFrame(page, i)
                    Using bmp As New System.Drawing.Bitmap(img),
                          dest As New System.IO.FileStream(System.IO.Path.Combine(outFolder, baseName & "-" & (i + 1).ToString("0000") & ".tif"), System.IO.FileMode.Create)
                        bmp.Save(dest, System.Drawing.Imaging.ImageFormat.Tiff)
                    End Using
                Next
            End Using
        End Sub

    End Class
End Namespace
