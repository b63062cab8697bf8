Namespace TORTERIO.GeomKernel

    ''' <summary>
    ''' A point of the kernel, plain coordinates.
    ''' </summary>
    Public Class TORTERIOPoint
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Class

    ''' <summary>
    ''' Ordered list of kernel points.
    ''' </summary>
    Public Class TORTERIOPointList
        Inherits List(Of TORTERIOPoint)
    End Class

    ''' <summary>
    ''' Outline given by its corner points, without a repeated closing point. New() gives a polygon
    ''' without points.
    ''' </summary>
    Public Class TORTERIOPolygon
        Public Property Points As TORTERIOPointList

        Public Sub New()
            Points = New TORTERIOPointList
        End Sub

        Public Sub New(ByVal points As TORTERIOPointList)
            Me.Points = points
        End Sub
    End Class

    Public Class IFCMath
        ''' <summary>
        ''' Degrees to radians: 180 gives π.
        ''' </summary>
        Public Shared Function DegreeToRad(ByVal degree As Double) As Double
            Return degree * Math.PI / 180.0
        End Function
    End Class

End Namespace
