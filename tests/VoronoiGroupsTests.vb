Imports Grasshopper.Kernel
Imports RMA.OpenNURBS
Imports Xunit

''' <summary>
''' Checks the recursive Voronoi component, where each generation's points are split into cells
''' inside the previous generation's cells. It also checks that generations are added and removed as
''' input/output pairs through the variable-parameter manager. The Inside helper treats a cell as
''' contained when every corner falls within the region built from the outer cell's corners.
''' </summary>
Public Class VoronoiGroupsTests

  Private Shared Function Inside(ByVal cell As Object, ByVal outer As Object) As Boolean
    Dim region As New Grasshopper.Kernel.Geometry.Region2(New Grasshopper.Kernel.Geometry.Node2List(
      Corners(outer).Select(Function(p) New Grasshopper.Kernel.Geometry.Node2(p.x, p.y))))
    Return Corners(cell).All(Function(p) region.Contains(New Grasshopper.Kernel.Geometry.Node2(p.x, p.y)))
  End Function

  <Fact>
  Public Sub SecondGenerationIsSolvedInsideTheFirstGenerationCells()
    ' The first-generation seeds (2,2) and (8,8) are split by the bisector x + y = 10. In G2,
    ' (1,2) and (4,3) have sums 3 and 7, so they fall in the first cell. (9,6) and (6,9) both sum
    ' to 15, so they fall in the second.
    Dim c = Solve(New Component_RecursivePlanarVoronoi(), "G1", Pts("2,2,0;8,8,0"), "G2", Pts("1,2,0;4,3,0;9,6,0;6,9,0"))
    Dim d1 = Items(c, "D1"), d2 = Items(c, "D2")
    Assert.Equal(2, d1.Count)
    ' The first cells meet along x + y = 10.
    Assert.Equal(2, Corners(d1(0)).Where(Function(p) Math.Abs(p.x + p.y - 10) < 0.000001).Count())
    Assert.Equal(4, d2.Count)
    Assert.True(Inside(d2(0), d1(0)) AndAlso Inside(d2(1), d1(0)))
    Assert.True(Inside(d2(2), d1(1)) AndAlso Inside(d2(3), d1(1)))
  End Sub

  <Fact>
  Public Sub GenerationsAreAddedAndRemovedThroughTheManager()
    Dim c As New Component_RecursivePlanarVoronoi()
    Dim manager As New Grasshopper.GUI.GH_VariableParameterManager(c, GH_VarParamSide.Input)
    ' Inserting at index 3 appends input G3, and the component also adds the matching output D3.
    Assert.True(manager.InsertParameter(3))
    Assert.Equal({"P", "G1", "G2", "G3"}, c.Params.Input.Select(Function(p) p.NickName))
    Assert.Equal({"D1", "D2", "D3"}, c.Params.Output.Select(Function(p) p.NickName))

    Solve(c, "G1", Pts("2,2,0;8,8,0"), "G2", Pts("1,2,0;4,3,0;9,6,0;6,9,0"), "G3", Pts("1,1,0;2,2.5,0;9,8,0"))
    Dim d2 = Items(c, "D2"), d3 = Items(c, "D3")
    Assert.Equal(3, d3.Count)
    ' In G3, (1,1) and (2,2.5) lie in the D2 cell of (1,2), and (9,8) lies in the D2 cell of
    ' (9,6).
    Assert.True(Inside(d3(0), d2(0)) AndAlso Inside(d3(1), d2(0)) AndAlso Inside(d3(2), d2(2)))

    ' Indices 0 to 2 are P, G1 and G2, and the manager refuses to remove any of them.
    For i As Integer = 0 To 2
      Assert.False(manager.RemoveParameter(i))
    Next
    ' Only the last generation can be removed, and its output is dropped along with it.
    Assert.True(manager.RemoveParameter(3))
    Assert.Equal({"D1", "D2"}, c.Params.Output.Select(Function(p) p.NickName))
  End Sub

End Class
