' Stand-in for the ALRARO web service (ALRARO/Service.asmx), which can't be had here:
' listens on loopback at the address it is given, for example
'   mono ALRARO.exe http://localhost:8088/ALRARO/Service.asmx
' and answers the SOAP call HelloWorld with a DataSet holding the row "Hello World".
Public Module Program

    Private Const Soap As String = "http://schemas.xmlsoap.org/soap/envelope/"
    Private Const Tempuri As String = "http://tempuri.org/"

    Public Sub Main(ByVal args() As String)
        Dim Ascolto As New HttpListener()
        Ascolto.Prefixes.Add(args(0).Substring(0, args(0).LastIndexOf("/"c) + 1))
        Ascolto.Start()
        Console.WriteLine("ALRARO in ascolto su " & args(0))
        Do
            Dim Contesto As HttpListenerContext = Ascolto.GetContext()
            If Contesto.Request.Headers("SOAPAction") = """" & Tempuri & "HelloWorld""" Then
                Contesto.Response.ContentType = "text/xml; charset=utf-8"
                Using Scrivi As XmlWriter = XmlWriter.Create(Contesto.Response.OutputStream)
                    Scrivi.WriteStartElement("soap", "Envelope", Soap)
                    Scrivi.WriteStartElement("soap", "Body", Soap)
                    Scrivi.WriteStartElement("HelloWorldResponse", Tempuri)
                    Dim Risultato As New XmlSerializer(GetType(DataSet), New XmlRootAttribute("HelloWorldResult") With {.Namespace = Tempuri})
                    Risultato.Serialize(Scrivi, HelloWorld())
                    Scrivi.WriteEndDocument()
                End Using
            Else
                Contesto.Response.StatusCode = 404
            End If
            Contesto.Response.Close()
        Loop
    End Sub

    Private Function HelloWorld() As DataSet
        Dim Risposta As New DataSet("NewDataSet")
        Risposta.Tables.Add("Table").Columns.Add("Messaggio")
        Risposta.Tables(0).Rows.Add("Hello World")
        Return Risposta
    End Function

End Module
