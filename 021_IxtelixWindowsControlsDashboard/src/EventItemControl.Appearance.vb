Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' The look of an event item that DashBoardControl's DefaultEventItemControlStyle sets: a body
''' border with the subject line (the event's DisplayText) on top.
''' </summary>
Partial Public Class EventItemControl

    ''' <summary>
    ''' These six properties are registered without metadata, so they have no change callback and no
    ''' layout flags; until a style sets them, the brushes are Nothing, which paints nothing.
    ''' </summary>
    Public Shared ReadOnly SubjectBackgroundProperty As DependencyProperty = DependencyProperty.Register("SubjectBackground", GetType(Brush), GetType(EventItemControl))
    Public Shared ReadOnly SubjectBorderBrushProperty As DependencyProperty = DependencyProperty.Register("SubjectBorderBrush", GetType(Brush), GetType(EventItemControl))
    ''' <summary>
    ''' A Thickness is a structure, so without metadata the default margin is zero on every side.
    ''' </summary>
    Public Shared ReadOnly SubjectMarginProperty As DependencyProperty = DependencyProperty.Register("SubjectMargin", GetType(Thickness), GetType(EventItemControl))
    ''' <summary>
    ''' The body properties pair with the subject ones: one set styles the border around the whole
    ''' item, the other the DisplayText line on top.
    ''' </summary>
    Public Shared ReadOnly BodyBackgroundProperty As DependencyProperty = DependencyProperty.Register("BodyBackground", GetType(Brush), GetType(EventItemControl))
    Public Shared ReadOnly BodyBorderBrushProperty As DependencyProperty = DependencyProperty.Register("BodyBorderBrush", GetType(Brush), GetType(EventItemControl))
    Public Shared ReadOnly BodyMarginProperty As DependencyProperty = DependencyProperty.Register("BodyMargin", GetType(Thickness), GetType(EventItemControl))

    ''' <summary>
    ''' The CLR wrappers only call GetValue and SetValue; styles, setters and bindings set the
    ''' dependency property directly and bypass these wrappers, so logic added here would not run
    ''' for styled values.
    ''' </summary>
    Public Property SubjectBackground As Brush
        Get
            ' If no style or local value is set, the unset brush casts to Nothing instead of
            ' failing.
            Return CType(GetValue(SubjectBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(SubjectBackgroundProperty, value)
        End Set
    End Property

    Public Property SubjectBorderBrush As Brush
        Get
            Return CType(GetValue(SubjectBorderBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(SubjectBorderBrushProperty, value)
        End Set
    End Property

    Public Property SubjectMargin As Thickness
        Get
            Return CType(GetValue(SubjectMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(SubjectMarginProperty, value)
        End Set
    End Property

    Public Property BodyBackground As Brush
        Get
            Return CType(GetValue(BodyBackgroundProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(BodyBackgroundProperty, value)
        End Set
    End Property

    Public Property BodyBorderBrush As Brush
        Get
            Return CType(GetValue(BodyBorderBrushProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(BodyBorderBrushProperty, value)
        End Set
    End Property

    Public Property BodyMargin As Thickness
        Get
            Return CType(GetValue(BodyMarginProperty), Thickness)
        End Get
        Set(value As Thickness)
            SetValue(BodyMarginProperty, value)
        End Set
    End Property

End Class
