' Stand-in for the node editor's data trees (Grasshopper.DataTree and Grasshopper.Kernel.Data.GH_Path),
' which cannot be had here: branches of items, each under a path such as {0;3}.
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Data

  Public Class GH_Path
    Private ReadOnly m_indices As Integer()

    Public Sub New(ByVal ParamArray indices As Integer())
      m_indices = indices
    End Sub

    Public Function AppendElement(ByVal index As Integer) As GH_Path
      Return New GH_Path(m_indices.Concat({index}).ToArray())
    End Function

    Public Function Dimension(ByVal index As Integer) As Integer
      Return m_indices(index)
    End Function

    Public Overrides Function ToString() As String
      Return "{" & String.Join(";", m_indices) & "}"
    End Function
  End Class

End Namespace

Namespace Grasshopper

  Public Class DataTree(Of T)
    Private ReadOnly m_paths As New List(Of GH_Path)
    Private ReadOnly m_branches As New Dictionary(Of String, List(Of T))

    ''' <summary>
    ''' In this stub, paths keep the order in which they were first added, unlike Grasshopper's
    ''' DataTree, which keeps its paths sorted.
    ''' </summary>
    Public ReadOnly Property Paths As IList(Of GH_Path)
      Get
        Return m_paths.AsReadOnly()
      End Get
    End Property

    Public Function Branch(ByVal path As GH_Path) As List(Of T)
      Return m_branches(path.ToString())
    End Function

    Public Sub EnsurePath(ByVal path As GH_Path)
      If m_branches.ContainsKey(path.ToString()) Then Return
      m_paths.Add(path)
      m_branches.Add(path.ToString(), New List(Of T))
    End Sub

    Public Sub Add(ByVal item As T, ByVal path As GH_Path)
      EnsurePath(path)
      Branch(path).Add(item)
    End Sub

    ''' <summary>Adds onto the last branch, or onto {0} when there is none.</summary>
    Public Sub Add(ByVal item As T)
      Add(item, If(m_paths.Count = 0, New GH_Path(0), m_paths(m_paths.Count - 1)))
    End Sub

    Public Function AllData() As List(Of T)
      Return m_paths.SelectMany(Function(p) Branch(p)).ToList()
    End Function

    Public ReadOnly Property DataCount As Integer
      Get
        Return m_branches.Values.Sum(Function(b) b.Count)
      End Get
    End Property

    Public Sub Clear()
      m_paths.Clear()
      m_branches.Clear()
    End Sub
  End Class

End Namespace
