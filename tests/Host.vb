Imports System.Globalization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS

''' <summary>Does the host's part for the tests: feeds inputs, solves, reads outputs.</summary>
Public Module Host

  ''' <summary>
  ''' Parses "x,y,z;x,y,z" with the invariant culture, so "2.5" reads the same on any locale; a
  ''' point with fewer than three numbers throws, and extra numbers are ignored.
  ''' </summary>
  Public Function Pts(ByVal text As String) As List(Of GH_Point)
    Return text.Split(";"c).Select(Function(p) p.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()).
      Select(Function(v) New GH_Point(New On3dPoint(v(0), v(1), v(2)))).ToList()
  End Function

  ''' <summary>Sets each named input (Nothing leaves it without data) and solves.</summary>
  Public Function Solve(Of T As GH_Component)(ByVal component As T, ByVal ParamArray inputs As Object()) As T
    ' Inputs come as nickname/value pairs, so an odd count makes inputs(i + 1) throw.
    For i As Integer = 0 To inputs.Length - 1 Step 2
      Dim nick As String = inputs(i)
      ' First throws when no input has this nickname.
      Dim param As IGH_Param = component.Params.Input.First(Function(p) p.NickName = nick)
      ' Both kinds of stored data are dropped so that nothing set earlier remains; a value of
      ' Nothing therefore leaves the input with no data at all.
      param.VolatileData.Clear()
      param.PersistentData = Nothing
      Dim value As Object = inputs(i + 1)
      ' A sequence of points is added one item at a time, giving one item per point, while any
      ' other value, even another collection, goes in as a single item.
      If TypeOf value Is IEnumerable(Of GH_Point) Then
        For Each p As GH_Point In DirectCast(value, IEnumerable(Of GH_Point))
          param.VolatileData.Add(p)
        Next
      ElseIf value IsNot Nothing Then
        param.VolatileData.Add(value)
      End If
    Next
    ' Solving happens only once every pair has been applied.
    component.Solve()
    Return component
  End Function

  Public Function Output(ByVal component As GH_Component, ByVal nick As String) As Grasshopper.DataTree(Of Object)
    ' Gives the whole tree of the output with that nickname, so tests can inspect paths and
    ' branches; an unknown nickname throws.
    Return component.Params.Output.First(Function(p) p.NickName = nick).VolatileData
  End Function

  Public Function Items(ByVal component As GH_Component, ByVal nick As String) As List(Of Object)
    Return Output(component, nick).AllData()
  End Function

  Public Function Messages(ByVal component As GH_Component) As List(Of String)
    ' Each message reads "level: text", for example "Error: Sphere could not be fitted", which is
    ' the form the tests compare.
    Return component.RuntimeMessages.Select(Function(m) m.Key.ToString() & ": " & m.Value).ToList()
  End Function

  ''' <summary>The corners of a polyline output item.</summary>
  Public Function Corners(ByVal item As Object) As OnPolyline
    ' Throws InvalidCastException unless the item is a GH_Curve that holds a polyline curve; a
    ' closed polyline repeats its first corner at the end.
    Return DirectCast(DirectCast(item, GH_Curve).Curve, OnPolylineCurve).Points
  End Function

  Public Function Segments(ByVal item As Object) As List(Of On3dPoint())
    Return DirectCast(DirectCast(item, GH_Curve).Curve, OnPolyCurve).Segments
  End Function

  Public Function Near(ByVal p As On3dPoint, ByVal x As Double, ByVal y As Double, ByVal z As Double) As Boolean
    ' Tolerance is an absolute distance of 1e-6.
    Return p.DistanceTo(New On3dPoint(x, y, z)) < 0.000001
  End Function

End Module
