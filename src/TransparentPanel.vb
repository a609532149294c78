''' <summary>
''' Panel created with the transparent extended window style that paints no background, so whatever
''' lies beneath shows through.
''' </summary>
Public Class TransparentPanel
    Inherits Panel

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' &H20 is the Win32 WS_EX_TRANSPARENT extended style, which lets sibling windows
            ' beneath paint first.
            cp.ExStyle = cp.ExStyle Or &H20
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' The base method is not called, so no back color ever fills the panel.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
    End Sub

End Class
