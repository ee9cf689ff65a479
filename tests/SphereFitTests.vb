Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

Public Class SphereFitTests

  <Fact>
  Public Sub FitsCentreAndRadius()
    ' The five points lie 5 from (1, 2, 3): ±5 along x, ±5 along y and +5 along z, which fixes the
    ' centre and the radius.
    Dim c = Solve(New Component_FitSphere(), "P", Pts("6,2,3;-4,2,3;1,7,3;1,-3,3;1,2,8"))
    Assert.Empty(Messages(c))
    Assert.True(Near(DirectCast(Items(c, "C").Single(), GH_Point).Point, 1, 2, 3))
    ' Unlike the centre, the radius is compared exactly, with no tolerance.
    Assert.Equal(5.0, CDbl(Items(c, "R").Single()))
    Dim sphere As OnSphere = Items(c, "S").Single()
    Assert.True(Near(sphere.center, 1, 2, 3))
    Assert.Equal(5.0, sphere.radius)
  End Sub

  <Fact>
  Public Sub NeedsThreePoints()
    Dim c = Solve(New Component_FitSphere(), "P", Pts("0,0,0;1,1,1"))
    Assert.Equal({"Error: Insufficient points for sphere fit. You need at least three."}, Messages(c))
    ' After the error, the centre output is left empty.
    Assert.Empty(Items(c, "C"))
  End Sub

  <Fact>
  Public Sub PointsOnOneLineCannotBeFitted()
    Dim c = Solve(New Component_FitSphere(), "P", Pts("0,0,0;1,1,1;2,2,2"))
    ' Three points on one line define no sphere, so the fit fails instead of returning a result.
    Assert.Equal({"Error: Sphere could not be fitted"}, Messages(c))
  End Sub

End Class
