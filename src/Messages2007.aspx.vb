Imports System.Web
Imports System.Web.UI.WebControls

Public Class Messages2007
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Public WithEvents inboxPluginDiv As System.Web.UI.HtmlControls.HtmlGenericControl

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Created per request in Page_Load and read later by DisplayLabel for the account id, control
    ''' name lookup and user key.
    ''' </summary>
    Private objExchange2007 As Exchange2007 = Nothing

#Region "Page Events"

    ''' <summary>
    ''' Sets up the Exchange object, fetches new mails and binds them. On any failure an empty grid
    ''' is bound and the exception message is reported instead.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            objExchange2007 = New Exchange2007()
            objExchange2007.Init()
            Dim _OWAEntityList As OutLookWebAccessEntityList = objExchange2007.GetNewMails()
            Me.DisplayNewMails(_OWAEntityList)
            ' Called on success too, so the errorMessage script variable is always written, here
            ' holding an empty string.
            Me.DisplayError("")
        Catch ex As Exception
            Me.ShowEmptyGrid()
            Me.DisplayError(ex.Message)
        Finally
            ' Runs after both success and failure. The caption script is registered only when Init
            ' left a non-empty document user id.
            If Not objExchange2007 Is Nothing AndAlso Not String.IsNullOrEmpty(objExchange2007.DocumentUserId) Then
                Me.DisplayLabel()
            End If
        End Try
    End Sub

    Private Sub DisplayLabel()
        Dim _JavaScriptString As String
        Dim tmplink As String

        Dim seSearchPluginEntity As MELRILIX.Document.Entity.Admin.SearchPluginEntity = DocumentHelper.GetPluginDetails(objExchange2007.DocumentAccountId, DocumentHelper.GetControlName(Me), objExchange2007.DocumentUserKey)
        lblTitle.InnerText = seSearchPluginEntity.SearchpluginName
        tmplink = "../desktop/CustomizeControlPage.aspx?pluginname=" & System.Web.HttpUtility.UrlEncode(seSearchPluginEntity.ControlName) & "&pluginpath=" & System.Web.HttpUtility.UrlEncode(seSearchPluginEntity.ControlPath) & "&plugintype=" & System.Web.HttpUtility.UrlEncode(CStr(CInt(seSearchPluginEntity.SearchPluginType)))
        _JavaScriptString = "<script>" & "function NavigateWindowINplugin() { window.parent.location.href = '" & tmplink & "'; }" & "</script>"
        ' The fixed key keeps the script block from being added twice.
        If Not Page.IsClientScriptBlockRegistered("captionClickFunction") Then
            Page.RegisterClientScriptBlock("captionClickFunction", _JavaScriptString)
        End If
    End Sub
#End Region

#Region " Web Form Controls Event Methods "

    Private Sub dgmails_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgmails.ItemDataBound
        Dim i As Integer
        For i = 0 To e.Item.Cells.Count - 1
            ' Every cell, header and footer rows included, gets its trimmed text HTML-decoded as a
            ' tooltip, so &amp; shows as a plain ampersand.
            e.Item.Cells(i).ToolTip = HttpUtility.HtmlDecode(e.Item.Cells(i).Text.Trim)
        Next
    End Sub

#End Region

#Region " Private Methods "

    Private Sub DisplayNewMails(ByVal _OWAEntityList As OutLookWebAccessEntityList)
        ' The shared date format is wrapped into a format string: dd/MM/yyyy becomes
        ' {0:dd/MM/yyyy}.
        CType(dgmails.Columns(1), BoundColumn).DataFormatString = "{0:" & DocumentHelper.DateFormat & "}"
        dgmails.DataSource = _OWAEntityList
        dgmails.DataBind()
        lblNewMails.Text = _OWAEntityList.Count.ToString
        ' With zero mails the inbox link gets no target.
        If (_OWAEntityList.Count > 0) Then
            lnkInbox.NavigateUrl = "OpenExchange2007.aspx?url=inbox"
            'else no hyperlink
        End If
    End Sub

    Private Sub DisplayError(ByVal errorMessage As String)
        ' HTML-encoding then JavaScript-encoding lets the message text sit inside the
        ' single-quoted literal without ending it or the script tag.
        Response.Write(String.Format("<script>var errorMessage = '{0}';</script>", HttpUtility.JavaScriptStringEncode(HttpUtility.HtmlEncode(errorMessage))))
    End Sub


    ''' <summary>
    ''' Binds a fresh empty list so the grid renders with no rows.
    ''' </summary>
    Private Sub ShowEmptyGrid()
        Dim _OWAEntityList As New OutLookWebAccessEntityList
        dgmails.DataSource = _OWAEntityList
        dgmails.DataBind()
    End Sub


#End Region

End Class
