Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

Public Class TwoDUtilTests

  <Fact>
  Public Sub GivenPlaneGivesLocalCoordinatesAndInputIndices()
    Dim points As List(Of GH_Point) = Pts("1,2,3;5,5,5;4,0,7")
    ' A Nothing at index 1 shifts the last two points to input indices 2 and 3.
    points.Insert(1, Nothing)
    Dim plane As New OnPlane(New On3dPoint(1, 0, 0), New On3dVector(0, 1, 0), New On3dVector(0, 0, 1))
    Dim toPlane As OnXform = Nothing, fromPlane As OnXform = Nothing, nodes As Node3List = Nothing
    Assert.True(TwoDUtil.MapPointsToPlane(points, plane, toPlane, fromPlane, nodes))
    ' The Nothing is skipped, leaving three nodes, and each tag keeps its input index, so node 2
    ' carries tag 3.
    Assert.Equal(3, nodes.Count)
    ' x runs along world y, y along world z, z along world x from the origin (1, 0, 0).
    Assert.Equal({2.0, 3.0, 0.0, 0}, {nodes.Node(0).x, nodes.Node(0).y, nodes.Node(0).z, nodes.Node(0).tag})
    ' (4, 0, 7) relative to origin (1, 0, 0) gives y-distance 0, z-distance 7 and x-distance 3,
    ' which become x = 0, y = 7 and z = 3.
    Assert.Equal({0.0, 7.0, 3.0, 3}, {nodes.Node(2).x, nodes.Node(2).y, nodes.Node(2).z, nodes.Node(2).tag})
    Dim back As New On3dPoint(nodes.Node(1).x, nodes.Node(1).y, nodes.Node(1).z)
    ' fromPlane undoes the mapping, so node 1 returns to (5, 5, 5).
    back.Transform(fromPlane)
    Assert.True(Near(back, 5, 5, 5))
  End Sub

  <Fact>
  Public Sub MissingPlaneIsTheBestFitAndIsHandedBack()
    Dim plane As OnPlane = Nothing, toPlane As OnXform = Nothing, fromPlane As OnXform = Nothing, nodes As Node2List = Nothing
    ' The plane is passed as Nothing and comes back filled with the fit: origin at the centroid
    ' (2, 1, 5) and normal +z.
    Assert.True(TwoDUtil.MapPointsToPlane(Pts("0,0,5;4,0,5;4,2,5;0,2,5"), plane, toPlane, fromPlane, nodes))
    Assert.True(Near(plane.origin, 2, 1, 5))
    Assert.True(Near(New On3dPoint(plane.zaxis.x, plane.zaxis.y, plane.zaxis.z), 0, 0, 1))
    ' The points keep their spacing in the fitted plane: 4 by 2 about its origin.
    Assert.Equal(4.0, Math.Abs(nodes.Node(1).x - nodes.Node(0).x) + Math.Abs(nodes.Node(1).y - nodes.Node(0).y), 9)
    ' Nodes 0 and 2 are opposite corners, symmetric about the fitted origin, so their x values
    ' cancel.
    Assert.Equal(0.0, nodes.Node(0).x + nodes.Node(2).x, 9)
  End Sub

  <Fact>
  Public Sub FailsWithNoPointOrNoFittablePlane()
    Dim plane As OnPlane = Nothing, toPlane As OnXform = Nothing, fromPlane As OnXform = Nothing, nodes As Node2List = Nothing
    ' A list holding only Nothing has no points to map, so the call fails and reports this through
    ' LastError.
    Assert.False(TwoDUtil.MapPointsToPlane(New List(Of GH_Point) From {Nothing}, New OnPlane(), toPlane, fromPlane, nodes))
    Assert.Equal("No points to map onto the plane.", TwoDUtil.LastError)
    Assert.False(TwoDUtil.MapPointsToPlane(Pts("0,0,0;1,1,1;3,3,3"), plane, toPlane, fromPlane, nodes))
    Assert.Equal("No plane could be fitted to the points.", TwoDUtil.LastError)
    ' Collinear points define no plane, and the ByRef plane stays Nothing.
    Assert.Null(plane)
  End Sub

End Class
