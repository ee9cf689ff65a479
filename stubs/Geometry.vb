' Stand-in for the node editor's 2D/3D geometry library (Grasshopper.Kernel.Geometry), which cannot be
' had here: nodes, node lists, quad and oc trees with proximity search, Delaunay triangulation and
' convex hull (handed on to NetTopologySuite), and Voronoi cells. All work on the caller's nodes.
Imports RMA.OpenNURBS
Imports Coordinate = NetTopologySuite.Geometries.Coordinate

Namespace Grasshopper.Kernel.Geometry

  Public Class Node2
    Public x As Double, y As Double, tag As Integer

    Public Sub New(ByVal x As Double, ByVal y As Double)
      Me.x = x
      Me.y = y
    End Sub
  End Class

  Public Class Node3
    Public x As Double, y As Double, z As Double, tag As Integer

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
      Me.x = x
      Me.y = y
      Me.z = z
    End Sub
  End Class

  Public Class Node2List
    Implements IEnumerable(Of Node2)

    Private ReadOnly m_nodes As New List(Of Node2)

    Public Sub New()
    End Sub

    Public Sub New(ByVal nodes As IEnumerable(Of Node2))
      m_nodes.AddRange(nodes)
    End Sub

    Public Sub Append(ByVal node As Node2)
      m_nodes.Add(node)
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return m_nodes.Count
      End Get
    End Property

    Public Property Capacity As Integer
      Get
        Return m_nodes.Capacity
      End Get
      Set(ByVal value As Integer)
        If value >= m_nodes.Count Then m_nodes.Capacity = value
      End Set
    End Property

    ''' <summary>The node at index; it may be Nothing.</summary>
    Public Property Node(ByVal index As Integer) As Node2
      Get
        Return m_nodes(index)
      End Get
      Set(ByVal value As Node2)
        m_nodes(index) = value
      End Set
    End Property

    Public ReadOnly Property InternalList As List(Of Node2)
      Get
        Return m_nodes
      End Get
    End Property

    Public Function GetEnumerator() As IEnumerator(Of Node2) Implements IEnumerable(Of Node2).GetEnumerator
      Return m_nodes.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

    ''' <summary>Sets each later copy of a position to Nothing; returns how many were.</summary>
    Public Function NullifyDuplicates() As Integer
      Dim seen As New HashSet(Of Tuple(Of Double, Double))
      Dim count As Integer = 0
      For i As Integer = 0 To m_nodes.Count - 1
        If m_nodes(i) Is Nothing Then Continue For
        If Not seen.Add(Tuple.Create(m_nodes(i).x, m_nodes(i).y)) Then
          m_nodes(i) = Nothing
          count += 1
        End If
      Next
      Return count
    End Function

    ''' <summary>The nodes' bounds grown about their centre to factor times their size (a side of no
    ''' length grows to factor); square makes both sides the longer one. False with no node.</summary>
    Public Function BoundingBox(ByVal factor As Double, ByVal square As Boolean, ByRef x0 As Double, ByRef x1 As Double, ByRef y0 As Double, ByRef y1 As Double) As Boolean
      Dim box As Double()() = TreeLeaf.Bounds(m_nodes.Select(Function(n) If(n Is Nothing, Nothing, {n.x, n.y})).ToList(), 0, square)
      If box Is Nothing Then Return False
      Dim grown As Double()() = {New Double(1) {}, New Double(1) {}}
      For a As Integer = 0 To 1
        Dim size As Double = box(1)(a) - box(0)(a)
        size = If(size = 0, factor, size * factor)
        Dim mid As Double = (box(0)(a) + box(1)(a)) / 2
        grown(0)(a) = mid - size / 2
        grown(1)(a) = mid + size / 2
      Next
      x0 = grown(0)(0) : x1 = grown(1)(0)
      y0 = grown(0)(1) : y1 = grown(1)(1)
      Return True
    End Function

    ''' <summary>A quadtree over the nodes' bounds, grown by inflate on each side; Nothing when there
    ''' is no node or group is below 1.</summary>
    Public Function CreateTree(ByVal inflate As Double, ByVal square As Boolean, ByVal group As Integer) As Node2Tree
      Dim root As TreeLeaf = TreeLeaf.Create(m_nodes.Select(Function(n) If(n Is Nothing, Nothing, {n.x, n.y})).ToList(), inflate, square, group)
      Return If(root Is Nothing, Nothing, New Node2Tree(root))
    End Function
  End Class

  Public Class Node3List
    Private ReadOnly m_nodes As New List(Of Node3)

    Public Sub Append(ByVal node As Node3)
      m_nodes.Add(node)
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return m_nodes.Count
      End Get
    End Property

    Public ReadOnly Property Node(ByVal index As Integer) As Node3
      Get
        Return m_nodes(index)
      End Get
    End Property

    ''' <summary>An octree over the nodes' bounds, grown by inflate on each side; Nothing when there
    ''' is no node or group is below 1.</summary>
    Public Function CreateTree(ByVal inflate As Double, ByVal square As Boolean, ByVal group As Integer) As Node3Tree
      Dim root As TreeLeaf = TreeLeaf.Create(m_nodes.Select(Function(n) If(n Is Nothing, Nothing, {n.x, n.y, n.z})).ToList(), inflate, square, group)
      Return If(root Is Nothing, Nothing, New Node3Tree(root))
    End Function
  End Class

  Public Enum VorLeafRecursionResult
    [Resume]
    Abort
  End Enum

  ''' <summary>One cell of a quad or oc tree, in any number of dimensions. A cell splits into 2^d
  ''' equal children while it holds more than group nodes and they do not all coincide.</summary>
  Friend Class TreeLeaf
    Public ReadOnly Min As Double(), Max As Double()
    Public ReadOnly Nodes As List(Of Integer)
    Public ReadOnly Children As List(Of TreeLeaf)
    Public ReadOnly Points As List(Of Double())

    ''' <summary>Bounds of the non-null points, grown by inflate, equal-sided when square.</summary>
    Public Shared Function Bounds(ByVal points As List(Of Double()), ByVal inflate As Double, ByVal square As Boolean) As Double()()
      Dim live As List(Of Double()) = points.Where(Function(p) p IsNot Nothing).ToList()
      If live.Count = 0 Then Return Nothing
      Dim d As Integer = live(0).Length
      Dim lo As Double() = Enumerable.Range(0, d).Select(Function(a) live.Min(Function(p) p(a)) - inflate).ToArray()
      Dim hi As Double() = Enumerable.Range(0, d).Select(Function(a) live.Max(Function(p) p(a)) + inflate).ToArray()
      If square Then
        Dim side As Double = Enumerable.Range(0, d).Max(Function(a) hi(a) - lo(a))
        For a As Integer = 0 To d - 1
          Dim mid As Double = (lo(a) + hi(a)) / 2
          lo(a) = mid - side / 2
          hi(a) = mid + side / 2
        Next
      End If
      Return {lo, hi}
    End Function

    Public Shared Function Create(ByVal points As List(Of Double()), ByVal inflate As Double, ByVal square As Boolean, ByVal group As Integer) As TreeLeaf
      Dim box As Double()() = Bounds(points, inflate, square)
      If box Is Nothing OrElse group < 1 Then Return Nothing
      Dim all As List(Of Integer) = Enumerable.Range(0, points.Count).Where(Function(i) points(i) IsNot Nothing).ToList()
      Return New TreeLeaf(points, box(0), box(1), all, group)
    End Function

    Private Sub New(ByVal points As List(Of Double()), ByVal min As Double(), ByVal max As Double(), ByVal nodes As List(Of Integer), ByVal group As Integer)
      Me.Points = points
      Me.Min = min
      Me.Max = max
      If nodes.Count > 0 Then Me.Nodes = nodes
      If nodes.Count <= group OrElse nodes.All(Function(i) points(i).SequenceEqual(points(nodes(0)))) Then Return
      Dim d As Integer = min.Length
      Dim mid As Double() = Enumerable.Range(0, d).Select(Function(a) (min(a) + max(a)) / 2).ToArray()
      Children = New List(Of TreeLeaf)
      For k As Integer = 0 To (1 << d) - 1
        Dim corner As Integer = k
        Dim upper As Func(Of Integer, Boolean) = Function(a) ((corner >> a) And 1) = 1
        Dim cmin As Double() = Enumerable.Range(0, d).Select(Function(a) If(upper(a), mid(a), min(a))).ToArray()
        Dim cmax As Double() = Enumerable.Range(0, d).Select(Function(a) If(upper(a), max(a), mid(a))).ToArray()
        Dim inside As List(Of Integer) = nodes.Where(Function(i) Enumerable.Range(0, d).All(Function(a) (points(i)(a) >= mid(a)) = upper(a))).ToList()
        Children.Add(New TreeLeaf(points, cmin, cmax, inside, group))
      Next
    End Sub

    ''' <summary>The leaves under this cell, depth first.</summary>
    Public Function Leaves() As IEnumerable(Of TreeLeaf)
      If Children Is Nothing Then Return {Me}
      Return Children.SelectMany(Function(c) c.Leaves())
    End Function

    Public Sub PerformAction(ByVal action As Func(Of TreeLeaf, VorLeafRecursionResult), ByVal filled_only As Boolean)
      For Each leaf As TreeLeaf In Leaves()
        If filled_only AndAlso leaf.Nodes Is Nothing Then Continue For
        If action(leaf) = VorLeafRecursionResult.Abort Then Return
      Next
    End Sub

    Private Shared Function Distance(ByVal p As Double(), ByVal q As Double()) As Double
      Return Math.Sqrt(Enumerable.Range(0, p.Length).Sum(Function(a) (p(a) - q(a)) ^ 2))
    End Function

    Private Function DistanceToBox(ByVal q As Double()) As Double
      Return Distance(q, Enumerable.Range(0, q.Length).Select(Function(a) Math.Max(Min(a), Math.Min(Max(a), q(a)))).ToArray())
    End Function

    ''' <summary>Up to count node indices nearest to q, other than own, at a distance from min_r to
    ''' max_r, nearest first.</summary>
    Public Function Nearest(ByVal q As Double(), ByVal own As Integer, ByVal count As Integer, ByVal min_r As Double, ByVal max_r As Double) As List(Of Integer)
      Dim found As New List(Of KeyValuePair(Of Double, Integer))
      If count >= 1 Then Search(q, own, count, min_r, max_r, found)
      Return found.Select(Function(f) f.Value).ToList()
    End Function

    Private Sub Search(ByVal q As Double(), ByVal own As Integer, ByVal count As Integer, ByVal min_r As Double, ByVal max_r As Double, ByVal found As List(Of KeyValuePair(Of Double, Integer)))
      Dim reach As Double = DistanceToBox(q)
      If reach > max_r OrElse (found.Count >= count AndAlso reach > found(found.Count - 1).Key) Then Return
      If Children IsNot Nothing Then
        For Each child As TreeLeaf In Children
          child.Search(q, own, count, min_r, max_r, found)
        Next
        Return
      End If
      If Nodes Is Nothing Then Return
      For Each i As Integer In Nodes
        Dim d As Double = Distance(q, Points(i))
        If i = own OrElse d < min_r OrElse d > max_r Then Continue For
        Dim at As Integer = found.FindIndex(Function(f) f.Key > d OrElse (f.Key = d AndAlso f.Value > i))
        found.Insert(If(at < 0, found.Count, at), New KeyValuePair(Of Double, Integer)(d, i))
        If found.Count > count Then found.RemoveAt(count)
      Next
    End Sub
  End Class

  Public Class Node2Leaf
    Public ReadOnly x_min As Double, x_max As Double, x_mid As Double
    Public ReadOnly y_min As Double, y_max As Double, y_mid As Double
    ''' <summary>Indices into the node list; Nothing for an empty leaf.</summary>
    Public ReadOnly Nodes As List(Of Integer)

    Friend Sub New(ByVal leaf As TreeLeaf)
      x_min = leaf.Min(0) : x_max = leaf.Max(0) : x_mid = (x_min + x_max) / 2
      y_min = leaf.Min(1) : y_max = leaf.Max(1) : y_mid = (y_min + y_max) / 2
      Nodes = leaf.Nodes
    End Sub

    Public Interface ILeafAction
      Function LeafAction(ByVal Leaf As Node2Leaf) As VorLeafRecursionResult
    End Interface
  End Class

  Public Class Node3Leaf
    Public ReadOnly x_min As Double, x_max As Double, x_mid As Double
    Public ReadOnly y_min As Double, y_max As Double, y_mid As Double
    Public ReadOnly z_min As Double, z_max As Double, z_mid As Double
    ''' <summary>Indices into the node list; Nothing for an empty leaf.</summary>
    Public ReadOnly Nodes As List(Of Integer)

    Friend Sub New(ByVal leaf As TreeLeaf)
      x_min = leaf.Min(0) : x_max = leaf.Max(0) : x_mid = (x_min + x_max) / 2
      y_min = leaf.Min(1) : y_max = leaf.Max(1) : y_mid = (y_min + y_max) / 2
      z_min = leaf.Min(2) : z_max = leaf.Max(2) : z_mid = (z_min + z_max) / 2
      Nodes = leaf.Nodes
    End Sub

    Public Interface ILeafAction
      Function LeafAction(ByVal Leaf As Node3Leaf) As VorLeafRecursionResult
    End Interface
  End Class

  ''' <summary>A query for the nodes nearest to one node: at most MaxCount, never its own index, at a
  ''' distance from MinRadius to MaxRadius, nearest first.</summary>
  Public MustInherit Class NodeProximity
    Friend ReadOnly Position As Double(), Index As Integer, MaxCount As Integer, MinRadius As Double, MaxRadius As Double
    Public IndexList As New List(Of Integer)
    Public CurrentCount As Integer

    Friend Sub New(ByVal position As Double(), ByVal index As Integer, ByVal count As Integer, ByVal min_radius As Double, ByVal max_radius As Double)
      Me.Position = position
      Me.Index = index
      MaxCount = count
      MinRadius = min_radius
      MaxRadius = max_radius
    End Sub

    Friend Function Solve(ByVal root As TreeLeaf) As Boolean
      IndexList = root.Nearest(Position, Index, MaxCount, MinRadius, MaxRadius)
      CurrentCount = IndexList.Count
      Return True
    End Function
  End Class

  Public Class Node2Proximity
    Inherits NodeProximity

    Public Sub New(ByVal node As Node2, ByVal index As Integer, ByVal count As Integer, ByVal min_radius As Double, ByVal max_radius As Double)
      MyBase.New({node.x, node.y}, index, count, min_radius, max_radius)
    End Sub
  End Class

  Public Class Node3Proximity
    Inherits NodeProximity

    Public Sub New(ByVal node As Node3, ByVal index As Integer, ByVal count As Integer, ByVal min_radius As Double, ByVal max_radius As Double)
      MyBase.New({node.x, node.y, node.z}, index, count, min_radius, max_radius)
    End Sub
  End Class

  ''' <summary>A quad or oc tree over a node list.</summary>
  Public MustInherit Class NodeTree
    Friend ReadOnly Root As TreeLeaf

    Friend Sub New(ByVal root As TreeLeaf)
      Me.Root = root
    End Sub

    Public Function SolveProximity(ByVal proximity As NodeProximity) As Boolean
      Return proximity.Solve(Root)
    End Function
  End Class

  Public Class Node2Tree
    Inherits NodeTree

    Friend Sub New(ByVal root As TreeLeaf)
      MyBase.New(root)
    End Sub

    Public Sub PerformAction(ByVal action As Node2Leaf.ILeafAction, ByVal filled_only As Boolean)
      Root.PerformAction(Function(leaf) action.LeafAction(New Node2Leaf(leaf)), filled_only)
    End Sub
  End Class

  Public Class Node3Tree
    Inherits NodeTree

    Friend Sub New(ByVal root As TreeLeaf)
      MyBase.New(root)
    End Sub

    Public Sub PerformAction(ByVal action As Node3Leaf.ILeafAction, ByVal filled_only As Boolean)
      Root.PerformAction(Function(leaf) action.LeafAction(New Node3Leaf(leaf)), filled_only)
    End Sub
  End Class

  ''' <summary>The line through two points.</summary>
  Public Class Line2
    Friend ReadOnly x0 As Double, y0 As Double, x1 As Double, y1 As Double

    Public Sub New(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double)
      Me.x0 = x0 : Me.y0 = y0 : Me.x1 = x1 : Me.y1 = y1
    End Sub

    ''' <summary>The distance from the line, positive on its left and negative on its right; zero
    ''' within 1E-9 of it.</summary>
    Friend Function Side(ByVal x As Double, ByVal y As Double) As Double
      Dim d As Double = ((x1 - x0) * (y - y0) - (y1 - y0) * (x - x0)) / Math.Sqrt((x1 - x0) ^ 2 + (y1 - y0) ^ 2)
      Return If(Math.Abs(d) < 0.000000001, 0, d)
    End Function
  End Class

  ''' <summary>A polygon region.</summary>
  Public Class Region2
    Private ReadOnly m_corners As List(Of Node2)

    Public Sub New(ByVal boundary As Node2List)
      m_corners = boundary.Where(Function(n) n IsNot Nothing).ToList()
    End Sub

    ''' <summary>True inside the polygon or on its edge.</summary>
    Public Function Contains(ByVal node As Node2) As Boolean
      Dim inside As Boolean = False
      For i As Integer = 0 To m_corners.Count - 1
        Dim a As Node2 = m_corners(i), b As Node2 = m_corners((i + 1) Mod m_corners.Count)
        Dim along As Double = (node.x - a.x) * (b.x - a.x) + (node.y - a.y) * (b.y - a.y)
        If New Line2(a.x, a.y, b.x, b.y).Side(node.x, node.y) = 0 AndAlso along >= 0 AndAlso along <= (b.x - a.x) ^ 2 + (b.y - a.y) ^ 2 Then Return True
        If (a.y > node.y) <> (b.y > node.y) AndAlso node.x < a.x + (node.y - a.y) * (b.x - a.x) / (b.y - a.y) Then inside = Not inside
      Next
      Return inside
    End Function
  End Class

  ''' <summary>Maps the distinct positions of the non-null nodes to their first index.</summary>
  Friend Module NodeIndex
    Public Function Create(ByVal nodes As Node2List) As Dictionary(Of Coordinate, Integer)
      Dim index As New Dictionary(Of Coordinate, Integer)
      For i As Integer = 0 To nodes.Count - 1
        Dim n As Node2 = nodes.Node(i)
        If n Is Nothing Then Continue For
        Dim c As New Coordinate(n.x, n.y)
        If Not index.ContainsKey(c) Then index.Add(c, i)
      Next
      Return index
    End Function
  End Module

End Namespace

Namespace Grasshopper.Kernel.Geometry.Delaunay

  ''' <summary>A triangle of node indices, counter-clockwise.</summary>
  Public Class Face
    Public A As Integer, B As Integer, C As Integer
  End Class

  ''' <summary>One list of neighbour indices per node; an edge is listed at both ends.</summary>
  Public Class Connectivity
    Private ReadOnly m_links As List(Of List(Of Integer))

    Friend Sub New(ByVal count As Integer)
      m_links = Enumerable.Range(0, count).Select(Function(i) New List(Of Integer)).ToList()
    End Sub

    Friend Sub Link(ByVal a As Integer, ByVal b As Integer)
      If a = b OrElse m_links(a).Contains(b) Then Return
      m_links(a).Add(b)
      m_links(b).Add(a)
    End Sub

    Public ReadOnly Property Count As Integer
      Get
        Return m_links.Count
      End Get
    End Property

    Public Function GetConnections(ByVal index As Integer) As List(Of Integer)
      Return m_links(index)
    End Function
  End Class

  ''' <summary>Delaunay triangulation of the non-null nodes, handed on to NetTopologySuite.</summary>
  Public Class Solver
    Private Shared Function Subdivision(ByVal index As Dictionary(Of Coordinate, Integer), ByVal tolerance As Double) As NetTopologySuite.Triangulate.QuadEdge.QuadEdgeSubdivision
      If index.Count < 2 Then Return Nothing
      Dim builder As New NetTopologySuite.Triangulate.DelaunayTriangulationBuilder()
      builder.SetSites(index.Keys.ToList())
      builder.Tolerance = tolerance
      Return builder.GetSubdivision()
    End Function

    Public Shared Function Solve_Faces(ByVal nodes As Node2List, ByVal tolerance As Double) As List(Of Face)
      Dim index As Dictionary(Of Coordinate, Integer) = NodeIndex.Create(nodes)
      Dim faces As New List(Of Face)
      Dim subdivision = Solver.Subdivision(index, tolerance)
      If subdivision Is Nothing Then Return faces
      For Each t As Coordinate() In subdivision.GetTriangleCoordinates(False)
        Dim f As New Face With {.A = index(t(0)), .B = index(t(1)), .C = index(t(2))}
        If (t(1).X - t(0).X) * (t(2).Y - t(0).Y) - (t(1).Y - t(0).Y) * (t(2).X - t(0).X) < 0 Then
          f.B = index(t(2))
          f.C = index(t(1))
        End If
        faces.Add(f)
      Next
      Return faces
    End Function

    ''' <summary>The Delaunay edges of the nodes; null nodes get no connections. Every edge is listed
    ''' whatever include_hull says.</summary>
    Public Shared Function Solve_Connectivity(ByVal nodes As Node2List, ByVal tolerance As Double, ByVal include_hull As Boolean) As Connectivity
      Dim index As Dictionary(Of Coordinate, Integer) = NodeIndex.Create(nodes)
      Dim result As New Connectivity(nodes.Count)
      Dim subdivision = Solver.Subdivision(index, tolerance)
      If subdivision Is Nothing Then Return result
      For Each e In subdivision.GetPrimaryEdges(False)
        result.Link(index(e.Orig.Coordinate), index(e.Dest.Coordinate))
      Next
      For i As Integer = 0 To result.Count - 1
        result.GetConnections(i).Sort()
      Next
      Return result
    End Function
  End Class

