' Builds nested Voronoi diagrams. The first generation's points are solved inside their own padded
' bounding rectangle. Each later generation's points are split among the previous generation's
' cells, and a local diagram is solved inside each cell. Each generation's cells go to output p −
' 1 through AddCells and then become the boundaries for the next generation. Input 0 is the plane
' and inputs 1 onward are variable point lists. ParametersModified renumbers these inputs and
' keeps one curve output per generation.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports System.Drawing

Imports RMA.OpenNURBS

Public Class Component_RecursivePlanarVoronoi
  Inherits GH_Component
  Implements IGH_VarParamComponent

  Sub New()
    MyBase.New("Voronoi Groups", "VorGroup", "Compute a custom set of nested voronoi diagrams.", "Mesh", "Triangulation")
  End Sub

  '********************************************************************************
  ' Exposure
  '********************************************************************************
  Public Overrides ReadOnly Property Exposure() As GH_Exposure
    Get
      Return GH_Exposure.primary
    End Get
  End Property

  '********************************************************************************
  ' Id.
  '********************************************************************************
  Public Overrides ReadOnly Property ComponentGuid() As System.Guid
    Get
      Return New Guid("{AB454A50-DEBF-46d1-9BD1-82648416A802}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Component_VoronoiRecursive
    End Get
  End Property

  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
    ' Input 0 is the plane and input i holds generation i; output i − 1 receives generation i's
    ' diagram.
    pManager.Register_PlaneParam("Plane", "P", "Plane for diagram", New OnPlane(OnPlane.World_xy), False)
    pManager.Register_PointParam("Generation 1", "G1", "Points in generation 1", True)
    pManager.Register_PointParam("Generation 2", "G2", "Points in generation 2", True)
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    pManager.Register_CurveParam("Diagram 1", "D1", "Voronoi diagram for generation 1 points")
    pManager.Register_CurveParam("Diagram 2", "D2", "Voronoi diagram for generation 2 points")
  End Sub

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    ' GOAL:
    '  Given the input points, I want to create a voronoi diagram
    '  within each voronoi cell.
    '
    '  I want to provide n layers of points....
    ' 

    '**********************************************************************************
    ' Collect the plane parameter and points collected.
    '**********************************************************************************
    Dim VPLANE As OnPlane = Nothing
    ' Here the plane is required: without it nothing is computed.
    If (Not DA.GetData(0, VPLANE)) Then Return

    Dim POINTS As List(Of GH_Point) = New List(Of GH_Point)()
    ' Generation 1 is read here only to size the first boundary; the loop below reads it again as
    ' its first generation.
    If (Not DA.GetDataList(1, POINTS)) Then Return

    If DA.Util_CountNullRefs(POINTS) > 0 Then POINTS = DA.Util_RemoveNullRefs(POINTS)

    If POINTS.Count = 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for Voronoi solution, you need at least 1")
      Return
    End If

    '************************************************************
    ' Map the points onto the plane.
    '************************************************************
    Dim NODES As Node2List = Nothing
    Dim VD_IN_MAP As OnXform = Nothing
    Dim VD_OUT_MAP As OnXform = Nothing
    If (Not TwoDUtil.MapPointsToPlane(POINTS, VPLANE, VD_IN_MAP, VD_OUT_MAP, NODES)) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
      Return
    End If

    '************************************************************
    ' For the first layer, make the bounding box the boundary of
    ' the voronoi.
    '************************************************************
    Dim min_x As Double, max_x As Double, min_y As Double, max_y As Double
    ' The starting region is the bounding rectangle of the generation 1 nodes, built with 2.0 as
    ' the first argument.
    If (Not NODES.BoundingBox(2.0, False, min_x, max_x, min_y, max_y)) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Boundingbox could not be solved")
      Return
    End If

    Dim BOUNDARY As Node2List = New Node2List()
    BOUNDARY.Append(New Node2(min_x, min_y))
    BOUNDARY.Append(New Node2(max_x, min_y))
    BOUNDARY.Append(New Node2(max_x, max_y))
    BOUNDARY.Append(New Node2(min_x, max_y))

    '************************************************************
    ' Collect the region.
    '************************************************************
    Dim BOUNDARIES As New List(Of Node2List)()
    ' BOUNDARIES holds the regions the current generation is solved in. It starts as that single
    ' rectangle and is replaced after each generation.
    BOUNDARIES.Add(BOUNDARY)

    '************************************************************
    ' Now solve for each generation of points...
    '************************************************************
    For p As Integer = 1 To Params.Input.Count - 1

      ' SOLUTION collects the cells of every region for this generation, in region order.
      Dim SOLUTION As New List(Of Cell2)()

      '------------------------------------------------------------
      ' Collect the input points.
      '------------------------------------------------------------
      POINTS.Clear()
      ' A generation that cannot be read is skipped without touching BOUNDARIES, so the next
      ' generation nests in the last solved one.
      If (Not DA.GetDataList(p, POINTS)) Then Continue For
      POINTS = DA.Util_RemoveNullRefs(POINTS)

      '------------------------------------------------------------
      ' If there are not points in the next layer..., then just give
      ' up. This is the last layer.
      '------------------------------------------------------------
      If POINTS.Count = 0 Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for voronoi diagram.")
        Return
      End If

      '------------------------------------------------------------
      ' Move the points onto the voronoi plane
      '------------------------------------------------------------
      NODES = Nothing
      ' Each generation is mapped again, which replaces VD_OUT_MAP with that generation's
      ' transform before AddCells uses it.
      If Not TwoDUtil.MapPointsToPlane(POINTS, VPLANE, VD_IN_MAP, VD_OUT_MAP, NODES) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
        Return
      End If

      If (NODES Is Nothing _
       OrElse NODES.Count = 0) Then
        AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for Voronoi diagram")
        Return
      End If

      '------------------------------------------------------------
      ' Then within each voronoi cell of the current generation
      ' solve a local diagram.
      '------------------------------------------------------------
      For j As Integer = 0 To BOUNDARIES.Count - 1

        '************************************************************
        ' Find the nodes that are inside this particular region.
        '************************************************************
        Dim REGION As Region2 = New Region2(BOUNDARIES(j))
        Dim NODES_SUBSET As New Node2List()
        ' Each node goes to the first region that contains it and is then set to Nothing. A point
        ' on a shared cell edge is therefore used only once, and points outside every region are
        ' dropped.
        For t As Integer = 0 To NODES.Count - 1

          If (NODES.Node(t) Is Nothing) Then Continue For
          If (REGION.Contains(NODES.Node(t))) Then
            NODES_SUBSET.Append(NODES.Node(t))
            NODES.Node(t) = Nothing
          End If
        Next

        '************************************************************
        ' Now for the solution.
        '************************************************************
        Dim CELLS As List(Of Voronoi.Cell2) = Nothing
        ' This uses the same 20-node threshold as the single diagram, but a tolerance of 0.1 ×
        ' document tolerance (for example, 0.01 becomes 0.001).
        If (NODES_SUBSET.Count < 20) Then
          CELLS = Voronoi.Solver.Solve_BruteForce(NODES_SUBSET, BOUNDARIES(j))
        Else
          Dim CONN As Delaunay.Connectivity
          CONN = Delaunay.Solver.Solve_Connectivity(NODES_SUBSET, 0.1 * GH_Component.DocumentTolerance(), True)
          CELLS = Voronoi.Solver.Solve_Connectivity(NODES_SUBSET, CONN, BOUNDARIES(j))
        End If

        ' A failed region only warns; the cells of the other regions are still collected.
        If CELLS Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Local diagram could not be solved")
        Else
          SOLUTION.AddRange(CELLS)
          CELLS = Nothing
        End If

      Next

      '************************************************************
      ' Add the cells.
      '************************************************************
      AddCells(DA, SOLUTION, VD_OUT_MAP, p - 1)

      '************************************************************
      ' Add the cells as boundaries.
      '************************************************************
      BOUNDARIES.Clear()
      For Each C As Cell2 In SOLUTION

        If (C Is Nothing) Then Continue For
        BOUNDARIES.Add(New Node2List(C.C))
      Next
    Next

  End Sub

  ''' <summary>
  ''' Turns each cell into a polyline moved by map and writes the list to the given output. Nothing
  ''' placeholders keep curve positions aligned with the cells.
  ''' </summary>
  Private Sub AddCells(ByVal DA As IGH_DataAccess, ByVal cells As List(Of Cell2), ByVal map As OnXform, ByVal out_param_index As Integer)

    Dim GEOM As List(Of GH_Curve) = New List(Of GH_Curve)()
    For i As Integer = 0 To cells.Count - 1

      If (cells(i) Is Nothing) Then
        GEOM.Add(Nothing)
        Continue For
      End If

      Dim POLYL As OnPolyline = cells(i).CreateOpenNurbsPolyline()
      If POLYL Is Nothing Then
        GEOM.Add(Nothing)
        Continue For
      End If

      ' The polyline is transformed before it is wrapped as a curve, while the world-space map is
      ' still at hand.
      POLYL.Transform(map)
      Dim POLY As OnPolylineCurve = New OnPolylineCurve(POLYL)
      GEOM.Add(New GH_Curve(POLY))
    Next
    DA.SetDataList(out_param_index, GEOM)

  End Sub

  '********************************************************************************
  ' Implementation of IGH_VarParamComponent
  '********************************************************************************
  Public ReadOnly Property IsInputVariable() As Boolean Implements IGH_VarParamComponent.IsInputVariable
    Get
      ' Only inputs can be added or removed by the user; outputs are kept in step inside
      ' ParametersModified.
      Return True
    End Get
  End Property

  Public ReadOnly Property IsOutputVariable() As Boolean Implements IGH_VarParamComponent.IsOutputVariable
    Get
      Return False
    End Get
  End Property

  Public Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean Implements IGH_VarParamComponent.IsVariableParam
    If (e.Side <> GH_VarParamSide.Input) Then Return False
    ' Only inputs at index 3 and above are variable, so the plane and the first two generations
    ' cannot be removed.
    Return (e.Index > 2)
  End Function

  Public Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param Implements IGH_VarParamComponent.ConstructVariable
    Dim PNT_PARAM As Param_Point = New Param_Point()
    ' New inputs are named from their index, for example index 3 becomes "Generation 3" / "G3";
    ' ParametersModified renames them again anyway.
    PNT_PARAM.Name = ("Generation " & e.Index)
    PNT_PARAM.NickName = "G" & e.Index.ToString()
    PNT_PARAM.Description = "Points in generation " & e.Index
    PNT_PARAM.Optional = True
    PNT_PARAM.Access = GH_ParamAccess.list
    Return PNT_PARAM
  End Function

  Public Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager) Implements IGH_VarParamComponent.ManagerConstructed
    manager.NameConstructor = New GH_IncrementalParamNameConstructor("G{0}", 0)
  End Sub

  Public Sub ParametersModified(ByVal side As GH_VarParamSide) Implements IGH_VarParamComponent.ParametersModified

    '********************************************************************************
    ' Add a parameter for each input... then name all the points.
    '********************************************************************************
    For i As Integer = 1 To Params.Input.Count - 1
      Params.Input(i).Name = "Generation " & i
      Params.Input(i).NickName = "G" & i
      Params.Input(i).Description = "Point in generation " & i
      Params.Input(i).Access = GH_ParamAccess.list
      Params.Input(i).Optional = True

      Dim OutputIndex As Integer = i - 1
      ' Adds any missing output. With generations G1–G4 and only D1–D2 present, i = 3 adds D3 and
      ' i = 4 adds D4.
      If (OutputIndex >= Params.Output.Count) Then
        Dim CURV_PARAM As New Param_Curve()
        CURV_PARAM.Name = "Diagram " & i
        CURV_PARAM.NickName = "D" & i
        CURV_PARAM.Description = "Voronoi diagram for generation " & i & " points"
        Params.RegisterOutputParam(CURV_PARAM)
      End If
    Next

    '********************************************************************************
    ' Delete the other parameters
    '********************************************************************************
    For i As Integer = Params.Output.Count - 1 To Params.Input.Count - 1 Step -1
      Params.UnregisterOutputParameter(Params.Output(i))
    Next
  End Sub
End Class
