Imports System.xml
Imports System.Net
Imports System.IO

Namespace ExDAV
''' <summary>
''' This class defines all of the parameters needed for an ExDAV request
''' </summary>
Public Class ExRequest
    Inherits MarshalByRefObject

    ''' <summary>
    ''' This determines the Depth of the request, and corresponds to the HTTP Header "Depth"
    ''' </summary>
    ''' <remarks>
    ''' Enumeration 'ExRequestDepths':<br/>
    ''' [RootOnly = 0]<br/>
    ''' [ImmediateChildrenWithRoot = 1]<br/>
    ''' [ImmediateChildrenWithoutRoot = 2]<br/>
    ''' [AllChildrenWithRoot = 3]<br/>
    ''' [AllChildrenWithoutRoot = 4]<br/>
    ''' [NullDepth = 5]
    ''' </remarks>
    Public Enum ExRequestDepths
        RootOnly = 0
        ImmediateChildrenWithRoot = 1
        ImmediateChildrenWithoutRoot = 2
        AllChildrenWithRoot = 3
        AllChildrenWithoutRoot = 4
        NullDepth = 5
    End Enum
    ''' <summary>
    ''' Holds the request's URI
    ''' </summary>
    Private m_URI As Uri
    ''' <summary>
    ''' Holds the depth of the request (as a string)
    ''' </summary>
    Private m_Depth As String = "1"
    ''' <summary>
    ''' Holds the collection of properties to be searched for/searched on
    ''' </summary>
    Private m_ExProps As ExProperties = New ExProperties
    ''' <summary>
    ''' Holds the NetworkCredential for Authentication, default to Default
    ''' </summary>
    Private m_Credential As NetworkCredential = CredentialCache.DefaultCredentials
    ''' <summary>
    ''' Default Sub New
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Holds the URI of the Request
    ''' </summary>
    Public Property uURI() As Uri
        Get
            Return m_URI
        End Get
        Set(ByVal Value As Uri)
            If Strings.Right(Value.ToString, 1) <> "/" Then
                Value = New Uri(Value.ToString & "/")
            End If
            m_URI = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the Collection of ExProperty objects that plan to be searched on
    ''' </summary>
    Public Property ExProps() As ExProperties
        Get
            Return m_ExProps
        End Get
        Set(ByVal Value As ExProperties)
            m_ExProps = Value
        End Set
    End Property
    ''' <summary>
    ''' Sets the Request Depth as an enumeration to make it simpler
    ''' </summary>
    ''' <remarks>Enumeration 'ExRequestDepths':<br/>
    ''' [RootOnly = 0]<br/>
    ''' [ImmediateChildrenWithRoot = 1]<br/>
    ''' [ImmediateChildrenWithoutRoot = 2]<br/>
    ''' [AllChildrenWithRoot = 3]<br/>
    ''' [AllChildrenWithoutRoot = 4]<br/>
    ''' [NullDepth = 5]
    ''' </remarks>
    Public Property Depth() As ExRequestDepths
        Get
            Return CType(m_Depth, ExRequestDepths)
        End Get
        Set(ByVal Value As ExRequestDepths)
            m_Depth = CType(Value, String)
        End Set
    End Property

    ''' <summary>
    ''' Holds the NetworkCredentials for Web Request Authentication.
    ''' </summary>
    ''' <value>A System.Net.NetworkCredential</value>
    Public Property Credential() As NetworkCredential
        Get
            Return m_Credential
        End Get
        Set(ByVal Value As NetworkCredential)
            m_Credential = Value
        End Set
    End Property

    ''' <summary>
    ''' Groups Common Exception handling code.  Calls the Web Request and returns 
    ''' </summary>
    ''' <param name="arrData">Input: Data to happen</param>
    ''' <param name="HTTPRequest">Input: WebRequest to request</param>
    ''' <returns>ExResponse</returns>
    Friend Function GetDAVResponse(ByVal arrData() As Byte, ByVal HTTPRequest As WebRequest) As ExResponse
        Dim Resp As HTTPWebResponse 'WebResponse casted to HTTPWebResponse
        Dim oWebResponse As WebResponse       'Obtained WebResponse local var

        Dim rstStream As IO.Stream '  Stuffs we are going to stream back to the client
        Dim reader As System.IO.StreamReader

        Dim myStatusCode As String = ""
        Dim myStatusDesc As String = ""
        Dim sResponseXML As String
        Try
            'if we have post data, submit it into the stream
            If Not arrData Is Nothing Then
                Dim myStream As Stream = HTTPRequest.GetRequestStream()
                myStream.Write(arrData, 0, arrData.Length)
                myStream.Close()
            End If
            System.Threading.Thread.Sleep(500)
            oWebResponse = HTTPRequest.GetResponse
            Resp = CType(oWebResponse, HTTPWebResponse)


            'Load XML response
            rstStream = oWebResponse.GetResponseStream
            reader = New System.IO.StreamReader(rstStream)
            sResponseXML = reader.ReadToEnd
            reader.Close()
            If sResponseXML = "" Then sResponseXML = "<?xml version=""1.0"" ?><NoResponse></NoResponse>" '----- This is where we are getting the unintelligible nothing response
            Return New ExResponse(m_URI, sResponseXML, CType(Resp.StatusCode, String), Resp.StatusDescription, Resp)
        Catch WebEx As WebException
            'Collect Status codes if we can:
            Resp = CType(WebEx.Response, HTTPWebResponse)
            If Not Resp Is Nothing Then
                myStatusCode = CType(Resp.StatusCode, String)
                myStatusDesc = Resp.StatusDescription
            End If
            'Create a false response if we can't get one:
            ' I pass the status code up as an XL attribute
            sResponseXML = "<?xml version=""1.0"" ?><EXDAVError type=""WebRequest Error""><Code>" _
                  & myStatusCode & _
                  "</Code><Description>" & _
                  myStatusDesc & _
                  "</Description><Message>" & _
                  WebEx.Message & _
                  "</Message></EXDAVError>"
            Throw New ExDAVException(m_URI, "There was an error processing the web request.  See the ErrXML property for more details.", sResponseXML, Resp)
        Catch Ex As Exception
            sResponseXML = "<?xml version=""1.0"" ?><EXDAVError type=""" & Ex.GetType.Name & """><Message>" & System.Security.SecurityElement.Escape(Ex.Message) & "</Message></EXDAVError>"
            Throw New ExDAVException(m_URI, "There was an error processing the web request.  See the ErrXML property for more details.", sResponseXML)
        End Try
    End Function
    ''' <summary>
    ''' Allows the conversion of a string to a URI to be passed in
    ''' </summary>
    ''' <param name="sURI">Input: the string to be converted to a URI</param>
    Public Sub SetURIAsString(ByVal sURI As String)
        If Not Right(sURI, 1) = "/" Then
            sURI = sURI & "/"
        End If
        m_URI = New Uri(sURI)
    End Sub
    ''' <summary>
    ''' Sets the credentials for the connection to Exchange
    ''' </summary>
    ''' <param name="sUsername">Input: a User name for credentials (for example, NAME\admusr)</param>
    ''' <param name="sPassword">Input: the applicable password for the above username</param>
    ''' <param name="sDomain">Input: usually the same as the Exchange server</param>
    Public Sub SetAuthentication(ByVal sUsername As String, ByVal sPassword As String, ByVal sDomain As String)
        m_Credential = New NetworkCredential(sUsername, sPassword, sDomain)
    End Sub
End Class

End Namespace
