' Stand-in for the node editor's data types (Grasshopper.Kernel.Types), which cannot be had here. Each
' wraps a geometry value and prints it.
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel.Types

  Public Class GH_Point
    Public Property Point As On3dPoint

    Public Sub New(ByVal point As On3dPoint)
      Me.Point = point
    End Sub

    Public Overrides Function ToString() As String
      Return Point.ToString()
    End Function
  End Class

  Public Class GH_Line
    Public ReadOnly Line As OnLine

    Public Sub New(ByVal from_pt As On3dPoint, ByVal to_pt As On3dPoint)
      Line = New OnLine(from_pt, to_pt)
    End Sub

    Public Overrides Function ToString() As String
      Return "Line " & Line.from.ToString() & " to " & Line.to.ToString()
    End Function
  End Class

  Public Class GH_Integer
    Public ReadOnly Value As Integer

    Public Sub New(ByVal value As Integer)
      Me.Value = value
    End Sub

    Public Overrides Function ToString() As String
      Return Value.ToString()
    End Function
  End Class

  Public Class GH_Curve
    Public Property Curve As OnCurve

    Public Sub New(ByVal curve As OnCurve)
      Me.Curve = curve
    End Sub

    Public Overrides Function ToString() As String
      Return Curve.ToString()
    End Function
  End Class

  ''' <summary>A box on a plane, centred on the plane's origin: Width along its x axis, Height along
  ''' y, Depth along z.</summary>
  Public Class GH_Box
    Private ReadOnly m_plane As OnPlane
    Public Property Width As Double
    Public Property Height As Double
    Public Property Depth As Double

    Public Sub New(ByVal box As OnBoundingBox)
      Me.New(New OnPlane((box.m_min + box.m_max) * 0.5, New On3dVector(1, 0, 0), New On3dVector(0, 1, 0)),
             box.m_max.x - box.m_min.x, box.m_max.y - box.m_min.y, box.m_max.z - box.m_min.z)
    End Sub

    Public Sub New(ByVal plane As IOnPlane, ByVal xsize As Double, ByVal ysize As Double, ByVal zsize As Double)
      m_plane = New OnPlane(plane)
      Width = xsize
      Height = ysize
      Depth = zsize
    End Sub

    Private Function Corner(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double) As On3dPoint
      Return m_plane.origin + m_plane.xaxis * (sx * Width / 2) + m_plane.yaxis * (sy * Height / 2) + m_plane.zaxis * (sz * Depth / 2)
    End Function

    Public ReadOnly Property A As On3dPoint
      Get
        Return Corner(-1, -1, -1)
      End Get
    End Property

    Public ReadOnly Property B As On3dPoint
      Get
        Return Corner(1, -1, -1)
      End Get
    End Property

    Public ReadOnly Property C As On3dPoint
      Get
        Return Corner(1, 1, -1)
      End Get
    End Property

    Public ReadOnly Property D As On3dPoint
      Get
        Return Corner(-1, 1, -1)
      End Get
    End Property

    Public ReadOnly Property E As On3dPoint
      Get
        Return Corner(-1, -1, 1)
      End Get
    End Property

    Public ReadOnly Property F As On3dPoint
      Get
        Return Corner(1, -1, 1)
      End Get
    End Property

    Public ReadOnly Property G As On3dPoint
      Get
        Return Corner(1, 1, 1)
      End Get
    End Property

    Public ReadOnly Property H As On3dPoint
      Get
        Return Corner(-1, 1, 1)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return "Box " & String.Join(" ", {A, B, C, D, E, F, G, H}.Select(Function(p) p.ToString()))
    End Function
  End Class

End Namespace
