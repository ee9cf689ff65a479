Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Node3Leaf
Imports Grasshopper.Kernel.Special

Imports RMA

''' <summary>
''' Grasshopper component that splits a point list into a 3D octree. It outputs one box per leaf and
''' the points of each non-empty leaf, one branch per leaf.
''' </summary>
Public Class Component_OcTree
    Inherits GH_Component

    ' Name: Component_OcTree 
    '
    ' Public Class constructor.
    ' The constructor takes no arguments.
    ' Each component must have a public constructor without any arguments.
    ' Default parameters need to be registered in the constructor.
    Public Sub New()
        MyBase.New("OcTree", "OcT", "A three-dimensional oc-tree structure", "Mesh", "Triangulation")
    End Sub

    ' Name: RegisterInputParams
    ' Registers all input parameters.
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Points", "P", "Input points", True)
        pManager.Register_BooleanParam("Square", "S", "Square leafs", False, False)
        pManager.Register_IntegerParam("Group", "G", "Permitted content per leaf", 5, False)
    End Sub

    ' Name: RegisterOutputParams
    ' Registers all output parameters.
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_BoxParam("Boxes", "B", "Oc-tree leave boxes")
        pManager.Register_PointParam("Points", "P", "Points per box")
    End Sub

    ' Name: SolveInstanc
    ' SolveInstance() is the only method that needs to be overridden.
    ' It is the heart of each component. This method gets called whenever
    ' one of the input parameters has changed. 
    ' See also: DA methods on IGH_DataAccess interface.
    Protected Overrides Sub SolveInstance(ByVal DA As IGH_DataAccess)
        ' Declare a variable for every input parameter.
        ' Then attempt to grab it at the correct index.
        '  Abort if it cannot be pulled at that location.
        Dim pts As New List(Of GH_Point)
        If (Not DA.GetDataList(0, pts)) Then Return

        Dim square As Boolean
        If (Not DA.GetData(1, square)) Then Return

        Dim group As Integer
        If (Not DA.GetData(2, group)) Then Return

        If (DA.Util_CountNonNullRefs(pts) < 1) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for quadtree. You need at least 1.")
            Return
        End If

        ' Declare a variable for every output parameter.
        ' Then assign a value to it.
        Dim x_form As OpenNurbs.OnXform = Nothing
        Dim inv_xform As OpenNurbs.OnXform = Nothing
        Dim cloud As Node3List = Nothing
        Dim cloudTree As Node3Tree = Nothing
        ' There is no plane input. The points are always mapped with the world XY plane.
        Dim plane As New OpenNurbs.OnPlane(OpenNurbs.OnPlane.World_xy)
        ' Fills x_form, inv_xform and cloud. On failure the reason is read from
        ' TwoDUtil.LastError.
        If Not TwoDUtil.MapPointsToPlane(pts, plane, x_form, inv_xform, cloud) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If

        ' Then we need to access the parameters individually. Input parameters
        ' are accessed via the IGH_DataAccess.
        ' Output parameters however will not be available until the component 
        ' actually solves which is why they are called after the solution.
        ' Then we need to retrieve the data by using the IGH_DataAccess.GetData
        ' method as demonstrated here.

        ' Check the data.
        cloudTree = cloud.CreateTree(0.0, square, group)
        ' A missing tree ends the solve without setting outputs or adding a message.
        If cloudTree Is Nothing Then Return

        Dim boxes As New DataTree(Of GH_Box)

        Dim b_action As New LeafAction_Box(boxes)
        ' Boxes are added for every leaf, but point branches only for leaves with non-null Nodes.
        ' Branch numbers match box order only when every leaf holds nodes.
        cloudTree.PerformAction(b_action, False)
        DA.SetDataTree(0, boxes)

        Dim points As New DataTree(Of GH_Point)
        Dim p_action As New LeafAction_Points(cloud, points)
        cloudTree.PerformAction(p_action, False)
        DA.SetDataTree(1, points)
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
            Return New Guid("{A59A68AD-FDD6-41dd-88F0-D7A6FB8D2E16}")
        End Get
    End Property

    ' Name: Icon_24x24 
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            ' You can add image files to your project resources and access them like this:
            '   return My.Resources.[filename]
            Return My.Resources.Component_OcTree
        End Get
    End Property

    '=====================================================================================
    ' Generic Subs for the construction of a OcTree.
    '=====================================================================================

    Public Class LeafAction_Box
        Implements ILeafAction

        ''' <summary>
        ''' Receives one box per visited leaf, in traversal order.
        ''' </summary>
        Private boxes As DataTree(Of GH_Box)

        Public Sub New(ByVal box_list As DataTree(Of GH_Box))
            boxes = box_list
        End Sub

        Public Function LeafAction(ByVal Leaf As Node3Leaf) As VorLeafRecursionResult Implements ILeafAction.LeafAction
            ' The box plane sits at the leaf midpoint with world X and Y axes, so boxes are always
            ' world aligned. Sizes are full extents: x 0..4 gives x_mid 2 and width 4.
            Dim box As GH_Box = New GH_Box(New OpenNurbs.OnPlane(New OpenNurbs.On3dPoint(Leaf.x_mid, Leaf.y_mid, Leaf.z_mid), New OpenNurbs.On3dVector(1, 0, 0), New OpenNurbs.On3dVector(0, 1, 0)), Leaf.x_max - Leaf.x_min, Leaf.y_max - Leaf.y_min, Leaf.z_max - Leaf.z_min)
            boxes.Add(box)

            ' Resume keeps the traversal going, so every leaf is visited.
            Return VorLeafRecursionResult.Resume
        End Function
    End Class

    Public Class LeafAction_Points
        Implements ILeafAction

        Private points As DataTree(Of GH_Point)
        Private nodes As Node3List
        ''' <summary>
        ''' Starts at -1 so the first non-empty leaf gets branch {0}. The counter persists across
        ''' calls, so one instance serves one traversal.
        ''' </summary>
        Private m_path As GH_Path = New GH_Path(-1)

        Public Sub New(ByVal nodelist As Node3List, ByVal point_list As DataTree(Of GH_Point))
            nodes = nodelist
            points = point_list
        End Sub

        Public Function LeafAction(ByVal Leaf As Node3Leaf) As VorLeafRecursionResult Implements ILeafAction.LeafAction
            If Not Leaf.Nodes Is Nothing Then
                ' Advances only for leaves with nodes, giving {0}, {1}, {2} … with no gaps.
                m_path = New GH_Path(m_path.Dimension(0) + 1)

                For Each nIndex As Integer In Leaf.Nodes
                    Dim n As Node3 = nodes.Node(nIndex)
                    ' Unlike the 2D version, node coordinates are output without any transform.
                    Dim pt As OpenNurbs.On3dPoint = New OpenNurbs.On3dPoint(n.x, n.y, n.z)

                    points.Add(New GH_Point(pt), m_path)
                Next
            End If
            Return VorLeafRecursionResult.Resume
        End Function
    End Class

End Class
