Imports System.Diagnostics
Imports System.IO
Imports System.Net.Sockets
Imports System.Xml.Linq
Imports Xunit

''' <summary>The running program for the HTTP tests: reuses a stack that already answers on HTTP_PORT
''' (default 8031), else starts one with `bash start.sh start` and stops it with `bash start.sh stop`.</summary>
Public Class StackFixture
    Implements IDisposable

    ''' <summary>
    ''' The nearest folder at or above the test assembly that contains start.sh. RunStart runs the
    ''' script there, and tests read files under it.
    ''' </summary>
    Public ReadOnly RootDir As String
    ''' <summary>http://127.0.0.1:port/ (the application root)</summary>
    Public ReadOnly BaseUrl As String
    ''' <summary>web/web.config's SqlDbConnStr: the SQL Server stand-in on 127.0.0.1</summary>
    Public ReadOnly ConnStr As String
    ''' <summary>
    ''' True only when this fixture ran start.sh itself. Dispose therefore stops only a stack it
    ''' started and leaves one found already running untouched.
    ''' </summary>
    Private ReadOnly blnStarted As Boolean

    Public Sub New()
        ' CodeBase is a file URI. Uri.LocalPath turns it into a path before its folder is taken.
        RootDir = Path.GetDirectoryName(New Uri(GetType(StackFixture).Assembly.CodeBase).LocalPath)
        ' The loop climbs one folder at a time until start.sh is found. Past the root,
        ' Path.GetDirectoryName returns Nothing and Path.Combine throws, so the fixture fails when
        ' no start.sh exists above the assembly.
        Do Until File.Exists(Path.Combine(RootDir, "start.sh"))
            RootDir = Path.GetDirectoryName(RootDir)
        Loop
        ' If with two operands takes the variable whenever it is set, even to an empty string. A
        ' value that is not numeric then fails at CInt below.
        Dim strPort As String = If(Environment.GetEnvironmentVariable("HTTP_PORT"), "8031")
        BaseUrl = "http://127.0.0.1:" & strPort & "/"
        ' The connection string is read from the add element named SqlDbConnStr. First throws if
        ' there is no such element.
        ConnStr = XDocument.Load(Path.Combine(RootDir, "web", "web.config")).Descendants("add").
            First(Function(x) CStr(x.Attribute("name")) = "SqlDbConnStr").Attribute("connectionString").Value
        ' Any listener that accepts a TCP connection on the port counts as a running stack, so
        ' start.sh is not run.
        If Not PortOpen(CInt(strPort)) Then
            RunStart("start")
            blnStarted = True
        End If
    End Sub

    Private Shared Function PortOpen(ByVal parPort As Integer) As Boolean
        Try
            ' The TcpClient constructor connects at once. A refused connection raises
            ' SocketException, which means nothing is listening; other exceptions are not caught.
            Using objTcp As New TcpClient("127.0.0.1", parPort)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    Private Sub RunStart(ByVal parArg As String)
        ' bash runs with RootDir as its working directory, so the relative "start.sh" resolves.
        ' Both output streams are redirected so they can go into a failure message.
        Dim objInfo As New ProcessStartInfo("bash", "start.sh " & parArg) With {
            .WorkingDirectory = RootDir, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using objProc As Process = Process.Start(objInfo)
            ' Standard error is read asynchronously while standard output is read to its end.
            ' Reading the two one after another could stall when the child fills the pipe that is
            ' not yet being read.
            Dim objErr = objProc.StandardError.ReadToEndAsync()
            Dim strOut As String = objProc.StandardOutput.ReadToEnd()
            ' Waiting after both streams are drained makes ExitCode available.
            objProc.WaitForExit()
            If objProc.ExitCode <> 0 Then
                ' objErr.Result waits for the error stream to finish, then both outputs are
                ' attached to the exception text.
                Throw New InvalidOperationException("start.sh " & parArg & " failed (" & objProc.ExitCode & "):" & vbLf & strOut & objErr.Result)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' xUnit calls this once, after the last test of the "Stack" collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If blnStarted Then RunStart("stop")
    End Sub

End Class

''' <summary>
''' Binds the name "Stack" to one shared StackFixture. xUnit runs the tests of one collection one at
''' a time, so the test classes never run against the stack in parallel.
''' </summary>
<CollectionDefinition("Stack")>
Public Class StackCollection
    Implements ICollectionFixture(Of StackFixture)
End Class
