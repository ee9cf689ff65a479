Imports Grasshopper.Kernel
Imports Xunit

Public Class LoadTests

  <Fact>
  Public Sub LoadsElevenComponentsWithIcons()
    ' Every public, non-abstract GH_Component type in the assembly that holds Component_FitSphere
    ' is created through its parameterless constructor, and CreateInstance throws for a type that
    ' lacks one.
    Dim components As List(Of GH_Component) = GetType(Component_FitSphere).Assembly.GetTypes().
      Where(Function(t) t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(GH_Component).IsAssignableFrom(t)).
      Select(Function(t) DirectCast(Activator.CreateInstance(t), GH_Component)).ToList()
    Assert.Equal(11, components.Count)
    ' No two components may share an id.
    Assert.Equal(11, components.Select(Function(c) c.ComponentGuid).Distinct().Count())
    For Each c As GH_Component In components
      Dim icon As System.Drawing.Bitmap = c.Icon_24x24
      Assert.True(icon IsNot Nothing, c.Name & " has no icon")
      ' An icon has to be exactly 24 by 24 pixels.
      Assert.Equal(New System.Drawing.Size(24, 24), icon.Size)
    Next
  End Sub

End Class
