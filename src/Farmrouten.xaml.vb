' A map window that downloads one image, shows it inside the SV_Map scroll viewer scaled by
' SC_map, and lets the user pan by dragging and zoom with the wheel. The wheel handler sets the
' scale and stores an anchor point. The resulting extent change raises ScrollChanged, which uses
' that anchor to scroll so the point under the mouse stays put. Selecting a route draws arrows and
' numbered markers on CANVAS_overlay at positions scaled from IMG_map's actual size. LoadPicture
' must therefore have run before routes are selected.
Imports System.Net
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Public Class Farmrouten

    'Image Zoom
    Private lastCenterPositionOnTarget As Windows.Point?
    ''' <summary>
    ''' Mouse position in GRID_map coordinates, recorded just before a wheel zoom; ScrollChanged
    ''' uses it once and then clears it.
    ''' </summary>
    Private lastMousePositionOnTarget As Windows.Point?
    ''' <summary>
    ''' Drag start in SV_Map coordinates; it has a value only while the left button is held over the
    ''' viewport.
    ''' </summary>
    Private lastDragPoint As Windows.Point?

    ''' <summary>
    ''' Uniform scale applied to SC_map; the wheel handler keeps it between 0.06 and 1.
    ''' </summary>
    Dim ZoomValue As Double = 0.07
    ''' <summary>
    ''' Divisor for converting route coordinates into image pixels in the selection handler.
    ''' </summary>
    Dim MapSize As Integer = 307

    Private Sub Farmrouten_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        Try
            ' Any exception from DragMove is swallowed, so a click never fails.
            DragMove()
        Catch
        End Try
    End Sub

    Private Sub CMD_close_Click(sender As Object, e As RoutedEventArgs) Handles CMD_close.Click
        ' Collapsing only hides the window, so the instance and its loaded map stay available for
        ' reuse.
        Me.Visibility = Visibility.Collapsed
    End Sub

    Private Sub Farmrouten_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized

    End Sub

    Public Sub LoadPicture()
        ' The download is synchronous and blocks the caller. Only the bitmap work is marshalled
        ' through Dispatcher.Invoke, so this method can run off the UI thread.
        Dim wc As New WebClient
        Dim bytes As Byte() = wc.DownloadData("https://files.example/maps/2019/05/Altis_7500px.jpg")
        Dim mStream As New MemoryStream(bytes)
        Dispatcher.Invoke(Sub()
                              Dim bi As New BitmapImage
                              bi.BeginInit()
                              bi.StreamSource = mStream
                              bi.EndInit()
                              bi.Freeze()
                              IMG_map.Source = bi
                              ' Sizing IMG_map to the bitmap's own size lets SC_map alone control
                              ' the displayed size.
                              IMG_map.Width = bi.Width
                              IMG_map.Height = bi.Height
                              SC_map.ScaleX = ZoomValue
                              SC_map.ScaleY = ZoomValue
                          End Sub)
    End Sub

    Private Sub SV_Map_ScrollChanged(sender As Object, e As ScrollChangedEventArgs) Handles SV_Map.ScrollChanged
        ' Only extent changes, which follow a scale change, cause re-anchoring; plain scrolling
        ' from panning passes through.
        If e.ExtentHeightChange <> 0 OrElse e.ExtentWidthChange <> 0 Then
            Dim relative As Windows.Point? = New Windows.Point?()
            Dim mousePoint As Windows.Point? = New Windows.Point?()

            ' The mouse anchor from a wheel event takes priority; otherwise the viewport centre
            ' recorded at the last zoom is used.
            If lastMousePositionOnTarget.HasValue = False Then
                If lastCenterPositionOnTarget.HasValue Then
                    Dim centerOfViewport As New Windows.Point(SV_Map.ViewportWidth / 2, SV_Map.ViewportHeight / 2)
                    Dim centerOfTargetNow As Windows.Point = SV_Map.TranslatePoint(centerOfViewport, GRID_map)

                    relative = lastCenterPositionOnTarget
                    mousePoint = centerOfTargetNow
                End If
            Else
                relative = lastMousePositionOnTarget
                mousePoint = Windows.Input.Mouse.GetPosition(GRID_map)

                ' Cleared so the mouse anchor applies only to the first extent change after a
                ' wheel event.
                lastMousePositionOnTarget = Nothing
            End If

            If relative.HasValue Then
                ' For example, if the anchor was (500,300), the mouse now maps to (450,280) and
                ' the multiplier is 2, the drift is (-50,-20). Both offsets then grow by 100 and
                ' 40, which pulls the anchor back under the mouse.
                Dim driftX As Double = mousePoint.Value.X - relative.Value.X
                Dim driftY As Double = mousePoint.Value.Y - relative.Value.Y

                ' The ratio converts GRID_map units into scroll-extent units, which include the
                ' scale.
                Dim multiplicatorX As Double = e.ExtentWidth / GRID_map.ActualWidth
                Dim multiplicatorY As Double = e.ExtentHeight / GRID_map.ActualHeight

                Dim newOffsetX As Double = SV_Map.HorizontalOffset - driftX * multiplicatorX
                Dim newOffsetY As Double = SV_Map.VerticalOffset - driftY * multiplicatorY

                ' Guards against NaN offsets, for example when GRID_map has zero size.
                If Double.IsNaN(newOffsetX) OrElse Double.IsNaN(newOffsetY) Then
                    Return
                End If

                SV_Map.ScrollToHorizontalOffset(newOffsetX)
                SV_Map.ScrollToVerticalOffset(newOffsetY)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handling both the preview and the bubbling event ends the drag either way.
    ''' </summary>
    Private Sub SV_Map_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles SV_Map.MouseLeftButtonUp, SV_Map.PreviewMouseLeftButtonUp
        SV_Map.Cursor = Cursors.Arrow
        SV_Map.ReleaseMouseCapture()
        lastDragPoint = Nothing
    End Sub

    Private Sub SV_Map_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles SV_Map.MouseLeftButtonDown, SV_Map.PreviewMouseLeftButtonDown
        Dim mousePos As Windows.Point = e.GetPosition(SV_Map)

        ' Clicks outside the viewport area, such as on the scrollbars, start no drag.
        If mousePos.X <= SV_Map.ViewportWidth AndAlso mousePos.Y < SV_Map.ViewportHeight Then
            SV_Map.Cursor = Cursors.SizeAll
            lastDragPoint = mousePos
            ' Capturing the mouse keeps MouseMove events arriving when the pointer leaves the
            ' viewer mid-drag.
            Mouse.Capture(SV_Map)
        End If
    End Sub

    Private Sub SV_Map_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs) Handles SV_Map.MouseWheel, SV_Map.PreviewMouseWheel
        lastMousePositionOnTarget = Mouse.GetPosition(GRID_map)

        ' Each notch multiplies or divides by 1.1, for example 0.07 to 0.077. A zero delta leaves
        ' the zoom unchanged.
        If e.Delta > 0 Then
            ZoomValue *= 1.1
        End If
        If e.Delta < 0 Then
            ZoomValue /= 1.1
        End If

        If ZoomValue < 0.06 Then
            ZoomValue = 0.06
        End If

        If ZoomValue > 1 Then
            ZoomValue = 1
        End If

        SC_map.ScaleX = ZoomValue
        SC_map.ScaleY = ZoomValue

        Dim centerOfViewport As New Windows.Point(SV_Map.ViewportWidth / 2, SV_Map.ViewportHeight / 2)
        lastCenterPositionOnTarget = SV_Map.TranslatePoint(centerOfViewport, GRID_map)

        ' Marking the event handled stops the viewer's default wheel scrolling, so the wheel only
        ' zooms.
        e.Handled = True
    End Sub

    Private Sub SV_Map_MouseMove(sender As Object, e As MouseEventArgs) Handles SV_Map.MouseMove
        If lastDragPoint.HasValue Then
            Dim posNow As Windows.Point = e.GetPosition(SV_Map)

            ' The offset moves opposite to the pointer, so dragging 20 pixels right scrolls 20
            ' pixels left and the content follows the mouse.
            Dim dX As Double = posNow.X - lastDragPoint.Value.X
            Dim dY As Double = posNow.Y - lastDragPoint.Value.Y

            ' Updated on every move so each delta is incremental.
            lastDragPoint = posNow

            SV_Map.ScrollToHorizontalOffset(SV_Map.HorizontalOffset - dX)
            SV_Map.ScrollToVerticalOffset(SV_Map.VerticalOffset - dY)
        End If
    End Sub

    'END Image Zoom



    Private Sub LB_farmroutes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles LB_farmroutes.SelectionChanged
        If LB_farmroutes.SelectedItem IsNot Nothing Then
            Dim selectedFarmroute As Farmroute = LB_farmroutes.SelectedItem

            ' Removes the previous route's arrows and markers.
            CANVAS_overlay.Children.Clear()

            ' Draws one arrow per consecutive pair of positions; a route with fewer than two
            ' positions gets no arrows.
            For i = 0 To selectedFarmroute.Positions.Count - 2
                ' Map units 0..MapSize are scaled to image pixels, and Y is flipped so it grows
                ' upward. For example, at width 3070, X=100 maps to 1000.
                Dim AL As New Petzold.Media2D.ArrowLine With {
                    .X1 = IMG_map.ActualWidth / MapSize * selectedFarmroute.Positions(i).X,
                    .Y1 = IMG_map.ActualWidth - (IMG_map.ActualWidth / MapSize * selectedFarmroute.Positions(i).Y),
                    .X2 = IMG_map.ActualWidth / MapSize * selectedFarmroute.Positions(i + 1).X,
                    .Y2 = IMG_map.ActualWidth - (IMG_map.ActualWidth / MapSize * selectedFarmroute.Positions(i + 1).Y),
                    .Stroke = If(selectedFarmroute.IsLegal, Brushes.Lime, Brushes.Orange),
                    .StrokeThickness = 10,
                    .ArrowEnds = Petzold.Media2D.ArrowEnds.End,
                    .ArrowLength = 100
                }
                CANVAS_overlay.Children.Add(AL)
            Next

            For i = 0 To selectedFarmroute.Positions.Count - 1
                ' Markers are numbered from 1 in route order.
                Dim fp As New FarmingPlace(i + 1, selectedFarmroute.Positions(i).PositionName, selectedFarmroute.IsLegal)
                CANVAS_overlay.Children.Add(fp)
                Canvas.SetLeft(fp, IMG_map.ActualWidth / MapSize * selectedFarmroute.Positions(i).X)
                ' Measured from the canvas bottom, so a larger Y places the marker higher; 160 is
                ' subtracted from that distance.
                Canvas.SetBottom(fp, IMG_map.ActualHeight / MapSize * selectedFarmroute.Positions(i).Y - 160)
            Next

        End If
    End Sub
End Class
