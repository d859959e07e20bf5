Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module MyModule

    ''' <summary>
    ''' Runs a single-threaded loop that accepts one TCP client at a time, reads its request,
    ''' answers it and closes it, until a GET for the path quit has been answered.
    ''' </summary>
    Sub Main()
        ' Registers the code-pages provider so that GetEncoding(932) further down can resolve.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim PortNumber As Int32 = 50000
        Dim Args As String() = Environment.GetCommandLineArgs()
        ' Args(0) is the program path, so a length of 2 means exactly one user argument; a
        ' non-numeric argument falls back to 49999, and no argument keeps 50000.
        If (Args.Length = 2) Then
            Try
                PortNumber = Int32.Parse(Args(1))
            Catch ex As Exception
                PortNumber = 49999
            End Try
        End If
        Console.WriteLine("port : " & PortNumber.ToString())

        Dim Listener As TcpListener = Nothing

        Dim Command As String = ""
        Dim CommandHeader As String = "HTTP/1.1 200 OK" & vbCrLf & _
                            "Expires: -1" & vbCrLf & vbCrLf & _
                            "response:OK" & vbCrLf

        Try
            Listener = New TcpListener(IPAddress.Any, PortNumber)
            Listener.Start()

            ' VB sizes arrays by upper bound, so this buffer holds 4097 bytes.
            Dim ClientData(4096) As Byte
            Dim DataString As String = Nothing

            Dim Quit As Boolean = False
            While True
                '待機する
                Console.WriteLine(vbCrLf & vbCrLf & "Waiting ... ")
                Dim Client As TcpClient = Listener.AcceptTcpClient()

                Console.WriteLine("Connected")
                Console.WriteLine("-----------------------------")

                ' A partial line carries over between reads of one connection, but never between
                ' connections.
                DataString = ""
                Try
                    Dim Stm As NetworkStream = Client.GetStream()
                    'データを受信する
                    Dim ReadLength As Int32 = Stm.Read(ClientData, 0, ClientData.Length)
                    Console.WriteLine("== data length : " & ReadLength.ToString() & " ==")

                    While (ReadLength <> 0)

                        Console.Write(System.Text.Encoding.UTF8.GetString(ClientData, 0, ReadLength))

                        For i As Integer = 0 To ReadLength - 1
                            ' CR is dropped and LF ends a line, so both CRLF and bare LF endings
                            ' work.
                            If (ClientData(i) = &HD) Then
                                Continue For
                            ElseIf (ClientData(i) = &HA) Then

                                Dim sp As String() = DataString.Split(" "c)
                                ' For "GET /quit HTTP/1.1", sp(1) is "/quit" and Command becomes
                                ' "quit"; Command keeps its last value until the response is sent.
                                If (sp(0) = "GET" AndAlso sp.Length > 1 AndAlso sp(1) <> "") Then
                                    Command = sp(1).Substring(1)
                                End If
                                If (Command = "quit") Then
                                    Quit = True
                                End If

                                DataString = ""
                            Else
                                DataString &= System.Text.Encoding.ASCII.GetString(ClientData, i, 1)
                            End If

                        Next i


                        ' Waits 300 ms and treats the request as finished if no more bytes have
                        ' arrived by then.
                        System.Threading.Thread.Sleep(300)

                        If (Stm.DataAvailable) Then
                            ReadLength = Stm.Read(ClientData, 0, ClientData.Length)
                        Else
                            ReadLength = 0
                        End If

                        If (ReadLength = 0) Then
                            Console.WriteLine("== data end ==")
                            ' For Command "hello" the reply ends with "response:OK", CRLF, then
                            ' "hello ----- OK" and CRLF.
                            Dim resp() As Byte = System.Text.Encoding.GetEncoding(932).GetBytes(CommandHeader & Command & " ----- OK" & vbCrLf)
                            Stm.Write(resp, 0, resp.Length)
                            Command = ""
                            Exit While
                        End If
                        Console.WriteLine("== data length : " & ReadLength.ToString() & " ==")

                    End While
                Catch e As IO.IOException
                    Console.WriteLine("IOException: {0}", e)
                    ' Clears the command so that the next connection does not echo it.
                    Command = ""
                Finally
                    Client.Close()
                End Try
                ' Checked after the client is closed, so the quit request still gets its reply.
                If (Quit = True) Then
                    Exit While
                End If

            End While
        Catch e As SocketException

            Console.WriteLine("SocketException: {0}", e)
        Finally
            ' Listener is still Nothing if the constructor threw.
            Listener?.Stop()

        End Try

    End Sub

End Module
