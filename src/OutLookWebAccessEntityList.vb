Imports System.Collections

<Serializable()> _
Public Class OutLookWebAccessEntityList
    Inherits CollectionBase

    Public Sub New()


    End Sub

    ''' <summary>
    ''' Add and Remove work directly on the inner list. Remove deletes only the first matching item
    ''' and does nothing when the item is absent.
    ''' </summary>
    Public Sub Add(ByVal OutLookWebAccessEntity As OutLookWebAccessEntity)
        Me.InnerList.Add(OutLookWebAccessEntity)
    End Sub

    Public Sub Remove(ByVal OutLookWebAccessEntity As OutLookWebAccessEntity)
        Me.InnerList.Remove(OutLookWebAccessEntity)
    End Sub

    ''' <summary>
    ''' Casts back to the entity type. An index outside 0 to Count-1 throws.
    ''' </summary>
    Public Default ReadOnly Property Item(ByVal Index As Integer) As OutLookWebAccessEntity
        Get
            Return DirectCast(Me.InnerList(Index), OutLookWebAccessEntity)
        End Get
    End Property

End Class
