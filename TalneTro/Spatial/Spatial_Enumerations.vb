' Direction and orientation enumerations. Cardinal, diagonal and relative values run 0–3 clockwise
' from north or forward; eCardinalDirection adds None = −1, and eSide runs −1, 0, 1.
Namespace Spatial

    Public Enum eClockDir
        clockwise
        ccwise
    End Enum

    Public Enum eCardinalDirection
        None = -1
        North = 0
        East = 1
        South = 2
        West = 3
    End Enum

    Public Enum eDiagonalDirection
        northEast = 0
        southEast = 1
        southWest = 2
        northWest = 3
    End Enum

    Public Enum eSide
        left = -1
        middle = 0
        right = 1
    End Enum

    Public Enum eRelativeOrientation
        forward = 0
        right = 1
        backward = 2
        left = 3
    End Enum

End Namespace
