''' <summary>
''' A point collected from a product's outline for the survey point blocks: the product's IFC class,
''' its code (OT, OF, RG, "08" appended for a last point), the position and the measured height.
''' </summary>
Public Class TorterioIfcPoint
    Public Property IfcClass As String = ""
    Public Property Code As String = ""
    Public Property x As Double
    Public Property y As Double
    Public Property z As Double
    Public Property Height As Double

    ''' <summary>
    ''' Equal when class and code are equal and the coordinates agree to three decimal places, so
    ''' IFC_Points.Contains finds a point collected before. Height is not compared.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As TorterioIfcPoint = TryCast(obj, TorterioIfcPoint)
        Return other IsNot Nothing AndAlso IfcClass = other.IfcClass AndAlso Code = other.Code AndAlso
            Rounded(x) = Rounded(other.x) AndAlso Rounded(y) = Rounded(other.y) AndAlso Rounded(z) = Rounded(other.z)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return String.Join("|", IfcClass, Code, Rounded(x), Rounded(y), Rounded(z)).GetHashCode
    End Function

    ''' <summary>
    ''' Rounded to three places; adding 0.0 turns -0 into 0.
    ''' </summary>
    Private Shared Function Rounded(ByVal value As Double) As Double
        Return Math.Round(value, 3) + 0.0
    End Function
End Class
