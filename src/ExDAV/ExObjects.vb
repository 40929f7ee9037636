Imports System.Collections

Namespace ExDAV
    ' Represents a collection of ExObject objects.
    Public Class ExObjects
        Inherits ExDAVCollection

        ' ExObject class members
        Default Public Property Item(ByVal Index As Integer) As ExObject
            Get
                Return DirectCast(MyBase.List(Index), ExObject)
            End Get
            Set(ByVal Value As ExObject)
                MyBase.List(Index) = Value
            End Set
        End Property

        ' Adds the specified object to the list.
        ' The index of where the object was added.
        Public Overloads Function Add( _
        ByVal shRef As String, _
        ByVal sID As String, _
        ByVal bIsFolder As Boolean, _
        ByVal sContentClass As String) As Integer
            Dim oe As New ExObject(shRef, sID, bIsFolder, sContentClass)
            Return MyBase.Add(oe)
        End Function

    End Class


    Public Class ExDAVCollection
        Inherits MarshalByRefObject
        Implements IList
        'Standard implementation of the ICollection and IList interfaces
        'The methods below expose the underlying ArrayList
        'Sorting, searching, and array related methods are delegated

        'A standard ArrayList is used to hold the items for this collection.

        Private m_list As ArrayList
        Private m_size As Int32 '' count of elements in collection

        ' Initializes a new instance of the 
        ' ExDAVCollection class.
        Public Sub New()
            m_list = New ArrayList
        End Sub

        ' Copies the contents of this collection to 
        ' an one-dimensional Array.
        Public Sub CopyTo(ByVal arr As Array, ByVal index As Int32) Implements ICollection.CopyTo
            Dim i As Int32
            For i = 0 To m_size - 1
                arr.SetValue(m_list(i), index + i)
            Next i
        End Sub

        ' Gets the number of elements actually
        ' contained in the collection.
        Public ReadOnly Property Count() As Int32 Implements ICollection.Count
            Get
                Return m_size
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
            Get
                Return m_list.SyncRoot
            End Get
        End Property

        ' IsSynchronized
        ' Gets a value indicating whether access to the 
        ' collection is synchronized. This collection is mutable, but not thread safe.
        Public ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
            Get
                Return False
            End Get
        End Property

        ' Returns an enumerator that can iterate 
        ' through the collection.
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New ExObjectEnumerator(Me)
        End Function

        Friend Function GetElement(ByVal i As Int32) As Object
            Return m_list(i Mod m_list.Count)
        End Function

        'ExObjectEnumerator class to implement the IEnumerator interface
        Public Class ExObjectEnumerator
            Implements IEnumerator
            Friend Sub New(ByVal oc As ExDAVCollection)
                m_exoc = oc
                m_index = 0
                currentElement = m_exoc.m_list
                If m_exoc.m_size = 0 Then m_index = -1
            End Sub

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If m_index < 0 Then
                    currentElement = m_exoc.m_list
                    Return False
                Else
                    currentElement = m_exoc.GetElement(m_index)
                    m_index += 1
                    If m_index = m_exoc.m_size Then m_index = -1
                    Return True
                End If
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                If (m_exoc.m_size = 0) Then
                    m_index = -1
                Else
                    m_index = 0
                End If
                currentElement = m_exoc.m_list
            End Sub

            Public ReadOnly Property Current() As Object Implements IEnumerator.Current
                Get
                    If (currentElement Is m_exoc.m_list) Then
                        If (m_index = 0) Then
                            Throw New InvalidOperationException("Invalid Operation")
                        Else
                            Throw New InvalidOperationException("Invalid operation")
                        End If
                    End If
                    Return currentElement
                End Get
            End Property

            Private m_exoc As ExDAVCollection
            Private m_index As Int32
            Private currentElement As Object
        End Class

        ' Removes the object at the specified index from the collection.
        Public Sub RemoveAt(ByVal index As Int32) Implements IList.RemoveAt
            m_list.RemoveAt(index)
            m_size -= 1
        End Sub

        ' Removes the specified object from the collection.
        Public Overridable Sub Remove(ByVal o As Object) Implements IList.Remove
            If Not m_list.Contains(o) Then Return
            m_list.Remove(o)
            m_size -= 1
        End Sub


        ' Inserts the specified object at the specified location
        ' within the collection. A return value is not possible
        ' with this method.
        Public Sub Insert( _
        ByVal index As Int32, ByVal o As Object) Implements IList.Insert
            m_list.Insert(index, o)
            m_size += 1
        End Sub

        ' Removes all elements from the collection.
        Public Sub Clear() Implements IList.Clear
            m_list = New ArrayList
            m_size = 0
        End Sub

        ' Checks to see if the object is contained in the collection.
        Public Function Contains(ByVal o As Object) As Boolean Implements IList.Contains
            Return m_list.Contains(o)
        End Function

        ' Adds the specified object to the collection.
        Public Overridable Function Add(ByVal o As Object) As Int32 Implements IList.Add
            m_size += 1
            Return m_list.Add(o)
        End Function

        ' Returns the index of the object specified, if it is found in the collection.
        Public Function IndexOf(ByVal o As Object) As Int32 Implements IList.IndexOf
            Return m_list.IndexOf(o)
        End Function

        ' Gets or sets the object specified by the index parameter.
        Protected Overridable Property Item(ByVal index As Int32) As Object Implements IList.Item
            Get
                Return m_list(index)
            End Get
            Set(ByVal Value As Object)
                m_list(index) = Value
            End Set
        End Property

        ' Gets a value indicating whether the collection is 
        ' a fixed size.
        Public ReadOnly Property IsFixedSize() As Boolean Implements IList.IsFixedSize
            Get
                Return False '' We want extensibility for the DAV methods
            End Get
        End Property

        ' Gets a value indicating whether the collection 
        ' is a read-only collection.
        Public ReadOnly Property IsReadOnly() As Boolean Implements IList.IsReadOnly
            Get
                Return False
            End Get
        End Property

        Friend ReadOnly Property List() As ArrayList
            Get
                Return m_list
            End Get
        End Property

    End Class

End Namespace
