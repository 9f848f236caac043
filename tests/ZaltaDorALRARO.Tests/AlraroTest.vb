' ZaltaDor.ALRARO.Service against the ALRARO stand-in of stubs/.
Public Class AlraroTest

    Shared Sub New()
        ' Mono reads application settings from the entry assembly's config, which a test AppDomain lacks.
        Global.ZaltaDor.ALRARO.My.MySettings.Default("ZaltaDor_ALRARO_Service") = "http://localhost:18088/ALRARO/Service.asmx"
        Dim Server As New Threading.Thread(Sub() Global.ALRARO.Program.Main({"http://localhost:18088/ALRARO/Service.asmx"})) With {.IsBackground = True}
        Server.Start()
        For Prova As Integer = 1 To 50
            Try
                Using New Net.Sockets.TcpClient("localhost", 18088)
                End Using
                Exit For
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    <Fact>
    Public Sub HelloWorld()
        Assert.Equal("Hello World", New Service().HelloWorld().Tables(0).Rows(0)(0))
    End Sub

    <Fact>
    Public Async Function HelloWorldAsyncAvvisaConHelloWorldCompleted() As Task
        Dim Servizio As New Service()
        Dim Esito As New TaskCompletionSource(Of HelloWorldCompletedEventArgs)
        AddHandler Servizio.HelloWorldCompleted, Sub(sender, e) Esito.SetResult(e)
        Servizio.HelloWorldAsync()
        ' WhenAny with a ten-second delay makes the test fail, instead of hang, when the event
        ' never arrives.
        Assert.Same(Esito.Task, Await Task.WhenAny(Esito.Task, Task.Delay(10000)))
        Assert.Equal("Hello World", Esito.Task.Result.Result.Tables(0).Rows(0)(0))
    End Function

    <Fact>
    Public Sub CredenzialiPredefiniteSecondoLUrl()
        Dim Locale As New Service()
        ' UseDefaultCredentials must follow the URL: true for the localhost default and false once
        ' another host is set, unless it was set explicitly first. A relative URL must throw
        ' UriFormatException.
        Assert.True(Locale.UseDefaultCredentials)
        Locale.Url = "http://alrarohost/ALRARO/Service.asmx"
        Assert.False(Locale.UseDefaultCredentials)

        Dim Esplicito As New Service()
        Esplicito.UseDefaultCredentials = True
        Esplicito.Url = "http://alrarohost/ALRARO/Service.asmx"
        Assert.True(Esplicito.UseDefaultCredentials)

        Dim Relativo As New Service()
        Assert.Throws(Of UriFormatException)(Sub() Relativo.Url = "Service.asmx")
    End Sub

End Class
