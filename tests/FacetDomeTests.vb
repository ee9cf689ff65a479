Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

Public Class FacetDomeTests

  ''' <summary>The top of a sphere of radius 10 about the origin and six points around it.</summary>
  Private Shared ReadOnly Dome As List(Of GH_Point) = Enumerable.Range(0, 7).Select(Function(i) New GH_Point(If(i = 0, New On3dPoint(0, 0, 10),
    New On3dPoint(10 * Math.Sin(0.9) * Math.Cos(i * Math.PI / 3), 10 * Math.Sin(0.9) * Math.Sin(i * Math.PI / 3), 10 * Math.Cos(0.9))))).ToList()

  <Fact>
  Public Sub FacetsLieInTangentPlanesAndShareEdges()
    ' The dome is seven points on the sphere of radius 10 about the origin: point 0 is the pole
    ' (0, 0, 10), and points 1 to 6 sit 0.9 radians from it at azimuths i·60°, so each has length
    ' 10 because sin² + cos² = 1.
    Dim c = Solve(New Component_FacetDome(), "P", Dome)
    Assert.Empty(Messages(c))
    Assert.Equal("NURBS surface of the sphere centre {0, 0, 0} radius 10", Items(c, "D").Single().ToString())
    Dim facets = Items(c, "P").Select(AddressOf Corners).ToList()
    Assert.Equal(7, facets.Count)
    For i As Integer = 0 To 6
      Dim n As On3dPoint = Dome(i).Point
      ' The first and last corners coincide, so each facet is a closed polyline.
      Assert.True(facets(i)(0).DistanceTo(facets(i)(facets(i).Count - 1)) < 0.000001)
      ' Since |n| = 10, the plane tangent to the sphere at n holds exactly the points p with p·n =
      ' 100, so every corner of facet i must lie in the tangent plane at dome point i.
      Assert.All(facets(i), Sub(p) Assert.Equal(100.0, p.x * n.x + p.y * n.y + p.z * n.z, 6))
    Next
    ' Each corner of the top facet is also a corner of two side facets.
    Assert.All(facets(0), Sub(p) Assert.Equal(2, facets.Skip(1).Count(Function(f) f.Any(Function(q) q.DistanceTo(p) < 0.000001))))
  End Sub

  <Fact>
  Public Sub RadiusGivesRoundedFacets()
    Dim c = Solve(New Component_FacetDome(), "P", Dome, "R", 4.0)
    ' Segments gives arrays of points, so Length here counts a segment's points, not a distance:
    ' every rounded facet must contain at least one segment made of four points.
    Assert.All(Items(c, "P"), Sub(i) Assert.Contains(Segments(i), Function(s) s.Length = 4))
  End Sub

  <Fact>
  Public Sub NeedsFourPoints()
    Dim c = Solve(New Component_FacetDome(), "P", Dome.Take(3).ToList())
    ' Three points, one fewer than the pattern needs, yield this single error.
    Assert.Equal({"Error: Insufficient points for pattern. You need at least four."}, Messages(c))
  End Sub

End Class
