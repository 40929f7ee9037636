' Stand-in for the document portal's plug-in entity (see DocumentHelper.vb).
Namespace MELRILIX.Document.Entity.Admin

    Public Enum SearchPluginType
        Desktop = 1
        Search = 2
    End Enum

    Public Class SearchPluginEntity
        Public SearchpluginName As String
        Public ControlName As String
        Public ControlPath As String
        Public SearchPluginType As SearchPluginType

        Public Sub New(ByVal name As String, ByVal control As String, ByVal path As String, ByVal type As SearchPluginType)
            SearchpluginName = name
            ControlName = control
            ControlPath = path
            SearchPluginType = type
        End Sub
    End Class

End Namespace
