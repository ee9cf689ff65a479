' Stand-in for the node editor's file chunks (GH_IO.Serialization), which cannot be had here: a chunk
' of named items that the host writes a component into on save and reads it back from on open.
Namespace GH_IO.Serialization

  Public Interface GH_IWriter
    Sub SetBoolean(ByVal item_name As String, ByVal item_value As Boolean)
  End Interface

  Public Interface GH_IReader
    Function ItemExists(ByVal item_name As String) As Boolean
    Function GetBoolean(ByVal item_name As String) As Boolean
  End Interface

  Public Class GH_Chunk
    Implements GH_IWriter, GH_IReader

    Private ReadOnly m_items As New Dictionary(Of String, Object)

    Public Sub SetBoolean(ByVal item_name As String, ByVal item_value As Boolean) Implements GH_IWriter.SetBoolean
      m_items(item_name) = item_value
    End Sub

    Public Function ItemExists(ByVal item_name As String) As Boolean Implements GH_IReader.ItemExists
      Return m_items.ContainsKey(item_name)
    End Function

    Public Function GetBoolean(ByVal item_name As String) As Boolean Implements GH_IReader.GetBoolean
      Return DirectCast(m_items(item_name), Boolean)
    End Function
  End Class

End Namespace
