Module toAsc
    Private n, ofile, file1, x1, x3, z, out1, str1 As String
    Private T(116) As String, x(8) As Double, T3(6) As String, T4(30) As String, T5(37) As String,
        filewriter2 As IO.StreamWriter,
        a13 As Integer, isuni As Integer, x2 As Integer, y As Double,
        xx As Integer, f1 As Integer, tfix As Integer

    Public Function GWRead(ByVal InputFile As String) As String
        ' Module fields keep their values between calls, so the collected listing is cleared here
        ' before each run.
        str1 = ""

        T = New String() {"", "END", "FOR", "NEXT", "DATA", "INPUT", "DIM", "READ", "LET",
            "GOTO", "RUN", "IF", "RESTORE", "GOSUB", "RETURN", "REM", "STOP", "PRINT",
            "CLEAR", "LIST", "NEW", "ON", "WAIT", "DEF", "POKE", "CONT", "NU", "NU",
            "OUT", "LPRINT", "LLIST", "NU", "WIDTH", "ELSE", "TRON", "TROFF", "SWAP",
            "ERASE", "EDIT", "ERROR", "RESUME", "DELETE", "AUTO", "RENUM", "DEFSTR",
            "DEFINT", "DEFSNG", "DEFDBL", "LINE", "WHILE", "WEND", "CALL", "NU",
            "NU", "NU", "WRITE", "OPTION", "RANDOMIZE", "OPEN", "CLOSE", "LOAD",
            "MERGE", "SAVE", "COLOR", "CLS", "MOTOR", "BSAVE", "BLOAD", "SOUND",
            "BEEP", "PSET", "PRESET", "SCREEN", "KEY", "LOCATE", "NU", "TO", "THEN",
            "TAB(", "STEP", "USR", "FN", "SPC(", "NOT", "ERL", "ERR", "STRING$",
            "USING", "INSTR", "'", "VARPTR", "CSRLIN", "POINT", "OFF", "INKEY$",
            "NU", "NU", "NU", "NU", "NU", "NU", "NU", ">", "=", "<", "+", "-", "*", "/",
            "^", "AND", "OR", "XOR", "EQV", "IMP", "MOD", "\"}
        T3 = New String() {"", "CVI", "CVS", "CVD", "MKI$", "MKS$", "MKD$"}
        T4 = New String() {"", "FILES", "FIELD", "SYSTEM", "NAME", "LSET", "RSET",
            "KILL", "PUT", "GET", "RESET", "COMMON", "CHAIN", "DATE$", "TIME$",
            "PAINT", "COM", "CIRCLE", "DRAW", "PLAY", "TIMER", "ERDEV", "IOCTL",
            "CHDIR", "MKDIR", "RMDIR", "SHELL", "ENVIRON", "VIEW", "WINDOW", "PMAP"}
        T5 = New String() {"", "LEFT$", "RIGHT$", "MID$", "SGN", "INT", "ABS", "SQR",
            "RND", "SIN", "LOG", "EXP", "COS", "TAN", "ATN", "FRE", "INP", "POS",
            "LEN", "STR$", "VAL", "ASC", "CHR$", "PEEK", "SPACE$", "OCT$", "HEX$",
            "LPOS", "CINT", "CSNG", "CDBL", "FIX", "PEN", "STICK", "STRIG", "EOF",
            "LOC", "LOF"}


        tfix = 0 : a13 = 0 : isuni = 0
        out1 = ofile
        If ofile = "" Then
            file1 = InputFile
            f1 = 0
            For a3 As Integer = Len(InputFile) To 1 Step -1
                If InStr("\/", Mid(InputFile, a3, 1)) > 0 Then Exit For
                If Mid(InputFile, a3, 1) = "." Then f1 = a3 : Exit For
            Next
            ' Only the part after the last dot of the name is dropped; the search stops at the
            ' last path separator. With no dot, .ASC is appended to the full name.
            If f1 <> 0 Then file1 = Left(InputFile, f1 - 1)
            out1 = file1 + ".ASC"
        End If
        x1 = Text.Encoding.Default.GetString(My.Computer.FileSystem.ReadAllBytes(InputFile))
        xx = 1
        x3 = Mid(x1, xx, 1) : xx = xx + 1
        ' An unprotected binary file starts with byte 255, and a protected one starts with 254.
        If Asc(x3) <> 255 Then
            If Asc(x3) = 254 Then
                GWRead = "File is protected"
            Else
                GWRead = "no Binary GWBasic file"
            End If
            Exit Function
        End If
        filewriter2 = My.Computer.FileSystem.OpenTextFileWriter(out1, False, System.Text.Encoding.Default)
        ' A file that ends early or holds an unknown token is reported as broken, as below.
        On Error GoTo BrokenFile
        Do
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
            x3 = Mid(x1, xx, 1) : xx = xx + 1
            If x2 = 13 And Asc(x3) = 10 Then
                a13 = 1
                If tfix = 1 Then x2 = Asc(x3) : x3 = Mid(x1, xx, 1) : xx = xx + 1
            End If
            ' A link field of two zero bytes marks the end of the program.
            If x2 = 0 And Asc(x3) = 0 Then
                filewriter2.Close()
                GWRead = str1
                Exit Function
            End If
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : n = Str(Asc(x3))
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
            If xx < 7 And x2 = 10 And Val(n) = 13 Then
                a13 = 1
                If tfix = 1 Then n = Str(Asc(x3)) : x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
            End If
            ' The line number is little-endian, so bytes 0A 00 give 10 and E8 03 give 1000.
            If x2 > 0 Then n = Str(x2 * 256& + Val(n))
            ' Str puts a leading space before non-negative numbers, and this strips it.
            filewriter2.Write(Right(n, Len(n) - 1) + " ")
            str1 = str1 + Right(n, Len(n) - 1) + " "
NextToken:
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
            If x2 = 58 Then
                x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
                ' A REM takes the rest of the line, and WriteRem already writes the line break, so
                ' the loop moves straight on to the next line header.
                If x2 = 143 And isuni / 2 = Int(isuni / 2) Then n = ":REM" : WriteRem() : Continue Do
                filewriter2.Write(":") : str1 = str1 + ":"
            ElseIf x2 = 143 And isuni / 2 = Int(isuni / 2) Then
                n = "REM" : WriteRem() : Continue Do
            End If
            ' Select uses the first case that matches. Bytes 1-6 go to the character path, and
            ' only 7-10 reach "Is < 11".
            Select Case x2
                Case 0
                    ' The quote count is reset so an unclosed string does not carry into the next
                    ' line.
                    filewriter2.WriteLine() : str1 = str1 + vbCrLf : isuni = 0 : Continue Do
                Case Is > 31, 1 To 6
                    GoTo CharacterOrKeyword
                Case Is < 11
                    a13 = 1
                Case 11 : WriteOctal()
                Case 12 : WriteHex()
                Case 13
                    Exit Do
                Case 14 : WriteDecimal()
                Case 15 : WriteByteValue()
                Case 16
                    Exit Do
                Case 17 To 27 : WriteDigit()
                Case 28 : WriteInteger()
                Case 29 : WriteSingle()
                Case 30, 31
                    WriteDouble()
            End Select
            GoTo NextToken
CharacterOrKeyword:
            If x2 < 128 Then
                If x2 = 34 Then isuni = isuni + 1
                filewriter2.Write(x3) : str1 = str1 + x3
            ElseIf x2 > 127 And (x2 < 245 Or isuni / 2 <> Int(isuni / 2)) Then
                ' An odd quote count means the byte is inside a string literal, so it is written
                ' as a character, whatever its value, and not expanded as a keyword.
                If isuni / 2 <> Int(isuni / 2) Then
                    filewriter2.Write(x3) : str1 = str1 + x3
                Else
                    ' The table index is the token byte minus 128, so byte 129 gives "END".
                    filewriter2.Write(T(x2 - 128)) : str1 = str1 + T(x2 - 128)
                End If
            ElseIf x2 > 252 And x2 < 256 Then
                x3 = Mid(x1, xx, 1) : xx = xx + 1 : y = Asc(x3)
                ' A second byte below 129 has no table entry, so the file is treated as broken.
                If y < 129 Then Exit Do
                Select Case x2
                    Case 253 : filewriter2.Write(T3(y - 128)) : str1 = str1 + T3(y - 128)
                    Case 254 : filewriter2.Write(T4(y - 128)) : str1 = str1 + T4(y - 128)
                    Case 255 : filewriter2.Write(T5(y - 128)) : str1 = str1 + T5(y - 128)
                End Select
            End If
            GoTo NextToken
        Loop
        ' On failure the partial output file is deleted. The position given is one past the last
        ' byte read, or, where the file ends early, one past the first missing byte.
BrokenFile:
        filewriter2.Close()
        Kill(out1)
        str1 = "Error In file" + vbCrLf + "Position: " + xx.ToString
        GWRead = str1
        Exit Function
    End Function

    Private Sub WriteRem()
        x3 = Mid(x1, xx, 1) : xx = xx + 1
        ' Byte 217 after the REM token marks a comment written with an apostrophe.
        If x3 = Chr(217) Then n = "' " Else If x3 <> vbNullChar Then n += x3
        filewriter2.Write(n) : str1 += n
        If x3 = vbNullChar Then
            filewriter2.WriteLine() : str1 += vbCrLf
        Else
            Do
                x3 = Mid(x1, xx, 1) : xx = xx + 1
                If Asc(x3) <= 0 Then Exit Do
                filewriter2.Write(x3) : str1 += x3
            Loop
            filewriter2.WriteLine() : str1 += vbCrLf
        End If
    End Sub

    Private Sub WriteOctal()
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
        n = x2
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
        n = x2 * 256 + n
        filewriter2.Write("&O" + Oct(n)) : str1 += "&O" + Oct(n)
    End Sub


    Private Sub WriteHex()
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
        n = x2
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
        n = x2 * 256 + n
        filewriter2.Write("&H" + Hex(n)) : str1 += "&H" + Hex(n)
    End Sub


    Private Sub WriteDecimal()
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : n = Str(Asc(x3))
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : x2 = Asc(x3)
        If x2 > 0 Then n = Str(x2 * 256 + Val(n))
        filewriter2.Write(Right(n, Len(n) - 1)) : str1 += Right(n, Len(n) - 1)
    End Sub


    Private Sub WriteByteValue()
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : n = Str(Asc(x3))
        filewriter2.Write(Right(n, Len(n) - 1)) : str1 += Right(n, Len(n) - 1)
    End Sub

    Private Sub WriteDigit()
        n = Str(x2 - 17)
        filewriter2.Write(Right(n, Len(n) - 1)) : str1 += Right(n, Len(n) - 1)
    End Sub

    Private Sub WriteInteger()
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : n = Asc(x3)
        ' The value is little-endian, so bytes 2C 01 give 300.
        x3 = Mid(x1, xx, 1) : xx = xx + 1 : n = Str(256 * Asc(x3) + n)
        filewriter2.Write(Right(n, Len(n) - 1)) : str1 += Right(n, Len(n) - 1)
    End Sub


    Private Sub WriteSingle()
        Dim a4 As Integer, a1 As Integer, a3 As Integer
        For a4 = 1 To 4
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : x(a4) = Asc(x3)
        Next
        z = ""
        For a1 = 3 To 1 Step -1
            y = x(a1)
            For a3 = 7 To 0 Step -1
                ' For a whole byte, y > 2^a3 - 1 means y >= 2^a3, so each byte becomes 8 bits,
                ' high bit first.
                If y > 2 ^ a3 - 1 Then z = z + "1" : y = y - 2 ^ a3 Else z = z + "0"
            Next
        Next
        n = 1
        z = Right$(z, 23)
        For a4 = 1 To 23
            n = n + Val(Mid$(z, a4, 1)) * 0.5 ^ a4
        Next
        ' Bytes 1-3 are the mantissa with an implied leading 1 and byte 4 is the exponent biased
        ' by 129. Only the low 23 bits are used, so the top bit of byte 3 is left out. Example: 00
        ' 00 20 84 gives 1.25 * 2^(132-129) = 10!. An exponent byte of 0 means the value 0.
        If x(4) = 0 Then n = 0
        n = Str(CSng(n * 2 ^ (x(4) - 129)))
        filewriter2.Write(Right(n, Len(n) - 1) + "!") : str1 += Right(n, Len(n) - 1) + "!"
    End Sub

    Private Sub WriteDouble()
        Dim a4 As Integer, a1 As Integer, a3 As Integer
        For a4 = 1 To 8
            x3 = Mid(x1, xx, 1) : xx = xx + 1 : x(a4) = Asc(x3)
        Next
        z = ""
        For a1 = 7 To 1 Step -1
            y = x(a1)
            For a3 = 7 To 0 Step -1
                If y > 2 ^ a3 - 1 Then z = z + "1" : y = y - 2 ^ a3 Else z = z + "0"
            Next
        Next
        n = 1
        z = Right$(z, 55)
        For a4 = 1 To 55
            n = n + Val(Mid$(z, a4, 1)) * 0.5 ^ a4
        Next
        ' Same layout as the single-precision case, with 55 mantissa bits from bytes 7 down to 1
        ' and the exponent in byte 8.
        If x(8) = 0 Then n = 0
        n = Str(n * 2 ^ (x(8) - 129))
        filewriter2.Write(Right(n, Len(n) - 1) + "#") : str1 += Right(n, Len(n) - 1) + "#"
    End Sub

End Module
