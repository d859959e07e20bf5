' Starts the program as its own process, as a user does, and talks to it over loopback.
Public Class AppTests
    Implements IDisposable

    Private ReadOnly Started As New List(Of Process)

    Private Function Start(ParamArray Args As String()) As Process
        Dim Info As New ProcessStartInfo("dotnet") With {.RedirectStandardOutput = True}
        Info.ArgumentList.Add(IO.Path.Combine(AppContext.BaseDirectory, "App.dll"))
        For Each Arg In Args
            Info.ArgumentList.Add(Arg)
        Next
        Dim App = Process.Start(Info)
        Started.Add(App)
        Return App
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each App In Started
            If Not App.HasExited Then App.Kill()
        Next
    End Sub

    ' Reads the program's console up to the line that holds Text.
    Private Shared Sub ReadUntil(App As Process, Text As String)
        Do
            Dim Line = App.StandardOutput.ReadLineAsync()
            Assert.True(Line.Wait(10000), "no line with " & Text)
            Assert.NotNull(Line.Result)
            If Line.Result.Contains(Text) Then Exit Do
        Loop
    End Sub

    ' Checks the printed port, then that the program accepts a connection there.
    Private Shared Sub AssertListens(App As Process, Port As Integer)
        Assert.Equal("port : " & Port, App.StandardOutput.ReadLine())
        ReadUntil(App, "Waiting")
        Using Client As New TcpClient("127.0.0.1", Port)
            ReadUntil(App, "Connected")
        End Using
    End Sub

    Private Shared Function Send(Port As Integer, RequestLine As String) As String
        Using Client As New TcpClient("127.0.0.1", Port) With {.ReceiveTimeout = 10000}
            Dim Stm = Client.GetStream()
            Dim Request = Encoding.ASCII.GetBytes(RequestLine & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
            Stm.Write(Request, 0, Request.Length)
            Return New IO.StreamReader(Stm, Encoding.ASCII).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StartsOnTheGivenPort()
        AssertListens(Start("50101"), 50101)
    End Sub

    <Fact>
    Public Sub StartsOn49999ForABadPortAnd50000ForNone()
        AssertListens(Start("abc"), 49999)
        AssertListens(Start(), 50000)
    End Sub

    <Fact>
    Public Sub AnswersEachRequestWithItsCommand()
        ReadUntil(Start("50102"), "Waiting")
        Assert.Equal("HTTP/1.1 200 OK" & vbCrLf & "Expires: -1" & vbCrLf & vbCrLf & "response:OK" & vbCrLf & "hello ----- OK" & vbCrLf, Send(50102, "GET /hello HTTP/1.1"))
        ' A request line without a path gets an empty command.
        Assert.EndsWith(vbCrLf & " ----- OK" & vbCrLf, Send(50102, "GET"))
        Assert.EndsWith(vbCrLf & " ----- OK" & vbCrLf, Send(50102, "GET "))
        ' A client that resets its connection leaves the program waiting for the next one.
        Using Client As New TcpClient("127.0.0.1", 50102) With {.LingerState = New LingerOption(True, 0)}
            Client.Client.Send(Encoding.ASCII.GetBytes("GET /reset HTTP/1.1" & vbCrLf))
        End Using
        Assert.EndsWith(vbCrLf & "second ----- OK" & vbCrLf, Send(50102, "GET /second HTTP/1.1"))
    End Sub

    <Fact>
    Public Sub QuitIsAnsweredThenEnds()
        Dim App = Start("50103")
        ReadUntil(App, "Waiting")
        Assert.EndsWith(vbCrLf & "quit ----- OK" & vbCrLf, Send(50103, "GET /quit HTTP/1.1"))
        Assert.True(App.WaitForExit(10000))
        Assert.Equal(0, App.ExitCode)
    End Sub

End Class
