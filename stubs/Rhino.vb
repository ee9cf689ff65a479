' Stand-in for the CAD program's SDK utilities (RMA.Rhino), which cannot be had here. Only the plane
' fit that TriComp calls; MathNet.Numerics does its eigen work.
Imports MathNet.Numerics.LinearAlgebra
Imports RMA.OpenNURBS

Namespace RMA.Rhino

  Public Class RhUtil
    ''' <summary>
    ''' Least-squares plane: origin at the centroid, normal along the least spread (turned towards
    ''' +z where it can be), x along the greatest. The box is the points' bounds in the plane's
    ''' frame. Returns 0 when fitted, -1 when no plane is defined (fewer than three points, or all
    ''' on one line).
    ''' </summary>
    Public Shared Function RhinoFitPlaneToPoints(ByVal points As On3dPointArray, ByRef plane As OnPlane, ByRef box As OnBoundingBox) As Integer
      If points Is Nothing OrElse points.Count < 3 Then Return -1
      Dim c As New On3dPoint(points.Average(Function(p) p.x), points.Average(Function(p) p.y), points.Average(Function(p) p.z))
      Dim cov As Matrix(Of Double) = Matrix(Of Double).Build.Dense(3, 3)
      For Each p As On3dPoint In points
        Dim d As Double() = {p.x - c.x, p.y - c.y, p.z - c.z}
        For r As Integer = 0 To 2
          For k As Integer = 0 To 2
            cov(r, k) += d(r) * d(k)
          Next
        Next
      Next
      Dim evd = cov.Evd(Symmetricity.Symmetric)
      Dim values As Double() = evd.EigenValues.Select(Function(e) e.Real).ToArray()
      ' Eigenvalues come in ascending order: the middle one is zero when the points lie on a line.
      If values(2) <= 0 OrElse values(1) <= 1.0E-12 * values(2) Then Return -1
      Dim vectors As Matrix(Of Double) = evd.EigenVectors
      Dim n As New On3dVector(vectors(0, 0), vectors(1, 0), vectors(2, 0))
      Dim x As New On3dVector(vectors(0, 2), vectors(1, 2), vectors(2, 2))
      Dim flip As Double = If(n.z < 0 OrElse (n.z = 0 AndAlso (n.y < 0 OrElse (n.y = 0 AndAlso n.x < 0))), -1.0, 1.0)
      plane = New OnPlane(c, x, On3dVector.Cross(n * flip, x))
      Dim local As New On3dPointArray(points.Count)
      Dim toPlane As New OnXform()
      toPlane.ChangeBasis(OnPlane.World_xy, plane)
      For Each p As On3dPoint In points
        Dim q As New On3dPoint(p)
        q.Transform(toPlane)
        local.Append(q)
      Next
      box = local.BoundingBox()
      Return 0
    End Function
  End Class

End Namespace
