''' <summary>
''' Runs the converter: it opens the debug file named by the fourth argument for appending, connects
''' one clsCliente to the destination, and then accepts feed connections on the given port forever.
''' Each accepted feed becomes a Client whose LineReceived handler converts every line into that
''' Client's output list. A thread of the feed's own, running EnviarTramas, drains that list to the
''' shared Destino, and all feed threads lock Destino while they send. When a feed disconnects,
''' FeedDesconectado stops and joins that thread before closing the Client, so sentences queued
''' before the stop still go out.
''' </summary>
Module ModPrincipal

    Private Destino As clsCliente

    ''' <summary>
    ''' Arguments: the port to listen on for feeds, the destination's host and port, the debug file.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        Dim Mensaje As String = ""
        ModConstantes.fDebug = IO.TextWriter.Synchronized(New IO.StreamWriter(args(3), True) With {.AutoFlush = True})
        Destino = New clsCliente With {.IPDelHost = args(1), .PuertoDelHost = args(2)}
        AddHandler Destino.ConexionTerminada, Sub() Console.WriteLine("Destination closed")
        If Not Destino.Conectar(Mensaje) Then
            Console.WriteLine(Mensaje)
            Return 1
        End If
        Dim Escucha As New Net.Sockets.TcpListener(Net.IPAddress.Any, CInt(args(0)))
        Escucha.Start()
        Do
            Dim Feed As New Client(Escucha.AcceptTcpClient())
            AddHandler Feed.LineReceived, AddressOf LineaRecibida
            AddHandler Feed.Disconnected, AddressOf FeedDesconectado
            Feed.HiloExtraer = New Threading.Thread(AddressOf EnviarTramas)
            Feed.HiloExtraer.Start(Feed)
        Loop
    End Function

    Private Sub LineaRecibida(ByVal sender As Client, ByVal Data As String)
        Dim MensajeError As String = ""
        sender.mvarContTramasEntrada += 1
        sender.Detectar_Mensaje6_Filipinas(Data, MensajeError)
        If MensajeError <> "" Then Console.WriteLine(MensajeError)
    End Sub

    ''' <summary>
    ''' The feed's HiloExtraer: sends what Detectar_Mensaje6_Filipinas queues until the feed stops,
    ''' and what was queued before the stop.
    ''' </summary>
    Private Sub EnviarTramas(ByVal obj As Object)
        Dim Feed As Client = obj
        Do
            ' Parar is read before the list is drained, so when it is True the drain that follows
            ' still sends everything queued up to the stop, and only then does the loop end.
            Dim Parar As Boolean = Feed.mvarStopHiloCliente
            Dim Tramas() As String
            SyncLock Feed.mvarVectorDatosSalida
                Tramas = Feed.mvarVectorDatosSalida.ToArray()
                Feed.mvarVectorDatosSalida.Clear()
            End SyncLock
            SyncLock Destino
                For Each Trama As String In Tramas
                    Destino.EnviarDatos(Trama & vbCrLf)
                Next
            End SyncLock
            If Parar Then Exit Do
            Threading.Thread.Sleep(50)
        Loop
    End Sub

    Private Sub FeedDesconectado(ByVal sender As Client)
        sender.mvarStopHiloCliente = True
        sender.HiloExtraer.Join()
        sender.CerrarHilo()
        Console.WriteLine("Feed " & sender.ID & " closed: " & sender.mvarContTramasEntrada & " sentences in, " &
                          sender.mvarContTramasSalida & " messages converted")
    End Sub

End Module
