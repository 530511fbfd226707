' Stand-in for the CAD host's API (Teigha.Geometry): plain points, collections and the transform of
' a block reference, computed for real. Only what the plug-in and the maker's library replacements call.
Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Function DistanceTo(pt As Point3d) As Double
            Return Math.Sqrt((pt.X - X) ^ 2 + (pt.Y - Y) ^ 2 + (pt.Z - Z) ^ 2)
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>Scale, then rotation about Z, then displacement: what a block reference applies.</summary>
    Public Structure Matrix3d
        Private ReadOnly pOrigin As Point3d
        Private ReadOnly pScale As Scale3d
        Private ReadOnly pRotation As Double
        ''' <summary>
        ''' Holds only a scale, a Z rotation and an origin, unlike the library's Matrix3d, which
        ''' stores a full 4×4 matrix and so can express any affine transform.
        ''' </summary>
        Friend Sub New(origin As Point3d, scale As Scale3d, rotation As Double)
            pOrigin = origin
            pScale = scale
            pRotation = rotation
        End Sub
        Friend Function Apply(pt As Point3d) As Point3d
            Dim x As Double = pt.X * pScale.X, y As Double = pt.Y * pScale.Y
            Return New Point3d(pOrigin.X + x * Math.Cos(pRotation) - y * Math.Sin(pRotation),
                               pOrigin.Y + x * Math.Sin(pRotation) + y * Math.Cos(pRotation),
                               pOrigin.Z + pt.Z * pScale.Z)
        End Function
    End Structure

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
    End Class

    Public Class Point2dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point2d)
    End Class

End Namespace
