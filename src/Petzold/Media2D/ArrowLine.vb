Namespace Petzold.Media2D

    ''' <summary>
    ''' A line from (X1, Y1) to (X2, Y2), drawn with the Shape's Stroke, with an arrow head of
    ''' ArrowLength at each end that ArrowEnds names.
    ''' </summary>
    Public Class ArrowLine
        Inherits System.Windows.Shapes.Shape

        ''' <summary>
        ''' The four endpoint coordinates default to 0.0, so an unset line is a single point at the
        ''' origin; the defaults must be Double literals because DependencyProperty.Register rejects
        ''' a default whose type differs from the registered Double.
        ''' </summary>
        Public Shared ReadOnly X1Property As DependencyProperty = Register("X1", GetType(Double), 0.0)
        Public Shared ReadOnly Y1Property As DependencyProperty = Register("Y1", GetType(Double), 0.0)
        Public Shared ReadOnly X2Property As DependencyProperty = Register("X2", GetType(Double), 0.0)
        Public Shared ReadOnly Y2Property As DependencyProperty = Register("Y2", GetType(Double), 0.0)
        ''' <summary>
        ''' DefiningGeometry tests this value with a bitwise And, so its members act as flags; the
        ''' default draws a head only at (X2, Y2).
        ''' </summary>
        Public Shared ReadOnly ArrowEndsProperty As DependencyProperty = Register("ArrowEnds", GetType(ArrowEnds), Media2D.ArrowEnds.End)
        ''' <summary>
        ''' Length of each head stroke, in the same units as the coordinates.
        ''' </summary>
        Public Shared ReadOnly ArrowLengthProperty As DependencyProperty = Register("ArrowLength", GetType(Double), 12.0)

        ''' <summary>
        ''' AffectsMeasure and AffectsRender make any change to these six properties re-measure and
        ''' redraw the shape, which re-reads DefiningGeometry.
        ''' </summary>
        Private Shared Function Register(name As String, type As Type, defaultValue As Object) As DependencyProperty
            Return DependencyProperty.Register(name, type, GetType(ArrowLine), New FrameworkPropertyMetadata(defaultValue, FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))
        End Function

        Property X1 As Double
            Get
                ' GetValue returns Object; the implicit conversion to Double relies on VB's Option
                ' Strict being off.
                Return GetValue(X1Property)
            End Get
            Set(value As Double)
                SetValue(X1Property, value)
            End Set
        End Property

        Property Y1 As Double
            Get
                Return GetValue(Y1Property)
            End Get
            Set(value As Double)
                SetValue(Y1Property, value)
            End Set
        End Property

        Property X2 As Double
            Get
                Return GetValue(X2Property)
            End Get
            Set(value As Double)
                SetValue(X2Property, value)
            End Set
        End Property

        Property Y2 As Double
            Get
                Return GetValue(Y2Property)
            End Get
            Set(value As Double)
                SetValue(Y2Property, value)
            End Set
        End Property

        Property ArrowEnds As ArrowEnds
            Get
                Return GetValue(ArrowEndsProperty)
            End Get
            Set(value As ArrowEnds)
                SetValue(ArrowEndsProperty, value)
            End Set
        End Property

        Property ArrowLength As Double
            Get
                Return GetValue(ArrowLengthProperty)
            End Get
            Set(value As Double)
                SetValue(ArrowLengthProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rebuilt from the current property values on every read: one figure for the shaft plus
        ''' one open figure per requested head, all in one PathGeometry, so all of them are drawn
        ''' with the same Stroke.
        ''' </summary>
        Protected Overrides ReadOnly Property DefiningGeometry As Geometry
            Get
                Dim startPoint As New Point(X1, Y1)
                Dim endPoint As New Point(X2, Y2)
                Dim line As New PathFigure With {.StartPoint = startPoint}
                line.Segments.Add(New LineSegment(endPoint, True))
                Dim geometry As New PathGeometry
                geometry.Figures.Add(line)
                ' Start head: its tip is (X1, Y1) and its strokes point back toward (X2, Y2); when
                ' both flags are set, both checks pass and both ends get heads.
                If (ArrowEnds And Media2D.ArrowEnds.Start) <> 0 Then geometry.Figures.Add(ArrowHead(startPoint, endPoint))
                If (ArrowEnds And Media2D.ArrowEnds.End) <> 0 Then geometry.Figures.Add(ArrowHead(endPoint, startPoint))
                Return geometry
            End Get
        End Property

        ''' <summary>
        ''' Two strokes of ArrowLength that leave the tip towards the line's other end, each turned
        ''' 30 degrees away from the line.
        ''' </summary>
        Private Function ArrowHead(tip As Point, other As Point) As PathFigure
            ' Direction from the tip back along the shaft, e.g. tip (10,0) and other (0,0) give
            ' (-10,0), normalized to (-1,0) and scaled to (-12,0) with the default length.
            Dim back As Vector = other - tip
            ' A zero-length line would make Normalize divide by zero, so the vector stays (0,0)
            ' and both strokes collapse onto the tip.
            If back.Length > 0 Then back.Normalize()
            back *= ArrowLength
            Dim turn As New Matrix
            turn.Rotate(30)
            ' Multiplying by the 30-degree matrix turns (-12,0) into about (-10.39,-6), so with
            ' tip (10,0) the first stroke starts near (-0.39,-6) and runs into the tip.
            Dim head As New PathFigure With {.StartPoint = tip + back * turn}
            head.Segments.Add(New LineSegment(tip, True))
            ' Rotate appends to the existing matrix, so turning by -60 leaves a net -30 degrees,
            ' giving about (-10.39,6) and mirroring the first stroke across the shaft.
            turn.Rotate(-60)
            head.Segments.Add(New LineSegment(tip + back * turn, True))
            Return head
        End Function

    End Class

End Namespace
