Imports System.Collections.Generic

Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel

Imports RMA.OpenNURBS

''' <summary>
''' Grasshopper component that builds a planar convex hull polyline from a list of points.
''' SolveInstance reads the points, drops null entries and requires at least three. It passes them
''' with the optional plane to TwoDUtil.MapPointsToPlane, which fills a Node2List, and
''' ConvexHull.Solver.Compute then returns hull positions within that list. Those positions are
''' remapped to point indices and used to build a closed, cleaned polyline, which is output once in
''' world space and once projected onto the base plane.
''' </summary>
Public Class Component_ConvexHull
  Inherits GH_Component

  Public Sub New()
    MyBase.New("Convex Hull", _
               "Hull", _
               "Compute the planar, convex hull for a collection of points", _
               "Mesh", _
               "Triangulation")
  End Sub

  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
    pManager.Register_PointParam("Points", "P", "Points for convex hull solution", True)
    pManager.Register_PlaneParam("Plane", _
                              "Pl", _
                              "Optional base plane. If no plane is provided, then the best-fit plane will be used.", _
                              New OnPlane(OnPlane.World_xy), False)
    ' Marking the plane optional lets the component solve with only the points input connected.
    pManager.Param(1).Optional = True
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    pManager.Register_CurveParam("Hull", "H", "Convex hull in base plane space")
    pManager.Register_CurveParam("Hull(z)", "Hz", "Convex hull in world space")
    pManager.Register_IntegerParam("Indices", "I", "Indices of points on convex hull")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
    Dim Points As New List(Of GH_Point)
    If Not DA.GetDataList(Of GH_Point)(0, Points) Then Return
    ' Nulls are stripped before the count check, so three entries with one null fail the
    ' three-point minimum.
    If DA.Util_CountNullRefs(Points) > 0 Then Points = DA.Util_RemoveNullRefs(Points)
    If Points.Count < 3 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for convex diagram. You need at least three.")
      Return
    End If


    Dim BasePlane As OnPlane = Nothing
    ' The GetData result is not checked; whatever BasePlane holds afterwards goes to
    ' MapPointsToPlane and to the projection near the end.
    DA.GetData(1, BasePlane)

    Dim ToPlane As OnXform = Nothing, FromPlane As OnXform = Nothing, Nodes As Node2List = Nothing
    ' The failure message text comes from TwoDUtil.LastError.
    If Not TwoDUtil.MapPointsToPlane(Points, BasePlane, ToPlane, FromPlane, Nodes) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
      Return
    End If

    Dim Indices As New List(Of Int32)
    If Not ConvexHull.Solver.Compute(Nodes, Indices) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Convex hull could not be computed")
      Return
    End If

    ' Compute returns positions in Nodes. Each node's tag is taken as its index into Points, so
    ' this remap must run before Points is indexed below.
    For i As Int32 = 0 To Indices.Count - 1
      Indices(i) = Nodes.Node(Indices(i)).tag
    Next

    Dim Polyline As New OnPolyline
    ' Capacity matches one vertex per hull index; the closing vertex may add one more.
    Polyline.SetCapacity(Indices.Count)
    For i As Int32 = 0 To Indices.Count - 1
      ' For example, Indices {4, 0, 2} gives vertices Points(4), Points(0), Points(2) in that
      ' order.
      Polyline.Append(Points(Indices(i)).Point)
    Next

    ' Closing is skipped for two or fewer vertices. Clean uses one percent of the document
    ' tolerance, so a tolerance of 0.01 gives 0.0001.
    If Polyline.Count > 2 Then Polyline.Append(Polyline(0))
    Polyline.Clean(0.01 * GH_Component.DocumentTolerance)

    ' Hz is set from the polyline before it is projected. H gets it after Down flattens it onto
    ' the base plane.
    DA.SetData(1, Polyline)
    Dim Down As New OnXform
    Down.PlanarProjection(BasePlane)
    Polyline.Transform(Down)
    DA.SetData(0, Polyline)
    ' Indices refer to the list after nulls were removed, so they can differ from the positions in
    ' the original input.
    DA.SetDataList(2, Indices)
  End Sub

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      ' Grasshopper identifies this component type by this Guid.
      Return New Guid("{9D0C5284-EA24-4f9f-A183-EF57FC48B5B8}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Component_ConvexHull
    End Get
  End Property
End Class
