Namespace ExDAV
Public Class DepthTranslater
    ''' <summary>
    ''' Maps each depth value to the text sent in a WebDAV Depth header; NullDepth gives the empty
    ''' string, which ExSearcher treats as "send no Depth header". A value not listed falls out of
    ''' the Select and returns Nothing.
    ''' </summary>
    Public Function GetStringFromDepth(ByVal eDepth As ExRequest.ExRequestDepths) As String
        Select Case eDepth
            Case ExRequest.ExRequestDepths.NullDepth
                Return ""
            Case ExRequest.ExRequestDepths.RootOnly
                Return "0"
            Case ExRequest.ExRequestDepths.ImmediateChildrenWithRoot
                Return "1"
            Case ExRequest.ExRequestDepths.ImmediateChildrenWithoutRoot
                Return "1,noroot"
            Case ExRequest.ExRequestDepths.AllChildrenWithRoot
                Return "infinity"
            Case ExRequest.ExRequestDepths.AllChildrenWithoutRoot
                Return "infinity,noroot"
        End Select
    End Function
    ''' <summary>
    ''' Reverses GetStringFromDepth, so each of the six strings maps back to its enum member. Any
    ''' other string, such as "Infinity" or "2", falls out of the Select and returns the enum's
    ''' default zero value.
    ''' </summary>
    Public Function GetDepthFromString(ByVal sDepth As String) As ExRequest.ExRequestDepths
        Select Case sDepth
            Case ""
                Return ExRequest.ExRequestDepths.NullDepth
            Case "0"
                Return ExRequest.ExRequestDepths.RootOnly
            Case "1"
                Return ExRequest.ExRequestDepths.ImmediateChildrenWithRoot
            Case "1,noroot"
                Return ExRequest.ExRequestDepths.ImmediateChildrenWithoutRoot
            Case "infinity"
                Return ExRequest.ExRequestDepths.AllChildrenWithRoot
            Case "infinity,noroot"
                Return ExRequest.ExRequestDepths.AllChildrenWithoutRoot
        End Select
    End Function
End Class
End Namespace
