Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types

Imports RMA.OpenNURBS

''' <summary>
''' Maps input points into the frame of a plane, as nodes for the 2D and 3D solvers.
''' </summary>
Public Class TwoDUtil

  ''' <summary>Why the last mapping failed.</summary>
  Public Shared LastError As String = ""

  ''' <summary>
  ''' Gives one node per non-null point, in input order, at the point's x and y in the plane's
  ''' frame; each node's tag is the point's index in points. When plane is Nothing, the best-fit
  ''' plane of the points is used and handed back through plane.
  ''' </summary>
  Public Shared Function MapPointsToPlane(ByVal points As List(Of GH_Point), ByRef plane As OnPlane, ByRef to_plane As OnXform, ByRef from_plane As OnXform, ByRef nodes As Node2List) As Boolean
    Dim local As List(Of On3dPoint) = Nothing
    If Not MapPoints(points, plane, to_plane, from_plane, local) Then Return False
    nodes = New Node2List()
    For i As Integer = 0 To points.Count - 1
      If local(i) Is Nothing Then Continue For
      Dim node As New Node2(local(i).x, local(i).y)
      node.tag = i
      nodes.Append(node)
    Next
    Return True
  End Function

  ''' <summary>As the Node2List form, with the z coordinate in the plane's frame kept.</summary>
  Public Shared Function MapPointsToPlane(ByVal points As List(Of GH_Point), ByRef plane As OnPlane, ByRef to_plane As OnXform, ByRef from_plane As OnXform, ByRef nodes As Node3List) As Boolean
    Dim local As List(Of On3dPoint) = Nothing
    If Not MapPoints(points, plane, to_plane, from_plane, local) Then Return False
    nodes = New Node3List()
    For i As Integer = 0 To points.Count - 1
      If local(i) Is Nothing Then Continue For
      Dim node As New Node3(local(i).x, local(i).y, local(i).z)
      node.tag = i
      nodes.Append(node)
    Next
    Return True
  End Function

  ''' <summary>Finds the plane when none is given, builds both transforms and gives each point in
  ''' the plane's frame (Nothing for a null point).</summary>
  Private Shared Function MapPoints(ByVal points As List(Of GH_Point), ByRef plane As OnPlane, ByRef to_plane As OnXform, ByRef from_plane As OnXform, ByRef local As List(Of On3dPoint)) As Boolean
    Dim world As New On3dPointArray()
    For Each p As GH_Point In points
      If p IsNot Nothing Then world.Append(p.Point)
    Next
    If world.Count = 0 Then
      LastError = "No points to map onto the plane."
      Return False
    End If

    If plane Is Nothing Then
      Dim fitted As New OnPlane()
      Dim box As New OnBoundingBox()
      If RMA.Rhino.RhUtil.RhinoFitPlaneToPoints(world, fitted, box) < 0 Then
        LastError = "No plane could be fitted to the points."
        Return False
      End If
      plane = fitted
    End If

    to_plane = New OnXform()
    to_plane.ChangeBasis(OnPlane.World_xy, plane)
    from_plane = New OnXform()
    from_plane.ChangeBasis(plane, OnPlane.World_xy)

    local = New List(Of On3dPoint)(points.Count)
    For Each p As GH_Point In points
      If p Is Nothing Then
        local.Add(Nothing)
      Else
        Dim q As New On3dPoint(p.Point)
        q.Transform(to_plane)
        local.Add(q)
      End If
    Next
    Return True
  End Function

End Class
