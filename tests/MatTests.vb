''' <summary>
''' Checks the Mat geometry helpers with fixed numbers. ProjectedVector keeps the components of the
''' two axes named by the plane letters, in either case, and scales them to unit length, so 3, 4, 5
''' in plane yx gives 0.6, 0.8, 0, while the unknown plane AB gives the zero vector. The angle
''' methods return full-circle degrees chosen by the signs of the components, and GetVector and
''' GetAngle map 60 degrees and 0.5 onto each other.
''' </summary>
Public Class MatTests

    Private ReadOnly Calc As New Mat

    <Fact>
    Public Sub ProjectedVectorDropsTheNormalAndScalesToUnitLength()
        Dim V As Mat.Vector = Calc.ProjectedVector("", "yx", 3, 4, 5)
        Assert.Equal({0.6, 0.8, 0.0}, {V.I, V.J, V.K})
        V = Calc.ProjectedVector("", "ZX", 0, 7, 0)
        Assert.Equal({0.0, 0.0, 1.0}, {V.I, V.J, V.K})
        V = Calc.ProjectedVector("", "AB", 3, 4, 5)
        Assert.Equal({0.0, 0.0, 0.0}, {V.I, V.J, V.K})
    End Sub

    <Fact>
    Public Sub AnglesCountFullCircleByQuadrant()
        Assert.Equal(60, Calc.GetDeg360Angle("", "X", 0.5, 0, 0.8660254), 4)
        Assert.Equal(240, Calc.GetDeg360Angle("", "X", -0.5, 0, -0.8660254), 4)
        Assert.Equal(300, Calc.GetDeg360Angle("", "Y", 0, 0.5, -0.8660254), 4)
        Assert.Equal(270, Calc.GetABCAngle("", "C", 0, -1, 0), 4)
        Assert.Equal(135, Calc.GetABCAngle("", "B", 0, -0.7071068, 0.7071068), 4)
    End Sub

    <Fact>
    Public Sub VectorAndAngleAreInverse()
        Assert.Equal(0.5, Calc.GetVector("", 60), 6)
        Assert.Equal(60, Calc.GetAngle("", 0.5), 6)
    End Sub

End Class
