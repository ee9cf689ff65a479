Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

Public Class TreeTests

  ''' <summary>
  ''' Five points in the z = 0 plane, three of them with coordinates in the range 1 to 3 and two on
  ''' the diagonal at 2.5 and 3.5.
  ''' </summary>
  Private Const Five As String = "1,1,0;3,1,0;1,3,0;2.5,2.5,0;3.5,3.5,0"

  Private Shared Function Branches(ByVal c As Grasshopper.Kernel.GH_Component, ByVal nick As String) As List(Of String)
    ' Each branch becomes "path=items", with items joined by spaces, so both the path and its
    ' contents are checked in a single comparison.
    Dim tree = Output(c, nick)
    Return tree.Paths.Select(Function(p) p.ToString() & "=" & String.Join(" ", tree.Branch(p))).ToList()
  End Function

  <Fact>
  Public Sub QuadTreeSplitsCrowdedLeaves()
    ' With G at 1, splitting goes on until each of the five points ends up in a branch of its own,
    ' which here takes seven quads.
    Dim c = Solve(New Component_QuadTree(), "P", Pts(Five), "G", 1)
    Dim quads = Items(c, "Q")
    Assert.Equal(7, quads.Count)
    ' Each quad is a closed five-corner polyline whose last corner is exactly its first.
    Assert.All(quads, Sub(q) Assert.True(Corners(q)(0).DistanceTo(Corners(q)(4)) = 0))
    Assert.Equal({"{0}={1, 1, 0}", "{1}={3, 1, 0}", "{2}={1, 3, 0}", "{3}={2.5, 2.5, 0}", "{4}={3.5, 3.5, 0}"}, Branches(c, "P"))

    ' Coinciding points stay together in one leaf.
    c = Solve(New Component_QuadTree(), "P", Pts("1,1,0;1,1,0;3,3,0"), "G", 1)
    ' Coinciding points cannot be separated by any split, so they share one leaf even though G is
    ' 1.
    Assert.Equal({"{0}={1, 1, 0} {1, 1, 0}", "{1}={3, 3, 0}"}, Branches(c, "P"))

    c = Solve(New Component_QuadTree(), "P", Pts(Five), "G", 5)
    ' With G at 5 all five points fit in one leaf, so there is a single quad and a single branch.
    Assert.Single(Items(c, "Q"))
    Assert.Equal(5, Output(c, "P").Branch(Output(c, "P").Paths.Single()).Count)
  End Sub

  <Fact>
  Public Sub QuadTreeSquareLeavesAndTiltedPlane()
    ' The points span 4 along x and 1 along y, yet with S set the leaf comes out square.
    Dim c = Solve(New Component_QuadTree(), "P", Pts("0,0,0;4,1,0"), "S", True)
    Dim q As OnPolyline = Corners(Items(c, "Q").Single())
    Assert.Equal(q(1).x - q(0).x, q(2).y - q(1).y)

    ' Points on this plane through the origin with normal (0, 1, 1) satisfy y + z = 0, which is
    ' what onPlane tests.
    Dim plane As New OnPlane(New On3dPoint(0, 0, 0), New On3dVector(0, 1, 1))
    c = Solve(New Component_QuadTree(), "P", Pts(Five), "G", 1, "Pl", plane)
    Dim onPlane As Func(Of On3dPoint, Boolean) = Function(p) Math.Abs(p.y + p.z) < 0.000001
    Assert.All(Items(c, "Q"), Sub(i) Assert.True(Corners(i).All(onPlane)))
    ' The inputs lie at z = 0, for example (1, 3, 0) with y + z = 3, so the output points must
    ' have been moved onto the plane.
    Assert.All(Items(c, "P"), Sub(p) Assert.True(onPlane(DirectCast(p, GH_Point).Point)))
  End Sub

  <Fact>
  Public Sub OcTreeSplitsCrowdedLeavesIntoBoxes()
    Dim c = Solve(New Component_OcTree(), "P", Pts("1,1,1;3,1,1;1,3,1;2.5,2.5,2.5;3.5,3.5,3.5"), "G", 1)
    ' With G at 1 the five points need 15 boxes, and each point still ends in its own branch.
    Assert.Equal(15, Items(c, "B").Count)
    Assert.Equal(5, Output(c, "P").Paths.Count)
    Assert.All(Output(c, "P").Paths, Sub(p) Assert.Single(Output(c, "P").Branch(p)))

    c = Solve(New Component_OcTree(), "P", Pts("0,0,0;4,1,2"), "S", True)
    Dim box As GH_Box = Items(c, "B").Single()
    ' The points span 4, 1 and 2, and with S set every side takes the largest extent, 4.
    Assert.Equal({4.0, 4.0, 4.0}, {box.Width, box.Height, box.Depth})
  End Sub

  <Fact>
  Public Sub Proximity2DLinksNearestPointsWithinRadii()
    ' Points at x = 0, 1, 3 and 7 give the nearest neighbours 0→1, 1→0, 3→1 and 7→3 at distances
    ' 1, 1, 2 and 4.
    Const Line As String = "0,0,0;1,0,0;3,0,0;7,0,0"
    Dim c = Solve(New Component_Proximity2D(), "P", Pts(Line), "G", 1)
    Assert.Equal({"{0;0}=1", "{0;1}=0", "{0;2}=1", "{0;3}=2"}, Branches(c, "T"))
    ' Each link runs from a point to its neighbour, so item 3 goes from 7 back to 3.
    Assert.Equal("Line {7, 0, 0} to {3, 0, 0}", Items(c, "L")(3).ToString())
    ' With R+ at 2.5, point 7's only neighbour, 4 away, is too far, so its branch is empty.
    Assert.Equal({"{0;0}=1", "{0;1}=0", "{0;2}=1", "{0;3}="}, Branches(Solve(New Component_Proximity2D(), "P", Pts(Line), "G", 1, "R+", 2.5), "T"))
    ' With R- at 1.5, point 0's neighbour at distance 1 is too near, so the next one, x = 3 (index
    ' 2) at distance 3, is taken.
    Assert.Equal("{0;0}=2", Branches(Solve(New Component_Proximity2D(), "P", Pts(Line), "G", 1, "R-", 1.5), "T")(0))
    ' With G at 2, each branch lists the two nearest in order of distance; for x = 3 that is index
    ' 1 (distance 2) and then index 0 (distance 3).
    Assert.Equal({"{0;0}=1 2", "{0;1}=0 2", "{0;2}=1 0", "{0;3}=2 1"}, Branches(Solve(New Component_Proximity2D(), "P", Pts(Line), "G", 2), "T"))
  End Sub

  <Fact>
  Public Sub Proximity3DLinksAlongZ()
    ' These are the same distances as the 2D case, but laid along z, so only the 3D component can
    ' tell them apart.
    Dim c = Solve(New Component_Proximity3D(), "P", Pts("0,0,0;0,0,1;0,0,3;0,0,7"), "G", 1)
    Assert.Equal({"{0;0}=1", "{0;1}=0", "{0;2}=1", "{0;3}=2"}, Branches(c, "T"))
    Assert.Equal("Line {0, 0, 7} to {0, 0, 3}", Items(c, "L")(3).ToString())
  End Sub

End Class
