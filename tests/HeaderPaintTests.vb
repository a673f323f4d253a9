''' <summary>
''' Checks the owner-drawn header by repainting it and reading real screen pixels, so the fixture's
''' form must be on screen and uncovered. Each test sets colours, an image list or the pressed
''' state, and then compares single pixels at known offsets in the capture.
''' </summary>
Public Class HeaderPaintTests
    Inherits ListFixture

    Public Sub New()
        AddRows()
        List.HeadBackColor = Color.FromArgb(200, 0, 0)
        List.HeadOwnerDraw = True
    End Sub

    ''' <summary>Repaints the header and reads its pixels off the screen.</summary>
    Private Function HeaderPixels() As Bitmap
        Header.Refresh()
        ' DoEvents lets the repaint finish before the screen is copied.
        Application.DoEvents()
        Dim oShot As New Bitmap(Header.Width, Header.Height)
        Using oGraphics As Graphics = Graphics.FromImage(oShot)
            oGraphics.CopyFromScreen(Header.PointToScreen(Point.Empty), Point.Empty, oShot.Size)
        End Using
        Return oShot
    End Function

    <Fact>
    Public Sub OwnerDrawPaintsHeaderColorsIconAndSpaceAfterLastColumn()
        Dim oImages As New ImageList()
        Dim oGreen As New Bitmap(16, 16)
        Graphics.FromImage(oGreen).Clear(Color.Lime)
        oImages.Images.Add(oGreen)
        List.SmallImageList = oImages
        List.Columns(0).ImageIndex = 0
        Using oShot As Bitmap = HeaderPixels()
            Dim iMiddle As Integer = oShot.Height \ 2
            Assert.Equal(Color.FromArgb(200, 0, 0).ToArgb(), oShot.GetPixel(List.Columns(0).Width - 10, iMiddle).ToArgb())
            ' The columns end at 300 (120 + 80 + 100), so x 350 checks that the space after the
            ' last column gets the back colour too.
            Assert.Equal(Color.FromArgb(200, 0, 0).ToArgb(), oShot.GetPixel(350, iMiddle).ToArgb())
            ' x 11 falls on the 16-pixel green icon at the left of column 0.
            Assert.Equal(Color.Lime.ToArgb(), oShot.GetPixel(11, iMiddle).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub GradientRunsFromGradientColorToBackColorAndLightensWhenPressed()
        List.HeadGradientColor = Color.FromArgb(0, 0, 200)
        List.HeadGradientEnabled = True
        Dim pAt As New Point(List.Columns(0).Width - 10, Header.Height \ 2)
        Dim oMiddle As Color
        Using oShot As Bitmap = HeaderPixels()
            ' Near the top the gradient colour dominates (blue over red), and at mid-height the
            ' back colour dominates, so the fill runs downward from the gradient colour.
            Dim oTop As Color = oShot.GetPixel(pAt.X, 2)
            oMiddle = oShot.GetPixel(pAt.X, pAt.Y)
            Assert.True(oTop.B > oTop.R + 20, oTop.ToString())
            Assert.True(oMiddle.R > oMiddle.B + 30, oMiddle.ToString())
        End Using
        Cursor.Position = Header.PointToScreen(pAt)
        ' Holding the real button paints the pressed state, which must be over 30 bluer than the
        ' unpressed middle pixel.
        MouseButton(True)
        Try
            Assert.True(WaitFor(Function() Control.MouseButtons = MouseButtons.Left))
            Using oShot As Bitmap = HeaderPixels()
                Assert.True(oShot.GetPixel(pAt.X, pAt.Y).B > oMiddle.B + 30, oShot.GetPixel(pAt.X, pAt.Y).ToString())
            End Using
        Finally
            ' Releasing in Finally keeps a failed assertion from leaving the X button held for
            ' later tests.
            MouseButton(False)
        End Try
    End Sub

    <Fact>
    Public Sub OwnerDrawnListDrawsThroughDrawColumnHeader()
        Dim oDrawn As New List(Of Integer)
        ' With the list itself owner-drawn, the handler paints each header cell. Column 0's width
        ' plus 10 lies inside column 1.
        List.OwnerDraw = True
        AddHandler List.DrawColumnHeader, Sub(s, e)
                                              oDrawn.Add(e.ColumnIndex)
                                              e.Graphics.FillRectangle(Brushes.Blue, e.Bounds)
                                          End Sub
        Using oShot As Bitmap = HeaderPixels()
            Assert.Contains(2, oDrawn)
            Assert.Equal(Color.Blue.ToArgb(), oShot.GetPixel(List.Columns(0).Width + 10, oShot.Height \ 2).ToArgb())
        End Using
    End Sub

End Class
