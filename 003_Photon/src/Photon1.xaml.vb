' Defines a WPF control that draws a shape whose stroke brush, stroke thickness, size and
' direction are exposed as dependency properties. Each property wrapper stores its value and also
' pushes it straight onto the named elements: stroke settings go to the Path Elem, and size goes
' to grid1. On Loaded the control becomes its own DataContext and, if ToLeft is set, mirrors Elem
' horizontally.
Imports System.Windows
Imports System.Windows.Media

Public Class Photon1

    ''' <summary>
    ''' The default brush is red, so the shape has a visible stroke when none is set.
    ''' </summary>
    Public Shared PhotonStrokeProperty As DependencyProperty =
    DependencyProperty.Register(
    "PhotonStroke",
    GetType(Brush),
    GetType(Photon1),
    New FrameworkPropertyMetadata(Brushes.Red))


    Public Shared StrokeThicknessProperty As DependencyProperty =
     DependencyProperty.Register("StrokeThickness",
     GetType(Double),
     GetType(Photon1),
     New FrameworkPropertyMetadata(1.0))

    ''' <summary>
    ''' The default size is 30 by 15, giving a shape twice as wide as it is tall.
    ''' </summary>
    Public Shared PhotonWidthProperty As DependencyProperty =
    DependencyProperty.Register("PhotonWidth",
        GetType(Double),
    GetType(Photon1),
    New FrameworkPropertyMetadata(30.0))

    Public Shared PhotonHeightProperty As DependencyProperty =
        DependencyProperty.Register("PhotonHeight",
            GetType(Double),
            GetType(Photon1),
        New FrameworkPropertyMetadata(15.0))

    ''' <summary>
    ''' No metadata is given, so ToLeft defaults to False and the shape is drawn unmirrored.
    ''' </summary>
    Public Shared ToLeftProperty As DependencyProperty =
    DependencyProperty.Register(
    "ToLeft",
    GetType(Boolean),
    GetType(Photon1))

    Private Sub Photon_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Pointing DataContext at the control itself lets bindings inside it resolve these
        ' properties by name.
        DataContext = Me
        ' ToLeft is only read here, so setting it after Loaded does not flip the shape until
        ' Loaded fires again.
        If ToLeft Then
            Dim st As New ScaleTransform()
            ' A ScaleX of -1 with no change to ScaleY mirrors Elem horizontally without altering
            ' its height.
            st.ScaleX = -1
            Me.Elem.RenderTransform = st
        End If

    End Sub
    Public Property PhotonStroke As Brush
        Get
            Return GetValue(PhotonStrokeProperty)
        End Get
        Set(ByVal value As Brush)
            SetValue(PhotonStrokeProperty, value)
            ' SetCurrentValue changes the Path's effective stroke without discarding any binding
            ' already set on it.
            Elem.SetCurrentValue(Shapes.Path.StrokeProperty, value)
        End Set
    End Property

    Public Property StrokeThickness As Double
        Get
            Return GetValue(StrokeThicknessProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(StrokeThicknessProperty, value)
            Elem.SetCurrentValue(Shapes.Path.StrokeThicknessProperty, StrokeThickness)
        End Set
    End Property

    Public Property PhotonWidth As Double
        Get
            Return GetValue(PhotonWidthProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(PhotonWidthProperty, value)
            ' This keeps grid1's width equal to PhotonWidth, for example 30 by default.
            grid1.SetCurrentValue(FrameworkElement.WidthProperty, PhotonWidth)
        End Set
    End Property

    Public Property PhotonHeight As Double
        Get
            Return GetValue(PhotonHeightProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(PhotonHeightProperty, value)
            grid1.SetCurrentValue(FrameworkElement.HeightProperty, PhotonHeight)
        End Set
    End Property

    Public Property ToLeft As Boolean
        Get
            Return GetValue(ToLeftProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ToLeftProperty, value)
        End Set
    End Property
End Class
