''' <summary>
''' State and mouse handlers of one help image window (Affiche_la_fenetre_d_aide): dragging the
''' image scrolls the panel, the wheel zooms the image box.
''' </summary>
Public Class ImageViewerContext
    Public _scrollPanel As Panel
    Public _imageBox As PictureBox
    Public _isPanning As Boolean
    Private _panStart As Point

    Public Sub HandlePanStart(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            _isPanning = True
            _panStart = e.Location
            _imageBox.Cursor = Cursors.Hand
        End If
    End Sub

    Public Sub HandlePanEnd(sender As Object, e As MouseEventArgs)
        _isPanning = False
        _imageBox.Cursor = Cursors.Default
    End Sub

    ' The image box moves with the scroll, so the point grabbed stays under the cursor.
    Public Sub HandlePanMove(sender As Object, e As MouseEventArgs)
        If _isPanning Then
            _scrollPanel.AutoScrollPosition = New Point(-_scrollPanel.AutoScrollPosition.X - (e.X - _panStart.X),
                                                        -_scrollPanel.AutoScrollPosition.Y - (e.Y - _panStart.Y))
        End If
    End Sub

    ' Each wheel notch scales the image box by 10 %; StretchImage scales the image with it.
    Public Sub HandleZoom(sender As Object, e As MouseEventArgs)
        Dim facteur As Double = If(e.Delta > 0, 1.1, 1 / 1.1)
        _imageBox.Size = New Size(CInt(_imageBox.Width * facteur), CInt(_imageBox.Height * facteur))
    End Sub
End Class
