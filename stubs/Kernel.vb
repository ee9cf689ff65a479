' Stand-in for the node editor's component host (Grasshopper.Kernel), which cannot be had here. A
' plain host: components register their parameters, the host side (example host and tests) sets
' input data, solves, and reads the output branches, runtime messages and context menu.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Data
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Components register their inputs and outputs through the param managers while being
  ''' constructed. The caller fills input VolatileData and calls Solve, which clears outputs and
  ''' messages, stops with a warning on a required input that has no data, and otherwise runs
  ''' SolveInstance with a GH_DataAccess. That accessor reads inputs, falling back to
  ''' PersistentData, and writes outputs into branch {0}. GH_VariableParameterManager inserts and
  ''' removes parameters through the component's IGH_VarParamComponent callbacks.
  ''' </summary>
  Public Enum GH_Exposure
    primary
    secondary
    tertiary
    hidden
  End Enum

  Public Enum GH_RuntimeMessageLevel
    Remark
    Warning
    [Error]
  End Enum

  Public Enum GH_ParamAccess
    item
    list
    tree
  End Enum

  Public Interface IGH_Param
    Property Name As String
    Property NickName As String
    Property Description As String
    Property Access As GH_ParamAccess
    Property [Optional] As Boolean
    Property Hidden As Boolean
    ''' <summary>The kind of data the parameter holds: Point, Plane, Box, Number, Integer, Boolean,
    ''' Curve, Line, Mesh or Surface.</summary>
    ReadOnly Property TypeName As String
    ''' <summary>The registered default, used when the parameter has no volatile data.</summary>
    Property PersistentData As Object
    ''' <summary>The data the host feeds in (inputs) or the solution writes (outputs).</summary>
    ReadOnly Property VolatileData As DataTree(Of Object)
  End Interface

  Public Class GH_Param
    Implements IGH_Param

    Public Sub New(ByVal type_name As String, ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal access As GH_ParamAccess)
      Me.TypeName = type_name
      Me.Name = name
      Me.NickName = nickname
      Me.Description = description
      Me.Access = access
    End Sub

    Public Property Name As String Implements IGH_Param.Name
    Public Property NickName As String Implements IGH_Param.NickName
    Public Property Description As String Implements IGH_Param.Description
    Public Property Access As GH_ParamAccess Implements IGH_Param.Access
    Public Property [Optional] As Boolean Implements IGH_Param.Optional
    Public Property Hidden As Boolean Implements IGH_Param.Hidden
    Public ReadOnly Property TypeName As String Implements IGH_Param.TypeName
    Public Property PersistentData As Object Implements IGH_Param.PersistentData
    Public ReadOnly Property VolatileData As New DataTree(Of Object) Implements IGH_Param.VolatileData
  End Class

  Public MustInherit Class GH_DocumentObject
    Public Shared Function Menu_AppendGenericMenuItem(ByVal menu As ToolStripDropDown, ByVal text As String, ByVal click As EventHandler, ByVal icon As Image, ByVal tag As Object, ByVal enabled As Boolean, ByVal checked As Boolean) As ToolStripMenuItem
      Dim item As New ToolStripMenuItem(text, icon, click)
      item.Tag = tag
      item.Enabled = enabled
      item.Checked = checked
      menu.Items.Add(item)
      Return item
    End Function
  End Class

  Public Class GH_ComponentParamServer
    Public ReadOnly Input As New List(Of IGH_Param)
    Public ReadOnly Output As New List(Of IGH_Param)

    Public Sub RegisterOutputParam(ByVal param As IGH_Param)
      Output.Add(param)
    End Sub

    Public Sub UnregisterOutputParameter(ByVal param As IGH_Param)
      Output.Remove(param)
    End Sub
  End Class

  Public MustInherit Class GH_Component
    Inherits GH_DocumentObject

    Public ReadOnly Property Name As String
    Public ReadOnly Property NickName As String
    Public ReadOnly Property Description As String
    Public ReadOnly Property Category As String
    Public ReadOnly Property SubCategory As String
    Public ReadOnly Property Params As New GH_ComponentParamServer
    Public ReadOnly Property RuntimeMessages As New List(Of KeyValuePair(Of GH_RuntimeMessageLevel, String))

    Public Sub New(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal category As String, ByVal subcategory As String)
      Me.Name = name
      Me.NickName = nickname
      Me.Description = description
      Me.Category = category
      Me.SubCategory = subcategory
      RegisterInputParams(New GH_InputParamManager(Params.Input))
      RegisterOutputParams(New GH_OutputParamManager(Params.Output))
    End Sub

    Protected MustOverride Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
    Protected MustOverride Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
    Protected MustOverride Sub SolveInstance(ByVal DA As IGH_DataAccess)
    Public MustOverride ReadOnly Property ComponentGuid As Guid

    Public Overridable ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overridable ReadOnly Property Internal_Icon_24x24 As Bitmap
      Get
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property Icon_24x24 As Bitmap
      Get
        Return Internal_Icon_24x24
      End Get
    End Property

    Public Shared Function DocumentTolerance() As Double
      ' This is a fixed 0.01 in this stub, unlike Grasshopper, which takes the tolerance from the
      ' open Rhino document.
      Return 0.01
    End Function

    Public Sub AddRuntimeMessage(ByVal level As GH_RuntimeMessageLevel, ByVal text As String)
      RuntimeMessages.Add(New KeyValuePair(Of GH_RuntimeMessageLevel, String)(level, text))
    End Sub

    Public Sub ExpireSolution(ByVal recompute As Boolean)
      ' This stub solves at once and in place, unlike Grasshopper, which expires the component and
      ' leaves the new solution to the document's solver.
      If recompute Then Solve()
    End Sub

    ''' <summary>Solves once, as the host does: outputs and messages are cleared first, and an input
    ''' that is not optional and has no data stops the solve with a warning.</summary>
    Public Sub Solve()
      RuntimeMessages.Clear()
      For Each param As IGH_Param In Params.Output
        param.VolatileData.Clear()
      Next
      For Each param As IGH_Param In Params.Input
        If Not param.Optional AndAlso param.VolatileData.DataCount = 0 AndAlso param.PersistentData Is Nothing Then
          AddRuntimeMessage(GH_RuntimeMessageLevel.Warning, "Input parameter " & param.NickName & " failed to collect data")
          Return
        End If
      Next
      ' SolveInstance runs exactly once here, unlike Grasshopper, which calls it once per
      ' iteration while matching the input data.
      SolveInstance(New GH_DataAccess(Me))
    End Sub

    Protected Overridable Sub Menu_AppendCustomComponentItems(ByVal iMenu As ToolStripDropDown)
    End Sub

    ''' <summary>Builds the component's context menu, as the host does on a right click.</summary>
    Public Sub AppendMenuItems(ByVal menu As ToolStripDropDown)
      ' Only the component's own items are added here, unlike Grasshopper, which also builds its
      ' standard component menu items around them.
      Menu_AppendCustomComponentItems(menu)
    End Sub

    Public Overridable Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Nothing is written in this stub, unlike Grasshopper, whose base implementation stores the
      ' component's own state.
      Return True
    End Function

    Public Overridable Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Nothing is read in this stub, unlike Grasshopper, whose base implementation restores the
      ' component's state.
      Return True
    End Function

    ''' <summary>Registers a component's inputs or outputs.</summary>
    Public MustInherit Class GH_ParamManager
      Protected ReadOnly m_params As List(Of IGH_Param)

      Friend Sub New(ByVal params As List(Of IGH_Param))
        m_params = params
      End Sub

      Public Function Param(ByVal index As Integer) As IGH_Param
        Return m_params(index)
      End Function
    End Class

    Public Class GH_InputParamManager
      Inherits GH_ParamManager

      Friend Sub New(ByVal params As List(Of IGH_Param))
        MyBase.New(params)
      End Sub

      Private Sub Register(ByVal type_name As String, ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal default_value As Object, ByVal list As Boolean)
        Dim p As New GH_Param(type_name, name, nickname, description, If(list, GH_ParamAccess.list, GH_ParamAccess.item))
        p.PersistentData = default_value
        m_params.Add(p)
      End Sub

      Public Sub Register_PointParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal list As Boolean)
        Register("Point", name, nickname, description, Nothing, list)
      End Sub

      Public Sub Register_PlaneParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal default_value As OnPlane, ByVal list As Boolean)
        Register("Plane", name, nickname, description, default_value, list)
      End Sub

      Public Sub Register_BoxParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal list As Boolean)
        Register("Box", name, nickname, description, Nothing, list)
      End Sub

      Public Sub Register_DoubleParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal list As Boolean)
        Register("Number", name, nickname, description, Nothing, list)
      End Sub

      Public Sub Register_IntegerParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal default_value As Integer, ByVal list As Boolean)
        Register("Integer", name, nickname, description, default_value, list)
      End Sub

      Public Sub Register_BooleanParam(ByVal name As String, ByVal nickname As String, ByVal description As String, ByVal default_value As Boolean, ByVal list As Boolean)
        Register("Boolean", name, nickname, description, default_value, list)
      End Sub
    End Class

    Public Class GH_OutputParamManager
      Inherits GH_ParamManager

      Friend Sub New(ByVal params As List(Of IGH_Param))
        MyBase.New(params)
      End Sub

      Private Sub Register(ByVal type_name As String, ByVal name As String, ByVal nickname As String, ByVal description As String)
        m_params.Add(New GH_Param(type_name, name, nickname, description, GH_ParamAccess.tree))
      End Sub

      Public Sub Register_PointParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Point", name, nickname, description)
      End Sub

      Public Sub Register_DoubleParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Number", name, nickname, description)
      End Sub

      Public Sub Register_IntegerParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Integer", name, nickname, description)
      End Sub

      Public Sub Register_LineParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Line", name, nickname, description)
      End Sub

      Public Sub Register_CurveParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Curve", name, nickname, description)
      End Sub

      Public Sub Register_MeshParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Mesh", name, nickname, description)
      End Sub

      Public Sub Register_SurfaceParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Surface", name, nickname, description)
      End Sub

      Public Sub Register_BoxParam(ByVal name As String, ByVal nickname As String, ByVal description As String)
        Register("Box", name, nickname, description)
      End Sub
    End Class
  End Class

  Public Interface IGH_DataAccess
    Function GetData(Of T)(ByVal index As Integer, ByRef destination As T) As Boolean
    Function GetDataList(Of T)(ByVal index As Integer, ByVal list As List(Of T)) As Boolean
    Function SetData(ByVal index As Integer, ByVal data As Object) As Boolean
    Function SetDataList(ByVal index As Integer, ByVal data As IEnumerable) As Boolean
    Function SetDataTree(Of T)(ByVal index As Integer, ByVal tree As DataTree(Of T)) As Boolean
    Function ParameterTargetPath(ByVal index As Integer) As GH_Path
    Function Util_CountNullRefs(Of T)(ByVal list As List(Of T)) As Integer
    Function Util_CountNonNullRefs(Of T)(ByVal list As List(Of T)) As Integer
    Function Util_RemoveNullRefs(Of T)(ByVal list As List(Of T)) As List(Of T)
  End Interface

  ''' <summary>The data access of one solve: inputs read from the parameters' data (or their defaults),
  ''' outputs written into the output parameters at once, all in branch {0}.</summary>
  Friend Class GH_DataAccess
    Implements IGH_DataAccess

    Private ReadOnly m_component As GH_Component

    Public Sub New(ByVal component As GH_Component)
      m_component = component
    End Sub

    Private Function Items(ByVal index As Integer) As List(Of Object)
      Dim param As IGH_Param = m_component.Params.Input(index)
      Dim all As List(Of Object) = param.VolatileData.AllData()
      If all.Count = 0 AndAlso param.PersistentData IsNot Nothing Then all.Add(param.PersistentData)
      Return all
    End Function

    Private Shared Function Convert(Of T)(ByVal item As Object) As T
      If TypeOf item Is T Then Return DirectCast(item, T)
      Return DirectCast(Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(item, GetType(T)), T)
    End Function

    Public Function GetData(Of T)(ByVal index As Integer, ByRef destination As T) As Boolean Implements IGH_DataAccess.GetData
      Dim all As List(Of Object) = Items(index)
      If all.Count = 0 OrElse all(0) Is Nothing Then Return False
      Dim item As Object = all(0)
      If TypeOf item Is OnPlane Then item = New OnPlane(DirectCast(item, OnPlane))
      destination = Convert(Of T)(item)
      Return True
    End Function

    Public Function GetDataList(Of T)(ByVal index As Integer, ByVal list As List(Of T)) As Boolean Implements IGH_DataAccess.GetDataList
      Dim all As List(Of Object) = Items(index)
      If all.Count = 0 Then Return False
      For Each item As Object In all
        list.Add(If(item Is Nothing, Nothing, Convert(Of T)(item)))
      Next
      Return True
    End Function

    ''' <summary>Geometry that a component may go on to change is copied as it is set.</summary>
    Private Shared Function Snapshot(ByVal data As Object) As Object
      If TypeOf data Is OnPolyline Then Return New Types.GH_Curve(New OnPolylineCurve(DirectCast(data, OnPolyline)))
      If TypeOf data Is On3dPoint Then Return New Types.GH_Point(New On3dPoint(DirectCast(data, On3dPoint)))
      Return data
    End Function

    Public Function SetData(ByVal index As Integer, ByVal data As Object) As Boolean Implements IGH_DataAccess.SetData
      m_component.Params.Output(index).VolatileData.Add(Snapshot(data), ParameterTargetPath(index))
      Return True
    End Function

    Public Function SetDataList(ByVal index As Integer, ByVal data As IEnumerable) As Boolean Implements IGH_DataAccess.SetDataList
      Dim tree As DataTree(Of Object) = m_component.Params.Output(index).VolatileData
      tree.EnsurePath(ParameterTargetPath(index))
      For Each item As Object In data
        tree.Add(Snapshot(item), ParameterTargetPath(index))
      Next
      Return True
    End Function

    Public Function SetDataTree(Of T)(ByVal index As Integer, ByVal tree As DataTree(Of T)) As Boolean Implements IGH_DataAccess.SetDataTree
      Dim target As DataTree(Of Object) = m_component.Params.Output(index).VolatileData
      For Each path As GH_Path In tree.Paths
        target.EnsurePath(path)
        For Each item As T In tree.Branch(path)
          target.Add(item, path)
        Next
      Next
      Return True
    End Function

    Public Function ParameterTargetPath(ByVal index As Integer) As GH_Path Implements IGH_DataAccess.ParameterTargetPath
      ' This is always {0} in this stub, unlike Grasshopper, where the path depends on the current
      ' iteration and the input data structure.
      Return New GH_Path(0)
    End Function

    Public Function Util_CountNullRefs(Of T)(ByVal list As List(Of T)) As Integer Implements IGH_DataAccess.Util_CountNullRefs
      Return list.Count - Util_CountNonNullRefs(list)
    End Function

    Public Function Util_CountNonNullRefs(Of T)(ByVal list As List(Of T)) As Integer Implements IGH_DataAccess.Util_CountNonNullRefs
      Return list.Where(Function(item) item IsNot Nothing).Count()
    End Function

    Public Function Util_RemoveNullRefs(Of T)(ByVal list As List(Of T)) As List(Of T) Implements IGH_DataAccess.Util_RemoveNullRefs
      Return list.Where(Function(item) item IsNot Nothing).ToList()
    End Function
  End Class

  '**********************************************************************************
  ' Variable parameters
  '**********************************************************************************
  Public Enum GH_VarParamSide
    Input
    Output
  End Enum

  Public Class GH_VarParamEventArgs
    Inherits EventArgs

    Public ReadOnly Side As GH_VarParamSide, Index As Integer

    Public Sub New(ByVal side As GH_VarParamSide, ByVal index As Integer)
      Me.Side = side
      Me.Index = index
    End Sub
  End Class

  Public Interface IGH_VarParamComponent
    ReadOnly Property IsInputVariable As Boolean
    ReadOnly Property IsOutputVariable As Boolean
    Function IsVariableParam(ByVal e As GH_VarParamEventArgs) As Boolean
    Function ConstructVariable(ByVal e As GH_VarParamEventArgs) As IGH_Param
    Sub ManagerConstructed(ByVal side As GH_VarParamSide, ByVal manager As Grasshopper.GUI.GH_VariableParameterManager)
    Sub ParametersModified(ByVal side As GH_VarParamSide)
  End Interface

  ''' <summary>Names new parameters from a format and a start number.</summary>
  Public Class GH_IncrementalParamNameConstructor
    Public ReadOnly Format As String, Start As Integer

    Public Sub New(ByVal format As String, ByVal start As Integer)
      Me.Format = format
      Me.Start = start
    End Sub
  End Class

