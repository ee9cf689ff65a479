Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

Public Class TriangulationTests

  ''' <summary>
  ''' The corners of a 4 by 4 square at z = 0 plus a centre point raised to (2, 2, 1).
  ''' </summary>
  Private Const Five As String = "0,0,0;4,0,0;4,4,0;0,4,0;2,2,1"

  <Fact>
  Public Sub DelaunayMeshKeepsInputVerticesAndTurnsFacesUp()
    Dim c = Solve(New Component_Delaunay(), "P", Pts(Five))
    Dim mesh As OnMesh = Items(c, "M").Single()
    Assert.Equal(5, mesh.Vertices.Count)
    ' The centre keeps its z of 1, so the mesh holds the input vertices rather than their
    ' flattened copies.
    Assert.True(Near(mesh.Vertices(4), 2, 2, 1))
    Assert.Equal(4, mesh.Faces.Count)
    ' All four faces fan around the centre point, vertex 4, and the face normals point towards +z.
    Assert.All(mesh.Faces, Sub(f) Assert.Contains(4, f))
    Assert.All(mesh.FaceNormals, Sub(n) Assert.True(n.z > 0))
    Assert.Equal(5, mesh.VertexNormals.Count)
  End Sub

  <Fact>
  Public Sub DelaunayMeshReportsTooFewAndCollinearPoints()
    Assert.Equal({"Error: Insufficient points for triangulation. You need at least 3."}, Messages(Solve(New Component_Delaunay(), "P", Pts("0,0,0;1,0,0"))))
    Dim c = Solve(New Component_Delaunay(), "P", Pts("0,0,0;1,0,0;2,0,0"))
    ' Three collinear points are enough in number, but they give only a warning and no mesh.
    Assert.Equal({"Warning: Triangulation resulted in an empty mesh"}, Messages(c))
    Assert.Empty(Items(c, "M"))
  End Sub

  <Fact>
  Public Sub DelaunayEdgesGivesOneBranchPerPointAndEachEdgeOnce()
    Dim c = Solve(New Component_Connectivity(), "P", Pts(Five))
    Dim tree = Output(c, "C")
    Assert.Equal({"{0;0}", "{0;1}", "{0;2}", "{0;3}", "{0;4}"}, tree.Paths.Select(Function(p) p.ToString()))
    ' The centre links to all four corners, while corner 0 links to its two neighbours, 1 and 3,
    ' and to the centre, but not to the opposite corner, 2.
    Assert.Equal({0, 1, 2, 3}, tree.Branch(tree.Paths(4)).Select(Function(i) DirectCast(i, GH_Integer).Value))
    Assert.Equal({1, 3, 4}, tree.Branch(tree.Paths(0)).Select(Function(i) DirectCast(i, GH_Integer).Value))
    Dim edges = Items(c, "E").Cast(Of GH_Line)().Select(Function(l) l.ToString()).ToList()
    ' Four sides and four spokes make eight distinct edges.
    Assert.Equal(8, edges.Distinct().Count())
    Assert.Contains("Line {0, 0, 0} to {2, 2, 1}", edges)
  End Sub

  <Fact>
  Public Sub ConvexHullGivesIndicesWorldHullAndFlatHull()
    ' Point 4 lies inside the square, so the hull keeps only indices 0 to 3; corner (4, 4) is
    ' raised to z = 2.
    Dim c = Solve(New Component_ConvexHull(), "P", Pts("0,0,0;4,0,0;4,4,2;0,4,0;2,2,0"))
    Dim indices = Items(c, "I").Cast(Of Integer)().ToList()
    Assert.Equal(4, indices.Count)
    Dim start As Integer = indices.IndexOf(0)
    ' The hull may start at any corner, so the indices are rotated to begin at 0 before the order
    ' 0, 1, 2, 3 is checked.
    Assert.Equal({0, 1, 2, 3}, Enumerable.Range(0, 4).Select(Function(k) indices((start + k) Mod 4)))
    Dim hz As OnPolyline = Corners(Items(c, "Hz").Single())
    Assert.Equal(5, hz.Count)
    Assert.True(Near(hz(0), hz(4).x, hz(4).y, hz(4).z))
    ' Hz keeps the input heights, so the raised corner still has z = 2, whereas the corners of H
    ' are all flattened to z = 0.
    Assert.Equal(2.0, hz.Single(Function(p) p.x = 4 AndAlso p.y = 4).z)
    Assert.All(Corners(Items(c, "H").Single()), Sub(p) Assert.Equal(0.0, p.z))
  End Sub

  <Fact>
  Public Sub ConvexHullOnBestFitPlaneIsClosed()
    ' Passing Nothing for Pl leaves the plane input empty, so the hull is built on the best-fit
    ' plane.
    Dim c = Solve(New Component_ConvexHull(), "P", Pts("0,0,0;4,0,0;4,4,2;0,4,0;2,2,0"), "Pl", Nothing)
    Assert.Empty(Messages(c))
    Dim h As OnPolyline = Corners(Items(c, "H").Single())
    Assert.Equal(5, h.Count)
    Assert.True(Near(h(0), h(4).x, h(4).y, h(4).z))
  End Sub

  <Fact>
  Public Sub ConvexHullOfCollinearPointsIsOpen()
    Dim c = Solve(New Component_ConvexHull(), "P", Pts("0,0,0;1,0,0;2,0,0"))
    ' For collinear points only the two end points, 0 and 2, remain, and the hull is an open
    ' polyline of two corners.
    Assert.Equal({0, 2}, Items(c, "I").Cast(Of Integer)().OrderBy(Function(i) i))
    Assert.Equal(2, Corners(Items(c, "Hz").Single()).Count)
  End Sub

End Class
