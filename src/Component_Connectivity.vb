' Turns a list of points into the edge graph of their Delaunay triangulation. SolveInstance drops
' null points, requires at least three, maps them to 2D nodes through TwoDUtil.MapPointsToPlane,
' and asks the Delaunay solver for per-node connectivity. That one connectivity result feeds both
' outputs: a tree with a branch of neighbour indices for each point, and a list with one line for
' each linked pair. Any failed step reports an error and returns before any output is set.
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel

Imports RMA.OpenNURBS

Public Class Component_Connectivity
  Inherits GH_Component

  Public Sub New()
    MyBase.New("Delaunay Edges", "Con", _
               "Delaunay connectivity", _
               "Mesh", "Triangulation")
  End Sub

  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Component_Connectivity
    End Get
  End Property

  ''' <summary>
  ''' The fixed GUID identifies this component in saved Grasshopper files, so changing it breaks
  ''' existing definitions that use it.
  ''' </summary>
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{DB2A4D25-23FA-4887-8983-EE5293CC82C0}")
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
    pManager.Register_PointParam("Points", "P", "Points for triangulate", True)
    pManager.Register_PlaneParam("Plane", _
                                 "Pl", _
                                 "Optional base plane. If no plane is provided, then the best-fit plane will be used.", _
                                 New OnPlane(OnPlane.World_xy), False)
    pManager.Param(1).Optional = True
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    pManager.Register_IntegerParam("Connectivity", "C", "Topological Connectivity diagram")
    pManager.Register_LineParam("Edges", "E", "Edges of the connectivity diagram")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
    Dim Points As New List(Of GH_Point)
    Dim GivenPlane As OnPlane = Nothing
    If Not DA.GetDataList(Of GH_Point)(0, Points) Then Return
    ' The return value is ignored, so GivenPlane goes to MapPointsToPlane as whatever GetData
    ' leaves in it, which is still Nothing if no value was read.
    DA.GetData(1, GivenPlane)
    ' Nulls are removed before counting, so five items with three nulls fail the three-point check
    ' below.
    If DA.Util_CountNullRefs(Points) > 0 Then Points = DA.Util_RemoveNullRefs(Points)
    If Points.Count < 3 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for triangulation. You need at least 3.")
      Return
    End If

    Dim ToPlane As OnXform = Nothing, FromPlane As OnXform = Nothing, Nodes As Grasshopper.Kernel.Geometry.Node2List = Nothing
    If Not TwoDUtil.MapPointsToPlane(Points, GivenPlane, ToPlane, FromPlane, Nodes) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
      Return
    End If

    Dim Connectivity As Grasshopper.Kernel.Geometry.Delaunay.Connectivity = Grasshopper.Kernel.Geometry.Delaunay.Solver.Solve_Connectivity(Nodes, 0.001, False)
    If Connectivity Is Nothing Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Connectivity could not be solved")
      Return
    End If


    Dim Tree As New Grasshopper.DataTree(Of GH_Integer)
    Dim BasePath As GH_Path = DA.ParameterTargetPath(0)
    For i As Int32 = 0 To Connectivity.Count - 1
      Dim Path As GH_Path = BasePath.AppendElement(i)
      ' EnsurePath creates the branch even when a node has no links, so branch i always stays
      ' paired with point i.
      Tree.EnsurePath(Path)

      Dim Links As List(Of Int32) = Connectivity.GetConnections(i)
      If Not Links Is Nothing Then
        For j As Int32 = 0 To Links.Count - 1
          Tree.Add(New GH_Integer(Links(j)), Path)
        Next
      End If
    Next
    DA.SetDataTree(0, Tree)

    Dim Edges As New List(Of GH_Line)
    For i As Int32 = 0 To Connectivity.Count - 1
      Dim Links As List(Of Int32) = Connectivity.GetConnections(i)
      If Not Links Is Nothing Then
        If Links.Count = 0 Then Continue For
        For j As Int32 = 0 To Links.Count - 1
          ' Only the pair with the smaller index first is kept, so a link listed by both ends, say
          ' 2 to 5 and 5 to 2, yields a single line from Points(2) to Points(5).
          If i < Links(j) Then Edges.Add(New GH_Line(Points(i).Point, Points(Links(j)).Point))
        Next
      End If
    Next
    DA.SetDataList(1, Edges)
  End Sub
End Class
