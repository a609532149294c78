Imports System.Drawing

Namespace Win32Api.FileThumbnail
    ''' <summary>
    ''' Each member is a separate bit, so options can be combined with Or. None is 0 and sets no
    ''' bit, so HasFlag(None) is always true and cannot be used to test for it.
    ''' </summary>
    <Flags()>
    Public Enum ThumbnailOptions

        ''' <summary>
        ''' Shrink bitmap to fit, preserving aspect ratio.
        ''' </summary>
        None = 0 ' 0x00000000

        ''' <summary>
        ''' If the Shell must switch from ThumbnailOnly to IconOnly mode, or 
        ''' vice versa, setting this flag temporarily switches it back to BiggerSizeOk
        ''' mode for the duration of the method call. Used when the "advertized"
        ''' mode of the Shell folder conflicts with the rendering mode flag
        ''' </summary>
        ''' <remarks>
        ''' Where huge thumbnails are available (for example, on a network share), 
        ''' if you specify BiggerSizeOk and request a large thumbnail but a smaller
        ''' one is available, you get the smaller one. This flag allows the Shell
        ''' to stretch the smaller thumbnail to the size you requested.
        ''' </remarks>
        BiggerSizeOk = 1 ' 0x00000001

        ''' <summary>
        ''' Generating the thumbnail takes too long. Don't bother rendering a large
        ''' thumbnail, just fetch it from the thumbnail cache, which is fast. Use this
        ''' flag during drawing operations to maintain a responsive user interface.
        ''' </summary>
        InMemoryOnly = 2 ' 0x00000002

        ''' <summary>
        ''' Only return the Icon, never return a thumbnail
        ''' </summary>
        IconOnly = 4 ' 0x00000004

        ''' <summary>
        ''' Only return the Thumbnail, never fallback to a shell icon
        ''' </summary>
        ThumbnailOnly = 8 ' 0x00000008

        ''' <summary>
        ''' Invokes a test on the request for a thumbnail. Namely, Shell item implementation
        ''' will return success but a null hbm when GetImage is invoked with InCacheOnly | ReturnOnlyIfCached.
        ''' This implies, if InCacheOnly is returned, then GetImage will return null thumbnail.
        ''' </summary>
        InCacheOnly = 16
    End Enum
End Namespace
