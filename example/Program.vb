' A short console host: it loads TriComp's components as the node editor does, feeds one of them
' input, solves it and prints what comes out.
Imports System.Globalization
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports RMA.OpenNURBS

Module Program

  Function Main(ByVal args As String()) As Integer
    ' Loads the TriComp assembly by name and creates one instance of each public, non-abstract
    ' GH_Component type through its parameterless constructor, in the order GetTypes returns them.
    Dim components As List(Of GH_Component) = System.Reflection.Assembly.Load("TriComp").GetTypes().
      Where(Function(t) t.IsPublic AndAlso Not t.IsAbstract AndAlso GetType(GH_Component).IsAssignableFrom(t)).
      Select(Function(t) DirectCast(Activator.CreateInstance(t), GH_Component)).ToList()

    ' With no arguments, nothing is solved: each component's metadata and its input and output
    ' parameters are printed, and the program exits with 0.
    If args.Length = 0 Then
      For Each c As GH_Component In components
        Dim icon As System.Drawing.Bitmap = c.Icon_24x24
        Console.WriteLine(c.Name & " (" & c.NickName & "), " & c.Category & " > " & c.SubCategory & ", " & c.Exposure.ToString() &
                          ", " & c.ComponentGuid.ToString("B") & ", icon " & icon.Width & "x" & icon.Height)
        For Each p As IGH_Param In c.Params.Input
          Console.WriteLine("  in  " & p.NickName & ": " & p.Name & " (" & p.TypeName & ", " & p.Access.ToString() & If(p.Optional, ", optional", "") & ")")
        Next
        For Each p As IGH_Param In c.Params.Output
          Console.WriteLine("  out " & p.NickName & ": " & p.Name & " (" & p.TypeName & ")")
        Next
      Next
      Return 0
    End If

    ' A match on Name wins over a match on NickName; when neither matches, If yields Nothing.
    Dim component As GH_Component = If(components.FirstOrDefault(Function(c) c.Name = args(0)), components.FirstOrDefault(Function(c) c.NickName = args(0)))
    If component Is Nothing Then
      Console.Error.WriteLine("No component is named " & args(0))
      Return 1
    End If
    For Each arg As String In args.Skip(1)
      ' Each later argument is nick=value, where value is everything after the nick with leading
      ' '=' removed, so "P=1,2,3;4,5,6" gives nick "P" and value "1,2,3;4,5,6". An argument with
      ' no '=' gives an empty value.
      Dim nick As String = arg.Split("="c)(0), value As String = arg.Substring(nick.Length).TrimStart("="c)
      Dim param As IGH_Param = component.Params.Input.FirstOrDefault(Function(p) p.NickName = nick)
      ' The lookup is repeated after the insert, so it succeeds only if the inserted parameter
      ' carries the requested nickname.
      If param Is Nothing AndAlso TypeOf component Is IGH_VarParamComponent Then
        ' A new variable input, added as the host's UI adds one.
        Dim manager As New Grasshopper.GUI.GH_VariableParameterManager(component, GH_VarParamSide.Input)
        manager.InsertParameter(component.Params.Input.Count)
        param = component.Params.Input.FirstOrDefault(Function(p) p.NickName = nick)
      End If
      If param Is Nothing Then
        Console.Error.WriteLine(component.Name & " has no input " & nick)
        Return 1
      End If
      ' Clearing the persistent data means the input holds only the items given here. An empty
      ' value leaves the input with no data.
      param.PersistentData = Nothing
      If value <> "" Then
        ' Point items are split on ';' because their coordinates use ','. Other types are split on
        ' '|' because a plane or box item uses ';' between its two points, so
        ' "0,0,0;0,0,1|5,0,0;0,0,1" gives two planes.
        For Each item As String In value.Split(If(param.TypeName = "Point", ";"c, "|"c))
          param.VolatileData.Add(Parse(param.TypeName, item))
        Next
      End If
    Next

    ' After solving, the runtime messages are printed first, then each output's tree branch by
    ' branch, with null items shown as <null>.
    component.Solve()
    For Each message As KeyValuePair(Of GH_RuntimeMessageLevel, String) In component.RuntimeMessages
      Console.WriteLine(message.Key.ToString() & ": " & message.Value)
    Next
    For Each p As IGH_Param In component.Params.Output
      Console.WriteLine(p.Name & " (" & p.NickName & ")")
      For Each path As Grasshopper.Kernel.Data.GH_Path In p.VolatileData.Paths
        Console.WriteLine("  " & path.ToString())
        For Each item As Object In p.VolatileData.Branch(path)
          Console.WriteLine("    " & If(item Is Nothing, "<null>", item.ToString()))
        Next
      Next
    Next
    Return 0
  End Function

  Private Function Point(ByVal text As String) As On3dPoint
    ' Numbers are read in the invariant culture, so '.' is the decimal mark.
    Dim v As Double() = text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
    Return New On3dPoint(v(0), v(1), v(2))
  End Function

  ''' <summary>Points x,y,z; a plane origin;normal; a box corner;corner; numbers, integers, true/false.</summary>
  Private Function Parse(ByVal type_name As String, ByVal text As String) As Object
    Dim parts As String() = text.Split(";"c)
    Select Case type_name
      Case "Point"
        Return New GH_Point(Point(text))
      Case "Plane"
        ' The second point becomes the plane's normal: subtracting the origin point turns it into
        ' a vector, so "0,0,0;0,0,1" gives a plane at the origin facing +z.
        Return New OnPlane(Point(parts(0)), Point(parts(1)) - New On3dPoint(0, 0, 0))
      Case "Box"
        Dim corners As New On3dPointArray()
        corners.Append(Point(parts(0)))
        corners.Append(Point(parts(1)))
        ' Because the bounding box of the two corners is used, their order does not matter:
        ' "1,1,1;0,0,0" and "0,0,0;1,1,1" give the same box.
        Return New GH_Box(corners.BoundingBox())
      Case "Integer"
        Return Integer.Parse(text, CultureInfo.InvariantCulture)
      Case "Boolean"
        Return Boolean.Parse(text)
      ' Any type name without its own case, such as a number, is parsed as a Double.
      Case Else
        Return Double.Parse(text, CultureInfo.InvariantCulture)
    End Select
  End Function

End Module
