' Draws a speech-balloon control: a rounded rectangle with a pointer that runs out to a point, and
' a text block laid over it. Ten dependency properties hold the settings. A change to width,
' height, tip or corner rebuilds the outline and then repositions the text. A change to text or
' font size only repositions the text. BalloonPathInit puts a new PathGeometry into bal.Data,
' choosing its figure from where BalloonTip lies, and BalloonTextInit sets txb's margin, width and
' wrapping from a measurement of the text. Both run once on Loaded, because default values fire no
' callbacks, and both need InitializeComponent to have created bal and txb first.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Partial Public Class Balloon
    Inherits UserControl

    ''' <summary>
    ''' The text callback only repositions txb and leaves the outline alone, because the text has no
    ''' effect on the path's shape.
    ''' </summary>
    Public Shared BalloonTextProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonText", GetType(String), _
     GetType(Balloon), New FrameworkPropertyMetadata("BalloonText", _
      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
     New PropertyChangedCallback(AddressOf BalloonTextPropertyChanged)))


    ''' <summary>
    ''' Width uses the path callback, which rebuilds both the outline and the text layout, because
    ''' the text margin and txb.Width are both computed from it.
    ''' </summary>
    Public Shared BalloonWidthProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonWidth", GetType(Double), _
     GetType(Balloon), New FrameworkPropertyMetadata(90.0, _
     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
     New PropertyChangedCallback(AddressOf BalloonPathPropertyChanged)))

    ''' <summary>
    ''' Unlike its neighbours, Height has no BindsTwoWayByDefault flag, so a binding that should
    ''' write back to it must ask for Mode TwoWay explicitly.
    ''' </summary>
    Public Shared BalloonHeightProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonHeight", GetType(Double), _
     GetType(Balloon), New FrameworkPropertyMetadata(30.0, _
     New PropertyChangedCallback(AddressOf BalloonPathPropertyChanged)))

    ''' <summary>
    ''' Point is a structure, so changing X or Y on a value read from BalloonTip only changes a copy
    ''' and fires nothing. A whole new Point must be assigned to trigger the rebuild.
    ''' </summary>
    Public Shared BalloonTipProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonTip", GetType(Point), _
     GetType(Balloon), New FrameworkPropertyMetadata(New Point(30, 80), _
     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
     New PropertyChangedCallback(AddressOf BalloonPathPropertyChanged)))

    ''' <summary>
    ''' The corner value is used both as the radius of every ArcSegment and as the distance each
    ''' corner cuts from the two edges next to it.
    ''' </summary>
    Public Shared BalloonCornerProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonCorner", GetType(Double), _
     GetType(Balloon), New FrameworkPropertyMetadata(5.0, _
      FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
     New PropertyChangedCallback(AddressOf BalloonPathPropertyChanged)))

    ''' <summary>
    ''' Has no change callback and is not read by the methods in this class.
    ''' </summary>
    Public Shared BalloonLineStrokeProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonLineStroke", GetType(Brush), _
     GetType(Balloon), New FrameworkPropertyMetadata(Brushes.Red))

    ''' <summary>
    ''' Used only as the brush handed to FormattedText when measuring. The colour does not change
    ''' the measured size, so no callback is needed.
    ''' </summary>
    Public Shared BalloonTextForegroundProperty As DependencyProperty = _
     DependencyProperty.Register("BalloonTextForeground", GetType(Brush), _
     GetType(Balloon), New FrameworkPropertyMetadata(Brushes.Yellow))

    ''' <summary>
    ''' Font size changes the measured width and height of the text, so it uses the text callback to
    ''' recompute the margin.
    ''' </summary>
    Public Shared BalloonFontSizeProperty As DependencyProperty = _
 DependencyProperty.Register("BalloonFontSize", GetType(Double), _
 GetType(Balloon), New FrameworkPropertyMetadata(14.0, _
 FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, _
 New PropertyChangedCallback(AddressOf BalloonTextPropertyChanged)))

    ''' <summary>
    ''' Has no change callback and is not read by the methods in this class.
    ''' </summary>
    Public Shared BalloonFillProperty As DependencyProperty = _
 DependencyProperty.Register("BalloonFill", GetType(Brush), _
 GetType(Balloon), New FrameworkPropertyMetadata(Brushes.Bisque))

    ''' <summary>
    ''' Thickness insets the top and left edges of the outline and also sets the text margins and
    ''' width. It has no callback, so a new value is only seen when another property change or
    ''' Loaded runs the builders again.
    ''' </summary>
    Public Shared BalloonLineThicknessProperty As DependencyProperty = _
 DependencyProperty.Register("BalloonLineThickness", GetType(Double), _
 GetType(Balloon), New FrameworkPropertyMetadata(3.0))

    ''' <summary>
    ''' Thickness is a structure held in a field, so its Left and Top can be assigned one at a time.
    ''' Right and Bottom are never assigned and stay 0.
    ''' </summary>
    Private m As Thickness

    ''' <summary>
    ''' InitializeComponent creates bal and txb. The change callbacks use both, so they can only run
    ''' safely after this.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' XAML and bindings call SetValue directly and skip these wrappers, so only the registered
    ''' callbacks reliably run on a change. Code added to a setter would not. GetValue returns
    ''' Object, and each getter relies on implicit conversion to the declared type.
    ''' </summary>
    Public Property BalloonText() As String
        Get
            Return GetValue(BalloonTextProperty)
        End Get
        Set(ByVal value As String)
            SetValue(BalloonTextProperty, value)
        End Set
    End Property

    Public Property BalloonWidth() As Double
        Get
            Return GetValue(BalloonWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BalloonWidthProperty, value)
        End Set
    End Property

    Public Property BalloonHeight() As Double
        Get
            Return GetValue(BalloonHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BalloonHeightProperty, value)
        End Set
    End Property

    Public Property BalloonTip() As Point
        Get
            Return GetValue(BalloonTipProperty)
        End Get
        Set(ByVal value As Point)
            SetValue(BalloonTipProperty, value)
        End Set
    End Property

    Public Property BalloonCorner() As Double
        Get
            Return GetValue(BalloonCornerProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BalloonCornerProperty, value)
        End Set
    End Property

    Public Property BalloonLineStroke() As Brush
        Get
            Return GetValue(BalloonLineStrokeProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BalloonLineStrokeProperty, value)
        End Set
    End Property

    Public Property BalloonTextForeground() As Brush
        Get
            Return GetValue(BalloonTextForegroundProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BalloonTextForegroundProperty, value)
        End Set
    End Property

    Public Property BalloonFontSize() As Double
        Get
            Return GetValue(BalloonFontSizeProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BalloonFontSizeProperty, value)
        End Set
    End Property

    Public Property BalloonFill() As Brush
        Get
            Return GetValue(BalloonFillProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(BalloonFillProperty, value)
        End Set
    End Property

    Public Property BalloonLineThickness() As Double
        Get
            Return GetValue(BalloonLineThicknessProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(BalloonLineThicknessProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shared callback for Width, Height, Tip and Corner. The value parameter receives the change
    ''' arguments as Object and is not used.
    ''' </summary>
    Private Shared Sub BalloonPathPropertyChanged(ByVal d As DependencyObject, ByVal value As Object)
        ' Implicit narrowing cast. The callback is registered only on Balloon properties, so d is
        ' always a Balloon.
        Dim b As Balloon = d
        b.BalloonPathInit()
        ' Text runs after the path because its margin and width are also computed from width and
        ' height.
        b.BalloonTextInit()
    End Sub

    ''' <summary>
    ''' Shared callback for BalloonText and BalloonFontSize. It only redoes the text layout.
    ''' </summary>
    Private Shared Sub BalloonTextPropertyChanged(ByVal d As DependencyObject, ByVal value As Object)
        Dim b As Balloon = d
        b.BalloonTextInit()
    End Sub

    Private Sub Balloon_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Makes this control the source for any binding in its XAML that names no source of its
        ' own.
        DataContext = Me
        ' Default property values never invoke change callbacks, so without this call a control
        ' using only defaults would have no outline.
        BalloonPathInit()
        BalloonTextInit()
    End Sub

    ''' <summary>
    ''' Builds a single PathFigure for the outline on each call and replaces bal.Data with it.
    ''' Nothing from the previous geometry is reused. Segments run clockwise on screen, so each
    ''' clockwise ArcSegment makes a corner that bulges outward.
    ''' </summary>
    Private Sub BalloonPathInit()
        ' c2 is the corner radius. Every arc in the figure uses Size (c2, c2).
        Dim c2 As Double = BalloonCorner
        Dim a1, a2, a3, a4 As ArcSegment
        Dim figure1 As PathFigure
        Dim geom2 As PathGeometry
        Dim l1, l2, l3, l4, l5, l6, l7 As LineSegment
        Dim hh2 As Double

        Dim a11, a22, a33, a44 As ArcSegment
        Dim figure11 As PathFigure
        Dim geom22 As PathGeometry
        Dim l11, l22, l33, l44, l55, l66, l77 As LineSegment
        Dim heigh2 As Double


        Dim a111, a222, a333, a444 As ArcSegment
        Dim figure111 As PathFigure
        Dim geom222 As PathGeometry
        Dim l111, l222, l333, l444, l555, l666, l777 As LineSegment

        Dim a3333, a4444, a5555, a6666 As ArcSegment
        Dim figure1111 As PathFigure
        Dim geom2222 As PathGeometry
        Dim l1111, l2222, l3333, l4444, l5555, l6666, l7777 As LineSegment
        Dim heigh222 As Double

        ' Tip Y picks the side the pointer leaves from. A Y from 0 up to below BalloonHeight gives
        ' a side pointer, a Y at or beyond BalloonHeight a bottom pointer, and a negative Y a top
        ' pointer. BalloonTip uses the control's own coordinates, the same space as BalloonWidth
        ' and BalloonHeight. The default tip (30, 80) with height 30 takes the bottom branch.
        Dim yt As Double = BalloonTip.Y
        If yt >= 0 Then
            If BalloonTip.Y < BalloonHeight Then

                If BalloonTip.X < BalloonWidth Then

                    ' Left-side pointer. The figure goes clockwise round the body and leaves the
                    ' left edge between hh2 and BalloonHeight/4 to reach the tip.
                    geom2 = New PathGeometry
                    figure1 = New PathFigure()
                    ' The top and left edges are set in by BalloonLineThickness, while the right
                    ' and bottom edges sit exactly on BalloonWidth and BalloonHeight. With the
                    ' defaults, t=3 and c2=5, the start is (8, 3).
                    figure1.StartPoint = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                    l1 = New LineSegment()
                    l1.Point = New Point(BalloonWidth - c2, BalloonLineThickness)
                    a1 = New ArcSegment()
                    With a1
                        .Point = New Point(BalloonWidth, c2 + BalloonLineThickness)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    l2 = New LineSegment()
                    l2.Point = New Point(BalloonWidth, BalloonHeight - c2)
                    a2 = New ArcSegment
                    With a2
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    l3 = New LineSegment()
                    l3.Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    a3 = New ArcSegment
                    With a3
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    ' Picks where the lower side of the pointer's base sits. With height 30, hh2
                    ' is 15, so the base runs from y=15 up to y=7.5. With height 80, hh2 is 30 and
                    ' the base runs from 30 to 20.
                    If BalloonHeight < 51 Then
                        hh2 = BalloonHeight / 2
                    Else
                        hh2 = 3 * BalloonHeight / 8
                    End If
                    l4 = New LineSegment()
                    l4.Point = New Point(BalloonLineThickness, hh2)
                    l5 = New LineSegment()
                    ' The figure goes up the left edge to hh2, out to the tip, and back to
                    ' BalloonHeight/4, so these two lines are the sides of the pointer.
                    l5.Point = BalloonTip
                    l6 = New LineSegment()
                    l6.Point = New Point(BalloonLineThickness, BalloonHeight / 4)
                    l7 = New LineSegment()
                    l7.Point = New Point(BalloonLineThickness, c2 + BalloonLineThickness)

                    a4 = New ArcSegment
                    With a4
                        .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    ' The order of segments is the drawing order. Each segment starts where the
                    ' one before it ended, so moving an Add moves part of the outline.
                    figure1.Segments.Add(l1)
                    figure1.Segments.Add(a1)
                    figure1.Segments.Add(l2)
                    figure1.Segments.Add(a2)
                    figure1.Segments.Add(l3)
                    figure1.Segments.Add(a3)
                    figure1.Segments.Add(l4)
                    figure1.Segments.Add(l5)
                    figure1.Segments.Add(l6)
                    figure1.Segments.Add(l7)
                    figure1.Segments.Add(a4)
                    geom2.Figures.Add(figure1)
                    bal.Data = geom2
                Else
                    ' Right-side pointer. After the top-right corner the figure goes down the
                    ' right edge to BalloonHeight/4, out to the tip, and back to heigh2 before it
                    ' continues down.
                    geom22 = New PathGeometry
                    figure11 = New PathFigure()
                    figure11.StartPoint = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                    l11 = New LineSegment()
                    l11.Point = New Point(BalloonWidth - c2, BalloonLineThickness)
                    a11 = New ArcSegment()
                    With a11
                        .Point = New Point(BalloonWidth, c2 + BalloonLineThickness)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    l22 = New LineSegment()
                    l22.Point = New Point(BalloonWidth, BalloonHeight / 4)
                    l33 = New LineSegment()
                    l33.Point = BalloonTip
                    ' Same choice as hh2. With height 30 the pointer's base on the right edge runs
                    ' from 7.5 down to 15.
                    If BalloonHeight < 51 Then
                        heigh2 = BalloonHeight / 2
                    Else
                        heigh2 = 3 * BalloonHeight / 8
                    End If
                    l44 = New LineSegment()
                    l44.Point = New Point(BalloonWidth, heigh2)
                    l55 = New LineSegment()
                    l55.Point = New Point(BalloonWidth, BalloonHeight - c2)
                    a22 = New ArcSegment
                    With a22
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    l66 = New LineSegment()
                    l66.Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    a33 = New ArcSegment
                    With a33
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    l77 = New LineSegment()
                    l77.Point = New Point(BalloonLineThickness, c2 + BalloonLineThickness)

                    a44 = New ArcSegment
                    With a44
                        .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    figure11.Segments.Add(l11)
                    figure11.Segments.Add(a11)
                    figure11.Segments.Add(l22)
                    figure11.Segments.Add(l33)
                    figure11.Segments.Add(l44)
                    figure11.Segments.Add(l55)
                    figure11.Segments.Add(a22)
                    figure11.Segments.Add(l66)
                    figure11.Segments.Add(a33)
                    figure11.Segments.Add(l77)
                    figure11.Segments.Add(a44)
                    geom22.Figures.Add(figure11)
                    bal.Data = geom22
                End If


            Else
                ' Bottom pointer. The top edge, the top-right corner and the right edge are always
                ' the same here. The sub-branch on tip X fills in the bottom-right corner, the
                ' bottom edge and the bottom-left corner.
                geom222 = New PathGeometry
                figure111 = New PathFigure()
                figure111.StartPoint = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                l111 = New LineSegment()
                l111.Point = New Point(BalloonWidth - c2, BalloonLineThickness)
                a111 = New ArcSegment()
                With a111
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                l222 = New LineSegment()
                l222.Point = New Point(BalloonWidth, BalloonHeight - c2)
                ' These segments are created before the If because all of them are added to the
                ' figure afterwards, whichever sub-branch sets their points.
                a222 = New ArcSegment
                l333 = New LineSegment
                l444 = New LineSegment
                l555 = New LineSegment
                l666 = New LineSegment
                a333 = New ArcSegment
                ' Tip in the left half, edges included. With width 90 the pointer leaves the
                ' bottom edge at 33.75 (3W/8) and comes back at 22.5 (W/4). The default tip (30,
                ' 80) takes this branch.
                If BalloonTip.X <= BalloonWidth / 2 AndAlso BalloonTip.X >= 0 Then
                    With a222
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    With l333

                        .Point = New Point(3 * BalloonWidth / 8, BalloonHeight)
                    End With
                    l444.Point = BalloonTip
                    l555.Point = New Point(BalloonWidth / 4, BalloonHeight)
                    l666.Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    With a333
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                ElseIf BalloonTip.X <= 0 Then
                    With a222
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    With l333
                        .Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    End With
                    With l444
                        .Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    End With
                    l555.Point = BalloonTip
                    l666.Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                    ' The arc ends at the point l666 has already reached, so it draws nothing. The
                    ' two sides of the pointer form the corner instead.
                    With a333
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                ElseIf BalloonTip.X >= BalloonWidth Then
                    ' After l222 the figure already stands at (BalloonWidth, BalloonHeight - c2),
                    ' so this arc draws nothing and the next line goes straight to the tip.
                    With a222
                        .Point = New Point(BalloonWidth, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With

                    l333.Point = BalloonTip

                    With l444
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                    End With
                    With l555
                        .Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    End With
                    With l666
                        .Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    End With
                    With a333
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                ElseIf BalloonTip.X >= BalloonWidth / 2 AndAlso BalloonTip.X <= BalloonWidth Then
                    With a222
                        .Point = New Point(BalloonWidth - c2, BalloonHeight)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                    With l333
                        .Point = New Point(7 * BalloonWidth / 8, BalloonHeight)
                    End With
                    l444.Point = BalloonTip
                    With l555
                        .Point = New Point(3 * BalloonWidth / 4, BalloonHeight)
                    End With
                    With l666
                        .Point = New Point(c2 + BalloonLineThickness, BalloonHeight)
                    End With
                    With a333
                        .Point = New Point(BalloonLineThickness, BalloonHeight - c2)
                        .Size = New Size(c2, c2)
                        .SweepDirection = SweepDirection.Clockwise
                    End With
                End If

                ' Shared closing: up the left edge and round the top-left corner back to the start
                ' point.
                l777 = New LineSegment()
                l777.Point = New Point(BalloonLineThickness, c2 + BalloonLineThickness)
                a444 = New ArcSegment
                With a444
                    .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                figure111.Segments.Add(l111)
                figure111.Segments.Add(a111)
                figure111.Segments.Add(l222)
                figure111.Segments.Add(a222)
                figure111.Segments.Add(l333)
                figure111.Segments.Add(l444)
                figure111.Segments.Add(l555)
                figure111.Segments.Add(l666)
                figure111.Segments.Add(a333)
                figure111.Segments.Add(l777)
                figure111.Segments.Add(a444)

                geom222.Figures.Add(figure111)
                bal.Data = geom222
            End If

        ElseIf yt < 0 Then

            ' heigh222 is always 0, so every "+ heigh222" below adds nothing.
            heigh222 = 0

            geom2222 = New PathGeometry
            figure1111 = New PathFigure()
            a6666 = New ArcSegment
            ' Unlike the other branches, this figure starts on the left edge below the top-left
            ' corner, so the first segment is that corner's arc.
            figure1111.StartPoint = New Point(BalloonLineThickness, c2 + BalloonLineThickness)
            l1111 = New LineSegment()
            l2222 = New LineSegment()
            l3333 = New LineSegment()
            l4444 = New LineSegment()
            a5555 = New ArcSegment

            ' Tip in the left half, edges included. The pointer is built from W/4 to the tip to
            ' 3W/8. With width 90 that is 22.5 to the tip to 33.75.
            If BalloonTip.X <= BalloonWidth / 2 AndAlso BalloonTip.X >= 0 Then
                With a6666
                    .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                With l3333
                    .Point = New Point(3 * BalloonWidth / 8, BalloonLineThickness + heigh222)
                End With
                With l2222
                    ' Tip Y is shifted down by BalloonLineThickness. A tip of (20, -20) with
                    ' thickness 3 is drawn at (20, -17).
                    .Point = New Point(BalloonTip.X, BalloonLineThickness + BalloonTip.Y)
                End With
                With l1111
                    .Point = New Point(BalloonWidth / 4, BalloonLineThickness + heigh222)
                End With
                With l4444
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With

                With a5555
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
            ElseIf BalloonTip.X <= 0 Then
                With a6666
                    .Point = New Point(BalloonLineThickness, c2 + BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                With l1111
                    .Point = New Point(BalloonTip.X, BalloonLineThickness + BalloonTip.Y)
                End With
                With l2222
                    .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness + heigh222)
                End With

                ' l3333 and l4444 end at the same point, so l4444 has zero length.
                With l3333
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With

                With l4444
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With
                With a5555
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
            ElseIf BalloonTip.X >= BalloonWidth Then
                With a6666
                    .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness + heigh222)

                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                With l1111
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With
                With l2222
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With
                With l3333
                    .Point = New Point(BalloonTip.X, BalloonLineThickness + BalloonTip.Y)
                End With
                With l4444
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness + heigh222)
                End With

                With a5555
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
            ElseIf BalloonTip.X > BalloonWidth / 2 AndAlso BalloonTip.X < BalloonWidth Then
                With a6666
                    .Point = New Point(c2 + BalloonLineThickness, BalloonLineThickness + heigh222)

                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With
                With l3333
                    .Point = New Point(7 * BalloonWidth / 8, BalloonLineThickness + heigh222)
                End With
                With l2222
                    .Point = New Point(BalloonTip.X, BalloonLineThickness + BalloonTip.Y)
                End With

                With l1111
                    .Point = New Point(3 * BalloonWidth / 4, BalloonLineThickness + heigh222)
                End With
                With l4444
                    .Point = New Point(BalloonWidth - c2, BalloonLineThickness + heigh222)
                End With
                With a5555
                    .Point = New Point(BalloonWidth, c2 + BalloonLineThickness + heigh222)
                    .Size = New Size(c2, c2)
                    .SweepDirection = SweepDirection.Clockwise
                End With

            End If

            ' Shared for all top cases: down the right edge, round the bottom-right corner, along
            ' the bottom edge, round the bottom-left corner and up to the start point.
            l6666 = New LineSegment()
            l6666.Point = New Point(BalloonWidth, BalloonHeight - c2 + heigh222)
            a4444 = New ArcSegment
            With a4444
                .Point = New Point(BalloonWidth - c2, BalloonHeight + heigh222)
                .Size = New Size(c2, c2)
                .SweepDirection = SweepDirection.Clockwise
            End With
            l5555 = New LineSegment()
            l5555.Point = New Point(c2 + BalloonLineThickness, BalloonHeight + heigh222)
            a3333 = New ArcSegment
            With a3333
                .Point = New Point(BalloonLineThickness, BalloonHeight - c2 + heigh222)
                .Size = New Size(c2, c2)
                .SweepDirection = SweepDirection.Clockwise
            End With
            l7777 = New LineSegment()
            l7777.Point = New Point(BalloonLineThickness, c2 + BalloonLineThickness + heigh222)


            ' Added in drawing order. The last line ends on the start point, so the outline meets
            ' itself.
            figure1111.Segments.Add(a6666)
            figure1111.Segments.Add(l1111)
            figure1111.Segments.Add(l2222)
            figure1111.Segments.Add(l3333)
            figure1111.Segments.Add(l4444)
            figure1111.Segments.Add(a5555)
            figure1111.Segments.Add(l6666)
            figure1111.Segments.Add(a4444)
            figure1111.Segments.Add(l5555)
            figure1111.Segments.Add(a3333)
            figure1111.Segments.Add(l7777)

            geom2222.Figures.Add(figure1111)
            bal.Data = geom2222
        End If
        ' Keeps txb above bal when they share a panel. BalloonTextInit sets the same values.
        Panel.SetZIndex(bal, 1)
        Panel.SetZIndex(txb, 5)
    End Sub

    ''' <summary>
    ''' Positions txb over the body. The balloon text is measured as a single line. If it fits, it
    ''' is centred using a margin from the top-left, and otherwise txb is pinned near the top-left
    ''' corner and left to wrap.
    ''' </summary>
    Private Sub BalloonTextInit()
        Dim t As FormattedText
        Dim th As Double
        Dim t2 As FormattedText
        Dim th2 As Double
        Dim t3 As FormattedText
        Dim th3 As Double
        Dim t4 As FormattedText
        Dim th4 As Double
        Dim yt As Double = BalloonTip.Y
        ' Branches follow the same tip-Y ranges as BalloonPathInit.
        If yt >= 0 Then
            If BalloonTip.Y < BalloonHeight Then
                If BalloonTip.X < BalloonWidth Then
                    ' Top and Left alignment make the margin an offset from the container's
                    ' top-left corner.
                    txb.VerticalAlignment = Windows.VerticalAlignment.Top

                    txb.HorizontalAlignment = Windows.HorizontalAlignment.Left

                    ' Text is measured with no width limit and with the same font family txb uses
                    ' in XAML, so t.Width is the one-line width. Changing either font alone throws
                    ' off the centring. Text that is Nothing is measured as empty.
                    t = New FormattedText(If(BalloonText, ""), _
    System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, _
    New Typeface("Times new Roman"), BalloonFontSize, BalloonTextForeground)
                    th = t.Height
                    ' t.Width + 6 * thickness < BalloonWidth is the same test as t.Width <
                    ' txb.Width, set below, so the text is centred only when it fits on one line.
                    ' With width 90 and thickness 3, text up to 72 wide is centred. Text 60 wide
                    ' gets Left = 15.
                    If t.Width + 6 * BalloonLineThickness < BalloonWidth Then
                        m.Left = (BalloonWidth - t.Width) / 2
                        ' Text taller than BalloonHeight gives a negative top margin. A height of
                        ' 16 in a 30-high body gives Top = 7.
                        m.Top = (BalloonHeight - th) / 2
                    Else
                        ' Fallback for text that will wrap. With thickness 3 both margins are 7.
                        m.Top = BalloonLineThickness + 4
                        m.Left = BalloonLineThickness + 4
                    End If
                Else
                    txb.VerticalAlignment = Windows.VerticalAlignment.Top
                    txb.HorizontalAlignment = Windows.HorizontalAlignment.Left

                    ' Same measurement and margin rule as the left-side branch.
                    t2 = New FormattedText(If(BalloonText, ""), _
    System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, _
    New Typeface("Times new Roman"), BalloonFontSize, BalloonTextForeground)
                    th2 = t2.Height
                    If t2.Width + 6 * BalloonLineThickness < BalloonWidth Then
                        m.Left = (BalloonWidth - t2.Width) / 2
                        m.Top = (BalloonHeight - th2) / 2
                    Else
                        m.Top = BalloonLineThickness + 4
                        m.Left = BalloonLineThickness + 4
                    End If
                End If
            Else
                ' Only vertical alignment is set here. HorizontalAlignment keeps the value from
                ' the XAML or from an earlier side-pointer call.
                txb.VerticalAlignment = Windows.VerticalAlignment.Top

                t3 = New FormattedText(If(BalloonText, ""), _
   System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, _
   New Typeface("Times new Roman"), BalloonFontSize, BalloonTextForeground)
                th3 = t3.Height
                If t3.Width + 6 * BalloonLineThickness < BalloonWidth Then
                    m.Left = (BalloonWidth - t3.Width) / 2
                    m.Top = (BalloonHeight - th3) / 2
                Else
                    m.Top = BalloonLineThickness + 4
                    m.Left = BalloonLineThickness + 4
                End If

            End If
        ElseIf yt < 0 Then

            ' Top-pointer case. Like the bottom case it leaves HorizontalAlignment as it was and
            ' uses the same centring rule.
            txb.VerticalAlignment = Windows.VerticalAlignment.Top
            t4 = New FormattedText(If(BalloonText, ""), _
   System.Globalization.CultureInfo.CurrentCulture, FlowDirection.LeftToRight, _
   New Typeface("Times new Roman"), BalloonFontSize, BalloonTextForeground)
            th4 = t4.Height
            If t4.Width + 6 * BalloonLineThickness < BalloonWidth Then
                m.Left = (BalloonWidth - t4.Width) / 2
                m.Top = (BalloonHeight - th4) / 2
            Else
                m.Top = BalloonLineThickness + 4
                m.Left = BalloonLineThickness + 4
            End If
        End If
        ' m is a field that persists between calls. Each branch overwrites its Left and Top.
        txb.Margin = m
        ' Leaves three line thicknesses of room on each side. Width 90 with thickness 3 gives 72.
        ' BalloonWidth below 6 * thickness gives a negative width.
        txb.Width = BalloonWidth - 6 * BalloonLineThickness
        ' Wrapping applies only in the fallback case, because centred text is already known to fit
        ' within this width.
        txb.TextWrapping = TextWrapping.Wrap
        Panel.SetZIndex(Me.bal, 1)
        Panel.SetZIndex(Me.txb, 5)
    End Sub


End Class
