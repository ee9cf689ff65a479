' Builds a faceted dome from points. The points are fitted with a sphere through the shared
' FitSphere routine, and each point is projected onto that sphere to get a tangent plane.
' SolvePattern then cuts one cell per plane by slicing it with every other tangent plane, inside a
' bounding box. The component outputs the facet outlines, one per input point with nulls kept in
' place, and the sphere as a NURBS surface. The box and the facet radius are optional;
' SolveInstance derives defaults when they are missing.
Imports GH = Grasshopper
Imports OpenNURBS = RMA.OpenNURBS
Imports GC = Grasshopper.Kernel


Public Class Component_FacetDome
    Inherits GC.GH_Component

#Region "Component Definition"
    Public Sub New()
        MyBase.New("Facet Dome", "Facet", "Create a facetted dome", "Mesh", "Triangulation")
    End Sub
    Public Overrides ReadOnly Property Exposure As GC.GH_Exposure
        Get
            Return GC.GH_Exposure.primary
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            ' The GUID identifies this component in saved Grasshopper definitions, so it must not
            ' change.
            Return New Guid("{190C0070-8CBF-4347-94C2-D84BBB488D55}")
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24 As System.Drawing.Bitmap
        Get
            Return My.Resources.Component_FacetDome
        End Get
    End Property
#End Region

