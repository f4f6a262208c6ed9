Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit

''' <summary>
''' A WebDAV responder on the loopback address that answers PROPFIND and GET for one collection.
''' </summary>
Public Class DavResponder
    Implements IDisposable

    Private ReadOnly Listener As New HttpListener
    ''' <summary>
    ''' Maps names relative to the collection path to their bodies. It is concurrent because the
    ''' test thread adds items while the server thread reads them.
    ''' </summary>
    Public ReadOnly Items As New Concurrent.ConcurrentDictionary(Of String, String)
    Public ReadOnly Prefix As String

    Public Sub New(ByVal CollectionPath As String)
        ' The responder listens on loopback only, and the prefix ends with the trailing slash that
        ' HttpListener prefixes require.
        Prefix = $"http://127.0.0.1:{TestRoot.FreePort()}/"
        Listener.Prefixes.Add(Prefix)
        Listener.Start()
        ' A background thread cannot keep the test process alive. The listener is started first,
        ' so requests made right after construction wait in its queue.
        Dim Server As New Thread(Sub() Serve(CollectionPath)) With {.IsBackground = True}
        Server.Start()
    End Sub

    ''' <summary>
    ''' Builds one multistatus entry. The collection element inside resourcetype is what
    ''' DAVClient.IsCollection looks for, with d bound to the DAV: namespace in the envelope below.
    ''' </summary>
    Private Shared Function Response(ByVal Href As String, ByVal Collection As Boolean) As String
        Return $"<d:response><d:href>{Href}</d:href><d:propstat><d:prop><d:resourcetype>{If(Collection, "<d:collection/>", "")}</d:resourcetype></d:prop><d:status>HTTP/1.1 200 OK</d:status></d:propstat></d:response>"
    End Function

    Private Sub Serve(ByVal CollectionPath As String)
        Do
            Dim Context As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, which ends this thread.
                Context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim RequestPath As String = Context.Request.Url.AbsolutePath
            ' The PROPFIND body is read and discarded; only path, method and Depth decide the
            ' answer.
            Context.Request.InputStream.CopyTo(Stream.Null)
            Context.Response.KeepAlive = False
            Dim Body As String = Nothing
            ' The answer is a 404 with an empty body unless a case below matches, and
            ' DAVClient.Send turns that into Nothing.
            Context.Response.StatusCode = 404
            If Context.Request.HttpMethod = "PROPFIND" Then
                Dim Answers As New Text.StringBuilder
                ' On the collection itself, Depth 0 lists only the collection, as discoverResource
                ' asks. Depth 1 adds one non-collection entry per item for the item listing.
                If RequestPath = CollectionPath Then
                    Answers.Append(Response(CollectionPath, True))
                    If Context.Request.Headers("Depth") = "1" Then
                        For Each Name As String In Items.Keys
                            Answers.Append(Response(CollectionPath & Name, False))
                        Next
                    End If
                ElseIf Items.ContainsKey(RequestPath.Substring(CollectionPath.Length)) Then
                    Answers.Append(Response(RequestPath, False))
                End If
                If Answers.Length > 0 Then
                    ' 207 Multi-Status is the WebDAV success code for PROPFIND.
                    Context.Response.StatusCode = 207
                    Body = $"<?xml version=""1.0""?><d:multistatus xmlns:d=""DAV:"">{Answers}</d:multistatus>"
                End If
            ElseIf Context.Request.HttpMethod = "GET" AndAlso RequestPath.StartsWith(CollectionPath) AndAlso Items.ContainsKey(RequestPath.Substring(CollectionPath.Length)) Then
                Context.Response.StatusCode = 200
                Body = Items(RequestPath.Substring(CollectionPath.Length))
            End If
            ' Disposing the writer closes the output stream, which completes the response.
            Using Output As New StreamWriter(Context.Response.OutputStream)
                If Body IsNot Nothing Then Output.Write(Body)
            End Using
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class

Public Class DAVImportTests
    Public Sub New()
        TestRoot.Ensure()
    End Sub

    ''' <summary>
    ''' Gives mailbox anna's folder under the mail root, where the imports write.
    ''' </summary>
    Private Shared Function Folder(ByVal Postoffice As String, ByVal Name As String) As String
        Return Path.Combine(CylaTia.Administration.GetMailRoot(), Postoffice, "MAILROOT", "anna", Name)
    End Function

    <Fact>
    Public Sub ContactsAreImportedAndLaterRunsCopyOnlyNewCards()
        Using Dav As New DavResponder("/dav/contacts/")
            Dav.Items("a.vcf") = "BEGIN:VCARD" & vbLf & "FN:Anna" & vbLf & "END:VCARD" & vbLf
            ' This card uses a lone CR and one CRLF, a name with a colon, and an .eml extension.
            Dav.Items("b:2.eml") = "BEGIN:VCARD" & vbCr & "FN:Ben" & vbCrLf & "END:VCARD"
            Dim Postoffice As String = TestRoot.UniqueName("contacts")
            Dim Log As New StringWriter

            Assert.True(MailboxFolderMigration.ImportCardDAVCollection(Dav.Prefix & "dav/contacts/", "anna", "pw", "anna", Postoffice, w:=Log, Flags:=1))
            Dim Contacts As String = Folder(Postoffice, "Contacts")
            ' Bare LF endings are written as CRLF.
            Assert.Equal("BEGIN:VCARD" & vbCrLf & "FN:Anna" & vbCrLf & "END:VCARD" & vbCrLf, File.ReadAllText(Path.Combine(Contacts, "a.vcf")))
            ' The lone CR becomes CRLF and no final line break is added. The colon becomes '-' and
            ' the extension is replaced by .VCF.
            Assert.Equal("BEGIN:VCARD" & vbCrLf & "FN:Ben" & vbCrLf & "END:VCARD", File.ReadAllText(Path.Combine(Contacts, "b-2.VCF")))
            Assert.Contains("Migrating 2 contact items", Log.ToString())

            File.Delete(Path.Combine(Contacts, "a.vcf"))
            Dav.Items("c.vcf") = "BEGIN:VCARD" & vbLf & "FN:Carl" & vbLf & "END:VCARD"
            ' On the second run a.vcf, deleted locally, is not fetched again, and only the new
            ' c.vcf is added.
            Assert.True(MailboxFolderMigration.ImportCardDAVCollection(Dav.Prefix & "dav/contacts/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Assert.Equal({"b-2.VCF", "c.vcf"}, Directory.GetFiles(Contacts).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))

            Dav.Items("d.vcf") = "BEGIN:VCARD" & vbLf & "END:VCARD"
            ' A folder with the target file's name makes the write fail and the import return
            ' False. The next run still writes d.vcf, so a failed item is retried later.
            Directory.CreateDirectory(Path.Combine(Contacts, "d.vcf"))
            Assert.False(MailboxFolderMigration.ImportCardDAVCollection(Dav.Prefix & "dav/contacts/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Directory.Delete(Path.Combine(Contacts, "d.vcf"))
            Assert.True(MailboxFolderMigration.ImportCardDAVCollection(Dav.Prefix & "dav/contacts/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Assert.True(File.Exists(Path.Combine(Contacts, "d.vcf")))

            Log = New StringWriter
            ' The URL names an item, not a collection, so discovery fails and the log names
            ' discoverResource.
            Assert.False(MailboxFolderMigration.ImportCardDAVCollection(Dav.Prefix & "dav/contacts/a.vcf", "anna", "pw", "anna", Postoffice, w:=Log))
            Assert.Contains("ImportCardDAVCollection::davClient.discoverResource failed", Log.ToString())
        End Using

        Dim Unanswered As New StringWriter
        ' Nothing listens on a fresh free port, so the first request fails and discovery fails
        ' with it.
        Assert.False(MailboxFolderMigration.ImportCardDAVCollection($"http://127.0.0.1:{TestRoot.FreePort()}/dav/", "anna", "pw", "anna", "nowhere", w:=Unanswered))
        Assert.Contains("ImportCardDAVCollection::davClient.discoverResource failed", Unanswered.ToString())
    End Sub

    <Fact>
    Public Sub CalendarItemsAreImported()
        Using Dav As New DavResponder("/dav/calendar/")
            Dav.Items("ev1.ics") = "BEGIN:VCALENDAR" & vbLf & "END:VCALENDAR" & vbLf
            Dim Postoffice As String = TestRoot.UniqueName("calendar")

            Assert.True(MailboxFolderMigration.ImportCalDAVCollection(Dav.Prefix & "dav/calendar/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Dim Calendar As String = Folder(Postoffice, "Calendar")
            ' Calendar items are saved with a .CAL extension and CRLF endings.
            Assert.Equal("BEGIN:VCALENDAR" & vbCrLf & "END:VCALENDAR" & vbCrLf, File.ReadAllText(Path.Combine(Calendar, "ev1.CAL")))

            File.Delete(Path.Combine(Calendar, "ev1.CAL"))
            Dav.Items("ev2.ics") = "BEGIN:VCALENDAR" & vbLf & "END:VCALENDAR"
            ' As with contacts, the deleted ev1 is not imported again; only ev2 arrives.
            Assert.True(MailboxFolderMigration.ImportCalDAVCollection(Dav.Prefix & "dav/calendar/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Assert.Equal({"ev2.CAL"}, Directory.GetFiles(Calendar).Select(Function(f) Path.GetFileName(f)))

            Dav.Items("ev3.ics") = "BEGIN:VCALENDAR" & vbLf & "END:VCALENDAR"
            ' This is the same blocking folder as in the contact test, with the same retry on the
            ' next run.
            Directory.CreateDirectory(Path.Combine(Calendar, "ev3.CAL"))
            Assert.False(MailboxFolderMigration.ImportCalDAVCollection(Dav.Prefix & "dav/calendar/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Directory.Delete(Path.Combine(Calendar, "ev3.CAL"))
            Assert.True(MailboxFolderMigration.ImportCalDAVCollection(Dav.Prefix & "dav/calendar/", "anna", "pw", "anna", Postoffice, Flags:=1))
            Assert.True(File.Exists(Path.Combine(Calendar, "ev3.CAL")))
        End Using
    End Sub
End Class
