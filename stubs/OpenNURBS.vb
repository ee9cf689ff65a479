' Stand-in for the CAD program's geometry SDK (RMA.OpenNURBS), which cannot be had here. Only the
' members that TriComp, its example host and its tests call; each works on the caller's data.
Imports System.Globalization

Namespace RMA.OpenNURBS

  ''' <summary>
  ''' Plain geometry classes that compute on their own fields: points and vectors, planes kept as
  ''' orthonormal frames, 4x4 affine transforms, lines, polylines, polycurves, meshes, a sphere with
  ''' its surface, and line–plane and plane–plane intersections. The ToString overrides give
  ''' fixed-format text, with coordinates rounded to six decimals and written in the invariant
  ''' culture.
  ''' </summary>
  Public Class On3dPoint
    Public x As Double, y As Double, z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
      Me.x = x : Me.y = y : Me.z = z
    End Sub

    Public Sub New(ByVal p As On3dPoint)
      Me.New(p.x, p.y, p.z)
    End Sub

    Public Shared Operator +(ByVal a As On3dPoint, ByVal b As On3dPoint) As On3dPoint
      Return New On3dPoint(a.x + b.x, a.y + b.y, a.z + b.z)
    End Operator

    Public Shared Operator +(ByVal a As On3dPoint, ByVal v As On3dVector) As On3dPoint
      Return New On3dPoint(a.x + v.x, a.y + v.y, a.z + v.z)
    End Operator

    Public Shared Operator -(ByVal a As On3dPoint, ByVal b As On3dPoint) As On3dVector
      Return New On3dVector(a.x - b.x, a.y - b.y, a.z - b.z)
    End Operator

    Public Shared Operator *(ByVal a As On3dPoint, ByVal s As Double) As On3dPoint
      Return New On3dPoint(a.x * s, a.y * s, a.z * s)
    End Operator

    Public Function DistanceTo(ByVal p As On3dPoint) As Double
      Return (p - Me).Length()
    End Function

    Public Function Transform(ByVal xform As OnXform) As Boolean
      Dim p As On3dPoint = xform.Apply(Me)
      x = p.x : y = p.y : z = p.z
      Return True
    End Function

    Public Overrides Function ToString() As String
      Return "{" & Fmt(x) & ", " & Fmt(y) & ", " & Fmt(z) & "}"
    End Function

    Friend Shared Function Fmt(ByVal d As Double) As String
      Return (Math.Round(d, 6) + 0.0).ToString("0.######", CultureInfo.InvariantCulture)
    End Function
  End Class

  Public Class On3dVector
    Public x As Double, y As Double, z As Double

    Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
      Me.x = x : Me.y = y : Me.z = z
    End Sub

    Public Function Length() As Double
      Return Math.Sqrt(x * x + y * y + z * z)
    End Function

    Public Shared Operator *(ByVal v As On3dVector, ByVal s As Double) As On3dVector
      Return New On3dVector(v.x * s, v.y * s, v.z * s)
    End Operator

    Public Shared Operator -(ByVal a As On3dVector, ByVal b As On3dVector) As On3dVector
      Return New On3dVector(a.x - b.x, a.y - b.y, a.z - b.z)
    End Operator

    Friend Shared Function Dot(ByVal a As On3dVector, ByVal b As On3dVector) As Double
      Return a.x * b.x + a.y * b.y + a.z * b.z
    End Function

    Friend Shared Function Cross(ByVal a As On3dVector, ByVal b As On3dVector) As On3dVector
      Return New On3dVector(a.y * b.z - a.z * b.y, a.z * b.x - a.x * b.z, a.x * b.y - a.y * b.x)
    End Function

    Friend Function Unit() As On3dVector
      Return Me * (1.0 / Length())
    End Function
  End Class

  Public Class OnBoundingBox
    Public m_min As On3dPoint, m_max As On3dPoint
  End Class

  Public Class On3dPointArray
    Inherits List(Of On3dPoint)

    Public Sub New()
    End Sub

    Public Sub New(ByVal capacity As Integer)
      MyBase.New(capacity)
    End Sub

    Public Sub Append(ByVal p As On3dPoint)
      Add(p)
    End Sub

    Public Function BoundingBox() As OnBoundingBox
      Dim box As New OnBoundingBox
      box.m_min = New On3dPoint(Me.Min(Function(p) p.x), Me.Min(Function(p) p.y), Me.Min(Function(p) p.z))
      box.m_max = New On3dPoint(Me.Max(Function(p) p.x), Me.Max(Function(p) p.y), Me.Max(Function(p) p.z))
      Return box
    End Function
  End Class

  Public Interface IOnPlane
    ReadOnly Property origin As On3dPoint
    ReadOnly Property xaxis As On3dVector
    ReadOnly Property yaxis As On3dVector
    ReadOnly Property zaxis As On3dVector
    Function ClosestPointTo(ByVal point As On3dPoint, ByRef s As Double, ByRef t As Double) As Boolean
  End Interface

  ''' <summary>A plane: an origin and orthonormal x, y and z axes.</summary>
  Public Class OnPlane
    Implements IOnPlane

    Private m_origin As On3dPoint, m_x As On3dVector, m_y As On3dVector, m_z As On3dVector

    Public Shared ReadOnly World_xy As New OnPlane()

    Public Sub New()
      Me.New(New On3dPoint(0, 0, 0), New On3dVector(1, 0, 0), New On3dVector(0, 1, 0))
    End Sub

    Public Sub New(ByVal plane As IOnPlane)
      Me.New(plane.origin, plane.xaxis, plane.yaxis)
    End Sub

    Public Sub New(ByVal origin As On3dPoint, ByVal normal As On3dVector)
      Dim z As On3dVector = normal.Unit()
      Dim helper As On3dVector = If(Math.Abs(z.z) > 0.5, New On3dVector(0, 1, 0), New On3dVector(0, 0, 1))
      Dim x As On3dVector = On3dVector.Cross(helper, z)
      SetFrame(origin, x, On3dVector.Cross(z, x))
    End Sub

    Public Sub New(ByVal origin As On3dPoint, ByVal xdir As On3dVector, ByVal ydir As On3dVector)
      SetFrame(origin, xdir, ydir)
    End Sub

    Private Sub SetFrame(ByVal origin As On3dPoint, ByVal xdir As On3dVector, ByVal ydir As On3dVector)
      m_origin = New On3dPoint(origin)
      m_x = xdir.Unit()
      m_z = On3dVector.Cross(m_x, ydir).Unit()
      m_y = On3dVector.Cross(m_z, m_x)
    End Sub

    Public ReadOnly Property origin As On3dPoint Implements IOnPlane.origin
      Get
        Return m_origin
      End Get
    End Property

    Public ReadOnly Property xaxis As On3dVector Implements IOnPlane.xaxis
      Get
        Return m_x
      End Get
    End Property

    Public ReadOnly Property yaxis As On3dVector Implements IOnPlane.yaxis
      Get
        Return m_y
      End Get
    End Property

    Public ReadOnly Property zaxis As On3dVector Implements IOnPlane.zaxis
      Get
        Return m_z
      End Get
    End Property

    Public Function Transform(ByVal xform As OnXform) As Boolean
      Dim o As On3dPoint = xform.Apply(m_origin)
      SetFrame(o, xform.Apply(m_origin + m_x) - o, xform.Apply(m_origin + m_y) - o)
      Return True
    End Function

    Public Function ClosestPointTo(ByVal point As On3dPoint, ByRef s As Double, ByRef t As Double) As Boolean Implements IOnPlane.ClosestPointTo
      Dim v As On3dVector = point - m_origin
      s = On3dVector.Dot(v, m_x)
      t = On3dVector.Dot(v, m_y)
      Return True
    End Function

    Public Overrides Function ToString() As String
      Return "Plane origin " & m_origin.ToString() & " normal " & New On3dPoint(m_z.x, m_z.y, m_z.z).ToString()
    End Function
  End Class

  ''' <summary>A 4x4 affine transformation.</summary>
  Public Class OnXform
    Private m(3, 3) As Double

    Public Sub New()
      For i As Integer = 0 To 3
        m(i, i) = 1
      Next
    End Sub

    ''' <summary>Takes coordinates given in plane0's frame to coordinates in plane1's frame.</summary>
    Public Function ChangeBasis(ByVal plane0 As IOnPlane, ByVal plane1 As IOnPlane) As Boolean
      Dim a0 As On3dVector() = {plane0.xaxis, plane0.yaxis, plane0.zaxis}
      Dim a1 As On3dVector() = {plane1.xaxis, plane1.yaxis, plane1.zaxis}
      Dim shift As On3dVector = plane0.origin - plane1.origin
      For r As Integer = 0 To 2
        For c As Integer = 0 To 2
          m(r, c) = On3dVector.Dot(a1(r), a0(c))
        Next
        m(r, 3) = On3dVector.Dot(a1(r), shift)
      Next
      Return True
    End Function

    ''' <summary>Orthogonal projection onto the plane, in world space.</summary>
    Public Function PlanarProjection(ByVal plane As IOnPlane) As Boolean
      Dim n As On3dVector = plane.zaxis
      Dim nv As Double() = {n.x, n.y, n.z}
      Dim h As Double = On3dVector.Dot(n, plane.origin - New On3dPoint(0, 0, 0))
      For r As Integer = 0 To 2
        For c As Integer = 0 To 2
          m(r, c) = If(r = c, 1.0, 0.0) - nv(r) * nv(c)
        Next
        m(r, 3) = h * nv(r)
      Next
      Return True
    End Function

    Friend Function Apply(ByVal p As On3dPoint) As On3dPoint
      Return New On3dPoint(m(0, 0) * p.x + m(0, 1) * p.y + m(0, 2) * p.z + m(0, 3),
                           m(1, 0) * p.x + m(1, 1) * p.y + m(1, 2) * p.z + m(1, 3),
                           m(2, 0) * p.x + m(2, 1) * p.y + m(2, 2) * p.z + m(2, 3))
    End Function
  End Class

  Public Class OnLine
    Public [from] As On3dPoint, [to] As On3dPoint

    Public Sub New()
      Me.New(New On3dPoint(0, 0, 0), New On3dPoint(0, 0, 0))
    End Sub

    Public Sub New(ByVal from_pt As On3dPoint, ByVal to_pt As On3dPoint)
      [from] = New On3dPoint(from_pt)
      [to] = New On3dPoint(to_pt)
    End Sub

    Public Function PointAt(ByVal t As Double) As On3dPoint
      Return [from] + ([to] - [from]) * t
    End Function
  End Class

  Public MustInherit Class OnCurve
    Public MustOverride Function Transform(ByVal xform As OnXform) As Boolean
  End Class

  Public Class OnPolyline
    Inherits List(Of On3dPoint)

    Public Sub SetCapacity(ByVal capacity As Integer)
      If capacity > Me.Capacity Then Me.Capacity = capacity
    End Sub

    Public Sub Append(ByVal p As On3dPoint)
      Add(New On3dPoint(p))
    End Sub

    Public Sub Append(ByVal x As Double, ByVal y As Double, ByVal z As Double)
      Add(New On3dPoint(x, y, z))
    End Sub

    ''' <summary>Drops each point closer than tolerance to the one kept before it.</summary>
    Public Function Clean(ByVal tolerance As Double) As Integer
      Dim before As Integer = Count
      For i As Integer = Count - 1 To 1 Step -1
        If Me(i).DistanceTo(Me(i - 1)) < tolerance Then RemoveAt(i)
      Next
      Return before - Count
    End Function

    Public Function Transform(ByVal xform As OnXform) As Boolean
      For Each p As On3dPoint In Me
        p.Transform(xform)
      Next
      Return True
    End Function
  End Class

  Public Class OnPolylineCurve
    Inherits OnCurve

    Public ReadOnly Points As New OnPolyline

    Public Sub New(ByVal polyline As OnPolyline)
      For Each p As On3dPoint In polyline
        Points.Append(p)
      Next
    End Sub

    Public Overrides Function Transform(ByVal xform As OnXform) As Boolean
      Return Points.Transform(xform)
    End Function

    Public Overrides Function ToString() As String
      Dim closed As Boolean = Points.Count > 2 AndAlso Points(0).DistanceTo(Points(Points.Count - 1)) = 0
      Return If(closed, "Closed", "Open") & " polyline " & String.Join(" ", Points)
    End Function
  End Class

  ''' <summary>A chain of straight pieces and circular arcs. A segment is {start, end} for a line and
  ''' {start, middle, end, centre} for an arc.</summary>
  Public Class OnPolyCurve
    Inherits OnCurve

    Public ReadOnly Segments As New List(Of On3dPoint())

    Public Overrides Function Transform(ByVal xform As OnXform) As Boolean
      For Each s As On3dPoint() In Segments
        For Each p As On3dPoint In s
          p.Transform(xform)
        Next
      Next
      Return True
    End Function

    Public Overrides Function ToString() As String
      Return "Polycurve " & String.Join(", ", Segments.Select(Function(s) If(s.Length = 2,
        "line " & s(0).ToString() & " to " & s(1).ToString(),
        "arc " & s(0).ToString() & " through " & s(1).ToString() & " to " & s(2).ToString())))
    End Function
  End Class

  Public Class OnMesh
    Public ReadOnly Vertices As New List(Of On3dPoint)
    Public ReadOnly Faces As New List(Of Integer())
    Public ReadOnly VertexNormals As New List(Of On3dVector)
    Public ReadOnly FaceNormals As New List(Of On3dVector)

    ''' <summary>
    ''' This stub ignores hasNormals and hasTextureCoordinates and reserves space only for faces and
    ''' vertices, unlike openNURBS, which also reserves room for normals and texture coordinates
    ''' when they are asked for.
    ''' </summary>
    Public Sub New(ByVal faceCapacity As Integer, ByVal vertexCapacity As Integer, ByVal hasNormals As Boolean, ByVal hasTextureCoordinates As Boolean)
      Vertices.Capacity = vertexCapacity
      Faces.Capacity = faceCapacity
    End Sub

    Public Function SetVertex(ByVal i As Integer, ByVal p As On3dPoint) As Boolean
      If i = Vertices.Count Then Vertices.Add(New On3dPoint(p)) Else Vertices(i) = New On3dPoint(p)
      Return True
    End Function

    Public Function SetTriangle(ByVal i As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Boolean
      If i = Faces.Count Then Faces.Add({a, b, c}) Else Faces(i) = {a, b, c}
      Return True
    End Function

    Private Function FaceCross(ByVal f As Integer()) As On3dVector
      Return On3dVector.Cross(Vertices(f(1)) - Vertices(f(0)), Vertices(f(2)) - Vertices(f(0)))
    End Function

    ''' <summary>Each vertex normal is the area-weighted mean of the normals of the faces around it.</summary>
    Public Function ComputeVertexNormals() As Boolean
      VertexNormals.Clear()
      For i As Integer = 0 To Vertices.Count - 1
        VertexNormals.Add(New On3dVector(0, 0, 0))
      Next
      For Each f As Integer() In Faces
        Dim n As On3dVector = FaceCross(f)
        For Each v As Integer In f
          Dim sum As On3dVector = VertexNormals(v)
          VertexNormals(v) = New On3dVector(sum.x + n.x, sum.y + n.y, sum.z + n.z)
        Next
      Next
      For i As Integer = 0 To VertexNormals.Count - 1
        If VertexNormals(i).Length() > 0 Then VertexNormals(i) = VertexNormals(i).Unit()
      Next
      Return True
    End Function

    Public Function ComputeFaceNormals() As Boolean
      FaceNormals.Clear()
      For Each f As Integer() In Faces
        FaceNormals.Add(FaceCross(f).Unit())
      Next
      Return True
    End Function

    Public Overrides Function ToString() As String
      Dim text As New System.Text.StringBuilder("Mesh of " & Vertices.Count & " vertices and " & Faces.Count & " triangles")
      For i As Integer = 0 To Vertices.Count - 1
        Dim n As On3dVector = If(i < VertexNormals.Count, VertexNormals(i), Nothing)
        text.Append(vbLf & "      v" & i & " " & Vertices(i).ToString() & If(n Is Nothing, "", " normal " & New On3dPoint(n.x, n.y, n.z).ToString()))
      Next
      For i As Integer = 0 To Faces.Count - 1
        Dim n As On3dVector = If(i < FaceNormals.Count, FaceNormals(i), Nothing)
        text.Append(vbLf & "      f" & i & " (" & String.Join(", ", Faces(i)) & ")" & If(n Is Nothing, "", " normal " & New On3dPoint(n.x, n.y, n.z).ToString()))
      Next
      Return text.ToString()
    End Function
  End Class

  Public Class OnSphere
    Public ReadOnly center As On3dPoint, radius As Double

    Public Sub New(ByVal center As On3dPoint, ByVal radius As Double)
      Me.center = New On3dPoint(center)
      Me.radius = radius
    End Sub

    Public Function GetNurbForm(ByVal surface As OnNurbsSurface) As Integer
      surface.Sphere = Me
      Return 1
    End Function

    Public Overrides Function ToString() As String
      Return "Sphere centre " & center.ToString() & " radius " & On3dPoint.Fmt(radius)
    End Function
  End Class

  ''' <summary>The NURBS form of a sphere, evaluated on the sphere it keeps: u is the longitude and
  ''' v the latitude, in radians.</summary>
  Public Class OnNurbsSurface
    ''' <summary>
    ''' Unlike an openNURBS NURBS surface, which holds weighted control points and knot vectors,
    ''' this stub keeps only the sphere that GetNurbForm hands it and evaluates points and normals
    ''' on that sphere directly.
    ''' </summary>
    Friend Sphere As OnSphere

    Public Function GetClosestPoint(ByVal point As On3dPoint, ByRef u As Double, ByRef v As Double) As Boolean
      Dim d As On3dVector = point - Sphere.center
      If d.Length() = 0 Then Return False
      u = Math.Atan2(d.y, d.x)
      v = Math.Asin(Math.Max(-1, Math.Min(1, d.z / d.Length())))
      Return True
    End Function

    Public Function NormalAt(ByVal u As Double, ByVal v As Double) As On3dVector
      Return New On3dVector(Math.Cos(v) * Math.Cos(u), Math.Cos(v) * Math.Sin(u), Math.Sin(v))
    End Function

    Public Function PointAt(ByVal u As Double, ByVal v As Double) As On3dPoint
      Return Sphere.center + NormalAt(u, v) * Sphere.radius
    End Function

    Public Overrides Function ToString() As String
      Return "NURBS surface of the s" & Sphere.ToString().Substring(1)
    End Function
  End Class

  Public Class OnUtil
    Public Const On_SQRT_EPSILON As Double = 1.490116119385E-08

    ''' <summary>t is the line parameter where the line meets the plane.</summary>
    Public Shared Function ON_Intersect(ByVal line As OnLine, ByVal plane As IOnPlane, ByRef t As Double) As Boolean
      Dim denominator As Double = On3dVector.Dot(line.to - line.from, plane.zaxis)
      If Math.Abs(denominator) < 1.0E-12 Then Return False
      t = On3dVector.Dot(plane.origin - line.from, plane.zaxis) / denominator
      Return True
    End Function

    ''' <summary>The line where two planes meet, one unit long.</summary>
    Public Shared Function ON_Intersect(ByVal plane0 As IOnPlane, ByVal plane1 As IOnPlane, ByRef line As OnLine) As Boolean
      Dim n0 As On3dVector = plane0.zaxis, n1 As On3dVector = plane1.zaxis
      Dim d As On3dVector = On3dVector.Cross(n0, n1)
      Dim dd As Double = On3dVector.Dot(d, d)
      If dd < 1.0E-20 Then Return False
      Dim zero As New On3dPoint(0, 0, 0)
      Dim h0 As Double = On3dVector.Dot(n0, plane0.origin - zero), h1 As Double = On3dVector.Dot(n1, plane1.origin - zero)
      Dim p As On3dPoint = zero + (On3dVector.Cross(n1, d) * h0 - On3dVector.Cross(n0, d) * h1) * (1.0 / dd)
      line = New OnLine(p, p + d.Unit())
      Return True
    End Function
  End Class

End Namespace
