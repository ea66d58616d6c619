' Defines scroll event data for the canvas: a base class records which axis scrolled, and a
' subclass adds a percentage for content scrolling.
Partial Public Class ScrollingCanvas
    Public Enum ScrollOrientation
        Vertical
        Horizontal
    End Enum
    Public Class ScrollEventArgs
        Inherits EventArgs
        Private _orientation As ScrollOrientation
        Public ReadOnly Property Orientation As ScrollOrientation
            Get
                Return _orientation
            End Get
        End Property

        Public Sub New(ByVal Orientation As ScrollOrientation)
            _orientation = Orientation
        End Sub

    End Class
    Public Class ContentScrollEventArgs
        Inherits ScrollEventArgs
        Private _percentage As Double
        Public ReadOnly Property Percentage As Double
            Get
                Return _percentage
            End Get
        End Property
        ''' <summary>
        ''' Hands the axis to the base constructor, then stores the percentage exactly as given,
        ''' with no range check or clamping.
        ''' </summary>
        Public Sub New(Orientation As ScrollOrientation, Percentage As Double)
            MyBase.New(Orientation)
            _percentage = Percentage
        End Sub

    End Class
End Class
