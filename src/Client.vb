''' <summary>
''' Wraps one TCP connection, opened either from a raw Socket or from a TcpClient, and reads it
''' asynchronously into a single reused buffer, re-arming the next read only after the current bytes
''' have been processed. Incoming bytes are joined into lines that end at byte 13, and each line is
''' raised through LineReceived. Send writes on whichever transport was supplied.
''' Detectar_Mensaje6_Filipinas takes NMEA !AIVDM sentences one at a time and joins the parts of one
''' type-6 message whose DAC is 1 and FI is 51. It then rebuilds several new payloads from bit
''' slices of that message and queues the encoded sentences in mvarVectorDatosSalida under a lock.
''' </summary>
Public Class Client

    Public mvarDatosRecibidosPuertoTCP As String = ""
    Public mvarDatosRecibidosParcial As String = ""
    Public mvarVectorDatosRecibidosParcial As New List(Of String)
    Public mvarProcesandoTramoAnterior As Boolean = False
    Public mvarContTramasEntrada As Integer = 0
    Public mvarContTramasSalida As Integer = 0
    Public HiloExtraer As System.Threading.Thread
    Public mvarVectorDatosSalida As New List(Of String)
    Public mvarStopHiloCliente As Boolean = False

    Public Event Connected(ByVal sender As Client)
    Public Event Disconnected(ByVal sender As Client)
    Public Event LineReceived(ByVal sender As Client, ByVal Data As String)

    Private mgID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' The bounds 0 To 1024 give 1025 bytes, but every read asks for at most 1024. A single buffer
    ''' is safe because a new read is only started after BuildString has consumed the previous one.
    ''' </summary>
    Private marData(0 To 1024) As Byte
    ''' <summary>
    ''' Holds the characters of the current unfinished line across reads, so a line split over two
    ''' receives is joined before it is raised.
    ''' </summary>
    Private mobjText As New Text.StringBuilder
    Public mobjClient As Net.Sockets.TcpClient
    Private mobjSocket As Net.Sockets.Socket

    ''' <summary>
    ''' Socket path: mobjClient stays Nothing, and both Send overloads test that to choose the
    ''' transport.
    ''' </summary>
    Public Sub New(ByVal s As Net.Sockets.Socket)
        mobjSocket = s
        RaiseEvent Connected(Me)
        mobjSocket.BeginReceive(marData, 0, 1024, Net.Sockets.SocketFlags.None, AddressOf DoReceive, Nothing)
    End Sub

    Public Sub New(ByVal client As System.Net.Sockets.TcpClient)
        mobjClient = client
        RaiseEvent Connected(Me)
        mobjClient.GetStream.BeginRead(marData, 0, 1024, AddressOf DoStreamReceive, Nothing)

    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return mgID.ToString
        End Get
    End Property
    ''' <summary>
    ''' Aborts the worker thread if one was assigned, then closes the TcpClient.
    ''' </summary>
    Public Sub CerrarHilo()
        If HiloExtraer IsNot Nothing Then
            HiloExtraer.Abort()
        End If
        mobjClient.Close()
        mobjClient.Dispose()
    End Sub
    ''' <summary>
    ''' EndRead returning 0 means the peer closed the connection. Disconnected is raised and no
    ''' further read is started, which ends the receive loop. Any exception ends the loop the same
    ''' way.
    ''' </summary>
    Private Sub DoStreamReceive(ByVal ar As IAsyncResult)
        Try
            Dim intRecv As Integer
            ' GetStream returns the same NetworkStream object each time, so this lock serialises
            ' reads with the writes in Send.
            SyncLock mobjClient.GetStream
                intRecv = mobjClient.GetStream.EndRead(ar)
            End SyncLock
            If intRecv < 1 Then
                RaiseEvent Disconnected(Me)
                Exit Sub
            End If
            BuildString(marData, 0, intRecv)
            SyncLock mobjClient.GetStream
                mobjClient.GetStream.BeginRead(marData, 0, 1024, AddressOf DoStreamReceive, Nothing)
            End SyncLock
        Catch ex As Exception
            RaiseEvent Disconnected(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Same loop as DoStreamReceive, but for the raw Socket constructor.
    ''' </summary>
    Private Sub DoReceive(ByVal ar As IAsyncResult)
        Try
            Dim intRecv As Integer = mobjSocket.EndReceive(ar)
            If intRecv < 1 Then
                RaiseEvent Disconnected(Me)
                Exit Sub
            End If
            BuildString(marData, 0, intRecv)
            mobjSocket.BeginReceive(marData, 0, 1024, Net.Sockets.SocketFlags.None, AddressOf DoReceive, Nothing)
        Catch ex As Exception
            RaiseEvent Disconnected(Me)
        End Try
    End Sub

    ''' <summary>
    ''' Maps each byte to the character with the same code (0 to 255), one character per byte, with
    ''' no text decoding.
    ''' </summary>
    Private Function ByteToString(ByVal Bytes() As Byte) As String
        Dim objText As New Text.StringBuilder(UBound(Bytes) + 1)
        Dim intIndex As Integer

        For intIndex = 0 To UBound(Bytes)
            objText.Append(ChrW(Bytes(intIndex)))
        Next

        Return objText.ToString

    End Function

    Private Function ByteToString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer) As String
        Dim objText As New Text.StringBuilder(count)
        Dim intIndex As Integer

        For intIndex = offset To (offset + count) - 1
            objText.Append(ChrW(Bytes(intIndex)))
        Next

        Return objText.ToString

    End Function

    ''' <summary>
    ''' Example: the bytes "AB", 13, "CD" raise LineReceived("AB") and leave "CD" pending until the
    ''' next 13 arrives. Byte 13 itself is dropped. A following byte 10 is kept and becomes the
    ''' first character of the next line.
    ''' </summary>
    Private Sub BuildString(ByVal Bytes() As Byte, ByVal offset As Integer, ByVal count As Integer)
        Dim intIndex As Integer

        For intIndex = offset To (offset + count) - 1
            If Bytes(intIndex) = 13 Then
                RaiseEvent LineReceived(Me, mobjText.ToString)
                mobjText = New Text.StringBuilder
            Else
                mobjText.Append(ChrW(Bytes(intIndex)))
            End If
        Next
    End Sub

    Public Sub Send(ByVal Data As String)
        If IsNothing(mobjClient) Then
            ' When Data is empty, the bounds 0 To -1 give an empty array, and a zero-length send
            ' is issued.
            Dim Cadena() As Byte = New Byte(0 To Len(Data) - 1) {}
            For i As Integer = 1 To Len(Data)
                Cadena(i - 1) = CByte(Asc(Mid(Data, i, 1)))
            Next
            mobjSocket.BeginSend(Cadena, 0, Len(Data), Net.Sockets.SocketFlags.None, Nothing, Nothing)
        Else
            SyncLock mobjClient.GetStream
                ' StreamWriter encodes with UTF-8 by default, so characters above 127 take more
                ' than one byte here, while the socket path sends one byte per character. The
                ' writer is flushed but not disposed, which leaves the stream open.
                Dim sw As New IO.StreamWriter(mobjClient.GetStream)
                sw.Write(Data)
                sw.Flush()
            End SyncLock
        End If
    End Sub

    Public Sub Send(ByVal Data() As Byte, ByVal offset As Integer, ByVal count As Integer)
        If IsNothing(mobjClient) Then
            mobjSocket.BeginSend(Data, offset, count, Net.Sockets.SocketFlags.None, Nothing, Nothing)
        Else
            SyncLock mobjClient.GetStream
                mobjClient.GetStream.BeginWrite(Data, offset, count, Nothing, Nothing)
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' The Static locals keep the assembly state between calls on the same instance. Parts must
    ''' therefore arrive in order, and a part 1 that does not qualify clears any assembly in
    ''' progress. Fields used: 1 = total parts, 2 = part number, 3 = sequence id, 4 = radio channel,
    ''' 5 = armoured payload.
    ''' </summary>
    Public Sub Detectar_Mensaje6_Filipinas(ByVal TramaIn As String, ByRef MensajeError As String)
        Try
            Static PosTrama As Integer = 0
            Static StringOriginal As String = ""
            Static MensajePreguntaPendiente As Boolean = False
            Static SecuenciaPendiente As String = ""
            Dim arrDatosTrama() As String
            Dim ChecksumCalculado As String
            arrDatosTrama = Split(TramaIn, ",")
            ' The sentence is accepted only if it splits into exactly 7 comma fields, contains
            ' exactly one '*', and is at least 5 characters long. Anything else is ignored
            ' silently.
            If IsNothing(TramaIn) = True OrElse arrDatosTrama.Length <> 7 Or InStr(TramaIn, "*") = 0 Or Split(TramaIn, "*").Length <> 2 Or TramaIn.Length < 5 Then Exit Sub
            TramaIn = TramaIn.Trim
            ChecksumCalculado = ""
            If VerificarChecksum(TramaIn, ChecksumCalculado) = False Then Exit Sub
            Dim Total As Integer = CInt(arrDatosTrama(1))
            Dim Parte As Integer = CInt(arrDatosTrama(2))
            If Parte = 1 Then
                ' In the six-bit armouring, the first payload character '6' carries message type
                ' 6.
                If arrDatosTrama(5).Substring(0, 1) = "6" Then
                    Dim TramaDecodificada As String = Decodificar_TramaAIS(arrDatosTrama(5))
                    Dim DACEnTrama As Integer = Extraer_MSG_6_DAC(TramaDecodificada)
                    Dim FIEnTrama As Integer = Extraer_MSG_6_FI(TramaDecodificada)
                    If DACEnTrama = 1 And FIEnTrama = 51 Then
                        ' PosTrama counts the parts still expected. Example: Total 3 gives 2, and
                        ' two further parts bring it to 0. Total 1 gives 0 at once, so a
                        ' single-part message goes straight to output.
                        PosTrama = Total - 1
                        SecuenciaPendiente = arrDatosTrama(3)
                        Filedebug(New String() {TramaIn})
                        ' Keeps decoded positions 1 to 87 and 96 onward (1-based), dropping the 8
                        ' positions 88 to 95 before the later parts are appended.
                        StringOriginal = Mid(TramaDecodificada, 1, 87) & Mid(TramaDecodificada, 96)
                    Else
                        PosTrama = 0
                        StringOriginal = ""
                        Exit Sub
                    End If
                Else
                    PosTrama = 0
                    StringOriginal = ""
                    Exit Sub
                End If
            Else
                ' Later parts are appended in arrival order while an assembly is under way. A part
                ' with another sequence id belongs to another message and is skipped.
                If StringOriginal.Length > 0 Then
                    If arrDatosTrama(3) <> SecuenciaPendiente Then Exit Sub
                    Filedebug(New String() {TramaIn})
                    PosTrama -= 1
                    Dim TramaDecodificada As String = Decodificar_TramaAIS(arrDatosTrama(5))
                    StringOriginal &= TramaDecodificada
                Else
                    PosTrama = 0
                    StringOriginal = ""
                    Exit Sub
                End If
            End If
            ' The radio channel of the last part received is passed on to
            ' SepararTramas_Mensaje6_Filipinas. The state is cleared before the results are
            ' queued.
            If PosTrama = 0 And StringOriginal <> "" Then
                mvarContTramasSalida += 1
                Dim TramasDecodificada() As String = SepararTramas_Mensaje6_Filipinas(arrDatosTrama(4), StringOriginal, MensajeError)
                Filedebug(TramasDecodificada)
                PosTrama = 0
                StringOriginal = ""
                SyncLock mvarVectorDatosSalida
                    For i As Integer = 0 To TramasDecodificada.Count - 1
                        mvarVectorDatosSalida.Add(TramasDecodificada(i))
                    Next
                End SyncLock
            End If
        Catch ex As Exception
            ' Errors are reported by appending to MensajeError instead of being thrown. On this
            ' path the Static assembly state is left as it was.
            MensajeError &= " [Err01: " & ex.Message & "] "
        End Try
    End Sub


    ''' <summary>
    ''' Writes each string followed by CRLF. Exceptions are swallowed, so a logging failure never
    ''' interrupts decoding.
    ''' </summary>
    Public Sub Filedebug(ByVal texto() As String)
        Try
            For i As Integer = 0 To texto.Count - 1
                ModConstantes.fDebug.Write(texto(i) & vbCrLf)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds five bit strings in a fixed order: type 18, type 19, type 24 with part bits 00, type
    ''' 24 with part bits 01, and type 6. Each one starts with its six-bit type prefix. Every field
    ''' is copied from strBit using the (start, length) pairs in the lstMsj lists, and literal zero
    ''' bits are placed between the fields. Each string is then encoded into sentences and appended
    ''' to TramasOut.
    ''' </summary>
    Private Function SepararTramas_Mensaje6_Filipinas(ByVal RadioIn As String, ByVal strBit As String, ByRef MensajeError As String) As String()
        Try
            Dim TramasOut() As String = {}
            Dim i As Integer = 0
            Dim strBitOk As String = ""
            i = 0
            strBitOk = ""

            strBitOk = "010010"

            i = 0
            strBitOk &= strBit.Substring(lstMsj18(i)(0), lstMsj18(i)(1))

            strBitOk &= "00000000"
            i = 1
            strBitOk &= strBit.Substring(lstMsj18(i)(0), lstMsj18(i)(1))

            strBitOk &= "00"
            i = 2
            strBitOk &= strBit.Substring(lstMsj18(i)(0), lstMsj18(i)(1))

            PayLoad_To_Trama(strBitOk, RadioIn, TramasOut, MensajeError)

            i = 0
            strBitOk = ""

            strBitOk = "010011"

            i = 0
            strBitOk &= strBit.Substring(lstMsj19(i)(0), lstMsj19(i)(1))

            strBitOk &= "00000000"
            i = 1
            strBitOk &= strBit.Substring(lstMsj19(i)(0), lstMsj19(i)(1))

            strBitOk &= "0000"
            For i = 2 To lstMsj19.Count - 1
                strBitOk &= strBit.Substring(lstMsj19(i)(0), lstMsj19(i)(1))

            Next

            strBitOk &= "0000"
            PayLoad_To_Trama(strBitOk, RadioIn, TramasOut, MensajeError)
            i = 0
            strBitOk = ""

            strBitOk = "011000"

            i = 0
            strBitOk &= strBit.Substring(lstMsj24a(i)(0), lstMsj24a(i)(1))

            strBitOk &= "00"
            i = 1
            strBitOk &= strBit.Substring(lstMsj24a(i)(0), lstMsj24a(i)(1))

            PayLoad_To_Trama(strBitOk, RadioIn, TramasOut, MensajeError)

            i = 0
            strBitOk = ""

            strBitOk = "011000"

            i = 0
            ' The second type-24 string reuses field 0 of lstMsj24a and then takes lstMsj24b from
            ' index 1, so lstMsj24b(0) is never read.
            strBitOk &= strBit.Substring(lstMsj24a(i)(0), lstMsj24a(i)(1))

            strBitOk &= "01"
            For i = 1 To lstMsj24b.Count - 1
                strBitOk &= strBit.Substring(lstMsj24b(i)(0), lstMsj24b(i)(1))

            Next

            strBitOk &= "000000"
            PayLoad_To_Trama(strBitOk, RadioIn, TramasOut, MensajeError)
            i = 0
            strBitOk = ""
            i = 0
            ' Copies lstMsj06 fields 0 to 6. Constant bits are then inserted before fields 7 to
            ' 11.
            Do
                strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

                i += 1
            Loop While i <= 6
            strBitOk &= "0000000001"

            strBitOk &= "110010"

            strBitOk &= "00100"
            i = 7
            strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

            i = 8
            strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

            i = 9
            strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

            i = 10
            strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

            i = 11
            strBitOk &= strBit.Substring(lstMsj06(i)(0), lstMsj06(i)(1))

            PayLoad_To_Trama(strBitOk, RadioIn, TramasOut, MensajeError)
            Return TramasOut
        Catch ex As Exception
            ' On an exception the function returns Nothing, and any sentences built so far are
            ' lost.
            MensajeError &= " [Err02: " & ex.Message & "] "
        End Try
    End Function

    ''' <summary>
    ''' Codificar_TramaAIS returns the armoured payload and sets FillBits by reference. TramasOut is
    ''' passed ByRef and grows by one element for each sentence.
    ''' </summary>
    Private Sub PayLoad_To_Trama(ByVal bitsIn As String, ByVal RadioIn As String, ByRef TramasOut() As String, ByRef MensajeError As String)
        Try
            Dim FillBits As Integer = 0
            Dim PayLoad As String = ""
            Dim Trama As String = ""
            PayLoad = Codificar_TramaAIS(bitsIn, FillBits)
            ' A payload of up to 48 characters fits in one sentence. The sequence id field is left
            ' empty in both branches.
            If PayLoad.Length <= 48 Then
                Trama = "!AIVDM,1,1,," & RadioIn & "," & PayLoad & "," & FillBits & "*"

                Trama &= CalcularChecksum(Trama)
                TramasOut = TramasOut.Concat(New String() {Trama}).ToArray
            Else
                Dim intActiva As Integer = 0
                Dim intResto As Integer = PayLoad.Length Mod 48
                ' intTotal is the ceiling of length / 48. Example: 100 characters give a remainder
                ' of 4 and 3 parts.
                Dim intTotal As Integer = (PayLoad.Length \ 48) + IIf(intResto > 0, 1, 0)
                Dim intParte As Integer = 1
                ' Only full 48-character chunks that leave something after them are written here,
                ' with fill bits 0. For 100 characters this covers offsets 0 and 48, and the loop
                ' leaves intActiva at 96.
                For intActiva = 0 To (PayLoad.Length - 48) - 1 Step 48
                    Trama = PayLoad.Substring(intActiva, 48)
                    Trama = "!AIVDM," & intTotal & "," & intParte & ",," & RadioIn & "," & Trama & "," & 0 & "*"
                    Trama &= CalcularChecksum(Trama)
                    TramasOut = TramasOut.Concat(New String() {Trama}).ToArray
                    intParte += 1
                Next

                ' The final chunk carries the real FillBits. Example: 100 characters give a last
                ' part of 4 characters at offset 96. 96 characters give a full 48-character second
                ' part at offset 48, which matches intTotal 2.
                If intActiva < PayLoad.Length Then
                    Trama = PayLoad.Substring(intActiva)
                    Trama = "!AIVDM," & intTotal & "," & intParte & ",," & RadioIn & "," & Trama & "," & FillBits & "*"
                    Trama &= CalcularChecksum(Trama)
                    TramasOut = TramasOut.Concat(New String() {Trama}).ToArray
                End If
            End If
        Catch ex As Exception
            ' Each call catches its own errors, so a failed message does not stop the remaining
            ' messages from being built.
            MensajeError &= " [Err03: " & ex.Message & "] "
        End Try
    End Sub

End Class
