''' <summary>
''' Converts a tokenized BASIC program file into a plain text listing, writing it to a .ASC file and
''' also returning it as a string. GWRead checks the leading marker byte, then walks the bytes line
''' by line: a two-byte link, a two-byte line number, then token bytes up to a zero terminator,
''' until a link of two zero bytes ends the program. The Write helpers read the operand bytes of one
''' numeric or REM token from the shared content buffer at the shared position and advance it. Each
''' helper appends text to both the open writer and the listing, so it can run only inside GWRead's
''' loop. Reading past the end or meeting a bad token jumps to one error exit, which deletes the
''' partial output.
''' </summary>
Module toAsc
    Private n, ofile, baseName, content, ch, z, outputFile, listing As String
    ''' <summary>
    ''' numberBytes is filled from index 1, so index 0 goes unused. The parity of quoteCount tells
    ''' whether the scan is inside a string literal: an odd count means inside.
    ''' </summary>
    Private Tokens(116) As String, numberBytes(8) As Double, Tokens253(6) As String,
        Tokens254(30) As String, Tokens255(37) As String,
        fileWriter As IO.StreamWriter,
        crLfFound As Integer, quoteCount As Integer, code As Integer, y As Double,
        position As Integer, dotPosition As Integer, fixCrLf As Integer

    Public Function GWRead(ByVal InputFile As String) As String
        listing = ""

        ' A token byte indexes this table after subtracting 128, so bytes 128 to 244 map to
        ' entries 0 to 116.
        Tokens = New String() {"", "END", "FOR", "NEXT", "DATA", "INPUT", "DIM", "READ", "LET",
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
        ' The three small tables are indexed by the second byte of a two-byte token minus 128,
        ' which is why entry 0 is empty.
        Tokens253 = New String() {"", "CVI", "CVS", "CVD", "MKI$", "MKS$", "MKD$"}
        Tokens254 = New String() {"", "FILES", "FIELD", "SYSTEM", "NAME", "LSET", "RSET",
            "KILL", "PUT", "GET", "RESET", "COMMON", "CHAIN", "DATE$", "TIME$",
            "PAINT", "COM", "CIRCLE", "DRAW", "PLAY", "TIMER", "ERDEV", "IOCTL",
            "CHDIR", "MKDIR", "RMDIR", "SHELL", "ENVIRON", "VIEW", "WINDOW", "PMAP"}
        Tokens255 = New String() {"", "LEFT$", "RIGHT$", "MID$", "SGN", "INT", "ABS", "SQR",
            "RND", "SIN", "LOG", "EXP", "COS", "TAN", "ATN", "FRE", "INP", "POS",
            "LEN", "STR$", "VAL", "ASC", "CHR$", "PEEK", "SPACE$", "OCT$", "HEX$",
            "LPOS", "CINT", "CSNG", "CDBL", "FIX", "PEN", "STICK", "STRIG", "EOF",
            "LOC", "LOF"}


        fixCrLf = 0 : crLfFound = 0 : quoteCount = 0
        outputFile = ofile
        If ofile = "" Then
            baseName = InputFile
            dotPosition = 0
            For i As Integer = Len(InputFile) To 1 Step -1
                If InStr("\/", Mid(InputFile, i, 1)) > 0 Then Exit For
                If Mid(InputFile, i, 1) = "." Then dotPosition = i : Exit For
            Next
            ' Only the part after the last dot of the name is dropped; the search stops at the
            ' last path separator. With no dot, .ASC is appended to the full name.
            If dotPosition <> 0 Then baseName = Left(InputFile, dotPosition - 1)
            outputFile = baseName + ".ASC"
        End If
        ' Bytes are read back one at a time with Asc on a single character of this string, and
        ' position is a 1-based index, as Mid requires.
        content = Text.Encoding.Default.GetString(My.Computer.FileSystem.ReadAllBytes(InputFile))
        position = 1
        ch = Mid(content, position, 1) : position = position + 1
        ' Only a first byte of 255 is accepted; any other value returns a message before an output
        ' file is created.
        If Asc(ch) <> 255 Then
            If Asc(ch) = 254 Then
                GWRead = "File is protected"
            Else
                GWRead = "no Binary GWBasic file"
            End If
            Exit Function
        End If
        ' Passing False overwrites an existing output file rather than appending to it.
        fileWriter = My.Computer.FileSystem.OpenTextFileWriter(outputFile, False, Text.Encoding.Default)
        ' A file that ends early or holds an unknown token is reported as broken, as below.
        On Error GoTo BrokenFile
        Do
            ' The link to the next line is used only to detect the end of the program, when both
            ' of its bytes are zero.
            ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
            ch = Mid(content, position, 1) : position = position + 1
            If code = 13 And Asc(ch) = 10 Then
                crLfFound = 1
                If fixCrLf = 1 Then code = Asc(ch) : ch = Mid(content, position, 1) : position = position + 1
            End If
            If code = 0 And Asc(ch) = 0 Then
                fileWriter.Close()
                GWRead = listing
                Exit Function
            End If
            ' The line number is little-endian, low byte first: bytes 2C 01 give 1 * 256 + 44 =
            ' 300. Str puts a leading space before a positive number, and Right(n, Len(n) - 1)
            ' strips it; the number helpers use the same trim.
            ch = Mid(content, position, 1) : position = position + 1 : n = Str(Asc(ch))
            ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
            If position < 7 And code = 10 And Val(n) = 13 Then
                crLfFound = 1
                If fixCrLf = 1 Then n = Str(Asc(ch)) : ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
            End If
            If code > 0 Then n = Str(code * 256& + Val(n))
            fileWriter.Write(Right(n, Len(n) - 1) + " ")
            listing = listing + Right(n, Len(n) - 1) + " "
NextToken:
            ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
            ' After a colon the next byte is read and then handled by the Select below like any
            ' other token, so the colon is written on its own only when no REM follows it.
            If code = 58 Then
                ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
                ' A REM takes the rest of the line, and WriteRem already writes the line break, so
                ' the loop moves straight on to the next line header.
                If code = 143 And quoteCount / 2 = Int(quoteCount / 2) Then n = ":REM" : WriteRem() : Continue Do
                fileWriter.Write(":") : listing = listing + ":"
            ElseIf code = 143 And quoteCount / 2 = Int(quoteCount / 2) Then
                n = "REM" : WriteRem() : Continue Do
            End If
            Select Case code
                Case 0
                    ' A zero byte ends the line, and the quote count is reset so that a string
                    ' left open at the end of a line does not carry over.
                    fileWriter.WriteLine() : listing = listing + vbCrLf : quoteCount = 0 : Continue Do
                ' Printable characters, keyword bytes and bytes 1 to 6 all go to the
                ' character-or-keyword handling.
                Case Is > 31, 1 To 6
                    GoTo CharacterOrKeyword
                ' Bytes 7 to 10 reach this case and are skipped, with nothing written.
                Case Is < 11
                    crLfFound = 1
                Case 11 : WriteOctal()
                Case 12 : WriteHex()
                ' Exit Do leads past the Loop straight into BrokenFile, so bytes 13 and 16 mark
                ' the file as broken.
                Case 13
                    Exit Do
                Case 14 : WriteDecimal()
                Case 15 : WriteByteValue()
                Case 16
                    Exit Do
                ' Bytes 17 to 27 stand for the constants 0 to 10 and carry no operand bytes.
                Case 17 To 27 : WriteDigit()
                Case 28 : WriteInteger()
                Case 29 : WriteSingle()
                Case 30, 31
                    WriteDouble()
            End Select
            GoTo NextToken
CharacterOrKeyword:
            ' Bytes 245 to 252 outside a string match no branch, so they are passed over with no
            ' output.
            If code < 128 Then
                If code = 34 Then quoteCount = quoteCount + 1
                fileWriter.Write(ch) : listing = listing + ch
            ElseIf code > 127 And (code < 245 Or quoteCount / 2 <> Int(quoteCount / 2)) Then
                ' An odd quote count means the byte is inside a string literal, so it is written
                ' as a character, whatever its value, and not expanded as a keyword.
                If quoteCount / 2 <> Int(quoteCount / 2) Then
                    fileWriter.Write(ch) : listing = listing + ch
                Else
                    fileWriter.Write(Tokens(code - 128)) : listing = listing + Tokens(code - 128)
                End If
            ElseIf code > 252 And code < 256 Then
                ' The second byte must be at least 129, so that y - 128 starts at entry 1.
                ch = Mid(content, position, 1) : position = position + 1 : y = Asc(ch)
                If y < 129 Then Exit Do
                Select Case code
                    Case 253 : fileWriter.Write(Tokens253(y - 128)) : listing = listing + Tokens253(y - 128)
                    Case 254 : fileWriter.Write(Tokens254(y - 128)) : listing = listing + Tokens254(y - 128)
                    Case 255 : fileWriter.Write(Tokens255(y - 128)) : listing = listing + Tokens255(y - 128)
                End Select
            End If
            GoTo NextToken
        Loop
        ' On failure the partial output file is deleted. The position given is one past the last
        ' byte read, or, where the file ends early, one past the first missing byte.
BrokenFile:
        ' The writer is closed first so that Kill can remove the file.
        fileWriter.Close()
        Kill(outputFile)
        listing = "Error In file" + vbCrLf + "Position: " + position.ToString
        GWRead = listing
        Exit Function
    End Function

    ''' <summary>
    ''' Writes the remark prefix that the caller put in n, then the rest of the line verbatim,
    ''' without expanding keywords, and consumes the zero terminator. If the byte after the REM
    ''' token is 217, the prefix becomes "' " and that byte itself is not written. A zero byte right
    ''' after the token gives an empty remark.
    ''' </summary>
    Private Sub WriteRem()
        ch = Mid(content, position, 1) : position = position + 1
        If ch = Chr(217) Then n = "' " Else If ch <> vbNullChar Then n += ch
        fileWriter.Write(n) : listing += n
        If ch = vbNullChar Then
            fileWriter.WriteLine() : listing += vbCrLf
        Else
            Do
                ch = Mid(content, position, 1) : position = position + 1
                If Asc(ch) <= 0 Then Exit Do
                fileWriter.Write(ch) : listing += ch
            Loop
            fileWriter.WriteLine() : listing += vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Reads a two-byte little-endian operand and writes it in octal with an &amp;O prefix; bytes
    ''' 08 00 give 8, written &amp;O10.
    ''' </summary>
    Private Sub WriteOctal()
        ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
        n = code
        ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
        n = code * 256 + n
        fileWriter.Write("&O" + Oct(n)) : listing += "&O" + Oct(n)
    End Sub


    ''' <summary>
    ''' Uses the same two-byte little-endian read, written in hex; bytes FF 00 give &amp;HFF.
    ''' </summary>
    Private Sub WriteHex()
        ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
        n = code
        ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
        n = code * 256 + n
        fileWriter.Write("&H" + Hex(n)) : listing += "&H" + Hex(n)
    End Sub


    ''' <summary>
    ''' Reads the operand like a line number, as two bytes, low first, with no suffix; bytes 2C 01
    ''' give 300.
    ''' </summary>
    Private Sub WriteDecimal()
        ch = Mid(content, position, 1) : position = position + 1 : n = Str(Asc(ch))
        ch = Mid(content, position, 1) : position = position + 1 : code = Asc(ch)
        If code > 0 Then n = Str(code * 256 + Val(n))
        fileWriter.Write(Right(n, Len(n) - 1)) : listing += Right(n, Len(n) - 1)
    End Sub


    ''' <summary>
    ''' Reads a one-byte operand written in decimal; byte 64 hex gives 100.
    ''' </summary>
    Private Sub WriteByteValue()
        ch = Mid(content, position, 1) : position = position + 1 : n = Str(Asc(ch))
        fileWriter.Write(Right(n, Len(n) - 1)) : listing += Right(n, Len(n) - 1)
    End Sub

    ''' <summary>
    ''' Uses no operand, only the token byte itself: code 20 gives 20 - 17 = 3.
    ''' </summary>
    Private Sub WriteDigit()
        n = Str(code - 17)
        fileWriter.Write(Right(n, Len(n) - 1)) : listing += Right(n, Len(n) - 1)
    End Sub

    ''' <summary>
    ''' Combines the two operand bytes as 256 * high + low, so bytes 2C 01 give 300.
    ''' </summary>
    Private Sub WriteInteger()
        ch = Mid(content, position, 1) : position = position + 1 : n = Asc(ch)
        ch = Mid(content, position, 1) : position = position + 1 : n = Str(256 * Asc(ch) + n)
        fileWriter.Write(Right(n, Len(n) - 1)) : listing += Right(n, Len(n) - 1)
    End Sub


    ''' <summary>
    ''' Reads four operand bytes, turns bytes 3 down to 1 into a 24-character bit string, and sums
    ''' the kept bits as a binary fraction scaled by the exponent byte.
    ''' </summary>
    Private Sub WriteSingle()
        Dim i As Integer, byteIndex As Integer, bit As Integer
        For i = 1 To 4
            ch = Mid(content, position, 1) : position = position + 1 : numberBytes(i) = Asc(ch)
        Next
        z = ""
        For byteIndex = 3 To 1 Step -1
            y = numberBytes(byteIndex)
            For bit = 7 To 0 Step -1
                ' For a whole byte, y > 2^bit - 1 means y >= 2^bit, so each byte becomes 8 bits,
                ' high bit first.
                If y > 2 ^ bit - 1 Then z = z + "1" : y = y - 2 ^ bit Else z = z + "0"
            Next
        Next
        ' n starts at 1 for the implied leading bit, and the i-th kept bit adds 0.5^i.
        n = 1
        z = Right$(z, 23)
        For i = 1 To 23
            n = n + Val(Mid$(z, i, 1)) * 0.5 ^ i
        Next
        ' Bytes 1-3 are the mantissa with an implied leading 1 and byte 4 is the exponent biased
        ' by 129. Only the low 23 bits are used, so the top bit of byte 3 is left out. Example: 00
        ' 00 20 84 gives 1.25 * 2^(132-129) = 10!. An exponent byte of 0 means the value 0.
        If numberBytes(4) = 0 Then n = 0
        ' CSng rounds the result to single precision before Str formats it, and "!" marks the
        ' literal as single.
        n = Str(CSng(n * 2 ^ (numberBytes(4) - 129)))
        fileWriter.Write(Right(n, Len(n) - 1) + "!") : listing += Right(n, Len(n) - 1) + "!"
    End Sub

    ''' <summary>
    ''' Uses the same scheme as WriteSingle with eight bytes: bytes 7 down to 1 give 56 bits, the
    ''' low 55 form the fraction, byte 8 is the exponent biased by 129, and there is no CSng
    ''' rounding. For example, 00 00 00 00 00 00 20 84 gives 1.25 * 2^3, written 10#.
    ''' </summary>
    Private Sub WriteDouble()
        Dim i As Integer, byteIndex As Integer, bit As Integer
        For i = 1 To 8
            ch = Mid(content, position, 1) : position = position + 1 : numberBytes(i) = Asc(ch)
        Next
        z = ""
        For byteIndex = 7 To 1 Step -1
            y = numberBytes(byteIndex)
            For bit = 7 To 0 Step -1
                If y > 2 ^ bit - 1 Then z = z + "1" : y = y - 2 ^ bit Else z = z + "0"
            Next
        Next
        n = 1
        z = Right$(z, 55)
        For i = 1 To 55
            n = n + Val(Mid$(z, i, 1)) * 0.5 ^ i
        Next
        If numberBytes(8) = 0 Then n = 0
        n = Str(n * 2 ^ (numberBytes(8) - 129))
        fileWriter.Write(Right(n, Len(n) - 1) + "#") : listing += Right(n, Len(n) - 1) + "#"
    End Sub

End Module
