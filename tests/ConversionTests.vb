Imports Xunit

Public Class ConversionTests

    ' A FI 51 message built to the README's layout: MMSI 548123456, destination 548000001, SOG 123,
    ' longitude 121.5, latitude 14.25, name JALNE RO, ship type 37, vendor VEND, call sign DUA1234,
    ' application fields 11, 22, 33, 44 and 55.
    Friend Const Fi51 As String = "!AIVDM,1,1,1,A,68:fk@22al@407<H?M5QM`11>kPL8Foc?00<D2HL;0TN000000000000Bc2W20002:PpqIr0`2QR22iHQ;3L,2*77"
    ''' <summary>
    ''' The second part begins with a LF, which conversion has to tolerate, because Convertir passes
    ''' it on unchanged.
    ''' </summary>
    Friend Shared ReadOnly Fi51EnDosPartes As String() = {
        "!AIVDM,2,1,1,A,68:fk@22al@407<H?M5QM`11>kPL8Foc?00<D2HL;0TN000000000000Bc2W,0*43",
        vbLf & "!AIVDM,2,2,1,A,20002:PpqIr0`2QR22iHQ;3L,2*20"}
    ''' <summary>
    ''' The six sentences are message 18, message 19 over two sentences, 24A, 24B and the FI 50
    ''' message. Every one has an empty sequence id field.
    ''' </summary>
    Friend Shared ReadOnly Esperadas As String() = {
        "!AIVDM,1,1,,A,B8:fk@00Nr;2s@22MW0p@eg5WP06,0*01",
        "!AIVDM,2,1,,A,C8:fk@00Nr;2s@22MW0p@eg0D2HL;0TN000000000000BP`2,0*24",
        "!AIVDM,2,2,,A,QR30,0*26",
        "!AIVDM,1,1,,A,H8:fk@0`4hpF18t000000000000,2*64",
        "!AIVDM,1,1,,A,H8:fk@4UF5>40004E1ijkl1@5340,0*3E",
        "!AIVDM,1,1,,A,68:fk@22al@4078PF;49HKP,5*6F"}

    ' A Client as the start makes it, on a connection accepted from a feed on loopback.
    Private Shared Function NuevoCliente() As Client
        Dim Escucha As Net.Sockets.TcpListener = StartTests.Escuchar()
        Dim Feed As New Net.Sockets.TcpClient()
        Feed.Connect(Net.IPAddress.Loopback, StartTests.Puerto(Escucha))
        ' The listener is stopped once the connection is accepted, and the accepted socket stays
        ' open for the Client.
        NuevoCliente = New Client(Escucha.AcceptTcpClient())
        Escucha.Stop()
    End Function

    Private Shared Function Convertir(ParamArray tramas() As String) As Client
        Dim Cliente As Client = NuevoCliente()
        For Each Trama As String In tramas
            Dim MensajeError As String = ""
            ' Each sentence must convert without an error message. The Client's output list then
            ' holds everything that was queued.
            Cliente.Detectar_Mensaje6_Filipinas(Trama, MensajeError)
            Assert.Equal("", MensajeError)
        Next
        Return Cliente
    End Function

    Private Shared Function Campo(ByVal trama As String, ByVal inicio As Integer, ByVal largo As Integer) As Integer
        ' Field 5 of the comma-split sentence is the payload, which is unpacked to bits before the
        ' integer is read.
        Return BitToInt(Decodificar_TramaAIS(Split(trama, ",")(5)), inicio, largo)
    End Function

    <Fact>
    Public Sub Fi51InOneOrTwoPartsBecomesTheSixStandardSentences()
        Dim Salida As List(Of String) = Convertir(Fi51).mvarVectorDatosSalida
        Assert.Equal(Esperadas, Salida)
        ' The two-part message reassembles to the same six sentences as the one-part one.
        Assert.Equal(Esperadas, Convertir(Fi51EnDosPartes).mvarVectorDatosSalida)
        ' Parts of another two-part message with sequence id 2, received between the FI 51 parts.
        Assert.Equal(Esperadas, Convertir("!AIVDM,2,1,2,B,53nFBv01SJ<thHp6220H4heHTf2222222222221?50:454o<`9QSlUDp,0*02",
            Fi51EnDosPartes(0), "!AIVDM,2,2,2,B,888888888888880,2*25", Fi51EnDosPartes(1)).mvarVectorDatosSalida)
        For Each Trama As String In Salida
            Assert.True(VerificarChecksum(Trama, ""))
        Next
        ' Message 18: MMSI, longitude and latitude in 1/10000 minute, RAIM.
        Assert.Equal(548123456, Campo(Salida(0), 8, 30))
        ' 121.5 degrees × 60 minutes × 10000 = 72,900,000.
        Assert.Equal(72900000, Campo(Salida(0), 57, 28))
        ' 14.25 × 600000 = 8,550,000.
        Assert.Equal(8550000, Campo(Salida(0), 85, 27))
        Assert.Equal(1, Campo(Salida(0), 147, 1))
        ' Message 19 over two sentences: ship type after the name.
        Assert.Equal(37, BitToInt(Decodificar_TramaAIS(Split(Salida(1), ",")(5) & Split(Salida(2), ",")(5)), 263, 8))
        ' 24A name and 24B call sign, six bits a character: "J" is 10, "D" is 4.
        Assert.Equal(10, Campo(Salida(3), 40, 6))
        ' A part number of 1 in bits 38 to 39 marks the sentence as 24B.
        Assert.Equal(1, Campo(Salida(4), 38, 2))
        Assert.Equal(4, Campo(Salida(4), 90, 6))
        ' The FI 50 message carries the application fields.
        Assert.Equal(50, Campo(Salida(5), 82, 6))
        Assert.Equal(11, Campo(Salida(5), 93, 8))
        Assert.Equal(55, Campo(Salida(5), 125, 8))
    End Sub

    <Fact>
    Public Sub OtherFiOtherTypeAndWrongChecksumAreDropped()
        ' Each of these is dropped without an error message: another FI, another type, the FI 51
        ' message with its checksum changed from 77 to 78, and a lone second part without its
        ' first.
        Dim Cliente As Client = Convertir(
            "!AIVDM,1,1,1,A,68:fk@22al@407@H?M5QM`11>kPL8Foc?00<D2HL;0TN000000000000Bc2W20002:PpqIr0`2QR22iHQ;3L,2*0B",
            "!AIVDM,1,1,1,A,88:fk@22al@407<H?M5QM`11>kPL8Foc?00<D2HL;0TN000000000000Bc2W20002:PpqIr0`2QR22iHQ;3L,2*79",
            Fi51.Replace("*77", "*78"),
            Fi51EnDosPartes(1))
        Assert.Empty(Cliente.mvarVectorDatosSalida)
        ' The output counter counts only converted messages, so it stays at 0 when everything is
        ' dropped.
        Assert.Equal(0, Cliente.mvarContTramasSalida)
    End Sub

    <Fact>
    Public Sub MessageTooShortForTheTablesGivesErr02()
        Dim Cliente As Client = NuevoCliente()
        Dim MensajeError As String = ""
        ' The payload is too short for the bit positions in the tables, so the call reports Err02
        ' instead of queuing anything.
        Cliente.Detectar_Mensaje6_Filipinas("!AIVDM,1,1,1,A,68:fk@22al@407<H?M5QM`11>,0*61", MensajeError)
        Assert.Contains("Err02", MensajeError)
        Assert.Empty(Cliente.mvarVectorDatosSalida)
    End Sub

    <Fact>
    Public Sub ChecksumRules()
        Dim Calculado As String = ""
        Assert.True(VerificarChecksum(Esperadas(0), Calculado))
        Assert.Equal("01", Calculado)
        ' The comparison is case sensitive, so a lowercase checksum fails.
        Assert.False(VerificarChecksum(Esperadas(4).Replace("*3E", "*3e"), ""))
        ' Without a "*" the checksum cannot be verified, and CalcularChecksum returns "0".
        Assert.False(VerificarChecksum("!AIVDM,1,1,,A,B8:fk@00Nr,0", ""))
        Assert.Equal("0", CalcularChecksum("!AIVDM,1,1,,A,B8:fk@00Nr,0"))
    End Sub

    <Fact>
    Public Sub SixBitRoundTripAndBitToInt()
        Dim Relleno As Integer
        ' Each payload character becomes six bits, so two characters give 12 bits.
        Assert.Equal("000110111111", Decodificar_TramaAIS("6w"))
        Assert.Equal("w0`", Codificar_TramaAIS("111111000000101", Relleno))
        ' 15 bits are padded to 18 to make three characters, so the fill is 3.
        Assert.Equal(3, Relleno)
        ' Decoding gives back the 18 bits, including the three fill zeros.
        Assert.Equal("111111000000101000", Decodificar_TramaAIS("w0`"))
        Assert.Equal(10, BitToInt("1010", 0, 4))
        ' A start of 2 with length 4 runs past a 4-bit string and gives -1.
        Assert.Equal(-1, BitToInt("1010", 2, 4))
    End Sub

End Class
