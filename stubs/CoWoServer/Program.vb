' Start of the workshop (CoWo) server stand-in (see WorkshopServer.vb):
'   mono CoWoWorkshopServer.exe [--port 8443] [--data workshop.json] [--store cowo-store] [--unit <unit folder>]
' --unit makes that station unit trust the certificate made at start. Runs until Enter or Ctrl-C.
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim port As Integer = 8443
        Dim data As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "workshop.json")
        Dim store As String = "cowo-store"
        Dim unit As String = Nothing
        For i As Integer = 0 To args.Length - 2 Step 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--store" : store = args(i + 1)
                Case "--unit" : unit = args(i + 1)
                Case Else
                    Console.Error.WriteLine("unknown option " & args(i))
                    Return 2
            End Select
        Next
        Dim server As New WorkshopServer(port, data, store)
        AddHandler server.Logged, Sub(line) Console.WriteLine(line)
        server.Start()
        If unit IsNot Nothing Then server.TrustIn(IO.Path.Combine(unit, ".ce", "registry", "home", ".config"))
        Console.WriteLine("CoWo workshop server on https://127.0.0.1:" & port & "/rest/ (data " & data & ", store " & IO.Path.GetFullPath(store) & ")")
        Dim done As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               done.Set()
                                           End Sub
        Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                   If Console.ReadLine() IsNot Nothing Then done.Set()
                                               End Sub)
        done.WaitOne()
        server.Stop()
        Return 0
    End Function

End Module
