' Builds a Delaunay triangle mesh from a list of points. SolveInstance drops null points, requires
' at least three, maps them to 2D nodes through TwoDUtil.MapPointsToPlane, and gets triangles from
' the Delaunay solver as index triples. The mesh takes its vertices from the original points
' rather than the mapped nodes, and its faces from those triples. A failed step stops with an
' error, and an empty result stops with a warning.
Imports System.Collections.Generic

Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel

Imports RMA.OpenNURBS

Public Class Component_Delaunay
  Inherits GH_Component

  Public Sub New()
    MyBase.New("Delaunay Mesh", "Del", _
               "Delaunay triangulation", _
               "Mesh", "Triangulation")
  End Sub

  Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
    Get
      Return GH_Exposure.secondary
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Component_Delaunay
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{1EB4F6FF-3547-4184-BEAD-1B01E7CFD668}")
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_InputParamManager)
    pManager.Register_PointParam("Points", "P", "Points for triangulate", True)
    pManager.Register_PlaneParam("Plane", _
                                 "Pl", _
                                 "Optional base plane. If no plane is provided, then the best-fit plane will be used.", _
                                 New OnPlane(OnPlane.World_xy), False)
    pManager.Param(1).Optional = True
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As Grasshopper.Kernel.GH_Component.GH_OutputParamManager)
    pManager.Register_MeshParam("Mesh", "M", "Mesh")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As Grasshopper.Kernel.IGH_DataAccess)
    Dim Points As New List(Of GH_Point)
    Dim GivenPlane As OnPlane = Nothing
    If Not DA.GetDataList(Of GH_Point)(0, Points) Then Return
    DA.GetData(1, GivenPlane)
    If DA.Util_CountNullRefs(Points) > 0 Then Points = DA.Util_RemoveNullRefs(Points)
    If Points.Count < 3 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for triangulation. You need at least 3.")
      Return
    End If

    Dim ToPlane As OnXform = Nothing, FromPlane As OnXform = Nothing, Nodes As Node2List = Nothing
    If Not TwoDUtil.MapPointsToPlane(Points, GivenPlane, ToPlane, FromPlane, Nodes) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
      Return
    End If

    ' A Nothing result counts as a failed solve, while an empty list only raises a warning; in
    ' neither case is the output set.
    Dim Faces As List(Of Grasshopper.Kernel.Geometry.Delaunay.Face) = Delaunay.Solver.Solve_Faces(Nodes, 0.001)
    If Faces Is Nothing Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Triangulation could not be solved")
      Return
    End If
    If Faces.Count = 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Triangulation resulted in an empty mesh")
      Return
    End If

    ' Capacities are sized to the face and point counts, with vertex normals enabled and texture
    ' coordinates not, so every index set below fits.
    Dim M As New OnMesh(Faces.Count, Points.Count, True, False)
    For i As Int32 = 0 To Points.Count - 1
      ' Vertex i is Points(i), so the indices A, B and C from the solver must refer to positions
      ' in the cleaned Points list.
      M.SetVertex(i, Points(i).Point)
    Next
    For i As Int32 = 0 To Faces.Count - 1
      M.SetTriangle(i, Faces(i).A, Faces(i).B, Faces(i).C)
    Next

    ' Normals are computed only after all vertices and faces are set, since both depend on the
    ' finished topology.
    M.ComputeVertexNormals()
    M.ComputeFaceNormals()
    DA.SetData(0, M)
  End Sub
End Class
