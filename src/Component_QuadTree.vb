Imports System
Imports System.Collections.Generic

Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.Kernel.Geometry.Node2Leaf
Imports Grasshopper.Kernel.Special


Imports RMA

''' <summary>
''' Grasshopper component that splits a point list into a 2D quadtree relative to a plane. It
''' outputs one closed outline per leaf, plus the points of each leaf that holds nodes, one branch
''' per such leaf.
''' </summary>
Public Class Component_QuadTree
    Inherits GH_Component

    ' Name: Component_QuadTree 
    '
    ' Public Class constructor.
    ' The constructor takes no arguments.
    ' Each component must have a public constructor without any arguments.
    ' Default parameters need to be registered in the constructor.
    Public Sub New()
        MyBase.New("QuadTree", "QT", "A two-dimensional quadtree structure", "Mesh", "Triangulation")
    End Sub

    ' Name: RegisterInputParams
    ' Registers all input parameters.
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Points", "P", "Input points", True)
        pManager.Register_PlaneParam("Plane", "Pl", "Optional base plane. If omitted, the best fit plane is used", New OpenNurbs.OnPlane(OpenNurbs.OnPlane.World_xy), False)
        pManager.Register_BooleanParam("Square", "S", "Square leafs", False, False)
        pManager.Register_IntegerParam("Group", "G", "Permitted content per leaf", 5, False)

        ' Only the plane input is optional. Its GetData result below is not checked, so plane
        ' stays Nothing when no value arrives and is passed on as it is.
        pManager.Param(1).Optional = True
    End Sub

    ' Name: RegisterOutputParams
    ' Registers all output parameters.
    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_Component.GH_OutputParamManager)
        pManager.Register_CurveParam("Quads", "Q", "Quad tree leaves")
        pManager.Register_PointParam("Points", "P", "Points per quad")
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

        Dim plane As OpenNurbs.OnPlane = Nothing
        DA.GetData(1, plane)

        Dim square As Boolean
        If (Not DA.GetData(2, square)) Then Return

        Dim group As Integer
        If (Not DA.GetData(3, group)) Then Return

        ' Null entries in the list do not count. At least one real point is needed before mapping.
        If (DA.Util_CountNonNullRefs(pts) < 1) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Insufficient points for quadtree. You need at least 1.")
            Return
        End If
        
        ' Declare a variable for every output parameter.
        ' Then assign a value to it.
        Dim x_form As OpenNurbs.OnXform = Nothing
        Dim inv_xform As OpenNurbs.OnXform = Nothing
        Dim cloud As Node2List = Nothing
        Dim cloudTree As Node2Tree = Nothing
        ' Fills x_form, inv_xform and cloud. On failure the reason is read from
        ' TwoDUtil.LastError.
        If Not TwoDUtil.MapPointsToPlane(pts, plane, x_form, inv_xform, cloud) Then
            Me.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, TwoDUtil.LastError)
            Return
        End If
        '----------------------------------------------------------------------------------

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

        Dim quads As New DataTree(Of GH_Curve)
        ' Both leaf actions get the same plane that was passed to MapPointsToPlane, so their
        ' output lands in that plane's frame.
        Dim c_action As New LeafAction_Outline(quads, plane)
        cloudTree.PerformAction(c_action, False)
        DA.SetDataTree(0, quads)

        Dim c_points As New DataTree(Of GH_Point)
        Dim p_action As New LeafAction_Points(cloud, c_points, plane)
        ' Outlines are added for every leaf, but point branches only for leaves with non-null
        ' Nodes. Branch numbers match outline order only when every leaf holds nodes.
        cloudTree.PerformAction(p_action, False)
        DA.SetDataTree(1, c_points)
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
            Return New Guid("{8102032B-9699-4949-AB12-3017A31D1062}")
        End Get
    End Property

    ' Name: Icon_24x24 
    Protected Overrides ReadOnly Property Internal_Icon_24x24() As System.Drawing.Bitmap
        Get
            ' You can add image files to your project resources and access them like this:
            '   return My.Resources.[filename]
            Return My.Resources.Component_QuadTree
        End Get
    End Property

    '=====================================================================================
    ' Generic Subs for the construction of a QuadTree.
    '=====================================================================================


    Public Class LeafAction_Outline
        Implements ILeafAction

        Private boxes As DataTree(Of GH_Curve)
        Private x_form As OpenNurbs.OnXform

        Public Sub New(ByVal box_list As DataTree(Of GH_Curve), ByVal plane As OpenNurbs.IOnPlane)
            boxes = box_list
            x_form = New OpenNurbs.OnXform()
            ' Leaf bounds are tree coordinates at z 0. This matrix carries the finished outline
            ' onto the plane.
            x_form.ChangeBasis(plane, OpenNurbs.OnPlane.World_xy) 'transform FROM plane TO world plane
        End Sub

        Public Function LeafAction(ByVal Leaf As Node2Leaf) As VorLeafRecursionResult Implements ILeafAction.LeafAction
            ' assemble quad outline
            Dim polyline As New OpenNurbs.OnPolyline()
            ' The first corner is repeated to close the outline: five vertices, four sides. A leaf
            ' x 0..2, y 0..1 gives (0,0) (2,0) (2,1) (0,1) (0,0).
            polyline.Append(Leaf.x_min, Leaf.y_min, 0.0)
            polyline.Append(Leaf.x_max, Leaf.y_min, 0.0)
            polyline.Append(Leaf.x_max, Leaf.y_max, 0.0)
            polyline.Append(Leaf.x_min, Leaf.y_max, 0.0)
            polyline.Append(Leaf.x_min, Leaf.y_min, 0.0)

            'add quad as curve to output
            Dim crv As OpenNurbs.OnPolylineCurve = New OpenNurbs.OnPolylineCurve(polyline)
            crv.Transform(x_form)  'transform to plane
            Dim ghcrv As GH_Curve = New GH_Curve(crv)

            boxes.Add(ghcrv)

            ' Resume keeps the traversal going, so every leaf is visited.
            Return VorLeafRecursionResult.Resume
        End Function
    End Class


    ''' <summary>
    ''' Collects the points of each non-empty leaf into its own branch, mapped back onto the plane.
    ''' </summary>
    Public Class LeafAction_Points
        Implements ILeafAction

        Private points As DataTree(Of GH_Point)
        Private nodes As Node2List
        ''' <summary>
        ''' Starts at -1 so the first non-empty leaf gets branch {0}. The counter persists across
        ''' calls, so one instance serves one traversal.
        ''' </summary>
        Private m_path As GH_Path = New GH_Path(-1)
        Private x_form As OpenNurbs.OnXform

        Public Sub New(ByVal nodelist As Node2List, ByVal point_list As DataTree(Of GH_Point), ByVal plane As OpenNurbs.IOnPlane)
            nodes = nodelist
            points = point_list
            x_form = New OpenNurbs.OnXform()
            x_form.ChangeBasis(plane, OpenNurbs.OnPlane.World_xy) 'transform FROM plane TO world plane
        End Sub

        Public Function LeafAction(ByVal Leaf As Node2Leaf) As VorLeafRecursionResult Implements ILeafAction.LeafAction
            If Not Leaf.Nodes Is Nothing Then
                ' Advances only for leaves with nodes, giving {0}, {1}, {2} … with no gaps for
                ' empty leaves.
                m_path = New GH_Path(m_path.Dimension(0) + 1)

                ' Leaf.Nodes holds indices into the node list, not the points themselves.
                For Each nIndex As Integer In Leaf.Nodes
                    Dim n As Node2 = nodes.Node(nIndex)
                    ' 2D nodes carry only x and y, so z is set to 0 before mapping onto the plane.
                    Dim pt As OpenNurbs.On3dPoint = New OpenNurbs.On3dPoint(n.x, n.y, 0)

                    'transform to plane
                    pt.Transform(x_form)

                    ' Points are rebuilt from tree coordinates rather than taken from the input
                    ' list, so they lie on the plane.
                    points.Add(New GH_Point(pt), m_path)
                Next
            End If
            Return VorLeafRecursionResult.Resume
        End Function
    End Class

End Class
