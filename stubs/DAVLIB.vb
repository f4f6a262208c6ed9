' Small working replacement for the PriraTo DAVLIB WebDAV client, which is not available here:
' it speaks WebDAV (PROPFIND, GET) over HTTP or HTTPS through System.Net.
Imports System.IO
Imports System.Net
Imports System.Xml

Namespace PriraTo.DAVLIB

    Public Enum DAVResult
        OK
        Failed
    End Enum

    Public Enum DAVContainerType
        Collection
        consolidated
    End Enum

    Public Class DAVItem
        Public Property ItemId As String
        Public Property Data As String
    End Class

    Public Class DAVContainer
        Public Property Items As New List(Of DAVItem)
        ''' <summary>The collection's path, set when it is discovered.</summary>
        Friend Property Path As String
    End Class

    Public Class DAVURI
        Public ReadOnly Property Host As String
        Public ReadOnly Property Port As Integer
        Public ReadOnly Property Protocol As String
        Public ReadOnly Property Path As String

        Public Sub New(ByVal Address As String)
            Dim Parsed As New Uri(Address)
            Host = Parsed.Host
            Port = Parsed.Port
            Protocol = Parsed.Scheme
            Path = Parsed.AbsolutePath
        End Sub
    End Class

    Public Class DAVClient
        Private ReadOnly BaseUri As Uri
        Private ReadOnly Credentials As NetworkCredential

        Public bLog As Boolean
        Public LogString As String = ""

        ''' <param name="Extra">Not used by the stand-in.</param>
        Public Sub New(ByVal Host As String, ByVal Port As Integer, ByVal UseSsl As Boolean, ByVal UserName As String, ByVal Password As String, ByVal Extra As String)
            BaseUri = New UriBuilder(If(UseSsl, "https", "http"), Host, Port).Uri
            Credentials = New NetworkCredential(UserName, Password)
        End Sub

        ''' <summary>
        ''' OK when the resource at Path is a collection.
        ''' </summary>
        Public Function discoverResource(ByVal Container As DAVContainer, ByVal Type As DAVContainerType, ByVal Path As String) As DAVResult
            Dim Answer As XmlDocument = PropFind(Path, "0")
            If Answer Is Nothing Then Return DAVResult.Failed
            For Each Response As XmlElement In Responses(Answer)
                If IsCollection(Response) Then
                    Container.Path = Path
                    Return DAVResult.OK
                End If
            Next
            Return DAVResult.Failed
        End Function

        Public Function getContactItems(ByVal Container As DAVContainer, ByVal Filter As Object, ByVal IncludeData As Boolean, Optional ByVal PageSize As Integer = 0) As DAVResult
            Return GetItems(Container, IncludeData)
        End Function

        Public Function getCalendarItems(ByVal Container As DAVContainer, ByVal Filter As Object, ByVal IncludeData As Boolean) As DAVResult
            Return GetItems(Container, IncludeData)
        End Function

        ''' <summary>
        ''' Fills Container.Items with the collection's member resources.
        ''' </summary>
        Private Function GetItems(ByVal Container As DAVContainer, ByVal IncludeData As Boolean) As DAVResult
            Dim Answer As XmlDocument = PropFind(Container.Path, "1")
            If Answer Is Nothing Then Return DAVResult.Failed
            Container.Items.Clear()
            For Each Response As XmlElement In Responses(Answer)
                If IsCollection(Response) Then Continue For
                Dim Href As String = Response.GetElementsByTagName("href", "DAV:")(0).InnerText
                Dim Item As New DAVItem With {.ItemId = Uri.UnescapeDataString(Href.TrimEnd("/"c).Split("/"c).Last())}
                If IncludeData Then
                    Dim Body As String = Send("GET", Href, Nothing, Nothing)
                    If Body Is Nothing Then Return DAVResult.Failed
                    Item.Data = Body
                End If
                Container.Items.Add(Item)
            Next
            Return DAVResult.OK
        End Function

        Private Function PropFind(ByVal Path As String, ByVal Depth As String) As XmlDocument
            Dim Body As String = Send("PROPFIND", Path, Depth, "<?xml version=""1.0""?><propfind xmlns=""DAV:""><prop><resourcetype/></prop></propfind>")
            If Body Is Nothing Then Return Nothing
            Dim Answer As New XmlDocument
            Try
                Answer.LoadXml(Body)
            Catch ex As XmlException
                Return Nothing
            End Try
            Return Answer
        End Function

        Private Shared Function Responses(ByVal Answer As XmlDocument) As IEnumerable(Of XmlElement)
            Return Answer.GetElementsByTagName("response", "DAV:").Cast(Of XmlElement)()
        End Function

        Private Shared Function IsCollection(ByVal Response As XmlElement) As Boolean
            Return Response.GetElementsByTagName("collection", "DAV:").Count > 0
        End Function

        ''' <summary>
        ''' Sends one request and gives the answer's body, or Nothing on an HTTP or network failure.
        ''' </summary>
        Private Function Send(ByVal Method As String, ByVal Path As String, ByVal Depth As String, ByVal Body As String) As String
            Dim Request As HttpWebRequest = CType(WebRequest.Create(New Uri(BaseUri, Path)), HttpWebRequest)
            Request.Method = Method
            Request.Credentials = Credentials
            If Depth IsNot Nothing Then Request.Headers.Add("Depth", Depth)
            Dim Status As String = ""
            Try
                If Body IsNot Nothing Then
                    Request.ContentType = "application/xml; charset=utf-8"
                    Using RequestStream As Stream = Request.GetRequestStream()
                        Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Body)
                        RequestStream.Write(Bytes, 0, Bytes.Length)
                    End Using
                End If
                Using Response As HttpWebResponse = CType(Request.GetResponse(), HttpWebResponse)
                    Status = CInt(Response.StatusCode).ToString()
                    Using Reader As New StreamReader(Response.GetResponseStream())
                        Return Reader.ReadToEnd()
                    End Using
                End Using
            Catch ex As WebException
                Dim Failed As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
                Status = If(Failed Is Nothing, ex.Message, CInt(Failed.StatusCode).ToString())
                Return Nothing
            Finally
                If bLog Then LogString &= $"{Method} {Request.RequestUri} -> {Status}" & vbCrLf
            End Try
        End Function
    End Class

End Namespace