End Namespace

Namespace Grasshopper.Kernel.Parameters

  Public Class Param_Point
    Inherits GH_Param

    Public Sub New()
      MyBase.New("Point", "Point", "Pt", "", GH_ParamAccess.item)
    End Sub
  End Class

  Public Class Param_Curve
    Inherits GH_Param

    Public Sub New()
      MyBase.New("Curve", "Curve", "Crv", "", GH_ParamAccess.item)
    End Sub
  End Class

End Namespace

Namespace Grasshopper.GUI

  ''' <summary>The host's manager of a variable-parameter component's inputs or outputs.</summary>
  Public Class GH_VariableParameterManager
    Private ReadOnly m_component As Grasshopper.Kernel.GH_Component
    Private ReadOnly m_side As Grasshopper.Kernel.GH_VarParamSide

    Public Property NameConstructor As Grasshopper.Kernel.GH_IncrementalParamNameConstructor

    Public Sub New(ByVal component As Grasshopper.Kernel.GH_Component, ByVal side As Grasshopper.Kernel.GH_VarParamSide)
      m_component = component
      m_side = side
      VarComponent.ManagerConstructed(side, Me)
    End Sub

    Private ReadOnly Property VarComponent As Grasshopper.Kernel.IGH_VarParamComponent
      Get
        Return DirectCast(m_component, Grasshopper.Kernel.IGH_VarParamComponent)
      End Get
    End Property

    Private ReadOnly Property List As List(Of Grasshopper.Kernel.IGH_Param)
      Get
        Return If(m_side = Grasshopper.Kernel.GH_VarParamSide.Input, m_component.Params.Input, m_component.Params.Output)
      End Get
    End Property

    ''' <summary>Inserts a new parameter at index; False where that side is not variable.</summary>
    Public Function InsertParameter(ByVal index As Integer) As Boolean
      Dim variable As Boolean = If(m_side = Grasshopper.Kernel.GH_VarParamSide.Input, VarComponent.IsInputVariable, VarComponent.IsOutputVariable)
      If Not variable Then Return False
      List.Insert(index, VarComponent.ConstructVariable(New Grasshopper.Kernel.GH_VarParamEventArgs(m_side, index)))
      VarComponent.ParametersModified(m_side)
      Return True
    End Function

    ''' <summary>Removes the parameter at index; False where the component does not allow it.</summary>
    Public Function RemoveParameter(ByVal index As Integer) As Boolean
      If Not VarComponent.IsVariableParam(New Grasshopper.Kernel.GH_VarParamEventArgs(m_side, index)) Then Return False
      List.RemoveAt(index)
      VarComponent.ParametersModified(m_side)
      Return True
    End Function
  End Class

End Namespace
