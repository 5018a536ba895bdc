' Stand-in of the host's geometry (Advance Steel), which no registry serves: plain vector maths.

Namespace Autodesk.AdvanceSteel.Geometry

    Public Class Point3d
        Public x As Double
        Public y As Double
        Public z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            [Set](x, y, z)
        End Sub

        Public Sub New(other As Point3d)
            [Set](other.x, other.y, other.z)
        End Sub

        Public Function [Set](x As Double, y As Double, z As Double) As Point3d
            Me.x = x : Me.y = y : Me.z = z
            Return Me
        End Function

        Public Function DistanceTo(other As Point3d) As Double
            Return Subtract(other).GetLength()
        End Function

        ''' <summary>The vector from other to this point.</summary>
        Public Function Subtract(other As Point3d) As Vector3d
            Return New Vector3d(x - other.x, y - other.y, z - other.z)
        End Function

        ''' <summary>The foot of the perpendicular from this point to the plane.</summary>
        Public Function OrthoProject(target As Plane) As Point3d
            Dim unit As Vector3d = New Vector3d(target.Normal).Normalize()
            Return Me + unit * -Subtract(target.Origin).DotProduct(unit)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.x + v.x, p.y + v.y, p.z + v.z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.x = b.x AndAlso a.y = b.y AndAlso a.z = b.z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", x, y, z)
        End Function
    End Class

    Public Class Vector3d
        ''' <summary>The angle, in radians, within which two directions count as parallel or square.</summary>
        Private Const AngleTolerance As Double = 0.000001

        Public x As Double
        Public y As Double
        Public z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x : Me.y = y : Me.z = z
        End Sub

        Public Sub New(other As Vector3d)
            Me.New(other.x, other.y, other.z)
        End Sub

        Public Function GetLength() As Double
            Return Math.Sqrt(DotProduct(Me))
        End Function

        Public Function DotProduct(other As Vector3d) As Double
            Return x * other.x + y * other.y + z * other.z
        End Function

        Public Function CrossProduct(other As Vector3d) As Vector3d
            Return New Vector3d(y * other.z - z * other.y, z * other.x - x * other.z, x * other.y - y * other.x)
        End Function

        ''' <summary>Makes this vector unit length (a zero vector stays zero) and returns it.</summary>
        Public Function Normalize() As Vector3d
            Dim length As Double = GetLength()
            If length > 0 Then
                x /= length : y /= length : z /= length
            End If
            Return Me
        End Function

        ''' <summary>Reverses this vector and returns it.</summary>
        Public Function Negate() As Vector3d
            x = -x : y = -y : z = -z
            Return Me
        End Function

        Private Function Cosine(other As Vector3d) As Double
            Return DotProduct(other) / (GetLength() * other.GetLength())
        End Function

        Public Function IsParallelTo(other As Vector3d) As Boolean
            Return Math.Abs(Cosine(other)) >= Math.Cos(AngleTolerance)
        End Function

        Public Function IsCodirectionalTo(other As Vector3d) As Boolean
            Return Cosine(other) >= Math.Cos(AngleTolerance)
        End Function

        Public Function IsPerpendicularTo(other As Vector3d) As Boolean
            Return Math.Abs(Cosine(other)) <= Math.Sin(AngleTolerance)
        End Function

        Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(v.x * factor, v.y * factor, v.z * factor)
        End Operator

        Public Shared Operator *(factor As Double, v As Vector3d) As Vector3d
            Return v * factor
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###}, {2:0.###})", x, y, z)
        End Function
    End Class

    Public Class Plane
        Public ReadOnly Origin As Point3d
        Public ReadOnly Normal As Vector3d

        Public Sub New(origin As Point3d, normal As Vector3d)
            Me.Origin = New Point3d(origin)
            Me.Normal = New Vector3d(normal)
        End Sub
    End Class

    Public Class Matrix3d
        Private m_origin As New Point3d()
        Private m_axes() As Vector3d = {New Vector3d(1, 0, 0), New Vector3d(0, 1, 0), New Vector3d(0, 0, 1)}

        Public Function SetCoordSystem(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d) As Matrix3d
            m_origin = New Point3d(origin)
            m_axes = {New Vector3d(xAxis), New Vector3d(yAxis), New Vector3d(zAxis)}
            Return Me
        End Function

        ''' <summary>Fills the four objects passed in with the origin and the axes.</summary>
        Public Sub GetCoordSystem(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            origin.Set(m_origin.x, m_origin.y, m_origin.z)
            Dim targets() As Vector3d = {xAxis, yAxis, zAxis}
            For i As Integer = 0 To 2
                targets(i).x = m_axes(i).x : targets(i).y = m_axes(i).y : targets(i).z = m_axes(i).z
            Next
        End Sub
    End Class

    Public Class Extents
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d

        Public Sub New(minPoint As Point3d, maxPoint As Point3d)
            Me.MinPoint = minPoint
            Me.MaxPoint = maxPoint
        End Sub
    End Class

End Namespace
