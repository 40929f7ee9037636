Imports System
Imports System.Web
Imports System.Web.Caching
Imports System.Web.Services
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Inbox is the first member, so an unassigned ExchangeType variable means Inbox.
''' </summary>
Public Enum ExchangeType
    Inbox
    Calendar
End Enum

Public Class OpenExchange2007
    Inherits System.Web.UI.Page

#Region " Page Events "

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        Dim exContent As Exchange2007
        Dim extype As ExchangeType

        Try
            If Not IsPostBack Then

                ' Only the value calendar selects the calendar view. Any other or missing url
                ' value leaves the Inbox default.
                If (Request.QueryString("url") = "calendar") Then
                    extype = ExchangeType.Calendar
                End If
                exContent = New Exchange2007()
                exContent.Init()
                ' Clearing first discards earlier page output, so the response holds only the
                ' fetched contents.
                Response.Clear()
                Response.Write(exContent.GetExchangeContents(extype))

            End If
        Catch ex As Exception
            ' On postbacks nothing is written. Failures show only the encoded message.
            Response.Write(HttpUtility.HtmlEncode(ex.Message))
        End Try
    End Sub

#End Region

End Class
