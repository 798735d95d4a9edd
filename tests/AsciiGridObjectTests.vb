''' <summary>
''' Tests AsciiGridObject's conversion in both directions between ASCII grid text and a binary
''' raster with a text metadata sidecar (.rdc, or .doc as a fallback). Each test writes its inputs
''' into a per-instance temp folder and calls ExportAsciiGrid or ImportFromIdrisi, whose return
''' value is the cell count. It then compares the output bytes, or the output lines, exactly. The
''' metadata is checked by line index, so the tests fix the sidecar's line order and its label
''' width.
''' </summary>
Public Class AsciiGridObjectTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own GUID-named folder and
    ''' no test sees another's files.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Private Function WriteFile(ByVal Name As String, ByVal Text As String) As String
        Dim path As String = IO.Path.Combine(Dir, Name)
        IO.File.WriteAllText(path, Text)
        Return path
    End Function

    ''' <summary>
    ''' Splits only on CRLF, so the index-based assertions hold only while the writer ends sidecar
    ''' lines with CRLF.
    ''' </summary>
    Private Function RdcLines(ByVal RstFile As String) As String()
        Return IO.File.ReadAllText(IO.Path.ChangeExtension(RstFile, ".rdc")).Split({vbCrLf}, StringSplitOptions.None)
    End Function

    <Fact>
    Public Sub DemJobWritesSinglesAndRealRdc()
        Dim src As String = WriteFile("dem.asc", "ncols 2" & vbLf & "nrows 2" & vbLf & "xllcorner 1000" & vbLf & "yllcorner 2000" & vbLf & _
                                      "cellsize 30" & vbLf & "NODATA_value -9999" & vbLf & "120.5 300" & vbLf & "250 410" & vbLf)
        Dim rst As String = IO.Path.Combine(Dir, "dem.rst")

        ' A 2x2 grid gives 4 cells.
        Assert.Equal(4, New AsciiGridObject().ExportAsciiGrid(src, rst, AsciiGridObject.DataTypeEnum.Float))

        Dim expected As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(expected)
        ' Little-endian singles in file row order, with the first text row first.
        For Each v As Single In {120.5F, 300.0F, 250.0F, 410.0F}
            w.Write(v)
        Next
        Assert.Equal(expected.ToArray(), IO.File.ReadAllBytes(rst))
        Dim rdc As String() = RdcLines(rst)
        Assert.Equal("data type   : real", rdc(2))
        Assert.Equal("columns     : 2", rdc(4))
        Assert.Equal("rows        : 2", rdc(5))
        ' max X = xllcorner + ncols*cellsize = 1000 + 2*30 = 1060; max Y = 2000 + 2*30 = 2060 in
        ' the same way.
        Assert.Equal("max. X      : 1060", rdc(10))
        Assert.Equal("max. Y      : 2060", rdc(12))
        ' The minimum is formatted with the current culture, so the test also passes where the
        ' decimal separator is a comma.
        Assert.Equal({"min. value  : " & CDbl(120.5).ToString, "max. value  : 410", "display min : " & CDbl(120.5).ToString, "display max : 410"}, rdc.Skip(15).Take(4))
        Assert.Equal("legend cats : 0", rdc(23))
    End Sub

    <Fact>
    Public Sub ParcelJobWritesInt16AndIntegerRdc()
        Dim src As String = WriteFile("parcel.asc", "ncols 2" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & _
                                      "cellsize 20" & vbLf & "NODATA_value 0" & vbLf & "-7 -2" & vbLf)
        Dim rst As String = IO.Path.Combine(Dir, "parcel.rst")

        Assert.Equal(2, New AsciiGridObject().ExportAsciiGrid(src, rst, AsciiGridObject.DataTypeEnum.Int))

        ' Int16 two's complement written little-endian: -7 = &HFFF9 becomes F9 FF, and -2 = &HFFFE
        ' becomes FE FF.
        Assert.Equal(New Byte() {&HF9, &HFF, &HFE, &HFF}, IO.File.ReadAllBytes(rst))
        Dim rdc As String() = RdcLines(rst)
        Assert.Equal("data type   : integer", rdc(2))
        Assert.Equal({"min. value  : -7", "max. value  : -2"}, rdc.Skip(15).Take(2))
    End Sub

    <Fact>
    Public Sub LsJobWritesAsciiGridCappedAt65()
        Dim rst As String = IO.Path.Combine(Dir, "ls.rst")
        Using w As New IO.BinaryWriter(IO.File.Create(rst))
            For Each v As Single In {0.5F, 64.9F, 65.0F, 80.0F}
                w.Write(v)
            Next
        End Using
        ' The sidecar gives only six fields, which is enough for import.
        WriteFile("ls.rdc", "data type   : real" & vbCrLf & "columns     : 2" & vbCrLf & "rows        : 2" & vbCrLf & _
                  "min. X      : 100" & vbCrLf & "min. Y      : 200" & vbCrLf & "resolution  : 10" & vbCrLf)
        Dim asc As String = IO.Path.Combine(Dir, "ls.asc")

        ' the source is also open in a viewer, which lets others read it
        Using viewer As New IO.FileStream(rst, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' Import must ask only for read access here, or opening would clash with the viewer's
            ' share mode.
            Assert.Equal(4, New AsciiGridObject().ImportFromIdrisi(rst, asc))
        End Using

        ' Values above 65 are capped, so 80 becomes 65 while 65 is kept. Each row ends with a
        ' space before CRLF, and NODATA -9999 is written even though the source has none.
        Assert.Equal("ncols 2" & vbCrLf & "nrows 2" & vbCrLf & "xllcorner 100" & vbCrLf & "yllcorner 200" & vbCrLf & _
                     "cellsize 10" & vbCrLf & "NODATA_value -9999" & vbCrLf & "0.5 64.9 " & vbCrLf & "65 65 " & vbCrLf, _
                     IO.File.ReadAllText(asc))
    End Sub

    <Fact>
    Public Sub HeaderWithoutNodataAndCommaDecimalsAreRead()
        ' Uppercase keys, comma decimals and no NODATA line, so the cell row follows CELLSIZE
        ' directly.
        Dim src As String = WriteFile("comma.asc", "NCOLS 3" & vbLf & "NROWS 1" & vbLf & "XLLCORNER 10,5" & vbLf & "YLLCORNER -0,25" & vbLf & _
                                      "CELLSIZE 2,5" & vbLf & "1,5 -0,75 7" & vbLf)
        Dim rst As String = IO.Path.Combine(Dir, "comma.rst")

        Assert.Equal(3, New AsciiGridObject().ExportAsciiGrid(src, rst, AsciiGridObject.DataTypeEnum.Float))

        Dim bytes As Byte() = IO.File.ReadAllBytes(rst)
        Assert.Equal(12, bytes.Length)
        Assert.Equal({1.5F, -0.75F, 7.0F}, {BitConverter.ToSingle(bytes, 0), BitConverter.ToSingle(bytes, 4), BitConverter.ToSingle(bytes, 8)})
        Dim rdc As String() = RdcLines(rst)
        ' Substring(14) drops the 14-character label, for example "min. X      : ".
        Assert.Equal(CDbl(10.5).ToString, rdc(9).Substring(14))
        ' max X = 10.5 + 3*2.5 = 18.
        Assert.Equal(CDbl(18).ToString, rdc(10).Substring(14))
        Assert.Equal(CDbl(-0.25).ToString, rdc(11).Substring(14))
    End Sub

    <Fact>
    Public Sub DocIsReadWhenThereIsNoRdcAndIntegersAreWritten()
        Dim img As String = IO.Path.Combine(Dir, "ls.img")
        Using w As New IO.BinaryWriter(IO.File.Create(img))
            For Each v As Short In {3, -4, 70}
                w.Write(v)
            Next
        End Using
        ' Only a .doc sidecar exists, so import must fall back to it.
        WriteFile("ls.doc", "data type   : integer" & vbCrLf & "columns     : 3" & vbCrLf & "rows        : 1" & vbCrLf & _
                  "min. X      : 0" & vbCrLf & "min. Y      : 0" & vbCrLf & "resolution  : 1" & vbCrLf)
        Dim asc As String = IO.Path.Combine(Dir, "int.asc")

        Assert.Equal(3, New AsciiGridObject().ImportFromIdrisi(img, asc))

        Assert.EndsWith("NODATA_value -9999" & vbCrLf & "3 -4 70 " & vbCrLf, IO.File.ReadAllText(asc))
    End Sub

    <Fact>
    Public Sub SavingOverLongerFilesLeavesOnlyTheNewContent()
        Dim src As String = WriteFile("small.asc", "ncols 1" & vbLf & "nrows 1" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & _
                                      "cellsize 1" & vbLf & "5" & vbLf)
        ' The targets are pre-filled with 2000 bytes, so any output that fails to truncate would
        ' leave stale tail bytes.
        Dim rst As String = WriteFile("out.rst", New String("x"c, 2000))
        WriteFile("out.rdc", New String("x"c, 2000))
        Dim asc As String = WriteFile("out.asc", New String("x"c, 2000))
        Dim ascii As New AsciiGridObject

        ascii.ExportAsciiGrid(src, rst, AsciiGridObject.DataTypeEnum.Float)
        ' One instance is reused, and the import reads the raster that the export just wrote.
        ascii.ImportFromIdrisi(rst, asc)

        ' One single is 4 bytes.
        Assert.Equal(4, IO.File.ReadAllBytes(rst).Length)
        Assert.EndsWith("legend cats : 0", IO.File.ReadAllText(IO.Path.ChangeExtension(rst, ".rdc")))
        Assert.EndsWith("NODATA_value -9999" & vbCrLf & "5 " & vbCrLf, IO.File.ReadAllText(asc))
    End Sub
End Class
