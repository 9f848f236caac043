' Calls the ALRARO web service through ZaltaDor.ALRARO.Service, first synchronously, then asynchronously.
Module Esempio

    Sub Main()
        Dim Servizio As New ZaltaDor.ALRARO.Service()
        Stampa(Servizio.HelloWorld())

        ' Without this wait, Main could return before the asynchronous reply arrives and is
        ' printed.
        Dim Fatto As New ManualResetEvent(False)
        AddHandler Servizio.HelloWorldCompleted, Sub(sender, e)
                                                     Stampa(e.Result)
                                                     Fatto.Set()
                                                 End Sub
        Servizio.HelloWorldAsync()
        Fatto.WaitOne()
    End Sub

    Private Sub Stampa(ByVal Risposta As DataSet)
        ' Prints the first column of each row, from the first table only.
        For Each Riga As DataRow In Risposta.Tables(0).Rows
            Console.WriteLine(Riga(0))
        Next
    End Sub

End Module
