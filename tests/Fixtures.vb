Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The library keeps its configuration folder once per process, so the whole run shares one
''' fresh data folder, and each test uses postoffice names of its own.
''' </summary>
Public Class TestRoot
    ''' <summary>
    ''' The shared constructor runs before the first use of any shared member of TestRoot, so
    ''' CYLATIA_ROOT is set to a new empty folder under the temp path before any library code that
    ''' reads it runs.
    ''' </summary>
    Shared Sub New()
        Dim Folder As String = Path.Combine(Path.GetTempPath(), "cylatia-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("CYLATIA_ROOT", Folder)
    End Sub

    ''' <summary>
    ''' Has no body: calling it only forces the shared constructor to have run, which is why each
    ''' test class constructor calls it before touching the library.
    ''' </summary>
    Public Shared Sub Ensure()
    End Sub

    ''' <summary>
    ''' Appends the first eight hex characters of a new GUID, so "imap" becomes something like
    ''' "imap" plus eight characters; tests sharing the one data folder then never reuse each
    ''' other's postoffice files.
    ''' </summary>
    Public Shared Function UniqueName(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>
    ''' Polls every 20 ms and checks Condition before the deadline, so a condition that becomes true
    ''' at the last poll still passes; after Seconds (default 20) it throws TimeoutException.
    ''' </summary>
    Public Shared Sub WaitUntil(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 20)
        Dim Limit As Date = Date.Now.AddSeconds(Seconds)
        While Not Condition()
            If Date.Now > Limit Then Throw New TimeoutException("condition not met in time")
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the operating system pick an unused loopback port; the listener is
    ''' stopped again, so only the number is handed back.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        Dim Port As Integer = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
        Return Port
    End Function
End Class

''' <summary>
''' Answers on the loopback address as an IMAP server that accepts one password.
''' </summary>
Public Class ImapResponder
    Implements IDisposable

    ''' <summary>
    ''' Port 0 here as well, so each responder gets its own port, which the Port property reads back
    ''' once the constructor has started the listener.
    ''' </summary>
    Private ReadOnly Listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly Password As String
    ''' <summary>
    ''' Written by the server thread and read by tests; Logins counts every connection that sent a
    ''' login line, whether the password matched or not.
    ''' </summary>
    Public Logins As Integer
    Public LastLogin As String

    Public Sub New(ByVal Password As String)
        Me.Password = Password
        Listener.Start()
        ' A background thread does not keep the test process alive if a responder is never
        ' disposed.
        Dim Server As New Thread(AddressOf Serve) With {.IsBackground = True}
        Server.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub Serve()
        Do
            Dim Client As TcpClient
            Try
                ' Once Dispose stops the listener, AcceptTcpClient throws, and returning here ends
                ' the server thread.
                Client = Listener.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Using Client
                Dim Stream As NetworkStream = Client.GetStream()
                Dim Reader As New StreamReader(Stream)
                Dim Writer As New StreamWriter(Stream) With {.NewLine = vbCrLf, .AutoFlush = True}
                Writer.WriteLine("* OK IMAP4rev1 ready")
                ' The whole first client line is kept, so tests can compare the exact login
                ' command the client sent.
                LastLogin = Reader.ReadLine()
                Interlocked.Increment(Logins)
                ' The login counts as accepted when the line ends with a space and the quoted
                ' password, e.g. a1 LOGIN "x" "secret" passes for password secret.
                If LastLogin.EndsWith($" ""{Password}""") Then
                    Writer.WriteLine("a1 OK LOGIN completed")
                    ' One more line is read, whatever it holds, and answered with BYE before the
                    ' connection is closed.
                    Reader.ReadLine()
                    Writer.WriteLine("* BYE")
                Else
                    ' The tag a1 is fixed whatever tag the client used; tests compare this reply
                    ' word for word.
                    Writer.WriteLine("a1 NO [AUTHENTICATIONFAILED] Invalid credentials")
                End If
            End Using
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
    End Sub
End Class
