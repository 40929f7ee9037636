' A collection of ExProperty items identified by namespace URN and local name. Every Add overload
' goes through AddPrefix. AddPrefix gives the new item the prefix of an existing item with the
' same URN; otherwise it creates a new three-letter lowercase prefix from counters stored on the
' instance. Lookup by URN and name ignores case, but removal by URN and name is case-sensitive and
' removes only the first match.
Imports Exchange2007.ExDAV

Namespace ExDAV
Public Class ExProperties : Inherits ExDAVCollection
    ''' <summary>
    ''' Character codes 97 to 122 (a to z) for the three letters of the last generated prefix. They
    ''' start at zero, so the first AddPrefix call resets them to 97.
    ''' </summary>
    Private iLastPrefix1, iLastPrefix2, iLastPrefix3 As Integer
    Default Public Overloads Property Item(ByVal Index As Integer) As ExProperty
        Get
            Return CType(List(Index), ExProperty)
        End Get
        Set(ByVal Value As ExProperty)
            List(Index) = Value
        End Set
    End Property

    Default Public Overloads ReadOnly Property Item(ByVal sURN As String, ByVal sLocalName As String) As ExProperty
        Get
            Dim oExProp As ExProperty

            For Each oExProp In List
                ' Ignores case in both parts and returns the first match, or Nothing if none
                ' matches.
                If oExProp.URN.ToLower = sURN.ToLower And _
                    oExProp.LocalName.ToLower = sLocalName.ToLower Then
                    Return oExProp
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public Overloads Function Add(ByVal ExProp As ExProperty) As ExProperty
        Return AddPrefix(ExProp)
    End Function

    Public Overloads Function Add(ByVal sURN As String, ByVal sLocalName As String, ByVal sValue As String) As ExProperty
        Dim oExProp As New ExProperty
        oExProp.LocalName = sLocalName
        oExProp.URN = sURN
        oExProp.Value = sValue
        Return AddPrefix(oExProp)
    End Function

    Public Overloads Function Add(ByVal sURN As String, ByVal sLocalName As String) As ExProperty
        ' The property gets an empty string as its value.
        Return Add(sURN, sLocalName, "")
    End Function

    Public Function GetProperty(ByVal sURN As String, ByVal sLocalName As String) As ExProperty
        Return Me(sURN, sLocalName)
    End Function
    Private Function AddPrefix(ByVal ExProp As ExProperty) As ExProperty
        Dim oExProp As ExProperty

        If iLastPrefix1 > 122 Or iLastPrefix1 < 97 Then iLastPrefix1 = 97
        If iLastPrefix2 > 122 Or iLastPrefix2 < 97 Then iLastPrefix2 = 97
        If iLastPrefix3 > 122 Or iLastPrefix3 < 97 Then iLastPrefix3 = 97

        ' Clears any prefix the caller set, so the prefix is always worked out again here.
        ExProp.SetPrefix("")
        For Each oExProp In List
            ' This URN match is case-sensitive. Items with the same URN already share one prefix,
            ' so it makes no difference which match sets it.
            If oExProp.URN = ExProp.URN Then
                ExProp.SetPrefix(oExProp.Prefix)
            End If
        Next
        If ExProp.Prefix = "" Then
            ' Counts like an odometer from the last letter. For example, counters 97,97,122
            ' ("aaz") roll over to 97,98,97, giving "aba". The very first generated prefix is
            ' "aab".
            iLastPrefix3 += 1
            If iLastPrefix3 > 122 Then
                iLastPrefix3 = 97
                iLastPrefix2 += 1
                If iLastPrefix2 > 122 Then
                    iLastPrefix2 = 97
                    iLastPrefix1 += 1
                End If
            End If
            ExProp.SetPrefix(Chr(iLastPrefix1) & Chr(iLastPrefix2) & Chr(iLastPrefix3))
        End If

        ' The value returned by the base Add is used as an index into this collection, so the
        ' caller gets back the stored item.
        Return Me(MyBase.Add(ExProp))
    End Function

    Public Sub SetPropsAsString(ByVal sURN As String, ByVal sLocalNames() As String, ByVal sNewValues() As String)
        Dim bNullValues As Boolean
        Dim i As Integer
        Dim iLastIndex As Integer
        Dim sLocalName As String
        Dim sValue As String

        If sNewValues Is Nothing Then
            bNullValues = False
        Else
            bNullValues = True
        End If

        If bNullValues Then
            ' Values past the last name are ignored. A name with no matching value gets "". For
            ' example, three names and two values give the third property an empty value.
            iLastIndex = sNewValues.GetUpperBound(0)
        Else
            iLastIndex = -1
        End If

        i = 0
        For Each sLocalName In sLocalNames
            'set entity property to specified value 
            If bNullValues And i <= iLastIndex Then
                sValue = sNewValues(i)
            Else
                ' default value
                sValue = ""
            End If
            ' Adds a new item and does not replace an existing one with the same URN and name.
            Add(sURN, sLocalName, sValue)

            i = i + 1
        Next

    End Sub

    Public Sub SetPropsAsString(ByVal sURN As String, ByVal sLocalNames() As String)
        Dim sLocalName As String

        For Each sLocalName In sLocalNames
            Add(sURN, sLocalName)
        Next
    End Sub

    Public Overloads Sub Remove(ByVal i As Integer)
        ' An index outside 0 to Count-1 raises VB error 1 and removes nothing.
        If i > Count - 1 Or i < 0 Then
            Err.Raise(1)
            Exit Sub
        End If

        RemoveAt(i)
    End Sub

    Public Overloads Sub Remove(ByVal oExProp As ExProperty)
        MyBase.Remove(oExProp)
    End Sub

    Public Overloads Sub Remove(ByVal sURN As String, ByVal sLocalName As String)
        Dim i, iStartIndex, iEndIndex As Integer
        Dim oExProp As ExProperty

        iEndIndex = List.Count - 1
        iStartIndex = 0
        For i = iStartIndex To iEndIndex
            oExProp = CType(MyBase.Item(i), ExProperty)
            If oExProp.URN = sURN And oExProp.LocalName = sLocalName Then
                ' Exit For is needed because the list shrinks after RemoveAt while the loop bound
                ' stays fixed. Without it, later indexes would shift or run past the end.
                RemoveAt(i)
                Exit For
            End If
        Next
    End Sub

End Class
End Namespace
