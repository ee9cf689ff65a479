Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS
Imports Xunit

''' <summary>
''' Checks the planar Voronoi component on four points at the corners of a 2-by-2 square. The tests
''' cover the default boundary, radius trimming, duplicate points and a box boundary. They also
''' cover the Brute Force context-menu option: clicking it re-solves with the same cells as the
''' default path, and the setting is persisted through chunk write and read. Bounds and CornerSet
''' turn cells into comparable strings.
''' </summary>
Public Class VoronoiTests

  Private Const Four As String = "1,1,0;3,1,0;1,3,0;3,3,0"

  ''' <summary>
  ''' Gives a cell as "minX maxX minY maxY".
  ''' </summary>
  Private Shared Function Bounds(ByVal item As Object) As String
    Dim p As OnPolyline = Corners(item)
    Return String.Join(" ", p.Min(Function(q) q.x), p.Max(Function(q) q.x), p.Min(Function(q) q.y), p.Max(Function(q) q.y))
  End Function

  <Fact>
  Public Sub FourPointsGiveFourSquareCells()
    ' The bisectors x = 2 and y = 2 split the plane, and the asserted bounds show a boundary
    ' running from 0 to 4 on each axis.
    Dim c = Solve(New Component_PlanarVoronoi(), "P", Pts(Four))
    Assert.Equal({"0 2 0 2", "2 4 0 2", "0 2 2 4", "2 4 2 4"}, Items(c, "C").Select(AddressOf Bounds))
    ' Five corners means each square polyline repeats its first corner to close.
    Assert.All(Items(c, "C"), Sub(i) Assert.Equal(5, Corners(i).Count))
  End Sub

  <Fact>
  Public Sub RadiusCutsCellsToCircles()
    Dim small = Solve(New Component_PlanarVoronoi(), "P", Pts(Four), "R", 0.5)
    ' With radius 0.5 around (1,1), the cell is trimmed to a circle, so every segment is a
    ' four-point arc.
    Dim first As List(Of On3dPoint()) = Segments(Items(small, "C")(0))
    Assert.All(first, Sub(s) Assert.Equal(4, s.Length))
    Assert.All(first.SelectMany(Function(s) s.Take(3)), Sub(p) Assert.Equal(0.5, p.DistanceTo(New On3dPoint(1, 1, 0)), 9))

    Dim mixed = Solve(New Component_PlanarVoronoi(), "P", Pts(Four), "R", 1.2)
    ' Radius 1.2 exceeds the distance of 1 from (3,3) to each cell edge, so the cell mixes
    ' two-point lines with four-point arcs.
    Dim kinds = Segments(Items(mixed, "C")(3)).Select(Function(s) s.Length).Distinct().OrderBy(Function(k) k)
    Assert.Equal({2, 4}, kinds)

    ' A zero radius raises a warning and is replaced by 0.01.
    Dim tiny = Solve(New Component_PlanarVoronoi(), "P", Pts(Four), "R", 0.0)
    Assert.Equal({"Warning: Radius too small."}, Messages(tiny))
    Assert.Equal(0.01, Segments(Items(tiny, "C")(0))(0)(0).DistanceTo(New On3dPoint(1, 1, 0)), 9)
  End Sub

  <Fact>
  Public Sub DuplicatePointGetsNoCell()
    ' The appended (3,1) repeats point 1. It gets a null cell at index 4, and cell 1 is
    ' unaffected.
    Dim c = Solve(New Component_PlanarVoronoi(), "P", Pts(Four & ";3,1,0"))
    Assert.Equal({"Warning: 1 duplicate points were found. They will be ignored during the solution."}, Messages(c))
    Assert.Null(Items(c, "C")(4))
    Assert.Equal("2 4 0 2", Bounds(Items(c, "C")(1)))
  End Sub

  <Fact>
  Public Sub BoxSectionIsTheBoundary()
    Dim corners As New On3dPointArray()
    corners.Append(New On3dPoint(0, 0, -1))
    corners.Append(New On3dPoint(10, 10, 1))
    ' The box spans z from -1 to 1, and its section at z = 0 turns the outer bounds into 0 to 10.
    Dim c = Solve(New Component_PlanarVoronoi(), "P", Pts(Four), "B", New GH_Box(corners.BoundingBox()))
    Assert.Equal({"0 2 0 2", "2 10 0 2", "0 2 2 10", "2 10 2 10"}, Items(c, "C").Select(AddressOf Bounds))
  End Sub

  ''' <summary>A cell's distinct corners, wherever it starts.</summary>
  Private Shared Function CornerSet(ByVal item As Object) As String
    ' Distinct removes the repeated closing corner, and sorting makes the string independent of
    ' the starting corner.
    Return If(item Is Nothing, "", String.Join(" ", Corners(item).Select(Function(p) p.ToString()).Distinct().OrderBy(Function(s) s)))
  End Function

  ''' <summary>The "Brute Force" item of the component's context menu, built as on a right click.</summary>
  Private Shared Function BruteForceItem(ByVal c As GH_Component) As ToolStripMenuItem
    Dim menu As New ContextMenuStrip()
    c.AppendMenuItems(menu)
    Return DirectCast(menu.Items.Cast(Of ToolStripItem)().Single(Function(i) i.Text = "Brute Force"), ToolStripMenuItem)
  End Function

  <Fact>
  Public Sub BruteForceMenuItemTogglesAndGivesTheDelaunayCells()
    ' The grid has 25 points, with x from 0 to 4 and y from 0 to 6, plus a repeat of (0,0,0). That
    ' gives 26 items, of which 25 have cells.
    Dim grid = String.Join(";", Enumerable.Range(0, 25).Select(Function(i) (i \ 5) & "," & (i Mod 5) * 1.5 & ",0")) & ";0,0,0"
    Dim c = Solve(New Component_PlanarVoronoi(), "P", Pts(grid))
    Dim delaunay = Items(c, "C").Select(AddressOf CornerSet).ToList()
    Assert.Equal(25, delaunay.Where(Function(s) s <> "").Count())

    Dim item As ToolStripMenuItem = BruteForceItem(c)
    Assert.False(item.Checked)
    ' Clearing the output first means the matching cells afterwards must come from the re-solve
    ' that the click triggers.
    Output(c, "C").Clear()
    item.PerformClick()
    Assert.Equal(delaunay, Items(c, "C").Select(AddressOf CornerSet))
    Assert.True(BruteForceItem(c).Checked)
  End Sub

  <Fact>
  Public Sub BruteForceSettingIsSavedAndOpened()
    Dim saved = New Component_PlanarVoronoi()
    BruteForceItem(saved).PerformClick()
    Dim chunk As New GH_IO.Serialization.GH_Chunk()
    Assert.True(saved.Write(chunk))
    Dim opened = New Component_PlanarVoronoi()
    Assert.True(opened.Read(chunk))
    Assert.True(BruteForceItem(opened).Checked)
    ' Reading an empty chunk turns the setting back off.
    saved.Read(New GH_IO.Serialization.GH_Chunk())
    Assert.False(BruteForceItem(saved).Checked)
  End Sub

End Class