End Namespace

Namespace Grasshopper.Kernel.Geometry.ConvexHull

  Public Class Solver
    ''' <summary>Fills indices with the hull's node indices, counter-clockwise (two for nodes on one
    ''' line); False with no node. Handed on to NetTopologySuite.</summary>
    Public Shared Function Compute(ByVal nodes As Node2List, ByVal indices As List(Of Integer)) As Boolean
      Dim index As Dictionary(Of Coordinate, Integer) = NodeIndex.Create(nodes)
      If index.Count = 0 Then Return False
      Dim hull = New NetTopologySuite.Algorithm.ConvexHull(index.Keys.ToArray(), NetTopologySuite.Geometries.GeometryFactory.Default).GetConvexHull()
      Dim ring As List(Of Coordinate) = hull.Coordinates.ToList()
      If TypeOf hull Is NetTopologySuite.Geometries.Polygon Then
        If Not NetTopologySuite.Algorithm.Orientation.IsCCW(ring.ToArray()) Then ring.Reverse()
        ring.RemoveAt(ring.Count - 1)
      End If
      indices.Clear()
      indices.AddRange(ring.Select(Function(c) index(c)))
      Return True
    End Function
  End Class

End Namespace

Namespace Grasshopper.Kernel.Geometry.Voronoi

  ''' <summary>The Voronoi cell of one node: a polygon of corners around it.</summary>
  Public Class Cell2
    Private ReadOnly m_node As Node2
    Public C As List(Of Node2)

    Public Sub New(ByVal node As Node2, ByVal corners As List(Of Node2))
      m_node = node
      C = New List(Of Node2)(corners)
    End Sub

    ''' <summary>Keeps the part of the cell on the node's side of the line.</summary>
    Public Sub Slice(ByVal line As Line2)
      Dim own As Double = Math.Sign(line.Side(m_node.x, m_node.y))
      If own = 0 OrElse C.Count = 0 Then Return
      Dim kept As New List(Of Node2)
      For i As Integer = 0 To C.Count - 1
        Dim p As Node2 = C(i), q As Node2 = C((i + 1) Mod C.Count)
        Dim sp As Double = own * line.Side(p.x, p.y), sq As Double = own * line.Side(q.x, q.y)
        If sp >= 0 Then kept.Add(p)
        If (sp > 0 AndAlso sq < 0) OrElse (sp < 0 AndAlso sq > 0) Then
          Dim t As Double = sp / (sp - sq)
          kept.Add(New Node2(p.x + t * (q.x - p.x), p.y + t * (q.y - p.y)))
        End If
      Next
      C = kept
    End Sub

    ''' <summary>The corners as a closed polyline at z 0; Nothing with no corner.</summary>
    Public Function CreateOpenNurbsPolyline() As OnPolyline
      If C.Count = 0 Then Return Nothing
      Dim polyline As New OnPolyline()
      For Each n As Node2 In C.Concat({C(0)})
        polyline.Append(n.x, n.y, 0)
      Next
      Return polyline
    End Function

    ''' <summary>The cell cut to the circle of radius around its node: straight where the cell lies
    ''' inside the circle, arcs where it reaches beyond.</summary>
    Public Function CreatePolyCurveOutline(ByVal radius As Double) As OnPolyCurve
      If C.Count = 0 Then Return Nothing
      Dim area As Double = 0
      Dim pieces As New List(Of On3dPoint())
      For i As Integer = 0 To C.Count - 1
        Dim p As Node2 = C(i), q As Node2 = C((i + 1) Mod C.Count)
        area += p.x * q.y - q.x * p.y
        Dim dx As Double = q.x - p.x, dy As Double = q.y - p.y, fx As Double = p.x - m_node.x, fy As Double = p.y - m_node.y
        Dim a As Double = dx * dx + dy * dy, b As Double = 2 * (fx * dx + fy * dy), cc As Double = fx * fx + fy * fy - radius * radius
        Dim disc As Double = b * b - 4 * a * cc
        If a = 0 OrElse disc <= 0 Then Continue For
        Dim t0 As Double = Math.Max(0, (-b - Math.Sqrt(disc)) / (2 * a)), t1 As Double = Math.Min(1, (-b + Math.Sqrt(disc)) / (2 * a))
        If t1 <= t0 Then Continue For
        pieces.Add({New On3dPoint(p.x + t0 * dx, p.y + t0 * dy, 0), New On3dPoint(p.x + t1 * dx, p.y + t1 * dy, 0)})
      Next

      Dim curve As New OnPolyCurve()
      Dim turn As Double = If(area < 0, -1.0, 1.0)
      If pieces.Count = 0 Then
        ' The circle lies inside the cell: two half circles.
        Dim east As New On3dPoint(m_node.x + radius, m_node.y, 0), west As New On3dPoint(m_node.x - radius, m_node.y, 0)
        curve.Segments.Add(Arc(east, west, turn))
        curve.Segments.Add(Arc(west, east, turn))
        Return curve
      End If
      For k As Integer = 0 To pieces.Count - 1
        curve.Segments.Add(pieces(k))
        Dim start As On3dPoint = pieces((k + 1) Mod pieces.Count)(0)
        If pieces(k)(1).DistanceTo(start) > 1.0E-12 * Math.Max(radius, 1) Then curve.Segments.Add(Arc(pieces(k)(1), start, turn))
      Next
      Return curve
    End Function

    ''' <summary>The arc around the node from one point to another, counter-clockwise when turn is 1
    ''' and clockwise when it is -1: {start, middle, end, centre}.</summary>
    Private Function Arc(ByVal from_pt As On3dPoint, ByVal to_pt As On3dPoint, ByVal turn As Double) As On3dPoint()
      Dim a0 As Double = Math.Atan2(from_pt.y - m_node.y, from_pt.x - m_node.x)
      Dim sweep As Double = turn * (Math.Atan2(to_pt.y - m_node.y, to_pt.x - m_node.x) - a0)
      While sweep <= 0
        sweep += 2 * Math.PI
      End While
      Dim r As Double = from_pt.DistanceTo(New On3dPoint(m_node.x, m_node.y, 0))
      Dim am As Double = a0 + turn * sweep / 2
      Return {New On3dPoint(from_pt), New On3dPoint(m_node.x + r * Math.Cos(am), m_node.y + r * Math.Sin(am), 0), New On3dPoint(to_pt), New On3dPoint(m_node.x, m_node.y, 0)}
    End Function
  End Class

  ''' <summary>One cell per node (Nothing for a null node): the boundary polygon cut by the bisector
  ''' with every other node, or with its Delaunay neighbours only.</summary>
  Public Class Solver
    Public Shared Function Solve_BruteForce(ByVal nodes As Node2List, ByVal boundary As List(Of Node2)) As List(Of Cell2)
      Return Solve(nodes, boundary, Function(i) Enumerable.Range(0, nodes.Count))
    End Function

    Public Shared Function Solve_BruteForce(ByVal nodes As Node2List, ByVal boundary As Node2List) As List(Of Cell2)
      Return Solve_BruteForce(nodes, boundary.InternalList)
    End Function

    Public Shared Function Solve_Connectivity(ByVal nodes As Node2List, ByVal connectivity As Delaunay.Connectivity, ByVal boundary As List(Of Node2)) As List(Of Cell2)
      If connectivity Is Nothing Then Return Nothing
      Return Solve(nodes, boundary, Function(i) connectivity.GetConnections(i))
    End Function

    Public Shared Function Solve_Connectivity(ByVal nodes As Node2List, ByVal connectivity As Delaunay.Connectivity, ByVal boundary As Node2List) As List(Of Cell2)
      Return Solve_Connectivity(nodes, connectivity, boundary.InternalList)
    End Function

    Private Shared Function Solve(ByVal nodes As Node2List, ByVal boundary As List(Of Node2), ByVal neighbours As Func(Of Integer, IEnumerable(Of Integer))) As List(Of Cell2)
      Dim cells As New List(Of Cell2)(nodes.Count)
      For i As Integer = 0 To nodes.Count - 1
        Dim a As Node2 = nodes.Node(i)
        If a Is Nothing Then
          cells.Add(Nothing)
          Continue For
        End If
        Dim cell As New Cell2(a, boundary)
        For Each j As Integer In neighbours(i)
          Dim b As Node2 = nodes.Node(j)
          If j = i OrElse b Is Nothing Then Continue For
          Dim mx As Double = (a.x + b.x) / 2, my As Double = (a.y + b.y) / 2
          cell.Slice(New Line2(mx, my, mx - (b.y - a.y), my + (b.x - a.x)))
        Next
        cells.Add(cell)
      Next
      Return cells
    End Function
  End Class

End Namespace
