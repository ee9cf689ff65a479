' Builds a planar Voronoi diagram from a list of points and outputs one outline curve per cell.
' SolveInstance maps the points into 2D on a plane and nulls duplicate points. It then takes a
' clipping boundary from the optional box through BoxPlaneBoundary, or else from a rectangle
' around the points. It solves the cells and moves their curves back with the output transform
' from MapPointsToPlane. A context-menu toggle sets m_brute_force, which forces the brute-force
' solver; Write and Read store the flag in the document, and changing it recomputes the solution.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Voronoi
Imports System.Drawing

Imports RMA.OpenNURBS

Public Class Component_PlanarVoronoi
  Inherits GH_Component

  Sub New()
    MyBase.New("Voronoi", "Voronoi", "Planar voronoi diagram for a collection of points", "Mesh", "Triangulation")
  End Sub

  Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
    pManager.Register_PointParam("Points", "P", "Points for Voronoi diagram", True)
    pManager.Register_DoubleParam("Radius", "R", "Optional cell radius", False)
    pManager.Register_BoxParam("Box", "B", "Optional containment box for diagram.", False)
    pManager.Register_PlaneParam("Plane", "Pl", "Optional base plane. If no plane is provided, then the best-fit plane will be used.", New OnPlane(OnPlane.World_xy), False)
    ' Radius, Box and Plane are optional, so SolveInstance must cope with GetData failing for any
    ' of them. Radius then keeps its sentinel, BOX stays Nothing, and the plane parameter carries
    ' a World XY default.
    pManager.Param(1).Optional = True
    pManager.Param(2).Optional = True
    pManager.Param(3).Optional = True
  End Sub

  Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
    pManager.Register_CurveParam("Cells", "C", "Cells of the voronoi diagram.")
  End Sub

  ''' <summary>
  ''' When True, the brute-force Voronoi solver is used whatever the point count. The menu toggles
  ''' it and Write/Read keep it with the document.
  ''' </summary>
  Protected m_brute_force As Boolean = False

  Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)

    Dim POINTS As List(Of GH_Point) = New List(Of GH_Point)()
    ' If the point list cannot be read, this solve produces no output.
    If (Not DA.GetDataList(0, POINTS)) Then Return

    ' Null entries are dropped before mapping; a list made only of nulls ends up empty and is
    ' rejected just below.
    If DA.Util_CountNullRefs(POINTS) > 0 Then POINTS = DA.Util_RemoveNullRefs(POINTS)

    If POINTS.Count = 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for voronoi diagram. You need at least one.")
      Return
    End If

    ' MaxValue marks "no radius given". It is compared exactly against MaxValue later to choose
    ' plain cell polylines over radius-based outlines.
    Dim Radius As Double = System.Double.MaxValue
    DA.GetData(1, Radius)
    ' Any radius below document tolerance, including zero or negative values, is raised to the
    ' tolerance. For example, R = 0 with tolerance 0.01 becomes 0.01 and raises a warning.
    If Radius < GH_Component.DocumentTolerance Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Radius too small.")
      Radius = GH_Component.DocumentTolerance
    End If

    '************************************************************
    ' Find the voronoi plane.
    '************************************************************
    Dim VPLANE As OnPlane = Nothing
    DA.GetData(3, VPLANE)

    '************************************************************
    ' Map the points onto the plane.
    '************************************************************
    Dim VD_IN_MAP As OnXform = Nothing
    Dim VD_OUT_MAP As OnXform = Nothing
    Dim NODES As Node2List = Nothing
    ' Besides the 2D NODES, this returns two transforms; only VD_OUT_MAP is used afterwards, to
    ' bring finished curves back into world space.
    If (Not TwoDUtil.MapPointsToPlane(POINTS, VPLANE, VD_IN_MAP, VD_OUT_MAP, NODES)) Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
      Return
    End If

    '************************************************************
    ' Take care of duplicates
    '************************************************************
    Dim C As Integer = NODES.NullifyDuplicates()
    If C > 0 Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, (C & " duplicate points were found. They will be ignored during the solution."))
    End If

    '************************************************************
    ' Now see if the points are enclosed by a box.
    '************************************************************
    Dim BOX As GH_Box = Nothing
    DA.GetData(2, BOX)

    Dim BOUNDARY As Node2List = Nothing
    If Not (BOX Is Nothing) Then
      ' The box boundary comes back in the plane's own (u, v) parameters. It is Nothing when the
      ' box section has fewer than three points, which sends control to the rectangle fallback
      ' below.
      BOUNDARY = BoxPlaneBoundary(BOX, VPLANE)
    End If

    ' The fallback boundary is the nodes' bounding rectangle, built with 2.0 as the first
    ' argument. Its corners are appended in the order (min, min), (max, min), (max, max), (min,
    ' max).
    If BOUNDARY Is Nothing Then

      Dim min_x As Double, max_x As Double, min_y As Double, max_y As Double
      NODES.BoundingBox(2.0, False, min_x, max_x, min_y, max_y)

      BOUNDARY = New Node2List()
      BOUNDARY.Append(New Node2(min_x, min_y))
      BOUNDARY.Append(New Node2(max_x, min_y))
      BOUNDARY.Append(New Node2(max_x, max_y))
      BOUNDARY.Append(New Node2(min_x, max_y))

    End If

    '************************************************************
    ' Now for the solution.
    '************************************************************
    Dim CELLS As List(Of Voronoi.Cell2) = Nothing

    ' Under 20 nodes, or with the override on, the brute-force solver is used. Otherwise a
    ' Delaunay connectivity is built with tolerance 1.0E-3 and the cells are derived from it. For
    ' example, 15 nodes go brute force and 200 nodes go through the connectivity.
    If ((m_brute_force) OrElse (NODES.Count < 20)) Then
      CELLS = Voronoi.Solver.Solve_BruteForce(NODES, BOUNDARY.InternalList)
    Else

      Dim CONN As Delaunay.Connectivity = Delaunay.Solver.Solve_Connectivity(NODES, 1.0E-3, True)

      CELLS = Voronoi.Solver.Solve_Connectivity(NODES, CONN, BOUNDARY.InternalList)
    End If

    If CELLS Is Nothing Then
      AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Voronoi diagram could not be solved")
      Return
    End If

    '************************************************************
    ' Create the curves
    '************************************************************
    Dim CURVES As New List(Of GH_Curve)()
    For i As Integer = 0 To CELLS.Count - 1

      ' Unusable cells add Nothing instead of being skipped, so CURVES stays one-to-one with
      ' CELLS.
      If (CELLS(i) Is Nothing) OrElse (CELLS(i).C.Count < 2) Then
        CURVES.Add(Nothing)
      ElseIf (Radius = System.Double.MaxValue) Then

        ' With no radius given, the cell's corner polyline is output directly.
        Dim POLY As OnPolyline = CELLS(i).CreateOpenNurbsPolyline()
        If POLY Is Nothing Then
          CURVES.Add(Nothing)
        Else

          Dim POLYCRV As OnPolylineCurve = New OnPolylineCurve(POLY)
          CURVES.Add(New GH_Curve(POLYCRV))
        End If

      Else

        ' With a radius given, the cell outline is built by CreatePolyCurveOutline using that
        ' radius; a Nothing result is kept as a Nothing placeholder.
        Dim OFFSET As OnPolyCurve = CELLS(i).CreatePolyCurveOutline(Radius)
        If OFFSET Is Nothing Then
          CURVES.Add(Nothing)
        Else
          CURVES.Add(New GH_Curve(OFFSET))
        End If
      End If

    Next

    '************************************************************
    ' Next, take care of the geometry.
    '************************************************************
    For i As Integer = 0 To CURVES.Count - 1

      ' Placeholders stay Nothing in the output, so only real curves are transformed.
      If (CURVES(i) Is Nothing) Then Continue For

      ' Transform the voronoi back to the original plane.
      CURVES(i).Curve.Transform(VD_OUT_MAP)

    Next

    DA.SetDataList(0, CURVES)
  End Sub

  ''' <summary>
  ''' Creates the default plane boundary for an input bounding box on an input plane.
  ''' </summary>
  Public Shared Function BoxPlaneBoundary(ByVal box As GH_Box, ByVal plane As IOnPlane) As Node2List

    '************************************************************
    ' Find the intersection of the box and the diagram.
    '************************************************************
    Dim EDGES As List(Of OnLine) = New List(Of OnLine)(12)
    ' The twelve box edges are the four around A–D, the four joining A–D to E–H, and the four
    ' around E–H.
    EDGES.Add(New OnLine(box.A, box.B))
    EDGES.Add(New OnLine(box.B, box.C))
    EDGES.Add(New OnLine(box.C, box.D))
    EDGES.Add(New OnLine(box.D, box.A))
    EDGES.Add(New OnLine(box.A, box.E))

    EDGES.Add(New OnLine(box.B, box.F))
    EDGES.Add(New OnLine(box.C, box.G))
    EDGES.Add(New OnLine(box.D, box.H))
    EDGES.Add(New OnLine(box.E, box.F))

    EDGES.Add(New OnLine(box.F, box.G))
    EDGES.Add(New OnLine(box.G, box.H))
    EDGES.Add(New OnLine(box.H, box.E))

    ' Collect the intersection points and solve for their convex hull.
    ' We use the convex hull as a boundary for voronoi.
    Dim T As Double
    Dim PT As On3dPoint
    Dim P1 As Double
    Dim P2 As Double

    Dim CCPOINTS As New Node2List()
    ' A plane cuts a box in a polygon of at most six sides, but this is only an initial capacity.
    ' A plane through a corner adds the same point once for each edge meeting there.
    CCPOINTS.Capacity = 6
    For l As Integer = 0 To EDGES.Count - 1

      ' T is a parameter along the edge line. Requiring 0 ≤ T ≤ 1 keeps only hits that lie on the
      ' edge segment itself.
      If (OnUtil.ON_Intersect(EDGES(l), plane, T)) _
      AndAlso (T >= 0.0 AndAlso T <= 1.0) Then

        PT = EDGES(l).PointAt(T)
        ' P1 and P2 are the hit point's coordinates in the plane's frame, which are the 2D values
        ' used for the boundary.
        plane.ClosestPointTo(PT, P1, P2)
        CCPOINTS.Append(New Node2(P1, P2))
      End If
    Next
    ' A box that misses the plane gives no area; Nothing lets the caller use its rectangle.
    If CCPOINTS.Count < 3 Then Return Nothing

    Dim HULL As List(Of Integer) = New List(Of Integer)()
    ' Compute fills HULL with indices into CCPOINTS, and the boundary copies only those nodes, in
    ' hull order.
    ConvexHull.Solver.Compute(CCPOINTS, HULL)
    Dim BOUNDARY As Node2List = New Node2List()
    For i As Integer = 0 To HULL.Count - 1
      BOUNDARY.Append(CCPOINTS.Node(HULL(i)))
    Next

    Return BOUNDARY
  End Function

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
      ' This fixed Guid identifies the component type in saved documents, so changing it stops
      ' existing files from finding this component.
      Return New Guid("{EE9261AB-75A4-478f-B483-A50B755B07FD}")
    End Get
  End Property

  Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
    Get
      Return My.Resources.Component_Voronoi
    End Get
  End Property

  Protected Overrides Sub Menu_AppendCustomComponentItems(ByVal iMenu As System.Windows.Forms.ToolStripDropDown)
    MyBase.Menu_AppendCustomComponentItems(iMenu)
    ' Adds a checkable "Brute Force" item whose checked state shows the current m_brute_force.
    GH_DocumentObject.Menu_AppendGenericMenuItem(iMenu, "Brute Force", AddressOf BruteForce_Clicked, Nothing, Nothing, True, m_brute_force)
  End Sub

  Private Sub BruteForce_Clicked(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Flipping the flag alone would not update the diagram, so the solution is expired to
    ' recompute with the new solver choice.
    m_brute_force = (Not m_brute_force)
    ExpireSolution(True)
  End Sub

  Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
    writer.SetBoolean("BruteForceOverride", m_brute_force)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
    ' Reset first, so a file saved without the key loads with the default instead of keeping a
    ' previous value.
    m_brute_force = False
    If (reader.ItemExists("BruteForceOverride")) Then
      m_brute_force = reader.GetBoolean("BruteForceOverride")
    End If
    Return MyBase.Read(reader)
  End Function

End Class
