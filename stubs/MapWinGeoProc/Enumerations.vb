' Stand-in for the MapWinGeoProc enumerations of buffer options.
Namespace MapWinGeoProc
    Public NotInheritable Class Enumerations
        Private Sub New()
        End Sub

        ''' <summary>What a polygon buffer does with the holes of its result: keeps them, or fills them in.</summary>
        Public Enum Buffer_HoleTreatment
            KeepHoles = 0
            FillHoles = 1
        End Enum

        Public Enum Buffer_CapStyle
            RoundCaps = 0
            FlatCaps = 1
            SquareCaps = 2
        End Enum

        ''' <summary>The side of a line, seen along its direction, that a buffer covers.</summary>
        Public Enum Buffer_LineSide
            Both = 0
            Left = 1
            Right = 2
        End Enum
    End Class
End Namespace
