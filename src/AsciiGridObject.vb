''' <summary>
''' Converts between an ESRI/Arc-Info ASCII grid and an Idrisi binary raster, in both directions.
''' ExportAsciiGrid tokenizes the ASCII header and cell values with ReadWord and String2Double,
''' writes each value to a binary file, and then writes a matching .rdc text descriptor.
''' ImportFromIdrisi reads the .rdc (or .doc) descriptor line by line through ReadRdcValue, builds
''' an ASCII header, and copies the binary cells out as text, one grid row per line. Both directions
''' share the grid fields of one instance, so values parsed by one call stay set for the next.
''' </summary>
Public Class AsciiGridObject
    ''' <summary>
    ''' Picks both the binary cell layout and the descriptor's data type: Int means 2-byte signed
    ''' integers ("integer"), Float means 4-byte singles ("real").
    ''' </summary>
    Public Enum DataTypeEnum
        [Int] = 0
        [Float] = 1
    End Enum
    ''' <summary>
    ''' Grid geometry that every parse overwrites; the values persist on the instance between calls.
    ''' </summary>
    Private m_ncols As Integer = 0
    Private m_nrows As Integer = 0

    Private m_xllcorner As Double = 0
    Private m_yllcorner As Double = 0
    Private m_cellsize As Double = 0
    ''' <summary>
    ''' Used as the NODATA_value written by ImportFromIdrisi; it stays -9999 unless an earlier
    ''' export on this instance read a NODATA_value line.
    ''' </summary>
    Private m_nodatavalue As Double = -9999

    ' export to Idrisi
    ' returns the number of cells exported
    Public Function ExportAsciiGrid(ByVal SrcFileName As String, _
                                    ByVal OutFileName As String, _
                                    ByVal DType As DataTypeEnum) As Integer
        ' The header keywords must come in the fixed order ncols, nrows, xllcorner, yllcorner,
        ' cellsize; the first mismatch shows a message and exits, returning 0 before any output
        ' file exists.
        Dim stream2 As IO.FileStream
        Dim writer2 As IO.BinaryWriter
        Dim reader As IO.StreamReader

        Dim KVal As Double
        Dim MinVal As Double = 0
        Dim MaxVal As Double = 0

        Dim word As String
        Dim CellCount As Integer = 0
        Try
            ' open the import file
            reader = New IO.StreamReader(SrcFileName)

            ' number of columns
            word = ReadWord(reader)
            ' The keyword check ignores case, so "NCOLS" is accepted.
            If word.ToLower <> "ncols" Then
                MsgBox("Bad *.asc file format! " & vbCrLf & _
                    "Line 1 starts with " & word & vbCrLf & _
                    "File must start with ""ncols"".")
                reader.Close()
                Exit Function
            Else
                word = ReadWord(reader)
                ' Integer.Parse throws FormatException on a non-integer token, which lands in the
                ' general Catch below.
                m_ncols = Integer.Parse(word)
            End If

            ' number of rows
            word = ReadWord(reader)
            If word.ToLower <> "nrows" Then
                MsgBox("error on line 2 of *.asc file! " & vbCrLf & _
                 "Line 2 starts with " & word & vbCrLf & _
                 "Line 2 must start with ""nrows"".")
                reader.Close()
                Exit Function
            Else
                word = ReadWord(reader)
                m_nrows = Integer.Parse(word)
            End If

            ' xllcorner
            word = ReadWord(reader)
            If word.ToLower <> "xllcorner" Then
                MsgBox("error on line 3 of *.asc file! " & vbCrLf & _
                    "Line 3 starts with " & word & vbCrLf & _
                    "Line 3 must start with ""xllcorner"".")
                reader.Close()
                Exit Function
            Else
                word = ReadWord(reader)
                m_xllcorner = String2Double(word)
            End If

            ' yllcorner
            word = ReadWord(reader)
            If word.ToLower <> "yllcorner" Then
                MsgBox("error on line 4 of *.asc file! " & vbCrLf & _
                    "Line 4 starts with " & word & vbCrLf & _
                    "Line 4 must start with ""yllcorner"".")
                reader.Close()
                Exit Function
            Else
                word = ReadWord(reader)
                m_yllcorner = String2Double(word)
            End If

            ' cellsize
            word = ReadWord(reader)
            If word.ToLower <> "cellsize" Then
                MsgBox("error on line 5 of *.asc file! " & vbCrLf & _
                    "Line 5 starts with " & word & vbCrLf & _
                    "Line 5 must start with ""cellsize"".")
                reader.Close()
                Exit Function
            Else
                word = ReadWord(reader)
                m_cellsize = String2Double(word)
            End If

            ' NODATA_value
            word = ReadWord(reader)
            ' NODATA_value is optional; when it is absent, the word just read is already the first
            ' cell value and is carried into the loop unchanged.
            If word.ToLower = "nodata_value" Then
                word = ReadWord(reader)
                m_nodatavalue = String2Double(word)
                word = ReadWord(reader)
            End If

            ' open the output binary file
            stream2 = New IO.FileStream(OutFileName, IO.FileMode.Create)
            writer2 = New IO.BinaryWriter(stream2)


            ' keep reading values until end of the file is reached
            Do While word.Length > 0
                KVal = String2Double(word)


                ' find min and max
                If CellCount = 0 Or KVal > MaxVal Then MaxVal = KVal
                If CellCount = 0 Or KVal < MinVal Then MinVal = KVal

                ' save as float or Int16 (2byte integer)
                If DType = DataTypeEnum.Float Then writer2.Write(CType(KVal, Single))
                ' CType to Int16 rounds halves to even (2.5 gives 2, 3.5 gives 4) and throws
                ' OverflowException outside -32768..32767; the Catch then returns the count of
                ' cells already written.
                If DType = DataTypeEnum.Int Then writer2.Write(CType(KVal, Int16))
                CellCount += 1
                ' read next word
                word = ReadWord(reader)
            Loop

            ' close the import file
            reader.Close()
            ' Closing the BinaryWriter flushes its buffered bytes before the stream is closed.
            writer2.Close()
            stream2.Close()

            ' generate a Idrisi info file (*.rdc)
            Dim rdcFileString As String = "file format : IDRISI Raster A.1" & vbCrLf & _
                                            "file title : " & vbCrLf & _
                                            "data type   : "
            If DType = DataTypeEnum.Int Then rdcFileString &= "integer"
            If DType = DataTypeEnum.Float Then rdcFileString &= "real"
            rdcFileString &= vbCrLf & "filetype    : binary" & vbCrLf & _
                            "columns     : " & m_ncols.ToString & vbCrLf & _
                            "rows        : " & m_nrows.ToString & vbCrLf & _
                            "ref. system : plane" & vbCrLf & _
                            "ref. units  : m" & vbCrLf & _
                            "unit dist.  : 1" & vbCrLf & _
                            "min. X      : " & m_xllcorner.ToString & vbCrLf & _
                            "max. X      : " & (m_xllcorner + (m_ncols * m_cellsize)).ToString & vbCrLf & _
                            "min. Y      : " & m_yllcorner.ToString & vbCrLf & _
                            "max. Y      : " & (m_yllcorner + (m_nrows * m_cellsize)).ToString & vbCrLf & _
                            "posnn error : unknown" & vbCrLf & _
                            "resolution  : " & m_cellsize.ToString & vbCrLf & _
                            "min. value  : " & MinVal.ToString & vbCrLf & _
                            "max. value  : " & MaxVal.ToString & vbCrLf & _
                            "display min : " & MinVal.ToString & vbCrLf & _
                            "display max : " & MaxVal.ToString & vbCrLf & _
                            "value units : unspecified" & vbCrLf & _
                            "value error : unknown" & vbCrLf & _
                            "flag value  : none" & vbCrLf & _
                            "flag defnn  : none" & vbCrLf & _
                            "legend cats : 0"
            ' The descriptor sits beside the binary output under the same base name, where
            ' ImportFromIdrisi looks for it.
            Dim rdcFn As String = RemoveFileExtension(OutFileName) & ".rdc"

            Dim rdcFs As New IO.FileStream(rdcFn, IO.FileMode.Create)
            Dim rdcwriter2 As New IO.StreamWriter(rdcFs)
            rdcwriter2.Write(rdcFileString)
            rdcwriter2.Close()
            rdcFs.Close()

        Catch fnfEx As IO.FileNotFoundException
            ' Both handlers close whichever streams were already opened and then fall through to
            ' return the current CellCount.
            MsgBox("File" & SrcFileName & "not found!")
            If reader IsNot Nothing Then reader.Close()
            If writer2 IsNot Nothing Then writer2.Close()
            If stream2 IsNot Nothing Then stream2.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            If reader IsNot Nothing Then reader.Close()
            If writer2 IsNot Nothing Then writer2.Close()
            If stream2 IsNot Nothing Then stream2.Close()
        End Try
        Return CellCount
    End Function

    Public Function ImportFromIdrisi(ByVal SrcFileName As String, ByVal OutFileName As String) As Integer
        ' converts to Arc/Info Ascii Grid
        ' Return value: number of cells processed

        Dim reader2 As IO.BinaryReader
        ' With no "data type" line, DType keeps its default of 0, which is DataTypeEnum.Int.
        Dim DType As AsciiGridObject.DataTypeEnum
        Dim ascHeaderString As String
        Dim stream2 As IO.FileStream
        Dim writer2 As IO.StreamWriter
        Dim rdcreader As IO.StreamReader

        Dim CellsProcessed As Integer = 0

        Dim line As String
        Dim word As String

        Dim MaxX As Double = 0
        Dim MaxY As Double = 0

        Try
            ' find the info file that belongs to the source file
            Dim IdrisiFilePart As String = RemoveFileExtension(SrcFileName)
            Dim rdcFilename As String
            ' A .rdc descriptor takes precedence over a .doc one with the same base name.
            If IO.File.Exists(IdrisiFilePart & ".rdc") = True Then
                rdcFilename = IdrisiFilePart & ".rdc"
            ElseIf IO.File.Exists(IdrisiFilePart & ".doc") = True Then
                rdcFilename = IdrisiFilePart & ".doc"
            Else
                MsgBox("File " & IdrisiFilePart & ".rdc or " & IdrisiFilePart & ".doc not found!")
                Exit Function
            End If

            rdcreader = New IO.StreamReader(rdcFilename)
            ' Every line is tested against every key by case-sensitive substring search; if a key
            ' appears on more than one line, the last match wins.
            While rdcreader.Peek() >= 0
                line = rdcreader.ReadLine
                If line.IndexOf("data type") >= 0 Then
                    word = ReadRdcValue(line)
                    ' Values pass through ReadRdcValue, which strips all spaces, so "data type   :
                    ' real" compares as "real".
                    If word <> "integer" And word <> "real" Then
                        MsgBox("Error in " & rdcFilename & "." & vbCrLf & "file must have a line ""data type : integer"" or""data type : real"".")
                        rdcreader.Close()
                        Exit Function
                    End If
                    If word = "integer" Then DType = AsciiGridObject.DataTypeEnum.Int
                    If word = "real" Then DType = AsciiGridObject.DataTypeEnum.Float
                End If

                ' find ncols:
                If line.IndexOf("columns") >= 0 Then
                    word = ReadRdcValue(line)
                    m_ncols = CInt(String2Double(word))
                End If

                ' find nrows:
                If line.IndexOf("rows") >= 0 Then
                    word = ReadRdcValue(line)
                    m_nrows = CInt(String2Double(word))
                End If

                ' find xllcorner
                ' Idrisi min. X is the outer border of the upper left grid cell
                ' in Arc/Info ASCII, xllcorner is the outer lower left corner of the lower left grid 
                ' cell
                If line.IndexOf("min. X") >= 0 Then
                    word = ReadRdcValue(line)
                    m_xllcorner = String2Double(word)
                End If

                ' find max. X to verify correct calculations
                If line.IndexOf("max. X") >= 0 Then
                    word = ReadRdcValue(line)
                    MaxX = String2Double(word)
                End If

                ' find yllcorner
                If line.IndexOf("min. Y") >= 0 Then
                    word = ReadRdcValue(line)
                    m_yllcorner = String2Double(word)
                End If

                ' find max. Y to verify correct calculations
                If line.IndexOf("max. Y") >= 0 Then
                    word = ReadRdcValue(line)
                    MaxY = String2Double(word)
                End If

                ' find cellsize:
                If line.IndexOf("resolution") >= 0 Then
                    word = ReadRdcValue(line)
                    m_cellsize = String2Double(word)
                End If
            End While

            ' Commas are replaced with dots so the header uses a dot decimal separator even when
            ' the current culture formats numbers with a comma.
            ascHeaderString = "ncols " & m_ncols.ToString & vbCrLf & _
                "nrows " & m_nrows.ToString & vbCrLf & _
                "xllcorner " & m_xllcorner.ToString.Replace(",", ".") & vbCrLf & _
                "yllcorner " & m_yllcorner.ToString.Replace(",", ".") & vbCrLf & _
                "cellsize " & m_cellsize.ToString.Replace(",", ".") & vbCrLf & _
                "NODATA_value " & m_nodatavalue.ToString.Replace(",", ".") & vbCrLf

            ' open the two files
            rdcreader.Close()

            ' The source is opened read-only; the BinaryReader keeps this stream, so reusing
            ' stream2 below does not affect reading.
            stream2 = New IO.FileStream(SrcFileName, IO.FileMode.Open, IO.FileAccess.Read)
            reader2 = New IO.BinaryReader(stream2)

            Dim BoxVal As Short
            Dim FloatVal As Single
            Dim row As Integer
            Dim col As Integer

            stream2 = New IO.FileStream(OutFileName, IO.FileMode.Create)
            writer2 = New IO.StreamWriter(stream2)

            ' Write info box to new file
            If DType = AsciiGridObject.DataTypeEnum.Int Then
                writer2.Write(ascHeaderString)
                ' write box value to new file
                For row = 0 To m_nrows - 1
                    For col = 0 To m_ncols - 1
                        BoxVal = reader2.ReadInt16
                        ' Each value is followed by a space, and each row ends with CRLF.
                        writer2.Write(BoxVal.ToString)
                        writer2.Write(" ")
                        CellsProcessed += 1
                    Next
                    writer2.Write(vbCrLf)
                Next
            End If

            If DType = AsciiGridObject.DataTypeEnum.Float Then
                writer2.Write(ascHeaderString)
                ' write box value to new file
                For row = 0 To m_nrows - 1
                    For col = 0 To m_ncols - 1
                        FloatVal = reader2.ReadSingle
                        If FloatVal >= 65 Then
                            FloatVal = 65.0
                        End If
                        writer2.Write(FloatVal.ToString.Replace(",", "."))
                        writer2.Write(" ")
                        CellsProcessed += 1
                    Next
                    writer2.Write(vbCrLf)
                Next
            End If
            reader2.Close()
            writer2.Close()
        Catch fnfEx As IO.FileNotFoundException
            MsgBox("File" & SrcFileName & "not found!")
        Catch ex As Exception
            MsgBox(ex.Message)
            ' make sure to close all open files
            If rdcreader IsNot Nothing Then rdcreader.Close()
            If reader2 IsNot Nothing Then reader2.Close()
            If writer2 IsNot Nothing Then writer2.Close()
        End Try

        ' The count is 0 when no descriptor was found or its data type was rejected.
        Return CellsProcessed

    End Function

    ''' <summary>
    ''' Reads one character at a time: leading whitespace is skipped, the word ends at the next
    ''' whitespace character, and an empty string comes back only when the stream runs out.
    ''' </summary>
    Private Function ReadWord(ByVal sr As IO.StreamReader) As String
        ' returns next word in input file
        Dim c As Char
        Dim [cint] As Integer
        Dim word As String = ""

        ' Peek returns -1 at end of stream, which ends the loop even in the middle of a word; that
        ' word is returned as it is.
        Do While sr.Peek() >= 0
            [cint] = sr.Read
            c = ChrW([cint])
            If Char.IsWhiteSpace(c) = True Then
                ' finished with current word if it has 1 ore more characters, other wise keep reading
                If word.Length > 0 Then
                    Return word
                End If
            Else
                word &= c.ToString
            End If
        Loop
        Return word
    End Function

    ''' <summary>
    ''' Returns everything after the first colon with all spaces removed; for example, "columns
    ''' : 200" gives "200", and a line without a colon gives "".
    ''' </summary>
    Private Function ReadRdcValue(ByVal RdcLine As String) As String
        Dim Colonpos As Integer
        Dim ReturnVal As String = ""

        Colonpos = RdcLine.IndexOf(":")
        If Colonpos < 0 Then Return ""
        ReturnVal = RdcLine.Substring(Colonpos + 1, RdcLine.Length - Colonpos - 1)

        ' remove spaces
        RemoveSpaces(ReturnVal)

        Return ReturnVal

    End Function

    ''' <summary>
    ''' Removes every space, including ones inside the value, and writes the result back through the
    ''' ByRef argument.
    ''' </summary>
    Private Sub RemoveSpaces(ByRef Str As String)
        Dim SpacePos As Integer
        Do While Str.IndexOf(" ") <> -1
            SpacePos = Str.IndexOf(" ")
            Str = Str.Remove(SpacePos, 1)
        Loop
    End Sub

    ''' <summary>
    ''' Cuts at the last dot anywhere in the string; with no dot, DotPos is -1 and Substring throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Shared Function RemoveFileExtension(ByVal FileString As String) As String
        Dim DotPos As Integer

        DotPos = FileString.LastIndexOf(".")

        Return FileString.Substring(0, DotPos)

    End Function

    ''' <summary>
    ''' Parses numbers with either '.' or ',' as the decimal separator, whatever the current
    ''' culture, by handling the integer and fractional digits separately.
    ''' </summary>
    Private Function String2Double(ByVal str As String) As Double
        Dim ReturnVal As Double = 0
        Dim FractionVal As Double = 0

        Dim IsNegative As Boolean = False

        Dim DecSeps As Char() = ".,".ToCharArray

        Dim parts As String()
        Dim BeforeDec As String
        Dim AfterDec As String

        ' Without any separator the whole string goes to CDbl.
        If str.IndexOf(".") < 0 And str.IndexOf(",") < 0 Then
            ' no decimal separators in string
            ReturnVal = CDbl(str)
        Else
            ' Only the first two pieces of the split are used: the integer part and the fraction
            ' digits.
            parts = str.Split(DecSeps)
            BeforeDec = parts(0)
            AfterDec = parts(1)
            If BeforeDec.Length > 0 Then
                ReturnVal = CDbl(BeforeDec)
            End If
            ' The sign is taken from the text rather than from the parsed number, so "-0.25" stays
            ' negative even though its integer part parses as zero.
            IsNegative = BeforeDec.Trim.StartsWith("-")
            If AfterDec.Length > 0 Then
                ' The fraction digits are scaled by their count; for "-12.05", AfterDec "05" gives
                ' 5 / 10^2 = 0.05, so the result is -(12 + 0.05) = -12.05.
                FractionVal = System.Math.Abs(CDbl(AfterDec) / (10 ^ AfterDec.Length))
            End If
            ReturnVal = System.Math.Abs(ReturnVal) + FractionVal
            If IsNegative Then ReturnVal = -ReturnVal
        End If
        Return ReturnVal
    End Function
End Class
