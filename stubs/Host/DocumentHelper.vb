' Stand-in for the document portal that hosts the plug-in (the real portal can't be had here):
' only the helpers and the entity that the plug-in's pages call, with a fixed table of plug-ins.
Imports System.IO
Imports MELRILIX.Document.Entity.Admin

Public Class DocumentHelper

    ''' <summary>The portal's date-and-time format, used for the dates the plug-ins show.</summary>
    Public Const DateFormat As String = "dd/MM/yyyy HH:mm"

    ''' <summary>The portal's registered plug-ins: display name, control name, path, type.</summary>
    Private Shared ReadOnly Plugins As SearchPluginEntity() = { _
        New SearchPluginEntity("Exchange 2007 new mails", "Messages2007", "Exchange2007/Messages2007.aspx", SearchPluginType.Desktop)}

    Public Shared Function GetControlName(ByVal page As System.Web.UI.Page) As String
        Return Path.GetFileNameWithoutExtension(page.Request.Path)
    End Function

    Public Shared Function GetPluginDetails(ByVal accountId As String, ByVal controlName As String, ByVal userKey As String) As SearchPluginEntity
        For Each plugin As SearchPluginEntity In Plugins
            If String.Equals(plugin.ControlName, controlName, StringComparison.OrdinalIgnoreCase) Then Return plugin
        Next
        Return Nothing
    End Function

End Class
