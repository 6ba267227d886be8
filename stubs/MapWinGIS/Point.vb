' Stand-in for the MapWinGIS Point, PointClass and Extents objects.
Namespace MapWinGIS
    Public Class Point
        Public Property x As Double
        Public Property y As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.x = x : Me.y = y
        End Sub
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Extents
        Public Property xMin As Double
        Public Property yMin As Double
        Public Property xMax As Double
        Public Property yMax As Double

        ''' <summary>
        ''' zMin and zMax are dropped, unlike MapWinGIS Extents, which keeps them.
        ''' </summary>
        Public Sub SetBounds(xMin As Double, yMin As Double, zMin As Double, xMax As Double, yMax As Double, zMax As Double)
            Me.xMin = xMin : Me.yMin = yMin : Me.xMax = xMax : Me.yMax = yMax
        End Sub
    End Class
End Namespace
