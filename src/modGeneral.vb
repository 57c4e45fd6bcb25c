''' <summary>
''' Converts AIS payload text to and from strings of '0' and '1' characters, and computes and checks
''' NMEA sentence checksums. The module constructor fills the shared lstSixBit table once, mapping
''' each payload character to its six-bit pattern. Decoding looks each character up by key. Encoding
''' finds each six-bit chunk among the values and returns the matching key. BitToInt reads unsigned
''' fields from a decoded bit string, and the three message 6 extractors call it at fixed offsets.
''' Caught exceptions become an empty string, -1, 0 or False.
''' </summary>
Module ModGeneral

    Public lstSixBit As New SortedList

    Sub New()
        ' AIS six-bit armouring: values 0 to 39 are "0" to "W", values 40 to 63 are "`" to "w".
        For i As Integer = 0 To 63
            ' For example, i = 40 gives character 96 ("`") mapped to "101000".
            lstSixBit.Add(CStr(ChrW(If(i < 40, i + 48, i + 56))), Convert.ToString(i, 2).PadLeft(6, "0"c))
        Next
    End Sub

    Public Function VerificarChecksum(ByVal tramaIn As String, ByRef chkCalculado As String) As Boolean
        Try
            Dim strRes As String = ""
            chkCalculado = CalcularChecksum(tramaIn)
            ' The text after the first "*" must equal the calculated value exactly, including
            ' case; a sentence without "*" throws here and returns False.
            strRes = Split(tramaIn, "*")(1)
            If chkCalculado = strRes Then
                VerificarChecksum = True
            Else
                VerificarChecksum = False
            End If
        Catch ex As Exception
            VerificarChecksum = False
        End Try
    End Function

    Public Function CalcularChecksum(TramaIn As String) As String
        Try
            'calculate the checksum by xoring all the characters
            'between but not including the $ or ! and the *
            If InStr(TramaIn, "*") = 0 Then
                CalcularChecksum = 0
                Exit Function
            End If
            Dim strPartialLine As String = Split(TramaIn, "*")(0)
            ' Drops the leading "$" or "!".
            strPartialLine = Mid(strPartialLine, 2, strPartialLine.Length)
            Dim intchk As Integer = 0
            For Each c As Char In strPartialLine
                intchk = intchk Xor Convert.ToByte(c)
            Next
            ' Hex gives uppercase digits, so an XOR of 10 becomes "0A".
            CalcularChecksum = Hex(intchk).PadLeft(2, "0")
        Catch ex As Exception
            CalcularChecksum = 0
        End Try
    End Function

    Public Function Decodificar_TramaAIS(TramaAisIn As String) As String
        Try
            Dim strBits As String = ""
            For Each c As String In TramaAisIn
                strBits = strBits & lstSixBit(c)
            Next
            Decodificar_TramaAIS = strBits
        Catch ex As Exception
            Decodificar_TramaAIS = ""
        End Try
    End Function

    Public Function Codificar_TramaAIS(StrBitIn As String, ByRef NumBitsAdd As Integer) As String
        Try
            ' For example, 170 bits leaves 2, so 4 zero bits are appended and returned as the
            ' fill-bit count.
            NumBitsAdd = StrBitIn.Length Mod 6
            If NumBitsAdd > 0 Then
                NumBitsAdd = 6 - NumBitsAdd
                StrBitIn = StrBitIn & "".PadLeft(NumBitsAdd, "0")
            End If
            Dim strFin As String = ""
            Dim num As Integer = 0
            For I = 0 To StrBitIn.Length - 1 Step 6
                num = lstSixBit.IndexOfValue(StrBitIn.Substring(I, 6))
                strFin = strFin & lstSixBit.Keys(num)
            Next
            Codificar_TramaAIS = strFin
        Catch ex As Exception
            Codificar_TramaAIS = ""
        End Try
    End Function

    Public Function BitToInt(tramaBits As String, posicionIni As Integer, longitud As Integer) As Integer
        Try
            Dim subBits As String = tramaBits.Substring(posicionIni, longitud)
            Dim int As Integer = 0
            Dim largo = subBits.Length - 1
            For I = 0 To largo
                ' Reads most significant bit first, so "101" gives 4 + 0 + 1 = 5; a range past the
                ' string's end throws and yields -1.
                int = int + (CDbl(subBits.Substring(I, 1)) * (2 ^ (largo - I)))
            Next
            BitToInt = int
        Catch ex As Exception
            BitToInt = -1
        End Try
    End Function

    Public Function Extraer_MSG_6_DAC(strbinIn As String) As Integer
        ' DAC is bits 72 to 81, FI is bits 82 to 87 and SID is bits 88 to 92.
        Extraer_MSG_6_DAC = BitToInt(strbinIn, 72, 10)
    End Function

    Public Function Extraer_MSG_6_FI(strbinIn As String) As Integer
        Extraer_MSG_6_FI = BitToInt(strbinIn, 82, 6)
    End Function

    Public Function Extraer_MSG_6_SID(strbinIn As String) As Integer
        Extraer_MSG_6_SID = BitToInt(strbinIn, 88, 5)
    End Function

End Module
