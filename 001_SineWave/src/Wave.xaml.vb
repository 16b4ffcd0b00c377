Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows
''' <summary>
''' Wave 的交互逻辑
''' </summary>
Public Partial Class Wave
    Inherits UserControl

    Dim _Stroke As Color
    Public Property Stroke() As Color
        Get
            Return _Stroke
        End Get
        Set(ByVal value As Color)
            _Stroke = value
            init()
        End Set
    End Property
    Dim _StrokeThickness As Double
    Public Property StrokeThickness() As Double
        Get
            Return _StrokeThickness
        End Get
        Set(ByVal value As Double)
            _StrokeThickness = value
            init()
        End Set
    End Property
    Dim _StartAngle As Double
    Public Property StartAngle() As Double
        Get
            Return _StartAngle
        End Get
        Set(ByVal value As Double)
            _StartAngle = value
            init()
        End Set
    End Property
    Dim _StepAngle As Double
    Public Property StepAngle() As Double
        Get
            Return _StepAngle
        End Get
        Set(ByVal value As Double)
            ' Unlike the other setters, this one does not redraw.
            _StepAngle = value
        End Set
    End Property
    Dim _Amplitude As Double
    Public Property Amplitude() As Double
        Get
            Return _Amplitude
        End Get
        Set(ByVal value As Double)
            _Amplitude = value
            init()
        End Set
    End Property
    Dim _WaveLength As Double
    Public Property WaveLength() As Double
        Get
            Return _WaveLength
        End Get
        Set(ByVal value As Double)
            _WaveLength = value
            init()
        End Set
    End Property
    Dim _ShowLine As Boolean
    Public Property ShowLine() As Boolean
        Get
            Return _ShowLine
        End Get
        Set(ByVal value As Boolean)
            _ShowLine = value
            init()
        End Set
    End Property
    Dim _ShowSine As Boolean
    Public Property ShowSine() As Boolean
        Get
            Return _ShowSine
        End Get
        Set(ByVal value As Boolean)
            _ShowSine = value
            init()
        End Set
    End Property
    Dim _StartPoint As Point
    Public Property StartPoint() As Point
        Get
            Return _StartPoint
        End Get
        Set(ByVal value As Point)
            _StartPoint = value
            init()
        End Set
    End Property
    Dim _EndPoint As Point
    Public Property EndPoint() As Point
        Get
            Return _EndPoint
        End Get
        Set(ByVal value As Point)
            _EndPoint = value
            init()
        End Set
    End Property
    Private Sub Wave_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        init()
    End Sub
    ''' <summary>
    ''' Rebuilds the whole drawing. The wave is first laid out along the x axis from 0 to length,
    ''' then rotated and moved so that axis runs from StartPoint to EndPoint.
    ''' </summary>
    Private Sub init()
        ' Old shapes are removed first so that each redraw does not stack on top of the last one.
        canvas1.Children.Clear()
        Dim length As Double = (((_StartPoint.X - _EndPoint.X) ^ 2) + ((_StartPoint.Y - _EndPoint.Y) ^ 2)) ^ (1 / 2)

        Dim totalPhase As Double
        totalPhase = WaveLength * 360
        Dim phasePerUnit As Double
        ' Degrees of phase per unit of length, so WaveLength is the number of full periods across
        ' the segment. For example, WaveLength 2 over a length of 360 gives 720 / 360 = 2 degrees
        ' per unit, which is two periods.
        phasePerUnit = totalPhase / length

        Dim geometry As New GeometryGroup()
        Dim startRadians As Double = StartAngle * Math.PI / 180
        If ShowSine Then
            ' Built from one-unit segments, so the last segment can reach up to one unit past
            ' length.
            For i As Double = 0 To length Step 1
                Dim sl As New LineGeometry()
                ' Y is negated because screen y grows downward, so a positive sine is drawn above
                ' the baseline.
                sl.StartPoint = New Point(i, -Math.Sin(i * phasePerUnit * Math.PI / 180 + startRadians) * Amplitude)
                sl.EndPoint = New Point(i + 1, -Math.Sin((i + 1) * phasePerUnit * Math.PI / 180 + startRadians) * Amplitude)

                geometry.Children.Add(sl)
            Next
        End If

        If ShowLine Then
            Dim l As New LineGeometry()
            l.StartPoint = New Point(0, 0)
            l.EndPoint = New Point(length, 0)
            geometry.Children.Add(l)
        End If


        Dim a As New Path()
        Dim b As New TransformGroup()
        Dim c As New RotateTransform()

        ' Atan only returns -90 to 90 degrees. When StartPoint lies to the right of EndPoint, the
        ' extra 180 below turns the axis to point from start to end. For example, start (100,0)
        ' and end (0,0) give 0 + 180. Equal X takes the 180 too: Atan then gives -90 for an end
        ' below the start, and -90 + 180 points the axis down.
        Dim angle As Double = (Math.Atan((_StartPoint.Y - _EndPoint.Y) / (_StartPoint.X - _EndPoint.X))) * 180 / (Math.PI)
        If _StartPoint.X - _EndPoint.X >= 0 Then
            c.Angle = 180 + angle
        Else
            c.Angle = angle
        End If
        b.Children.Add(c)
        Me.RenderTransformOrigin = New Point(0, 0.5)
        a.RenderTransform = b
        a.StrokeEndLineCap = PenLineCap.Round
        a.StrokeStartLineCap = PenLineCap.Round
        a.Stroke = New SolidColorBrush(_Stroke)
        a.StrokeThickness = _StrokeThickness
        a.Data = geometry

        ' The path's own origin lands on StartPoint, and the rotation turns about that origin.
        Canvas.SetLeft(a, _StartPoint.X)
        Canvas.SetTop(a, _StartPoint.Y)
        canvas1.Children.Add(a)
    End Sub
End Class
