Imports System.Net
Imports System.xml
Imports System.xml.serialization
Imports System.xml.Xsl
Imports System.xml.XPath
Imports System.IO
Imports System.Data.DataSet

Namespace ExDAV
''' <summary>
''' This Class holds the response from calls to ExRequest objects.  Its main function is to
''' reinterpret the returned XML into objects, datasets, etc.
''' </summary>
Public Class ExResponse
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Holds the URI of the requesting URL
    ''' </summary>
    Private m_URI As Uri

    ''' <summary>
    ''' Holds the Status Code of the web request end.  Normally HTTP.
    ''' </summary>
    Private m_StatusCode As String
    ''' <summary>
    ''' Holds the description of the status code
    ''' </summary>
    Private m_StatusDesc As String
    ''' <summary>
    ''' Holds the raw XML response from the server
    ''' </summary>
    Private m_RawXML As String

    ''' <summary>
    ''' Holds the ExObject that GetExObject builds on its first successful call. Later calls return
    ''' this object without running the transform again.
    ''' </summary>
    Private m_ExObject As ExObject
    ''' <summary>
    ''' ExSearcher sets this to Search or Find after a request. A response created any other way
    ''' keeps the enum's zero value, Search.
    ''' </summary>
    Private m_ResultType As ResultType
    Public ReadOnly Property ResponseXML() As String
        Get
            Return m_RawXML
        End Get
    End Property
    Public ReadOnly Property StatCode() As String
        Get
            Return m_StatusCode
        End Get
    End Property
    Public ReadOnly Property StatDesc() As String
        Get
            Return m_StatusDesc
        End Get
    End Property
    Public ReadOnly Property uURI() As Uri
        Get
            Return m_URI
        End Get
    End Property

    Private m_HTTPWebResponse As HttpWebResponse = Nothing

    Public ReadOnly Property HTTPResponse() As HttpWebResponse
        Get
            Return m_HTTPWebResponse
        End Get
    End Property
    ''' <summary>
    ''' GetExObject compares against Find, so only responses from ExSearcher.Find can be turned into
    ''' an ExObject.
    ''' </summary>
    Friend Enum ResultType
        Search
        Find
        Creation
        Update
        Deletion
    End Enum
    Friend Property RequestResultType() As ResultType
        Get
            Return m_ResultType
        End Get
        Set(ByVal Value As ResultType)
            m_ResultType = Value
        End Set
    End Property

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An omitted status code stays "", which makes IsOK return False.
    ''' </summary>
    Public Sub New(ByVal uURI As Uri, ByVal sResponse As String, Optional ByVal sStatCode As String = "", Optional ByVal sStatDesc As String = "", Optional ByVal oResp As HttpWebResponse = Nothing)
        If uURI Is Nothing Then
            m_URI = Nothing
        Else
            m_URI = uURI
        End If

        If oResp Is Nothing Then
            m_HTTPWebResponse = Nothing
        Else
            m_HTTPWebResponse = oResp
        End If
        m_RawXML = sResponse
        m_StatusCode = sStatCode
        m_StatusDesc = sStatDesc
    End Sub

    ''' <summary>
    ''' Loads ExTransform.xslt from the ExDAVServiceURL setting and writes the response URI into its
    ''' RootURL variable. It then copies the response root's attributes onto the stylesheet root,
    ''' runs the transform over the raw XML and deserializes the output into an ExObject. Any
    ''' failure other than an ExDAVException is rethrown as an ExDAVException carrying this
    ''' response's URI and the original message.
    ''' </summary>
    Public Function GetExObject() As ExObject
        If m_ExObject Is Nothing Then
            Dim stylesheet As New XslCompiledTransform
            Dim sw As New StringWriter
            Dim doc As New XmlDocument
            Dim xslDoc As New XmlDocument
            Dim myAttribute As XmlAttribute
            Dim newAttribute As XmlAttribute
            Dim xmlNS As XmlNamespaceManager
            Dim s As String
            Dim node As XmlNode
            Dim docNav As XPathNavigator
            Dim xslNav As XPathNavigator
            Dim serializer As XmlSerializer
            Dim sr As System.IO.StringReader
            Try
                If Not m_ResultType = ResultType.Find Then
                    ' Because the enum's zero value is Search, a response whose RequestResultType
                    ' was never set is rejected here as well.
                    Throw New ExDAVException(New Uri("http://tempuri.org"), "You cannot transform an object from any type of request other than a find")
                End If
                xslDoc.Load(My.Settings.ExDAVServiceURL & "ExTransform.xslt")
                doc.XmlResolver = Nothing
                doc.LoadXml(m_RawXML)
                xmlNS = New XmlNamespaceManager(xslDoc.NameTable)
                xmlNS.AddNamespace("xsl", "http://www.w3.org/1999/XSL/Transform")
                node = xslDoc.SelectSingleNode("//xsl:variable[@name='RootURL']", xmlNS)
                node.Attributes("select").Value = "string('" & Replace(Replace(m_URI.ToString, " ", "%20"), "'", "%27") & "')"
                ' The response root's attributes, including its xmlns declarations, are added to
                ' the stylesheet root, so prefixes that the response declares there are in scope
                ' for the stylesheet's expressions.
                For Each myAttribute In doc.DocumentElement.Attributes
                    newAttribute = xslDoc.createAttribute(myAttribute.Prefix, myAttribute.LocalName, myAttribute.NamespaceURI)
                    newAttribute.Value = myAttribute.Value
                    xslDoc.DocumentElement.Attributes.Append(newAttribute)
                Next
                docNav = doc.CreateNavigator
                xslNav = xslDoc.CreateNavigator
                stylesheet.Load(xslNav)
                stylesheet.Transform(docNav, Nothing, sw)
                s = sw.ToString
                sr = New System.IO.StringReader(s)
                serializer = New XmlSerializer(GetType(ExObject))
                m_ExObject = CType(serializer.Deserialize(sr), ExObject)
            Catch ExDAVerr As ExDAVException
                Throw ExDAVerr
            Catch Ex As Exception
                Throw New ExDAVException(m_URI, Ex.Message)
            End Try
        End If
        If m_ExObject Is Nothing Then
            Return Nothing
        Else
            Return m_ExObject
        End If
    End Function
    ''' <summary>
    ''' Uses the same pipeline as GetExObject, but with DsTransform.xslt, and also sets the
    ''' DataSetName variable and every TableName variable. It has no result-type check and no Try,
    ''' so load, parse and transform errors reach the caller as they are. A new DataSet is built on
    ''' every call.
    ''' </summary>
    Public Function GetDataSet(ByVal strDataSetName As String, ByVal strTableName As String) As DataSet
        Dim ds As New DataSet
        Dim stylesheet As New XslCompiledTransform
        Dim sw As New StringWriter
        Dim doc As New XmlDocument
        Dim xslDoc As New XmlDocument
        Dim myAttribute As XmlAttribute
        Dim newAttribute As XmlAttribute
        Dim xmlNS As XmlNamespaceManager
        Dim sr As System.IO.StringReader
        Dim node As XmlNode
        Dim docNav As XPathNavigator
        Dim xslNav As XPathNavigator

        ' In VB, Nothing compares equal to "", so a Nothing name also gets the default.
        If strDataSetName = "" Then strDataSetName = "DsResponses"
        If strTableName = "" Then strTableName = "Responses"

        ' Names are spliced into string('...') literals, so only letters and underscores are
        ' accepted. For example, "Mail_Items" passes, while "Items2" and "O'Brien" throw.
        If Not ValidateNames(strDataSetName) Then
            Throw New ExDAVException(m_URI, "Invalid Data Set Name.  Only letters and '_' are allowed")
        End If
        If Not ValidateNames(strTableName) Then
            Throw New ExDAVException(m_URI, "Invalid Table Name.  Only letters and '_' are allowed")
        End If

        xslDoc.Load(My.Settings.ExDAVServiceURL & "DsTransform.xslt")
        doc.XmlResolver = Nothing
        doc.LoadXml(m_RawXML)
        xmlNS = New XmlNamespaceManager(xslDoc.NameTable)
        xmlNS.AddNamespace("xsl", "http://www.w3.org/1999/XSL/Transform")
        node = xslDoc.SelectSingleNode("//xsl:variable[@name='RootURL']", xmlNS)
        node.Attributes("select").Value = "string('" & Replace(Replace(m_URI.ToString, " ", "%20"), "'", "%27") & "')"
        node = xslDoc.SelectSingleNode("//xsl:variable[@name='DataSetName']", xmlNS)
        node.Attributes("select").Value = "string('" & strDataSetName & "')"
        For Each node In xslDoc.SelectNodes("//xsl:variable[@name='TableName']", xmlNS)
            node.Attributes("select").Value = "string('" & strTableName & "')"
        Next
        For Each myAttribute In doc.DocumentElement.Attributes
            newAttribute = xslDoc.CreateAttribute(myAttribute.Prefix, myAttribute.LocalName, myAttribute.NamespaceURI)
            newAttribute.Value = myAttribute.Value
            xslDoc.DocumentElement.Attributes.Append(newAttribute)
        Next
        docNav = doc.CreateNavigator
        xslNav = xslDoc.CreateNavigator
        stylesheet.Load(xslNav)
        stylesheet.Transform(docNav, Nothing, sw)
        sr = New System.IO.StringReader(sw.ToString)
        ds.ReadXml(sr)
        Return ds
    End Function
    ''' <summary>
    ''' Each call runs GetDataSet again and wraps the DataSet's XML text. The schema variant below
    ''' does the same with the XSD text.
    ''' </summary>
    Public Function GetDatasetXMLReader(ByVal strDataSetName As String, ByVal strTableName As String) As System.IO.StringReader
        Dim ds As DataSet = GetDataSet(strDataSetName, strTableName)
        Dim sr As New System.IO.StringReader(ds.GetXml)
        Return sr
    End Function
    Public Function GetDatasetSchemaXMLReader(ByVal strDataSetName As String, ByVal strTableName As String) As System.IO.StringReader
        Dim ds As DataSet = GetDataSet(strDataSetName, strTableName)
        Dim sr As New System.IO.StringReader(ds.GetXmlSchema)
        Return sr
    End Function
    ''' <summary>
    ''' Parses the raw XML afresh on each call without resolving external resources, so changes to
    ''' the returned document don't affect this response.
    ''' </summary>
    Public Function GetXMLDOM() As XmlDocument
        Dim doc As New XmlDocument
        doc.XmlResolver = Nothing
        doc.LoadXml(m_RawXML)
        Return doc
    End Function
    ''' <summary>
    ''' Only the first character of the status code is tested. "207" gives "2" and returns True;
    ''' "302", "404", "500" and an empty code all return False.
    ''' </summary>
    Public Function IsOK() As Boolean
        Dim myStatus As String
        myStatus = Left(m_StatusCode, 1)
        If myStatus = "1" Or myStatus = "2" Then
            Return True
        End If
        If myStatus = "3" Or myStatus = "4" Then
            Return False
        End If
        If myStatus = "5" Then
            Return False
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns Nothing when IsOK is False. Otherwise it calls GetExObject, which throws unless this
    ''' response came from a Find.
    ''' </summary>
    Public Function GetNamedProp(ByVal sURN As String, ByVal sLocalName As String) As ExProperty
        If Me.IsOK Then
            Dim myExObj As ExObject = Me.GetExObject
            Dim myExProp As ExProperty = myExObj.ExProps(sURN, sLocalName)
            Return myExProp
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' New Uri throws for a relative or malformed string, leaving the old URI in place.
    ''' </summary>
    Friend Sub SetURIAsString(ByVal NewURI As String)
        m_URI = New Uri(NewURI)
    End Sub
    ''' <summary>
    ''' Replaces only the raw XML text; an ExObject that is already cached is kept.
    ''' </summary>
    Friend Sub SetResponseXML(ByVal NewXML As String, Optional ByVal bAskedFor() As Boolean = Nothing)
        m_RawXML = NewXML
    End Sub
    ''' <summary>
    ''' Char.IsLetter accepts letters from any script. Digits, spaces and punctuation other than '_'
    ''' fail, and an empty string passes.
    ''' </summary>
    Private Function ValidateNames(ByVal s As String) As Boolean
        Dim c As Char
        Dim chars() As Char
        chars = s.ToCharArray
        For Each c In chars
            If Not Char.IsLetter(c) Then
                If Not c = "_"c Then
                    Return False
                End If
            End If
        Next
        Return True
    End Function
End Class

End Namespace
