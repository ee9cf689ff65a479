Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Node2Proximity
Imports Grasshopper.Kernel.Special

Imports RMA

''' <summary>
''' Grasshopper component that finds, for each point, up to Group nearby points in the plane. It
''' outputs link lines and neighbour indices, one branch per input point.
''' </summary>
Public Class Component_Proximity2D
    Inherits GH_Component

    ' Name: Component_Proximity2D 
    '
    ' Public Class constructor.
    ' The constructor takes no arguments.
    ' Each component must have a public constructor without any arguments.
    ' Default parameters need to be registered in the constructor.
    Public Sub New()
        MyBase.New("Proximity 2D", "Prox", "Search for two-dimensional proximity within a point list", "Mesh", "Triangulation")
    End Sub

    ' Name: RegisterInputParams
    ' Registers all input parameters.
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Points", "P", "Input points", True)
        pManager.Register_PlaneParam("Plane", "Pl", "Optional base plane. If null, the best fit plane is used", New OpenNurbs.OnPlane(OpenNurbs.OnPlane.World_xy), False)
        pManager.Register_IntegerParam("Group", "G", "Maximum number of closest points to find", 5, False)
        pManager.Register_DoubleParam("Min Radius", "R-", "Optional minimum search radius.", False)
        pManager.Register_DoubleParam("Max Radius", "R+", "Optional maximum search radius.", False)

        ' Only the radii are optional. When they are empty, the initial values below are passed on
        ' as they are.
        pManager.Param(3).Optional = True
        pManager.Param(4).Optional = True
    End Sub

    ' Name: RegisterOutputParams
    ' Registers all output parameters.
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_LineParam("Links", "L", "Proximity links")
        pManager.Register_IntegerParam("Topology", "T", "Proximity topology")
    End Sub

    ' Name: SolveInstance() 
    '
    ' SolveInstance() is the only method that needs to be overridden.
    ' It is the heart of each component. This method gets called whenever
    ' one of the input parameters has changed. 
    ' See also: DA methods on IGH_DataAccess interface.
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Declare a variable for every input parameter.
        ' Then attempt to grab it at the correct index.
        '  Abort if it cannot be pulled at that location.

        Dim count As Integer
        ' Group is read first. Without it, the solve ends before points are read.
        If (Not DA.GetData(2, count)) Then Return

        ' The GetData results for the radii are not checked. These initial values are what the
        ' search receives when no value arrives.
        Dim minRadius As Double = System.Double.MinValue
        Dim maxRadius As Double = System.Double.MaxValue
        DA.GetData(3, minRadius)
        DA.GetData(4, maxRadius)

        Dim pts As New List(Of GH_Point)
        If (Not DA.GetDataList(0, pts)) Then Return

        Dim plane As OpenNurbs.OnPlane = Nothing
        ' The plane GetData result is not checked. plane may stay Nothing here.
        DA.GetData(1, plane)

        '----------------------------------------------------------------------------------

        ' Then we need to access the parameters individually. Input parameters
        ' are accessed via the IGH_DataAccess.
        ' Output parameters however will not be available until the component 
        ' actually solves which is why they are called after the solution.
        ' Then we need to retrieve the data by using the IGH_DataAccess.GetData
        ' method as demonstrated here.

        Dim x_form As OpenNurbs.OnXform = Nothing
        Dim inv_xform As OpenNurbs.OnXform = Nothing
        Dim cloud As Node2List = Nothing
        Dim cloudTree As Node2Tree = Nothing
        If Not TwoDUtil.MapPointsToPlane(pts, plane, x_form, inv_xform, cloud) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' Check the data.
        cloudTree = cloud.CreateTree(0.0, False, 10)
        ' The tree is built with a fixed leaf size of 10 and non-square leaves, independent of the
        ' Group input.
        If cloudTree Is Nothing Then Return

        Dim proxList As DataTree(Of GH_Line) = New DataTree(Of GH_Line)()
        Dim proxTopo As DataTree(Of GH_Integer) = New DataTree(Of GH_Integer)()
        ' Each point i gets branch bp + i. With bp {0}, point 3 lands in {0;3}.
        Dim bp As GH_Path = DA.ParameterTargetPath(0)

        For i As Integer = 0 To cloud.Count - 1
            Dim p As GH_Path = bp.AppendElement(i)
            ' Branches are created even when nothing is found, so branch i always belongs to point
            ' i.
            proxList.EnsurePath(p)
            proxTopo.EnsurePath(p)

            ' The query point's own index is passed along with it.
            Dim action As Node2Proximity = New Node2Proximity(cloud.Node(i), i, count, minRadius, maxRadius)
            cloudTree.SolveProximity(action)

            If Not action.CurrentCount = 0 Then
                For Each cID As Integer In action.IndexList
                    ' Neighbour indices from the cloud are used directly on pts. This relies on
                    ' cloud index i matching input index i.
                    Dim seg As GH_Line = New GH_Line(pts(i).Point, pts(cID).Point)
                    proxList.Add(seg, p)
                    proxTopo.Add(New GH_Integer(cID), p)
                Next
            End If
        Next

        DA.SetDataTree(0, proxList)
        DA.SetDataTree(1, proxTopo)
    End Sub

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
        Get
            Return GH_Exposure.primary
        End Get
    End Property

    ' Name: ComponentGuid 
    '
    ' the static guid of this component. Guids are used to 
    ' uniquely identify the component type. 
    ' It is vital that each component carries a unique ID.
    ' When developing your components you are likely to
    ' reassign the ID as you tinker around, but on release
    ' you should give your component a permanent unique ID.
    '
    ' You can use guidgen.exe to create new guids.
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
        Get
            Return New Guid("{458ED0E0-19A3-419b-8EAD-F524925B8A35}")
        End Get
    End Property

    ' Name: Icon_24x24 
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            ' You can add image files to your project resources and access them like this:
            '   return My.Resources.[filename]
            Return My.Resources.Component_Proximity2D
        End Get
    End Property

End Class
