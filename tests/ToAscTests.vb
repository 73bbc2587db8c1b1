''' <summary>
''' Checks GWRead against tokenized programs that are written byte by byte into a fresh temporary
''' folder, which the constructor creates and Dispose deletes. Each success case compares both the
''' returned text and the ASC file written beside the input against the same expected lines. Refused
''' and broken inputs must return a message and leave no ASC file behind.
''' </summary>
Public Class ToAscTests
    Implements IDisposable

    ' Each test writes its input files into a folder of its own, with a dot in the folder's name.
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "gw2asc." & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own empty folder.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the ASC files that GWRead wrote there.
        Directory.Delete(folder, True)
    End Sub

    ' A tokenized file: byte 255, then each line as link, line number, tokens and a zero byte,
    ' then a zero link.
    Private Function Tokenized(name As String, ParamArray lines As Byte()()) As String
        ' For SECOND below, the single line {5, 0, &H81} becomes the nine bytes 255, 1, 16, 5, 0,
        ' 129, 0, 0, 0.
        Dim bytes As New List(Of Byte) From {255}
        For Each line In lines
            bytes.AddRange({1, 16})
            bytes.AddRange(line)
            bytes.Add(0)
        Next
        bytes.AddRange({0, 0})
        Return Save(name, bytes.ToArray())
    End Function

    Private Function Save(name As String, bytes As Byte()) As String
        Dim file = Path.Combine(folder, name)
        System.IO.File.WriteAllBytes(file, bytes)
        Return file
    End Function

    Private Shared Sub AssertListing(expected As String(), listing As String, ascFile As String)
        ' The returned listing ends every line with CR LF, the last one included. The file is read
        ' with Encoding.Default, the same encoding the expected PRINT line uses for its high
        ' bytes.
        Assert.Equal(String.Join(vbCrLf, expected) & vbCrLf, listing)
        Assert.Equal(expected, System.IO.File.ReadAllLines(ascFile, Text.Encoding.Default))
    End Sub

    <Fact>
    Public Sub ListsTokenizedProgramAndWritesAscBesideIt()
        Dim first = Tokenized("PROG.V1.BAS",
            {10, 0, &H91, 32, 255, &H86, 40, &HEA, &H16, 41, 59, &HD2, &H13, 41},
            {20, 0, 65, &HE7, 12, 31, 0, &HE9, 11, 15, 0, &HE9, 15, 200, &HE9, 28, &HE8, 3, &HE9, 27},
            {30, 0, 66, &HE7, 29, 0, 0, 32, &H84, &HE9, 31, 0, 0, 0, 0, 0, 0, 32, &H82,
              &HE9, 29, 0, 0, 0, 0, &HE9, 31, 0, 0, 0, 0, 0, 0, 0, 0},
            {40, 0, &H91, 32, 34, 72, &HE9, &H80, &H8F, &HFF, 34, 58, &H89, 32, 14, &HE8, 3},
            {50, 0, &H8F, 32, 72, 73},
            {&HE8, 3, 58, &H8F, &HD9, 72, 73})
        ' The input name has two dots, and only the final extension is replaced by ASC.
        AssertListing({"10 PRINT ABS(-5);SPC(2)",
                       "20 A=&H1F+&O17+200+1000+10",
                       "30 B=10!+2.5#+0!+0#",
                       "40 PRINT ""H" & ChrW(233) & Text.Encoding.Default.GetString(New Byte() {128, 143, 255}) &
                           """:GOTO 1000",
                       "50 REM HI",
                       "1000 ' HI"},
                      GWRead(first), Path.Combine(folder, "PROG.V1.ASC"))

        ' A name with no extension gets .ASC appended.
        Dim second = Tokenized("SECOND", {5, 0, &H81})
        AssertListing({"5 END"}, GWRead(second), Path.Combine(folder, "SECOND.ASC"))
    End Sub

    <Theory>
    <InlineData(254, "File is protected")>
    <InlineData(49, "no Binary GWBasic file")>
    Public Sub RefusesProtectedAndNonBinaryFiles(firstByte As Byte, message As String)
        ' Apart from its first byte, this is a valid one-line program, so the header byte alone
        ' decides the refusal.
        Dim file = Save("REFUSED.BAS", {firstByte, 1, 16, 10, 0, &H81, 0, 0, 0})
        Assert.Equal(message, GWRead(file))
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "REFUSED.ASC")))
    End Sub

    <Fact>
    Public Sub ReportsBrokenFileAndRemovesPartialAsc()
        ' A valid line comes before the failing one, and the ASC file must still be gone
        ' afterwards.
        Dim file = Tokenized("BROKEN.BAS", {10, 0, &H81}, {20, 0, 16})
        Assert.Equal("Error In file" & vbCrLf & "Position: 13", GWRead(file))
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "BROKEN.ASC")))

        ' A file that ends inside an integer constant.
        Dim cut = Save("CUT.BAS", {255, 1, 16, 10, 0, &H91, 32, 28, 44})
        Assert.Equal("Error In file" & vbCrLf & "Position: 11", GWRead(cut))
        Assert.False(System.IO.File.Exists(Path.Combine(folder, "CUT.ASC")))
    End Sub
End Class