#Region "Registration"
    Protected Overrides Sub RegisterInputParams(pManager As GH.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Points", "P", "Points on dome that describe the facet centers", True)
        pManager.Register_BoxParam("Box", "B", "Optional bounding box for facet boundary", False)
        pManager.Register_DoubleParam("Radius", "R", "Optional radius for facets", False)
        ' Inputs 1 and 2 may stay unconnected; SolveInstance then builds its own box and leaves
        ' the facet radius negative.
        pManager.Param(1).Optional = True
        pManager.Param(2).Optional = True
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_CurveParam("Pattern", "P", "Complete facet pattern")
        pManager.Register_SurfaceParam("Dome", "D", "dome surface")
        ' Hidden only switches off the viewport preview of the dome; the surface is still output.
        pManager.Param(1).Hidden = True
    End Sub
#End Region

#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As GC.IGH_DataAccess)
        Dim points As New List(Of GH.Kernel.Types.GH_Point)
        If Not DA.GetDataList(0, points) Then Return
        ' Nulls are dropped only for the count check and the sphere fit. The loops below walk the
        ' original points list, so output indices match input indices.
        Dim list_points As List(Of GH.Kernel.Types.GH_Point) = DA.Util_RemoveNullRefs(points)
        If list_points.Count < 4 Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Insufficient points for pattern. You need at least four.")
            Return
        End If


        Dim center As OpenNURBS.On3dPoint = Nothing
        Dim radius As Double = -1
        If Not Component_FitSphere.FitSphere(list_points, center, radius) Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Dome could not be fitted")
            Return
        End If
        ' A radius this close to zero would describe a degenerate sphere, so no dome or pattern is
        ' made.
        If radius < OpenNURBS.OnUtil.On_SQRT_EPSILON Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Dome fit has invalid radius")
            Return
        End If
        Dim sphere As New OpenNURBS.OnSphere(center, radius)
        Dim nurbs As New OpenNURBS.OnNurbsSurface
        ' The dome is output before any facet work, so it is still available when individual
        ' facets come out null.
        sphere.GetNurbForm(nurbs)
        DA.SetData(1, nurbs)


        'Deal with optional bounding box
        Dim box As GH.Kernel.Types.GH_Box = Nothing
        ' The return flag is ignored; when no box is connected, box stays Nothing and the default
        ' below is built.
        DA.GetData(1, box)
        If box Is Nothing Then
            ' The default box is the bounding box of the non-null points with each size doubled
            ' and then raised to at least 10. For example, sizes 3, 4 and 20 become 6, 8 and 40,
            ' and then 10, 10 and 40.
            Dim array As New OpenNURBS.On3dPointArray(points.Count)
            For i As Integer = 0 To points.Count - 1
                If points(i) Is Nothing Then Continue For
                array.Append(points(i).Point)
            Next
            box = New GH.Kernel.Types.GH_Box(array.BoundingBox())
            box.Width *= 2
            box.Height *= 2
            box.Depth *= 2
            If box.Width < 10 Then box.Width = 10
            If box.Depth < 10 Then box.Depth = 10
            If box.Height < 10 Then box.Height = 10
        End If


        'Deal with optional radius
        Dim facet_radius As Double = Double.MinValue
        ' If no radius is supplied, facet_radius stays at Double.MinValue. That value is negative,
        ' so SolvePattern produces sharp polyline facets.
        DA.GetData(2, facet_radius)


        'project points onto dome
        Dim planes As New List(Of OpenNURBS.OnPlane)(points.Count)
        ' One plane is added per input index, with Nothing for null points or failed projections,
        ' so SolvePattern can look up a plane with the same index as its point.
        For i As Integer = 0 To points.Count - 1
            If points(i) Is Nothing Then
                planes.Add(Nothing)
            Else
                Dim u As Double
                Dim v As Double
                ' A failed projection is reported but does not stop the loop; only that point's
                ' facet ends up null.
                If Not nurbs.GetClosestPoint(points(i).Point, u, v) Then
                    AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Facet projection onto dome failed")
                    planes.Add(Nothing)
                Else
                    Dim P As OpenNURBS.On3dPoint = nurbs.PointAt(u, v)
                    Dim N As OpenNURBS.On3dVector = nurbs.NormalAt(u, v)
                    ' The plane sits at the projected point with the surface normal as its axis,
                    ' so it is tangent to the dome there.
                    planes.Add(New OpenNURBS.OnPlane(P, N))
                End If
            End If
        Next


        'Create a new pattern for each plane
        Dim pattern As New List(Of GH.Kernel.Types.GH_Curve)
        ' Every index is visited, including null ones, so the pattern list is as long as the input
        ' list.
        For i As Integer = 0 To points.Count - 1
            Dim patterncurve As OpenNURBS.OnCurve = SolvePattern(planes, i, box, facet_radius)
            If patterncurve Is Nothing Then
                pattern.Add(Nothing)
            Else
                pattern.Add(New GH.Kernel.Types.GH_Curve(patterncurve))
            End If
        Next

        DA.SetDataList(0, pattern)
    End Sub
    ''' <summary>
    ''' Builds the facet for planes(index) in that plane's own 2D frame. It starts from a cell
    ''' bounded by the box and the plane, slices it with its intersection line with every other
    ''' non-null plane, turns the cell into a curve and maps the curve back to world space. It
    ''' returns Nothing when the plane is Nothing.
    ''' </summary>
    Protected Function SolvePattern(ByVal planes As List(Of OpenNURBS.OnPlane), ByVal index As Integer, ByVal box As GH.Kernel.Types.GH_Box, ByVal radius As Double) As OpenNURBS.OnCurve
        'Create a voronoi cell
        Dim this_plane As OpenNURBS.OnPlane = planes(index)
        If this_plane Is Nothing Then Return Nothing
        Dim xform As New OpenNURBS.OnXform
        ' xform re-expresses geometry in this_plane's coordinates, so this_plane becomes world XY
        ' and its projected point becomes the origin.
        xform.ChangeBasis(OpenNURBS.OnPlane.World_xy, planes(index))
        ' The cell is seeded at the origin, which in this frame is the projected facet center.
        Dim voronoi As New GH.Kernel.Geometry.Voronoi.Cell2(New GH.Kernel.Geometry.Node2(0, 0), Component_PlanarVoronoi.BoxPlaneBoundary(box, this_plane).InternalList)


        'Split the cell with all planes
        Dim line As New OpenNURBS.OnLine
        For i As Integer = 0 To planes.Count - 1
            If i <> index Then
                If planes(i) Is Nothing Then Continue For
                Dim that_plane As New OpenNURBS.OnPlane(planes(i))
                that_plane.Transform(xform)
                ' In the local frame, the other tangent plane meets XY in a line, and that line is
                ' the shared edge used to cut the cell. Planes parallel to this one give no
                ' intersection and are skipped.
                If OpenNURBS.OnUtil.ON_Intersect(OpenNURBS.OnPlane.World_xy, that_plane, line) Then
                    Dim l As New GH.Kernel.Geometry.Line2(line.from.x, line.from.y, line.to.x, line.to.y)
                    voronoi.Slice(l)
                End If
            End If
        Next


        'Create curve
        Dim curve As OpenNURBS.OnCurve = Nothing
        ' A negative radius, including the Double.MinValue default, or Double.MaxValue gives a
        ' sharp polyline. Any other value is passed to CreatePolyCurveOutline.
        If radius < 0 OrElse radius = Double.MaxValue Then
            curve = New OpenNURBS.OnPolylineCurve(voronoi.CreateOpenNurbsPolyline())
        Else
            curve = voronoi.CreatePolyCurveOutline(radius)
        End If


        'Transform to final location
        Dim changebasis As New OpenNURBS.OnXform
        ' This is the reverse of xform, so it moves the curve from the local frame back onto the
        ' dome's tangent plane.
        changebasis.ChangeBasis(this_plane, OpenNURBS.OnPlane.World_xy)
        curve.Transform(changebasis)
        Return curve
    End Function
#End Region

End Class
