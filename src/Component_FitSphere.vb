' Fits a sphere to a point cloud. The component keeps the non-null points and needs at least three
' of them. It then outputs the center, the radius and the sphere from the shared FitSphere
' function, which FacetDome also calls. FitSphere starts from the centroid and repeats a
' fixed-point update that pulls the center along the average unit direction from the points toward
' it. It stops when the center moves less than a tolerance or after a fixed number of passes, and
' then rounds the result.
Imports GH = Grasshopper
Imports OpenNURBS = RMA.OpenNURBS
Imports GC = Grasshopper.Kernel


''' <summary>
''' Fit a sphere to a point cloud
''' </summary>
Public Class Component_FitSphere
    Inherits GC.GH_Component

#Region "Component Definition"
    Public Sub New()
        MyBase.New("Sphere Fit", "SFit", "Fit a sphere to a 3D collection of points", "Surface", "Primitive")
    End Sub
    Protected Overrides Sub RegisterInputParams(pManager As GH.Kernel.GH_Component.GH_InputParamManager)
        pManager.Register_PointParam("Points", "P", "Points to fit", True)
    End Sub
    Protected Overrides Sub RegisterOutputParams(pManager As GH.Kernel.GH_Component.GH_OutputParamManager)
        pManager.Register_PointParam("Center", "C", "Center of fitted sphere")
        pManager.Register_DoubleParam("Radius", "R", "Radius of fitted sphere")
        pManager.Register_SurfaceParam("Sphere", "S", "Sphere surface")
    End Sub
    Public Overrides ReadOnly Property Exposure As GC.GH_Exposure
        Get
            Return GC.GH_Exposure.secondary
        End Get
    End Property
    Protected Overrides ReadOnly Property Internal_Icon_24x24 As System.Drawing.Bitmap
        Get
            Return My.Resources.Component_SphereFit
        End Get
    End Property
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
        Get
            Return New Guid("{E7FFB3AF-2D77-4804-A260-755308BF8285}")
        End Get
    End Property
#End Region


#Region "Solution"
    Protected Overrides Sub SolveInstance(ByVal DA As GC.IGH_DataAccess)
        Dim points As New List(Of GH.Kernel.Types.GH_Point)
        If Not DA.GetDataList(0, points) Then Return
        Dim list_points As List(Of GH.Kernel.Types.GH_Point) = DA.Util_RemoveNullRefs(points)
        ' Three is this component's minimum; FacetDome asks for four before calling the same fit.
        If list_points.Count < 3 Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Insufficient points for sphere fit. You need at least three.")
            Return
        End If

        Dim center As OpenNURBS.On3dPoint = Nothing
        Dim radius As Double = -1
        If Not FitSphere(list_points, center, radius) Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Sphere could not be fitted")
            Return
        End If
        ' The fit can return True with a radius near zero, for example when all points coincide,
        ' so the radius is checked here as well.
        If radius < OpenNURBS.OnUtil.On_SQRT_EPSILON Then
            AddRuntimeMessage(GH.Kernel.GH_RuntimeMessageLevel.Error, "Sphere fit has invalid radius")
            Return
        End If

        DA.SetData(0, center)
        DA.SetData(1, radius)
        DA.SetData(2, New OpenNURBS.OnSphere(center, radius))
    End Sub
#End Region


#Region "Fit Sphere"
    ''' <summary>
    ''' Fit sphere to points
    ''' </summary>
    ''' <param name="P">points</param>
    ''' <param name="center">sphere center</param>
    ''' <param name="radius">sphere radius</param>
    ''' <returns>false on error</returns>
    Public Shared Function FitSphere(ByVal P As List(Of GH.Kernel.Types.GH_Point), ByRef center As OpenNURBS.On3dPoint, ByRef radius As Double) As Boolean
        '****************************************************************************
        ' iteratively improve sphere fit until delta is below this tolerance
        '****************************************************************************
        Dim maxiter As Integer = 2048
        ' The same tolerance serves two purposes: it skips points that sit on the current center,
        ' and it tests for convergence.
        Dim tol As Double = OpenNURBS.OnUtil.On_SQRT_EPSILON


        ' Use the points to get an initial guess for the center.  
        Dim pts As New OpenNURBS.On3dPointArray()
        For i As Integer = 0 To P.Count - 1
            ' P(i).Point is read without a null check, so callers pass the list after
            ' Util_RemoveNullRefs.
            pts.Append(P(i).Point)
        Next
        Dim plane As New OpenNURBS.OnPlane()
        Dim points_bbox As New OpenNURBS.OnBoundingBox()
        ' A negative result from the plane fit makes the whole fit return False; otherwise the
        ' plane is not used further.
        If RMA.Rhino.RhUtil.RhinoFitPlaneToPoints(pts, plane, points_bbox) < 0 Then Return False


        ' The centroid P0 stays fixed as the anchor for every update below, and scale holds 1 /
        ' point count.
        Dim P0 As New OpenNURBS.On3dPoint(0.0, 0.0, 0.0)
        For i As Integer = 0 To pts.Count() - 1
            P0 += pts(i)
        Next
        Dim scale As Double = 1 / pts.Count()
        P0 *= scale

        center = New OpenNURBS.On3dPoint(P0)
        radius = -1.0

        ' Iterate starting with the initial guess. Allow up to maxiter
        ' iterations, using a simple gradient search to improve the approximation.
        For iter As Integer = 0 To maxiter - 1
            ' Q0 keeps the previous center for the convergence test at the end of the pass.
            Dim Q0 As New OpenNURBS.On3dPoint(center)
            Dim length_mean As Double = 0.0
            Dim mean As New OpenNURBS.On3dVector(0.0, 0.0, 0.0)

            For i As Integer = 0 To pts.Count() - 1
                ' Compute mean offsets using current center
                Dim delta As OpenNURBS.On3dVector = pts(i) - center
                Dim length As Double = delta.Length()

                ' Points within tol of the center are left out, which avoids a division by zero.
                ' They still count in the scale divisor.
                If length > tol Then
                    length_mean += length
                    Dim unitdir As Double = 1.0 / length
                    mean -= delta * unitdir
                End If
            Next
            length_mean *= scale
            mean *= scale

            ' Update center using the gradient average
            center = P0 + mean * length_mean
            radius = length_mean

            ' When 2048 passes run without converging, the last estimate is still returned as a
            ' success.
            If center.DistanceTo(Q0) < tol Then
                Exit For
            End If
        Next

        ' Coordinates and radius are rounded to five decimals, so 1.234567 becomes 1.23457.
        center.x = Math.Round(center.x, 5)
        center.y = Math.Round(center.y, 5)
        center.z = Math.Round(center.z, 5)
        radius = Math.Round(radius, 5)
        Return True
    End Function
#End Region

End Class
