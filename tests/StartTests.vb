Imports Xunit

Public Class StartTests

    Friend Shared Function Escuchar() As Net.Sockets.TcpListener
        ' Port 0 lets the system choose a free port.
        Escuchar = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Escuchar.Start()
    End Function

    Friend Shared Function Puerto(ByVal escucha As Net.Sockets.TcpListener) As Integer
        Return CType(escucha.LocalEndpoint, Net.IPEndPoint).Port
    End Function

    <Fact>
    Public Sub StartForwardsTheConvertedSentencesAndLogsThem()
        Dim Destino As Net.Sockets.TcpListener = Escuchar()
        Dim Libre As Net.Sockets.TcpListener = Escuchar()
        ' A free port is taken and released so that Main can bind to it for feeds.
        Dim PuertoFeeds As Integer = Puerto(Libre)
        Libre.Stop()
        Dim Debug As String = IO.Path.GetTempFileName()
        ' Main accepts feeds forever, so it runs on a background thread that does not keep the
        ' test process alive.
        Dim Programa As New Threading.Thread(
            Sub() ModPrincipal.Main({PuertoFeeds.ToString, "127.0.0.1", Puerto(Destino).ToString, Debug})) With {.IsBackground = True}
        Programa.Start()
        ' Main connects to the destination before it listens for feeds, so this accept completes
        ' first.
        Dim Conexion As Net.Sockets.TcpClient = Destino.AcceptTcpClient()
        ' The timeout makes ReadLine fail instead of hanging if a sentence never arrives.
        Conexion.ReceiveTimeout = 10000
        Dim Salida As New IO.StreamReader(Conexion.GetStream())

        Dim Feed As Net.Sockets.TcpClient = Nothing
        ' The connection attempt is retried until Main's listener is up, for up to ten seconds.
        Assert.True(Threading.SpinWait.SpinUntil(
            Function()
                Try
                    Feed = New Net.Sockets.TcpClient()
                    Feed.Connect(Net.IPAddress.Loopback, PuertoFeeds)
                    Return True
                Catch ex As Net.Sockets.SocketException
                    Return False
                End Try
            End Function, 10000))
        ' The start hands on LineReceived just after the Client is made, so the feed gives it that time.
        Threading.Thread.Sleep(200)
        ' The second part already starts with the LF of the first part's CR-LF.
        Dim Texto As String = String.Join(vbCr, ConversionTests.Fi51EnDosPartes) & vbCrLf & "$GPGGA,1,2*00" & vbCrLf
        ' With ASCII, the byte count equals Texto.Length.
        Feed.GetStream().Write(Text.Encoding.ASCII.GetBytes(Texto), 0, Texto.Length)
        ' Closing the feed lets the start's disconnect path run.
        Feed.Close()

        ' The six converted sentences must reach the destination in order, one per line.
        For Each Esperada As String In ConversionTests.Esperadas
            Assert.Equal(Esperada, Salida.ReadLine())
        Next
        ' The file is shared for read and write because the start keeps it open for writing.
        Dim Registro As String = New IO.StreamReader(New IO.FileStream(Debug, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)).ReadToEnd()
        For Each Linea As String In ConversionTests.Esperadas.Concat(ConversionTests.Fi51EnDosPartes)
            ' The log holds each output sentence and each input part, trimmed of the leading LF
            ' and ended with CR-LF.
            Assert.Contains(Linea.Trim & vbCrLf, Registro)
        Next
    End Sub

    <Fact>
    Public Sub ClientOnAnAcceptedSocketJoinsASplitLineAndSends()
        Dim Escucha As Net.Sockets.TcpListener = Escuchar()
        Dim Peer As New Net.Sockets.TcpClient()
        Peer.Connect(Net.IPAddress.Loopback, Puerto(Escucha))
        ' Client is built here from an accepted Socket instead of a TcpClient.
        Dim Cliente As New Client(Escucha.AcceptSocket())
        Dim Lineas As New Concurrent.ConcurrentQueue(Of String)
        AddHandler Cliente.LineReceived, Sub(c As Client, Data As String) Lineas.Enqueue(Data)

        Peer.GetStream().Write(Text.Encoding.ASCII.GetBytes("!AIVDM,1"), 0, 8)
        Threading.Thread.Sleep(200)
        ' The line arrives over two writes 200 ms apart and must still come out as one line,
        ' without its CR.
        Peer.GetStream().Write(Text.Encoding.ASCII.GetBytes(",1*00" & vbCr), 0, 6)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Lineas.Count > 0, 5000))
        Assert.Equal("!AIVDM,1,1*00", Lineas.Single())

        Cliente.Send("hola")
        Dim Recibido(3) As Byte
        ' The four bytes of the text arrive as written.
        Assert.Equal(4, Peer.GetStream().Read(Recibido, 0, 4))
        Assert.Equal("hola", Text.Encoding.ASCII.GetString(Recibido))
    End Sub

    <Fact>
    Public Sub ConectarWithAPortThatIsNotANumberGivesFalseAndAMessage()
        ' A port that is not a number makes Conectar return False with a message and leaves the
        ' client unconnected.
        Dim Destino As New clsCliente With {.IPDelHost = "127.0.0.1", .PuertoDelHost = "abc"}
        Dim Mensaje As String = ""
        Assert.False(Destino.Conectar(Mensaje))
        Assert.NotEqual("", Mensaje)
        Assert.False(Destino.EstoyConectado)
    End Sub

    <Fact>
    Public Sub DestinationDataRaisesDatosRecibidosAndItsCloseConexionTerminada()
        Dim Escucha As Net.Sockets.TcpListener = Escuchar()
        Dim Destino As New clsCliente With {.IPDelHost = "127.0.0.1", .PuertoDelHost = Puerto(Escucha).ToString}
        Dim Recibidos As New Concurrent.ConcurrentQueue(Of Byte())
        Dim Terminada As Boolean = False
        AddHandler Destino.DatosRecibidos, Sub(datos() As Byte) Recibidos.Enqueue(datos)
        AddHandler Destino.ConexionTerminada, Sub() Terminada = True
        Assert.True(Destino.Conectar(""))
        Dim Conexion As Net.Sockets.TcpClient = Escucha.AcceptTcpClient()
        ' Bytes sent by the destination are raised through DatosRecibidos.
        Conexion.GetStream().Write({1, 2, 3}, 0, 3)
        Assert.True(Threading.SpinWait.SpinUntil(Function() Recibidos.Count > 0, 5000))
        Assert.Equal(New Byte() {1, 2, 3}, Recibidos.Single())
        ' Closing the destination's side raises ConexionTerminada.
        Conexion.Close()
        Assert.True(Threading.SpinWait.SpinUntil(Function() Terminada, 5000))
    End Sub

End Class
