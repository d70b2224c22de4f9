'-----------------------------------------------------------
Friend Module modEncryption
    '-----------------------------------------------------------
    Public Const PW_ENCRYPTION_LENGTH_PW40 As Integer = 46 '20 alt
    ''' <summary>
    ''' Lengths of the older encoded formats; Decrypt tells the formats apart only by the length of
    ''' the input string.
    ''' </summary>
    Private Const PW_ENCRYPTION_LENGTH_PW35 As Integer = 28
    Private Const PW_ENCRYPTION_LENGTH_PW30 As Integer = 20

    ''' <summary>
    ''' Number of characters the oldest format carries; DecryptPW30 requires the decoded check value
    ''' to equal it.
    ''' </summary>
    Private Const PW_LENGTH As Short = 9
    '-----------------------------------------------------------
    Public Function Encrypt(ByRef pstr As String) As String
        '-----------------------------------------------------------

        Dim bstr(23) As Byte
        Dim [cstr] As String
        Dim i As Short
        Dim j As Short
        Dim l As Short
        Dim c As Short
        Dim h As Short
        Dim byteArray() As Byte

        '   initialisierung des Zufallgenerators
        Randomize()

        byteArray = System.Text.Encoding.UTF8.GetBytes(pstr)

        ' Byte 0 holds the data length, bytes 1 to 23 hold the UTF-8 data, and the rest of the
        ' 24-byte buffer is filled with random letter codes.
        bstr(0) = CByte(byteArray.Length)
        For j = 0 To byteArray.Length - 1
            bstr(j + 1) = byteArray(j)
        Next 
        '   auffuellen mit beliebigen bytes
        For j = byteArray.Length + 1 To bstr.Length - 1
            bstr(j) = CShort(CSng(65 + Int(26 * Rnd())))
        Next j
        ' A random uppercase letter becomes the first output character, and its code is the seed
        ' for every offset that follows.
        [cstr] = Chr(CShort(CSng(65 + Int(26 * Rnd()))))
        i = Asc(Mid([cstr], 1, 1))

        '   four way coding
        'UPGRADE_WARNING: Weitere Informationen: http://www.vbtonet.com/ewis/ewi1065.aspx
        Rnd(-1)
        ' Rnd(-1) followed by Randomize with the same value restarts a repeatable sequence, so the
        ' decrypt routines, reading the seed from character 1, draw the same offsets in the same
        ' order.
        Randomize(CDbl(i))
        For j = 0 To bstr.Length - 1
            l = bstr(j)

            i = CShort(Int(11 * Rnd()))
            ' Each byte becomes two letters, low nibble then high nibble, each plus 65 and a
            ' random 0 to 10; for example, low nibble 5 with offset 3 gives 73, 'I', and decoding
            ' subtracts 3 and 65 to get 5 back.
            c = CShort(65 + i + (l And 15))
            i = CShort(Int(11 * Rnd()))
            h = CShort(65 + i + l \ 16)
            [cstr] = [cstr] & Chr(c) & Chr(h)

        Next j

        ' Check character is the length plus 65 plus a random 0 to 13, so the output is 1 + 48 + 1
        ' = 50 characters.
        [cstr] = [cstr] & Chr(CShort(CSng(65 + Int(14 * Rnd()) + byteArray.Length)))

        Encrypt = [cstr]

        '-----------------------------------------------------------
    End Function
    '-----------------------------------------------------------
    Public Function Decrypt(ByVal pstr As String, ByRef errorflag As Boolean) As String
        '-----------------------------------------------------------

        Dim retstr As String
        'new decryption methode
        retstr = ""
        ' A 20-character input is the oldest format and 32 characters the 28-length format;
        ' anything else is treated as the 50-character layout and rejected there if it is shorter.
        If pstr.Length = PW_ENCRYPTION_LENGTH_PW30 Then
            retstr = DecryptPW30(pstr, errorflag)
        ElseIf pstr.Length = 32 Then
        	retstr = DecryptPW35(pstr, errorflag, PW_ENCRYPTION_LENGTH_PW35)
        Else
            retstr = DecryptPW35(pstr, errorflag, PW_ENCRYPTION_LENGTH_PW40)
        End If
        Decrypt = retstr
    End Function
    '-----------------------------------------------------------
    Public Function DecryptPW35(ByVal pstr As String, ByRef errorflag As Boolean, ByVal encryptionlength As Integer) As String
        '-----------------------------------------------------------

        Dim retstr As String
        Dim mstr As String
        Dim bstr() As Byte
        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim x As Short
        Dim y As Short
        Dim l As Integer

        retstr = ""
        ' Stays True unless the check character matches, so every early return reports failure.
        errorflag = True

        ' With length 46 the input needs at least 50 characters: the seed, the length pair, 23
        ' data pairs and the check character.
        If pstr.Length < encryptionlength + 4 Then
            Return retstr
        End If

        x = Asc(Left(pstr, 1))

        'UPGRADE_WARNING: Weitere Informationen: http://www.vbtonet.com/ewis/ewi1065.aspx
        Rnd(-1)
        Randomize(CDbl(x))

        k = x

        ' Offsets must be drawn in exactly the encoder's order: the length pair first, then the
        ' data pairs, then the check value.
        k = CShort(Int(11 * Rnd()))
        y = CShort(Asc(Mid(pstr, 2, 1)) - k - 65)
        k = CShort(Int(11 * Rnd()))
        x = CShort(Asc(Mid(pstr, 3, 1)) - k - 65)

        l = x * 16 + y
        ReDim bstr(l - 1)

        mstr = ""
        For i = 1 To encryptionlength / 2
            k = CShort(Int(11 * Rnd()))
            y = CShort(Asc(Mid(pstr, 4 + 2 * (i - 1), 1)) - k - 65)
            k = CShort(Int(11 * Rnd()))
            x = CShort(Asc(Mid(pstr, 3 + 2 * i, 1)) - k - 65)

            ' Pairs beyond the stored length are still decoded, so the random sequence stays
            ' aligned for the check character.
            If i <= l Then
                bstr(i - 1) = x * 16 + y
            End If
        Next i

        j = CShort(CSng(Asc(Mid(pstr, encryptionlength + 4, 1)) - 65 - Int(14 * Rnd())))

        ' The decoded check value must equal the length from the first pair; otherwise the result
        ' is empty.
        If j <> l Then
            retstr = ""
        Else
            retstr = System.Text.Encoding.UTF8.GetString(bstr)
            errorflag = False
        End If

        DecryptPW35 = retstr

        '-----------------------------------------------------------
    End Function
    '-----------------------------------------------------------
    Public Function DecryptPW30(ByVal pstr As String, ByRef errorflag As Boolean) As String
        '-----------------------------------------------------------

        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim x As Short
        Dim y As Short

        Dim retstr As String
        Dim si As Short
        Dim mstr As String

        errorflag = True

        If Len(pstr) < PW_ENCRYPTION_LENGTH_PW30 Then
            DecryptPW30 = ""
            Exit Function

        End If

        ' Uses the same seed handling as DecryptPW35, but with nine fixed pairs at characters 2 to
        ' 19 and the check character at 20.
        si = Asc(Left(pstr, 1))
        'UPGRADE_WARNING: Weitere Informationen: http://www.vbtonet.com/ewis/ewi1065.aspx
        Rnd(-1)
        Randomize(CDbl(si))

        '   four way decoding
        y = si
        mstr = ""
        For i = 1 To PW_LENGTH
            y = CShort(Int(11 * Rnd()))
            x = CShort(Asc(Mid(pstr, 2 + 2 * (i - 1), 1)) - y - 65)
            y = CShort(Int(11 * Rnd()))
            j = CShort(Asc(Mid(pstr, 1 + 2 * i, 1)) - y - 65)
            ' Each pair yields a character code directly through Chr rather than through UTF-8
            ' bytes.
            mstr = mstr & Chr(j * 16 + x)
        Next i

        k = CShort(CSng(Asc(Mid(pstr, PW_ENCRYPTION_LENGTH_PW30, 1)) - 65 - Int(14 * Rnd())))

        If k <> PW_LENGTH Then
            retstr = ""
        Else
            ' The nine characters are trimmed of leading and trailing spaces.
            retstr = Trim(Left(mstr, k))
            errorflag = False
        End If

        DecryptPW30 = retstr
    End Function
End Module
