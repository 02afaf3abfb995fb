' Each test runs the built tiff2vif.exe under mono, as a user does, on a TIFF it writes itself.
Public Class ConversionTests
    Implements IDisposable

    ''' <summary>
    ''' Climbs four directories from the test output folder to the Release net48 build of the
    ''' converter, so that build must exist before the tests run.
    ''' </summary>
    Shared ReadOnly Exe As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../src/bin/Release/net48/tiff2vif.exe"))
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test writes into its own fresh temporary
    ''' directory, which Dispose removes.
    ''' </summary>
    ReadOnly work As String = Directory.CreateTempSubdirectory("tiff2vif").FullName

    ' 100 by 150: a blue and green checker above row 40 gives a 64 tile of more than 2048 runs,
    ' then full-width rows of red and of &H123456 give runs longer than 125.
    Shared Function Picture(x As Integer, y As Integer) As Integer
        ' The top 40 rows alternate by the parity of x + y: for example (0,0) gives &HFF and (1,0)
        ' gives &HFF00, colours packed as &HRRGGBB.
        If y < 40 Then Return If((x + y) Mod 2 = 0, &HFF, &HFF00)
        ' Rows 40 to 99 are red and rows 100 to 149 are &H123456, each row a single colour across
        ' all 100 pixels.
        Return If(y < 100, &HFF0000, &H123456)
    End Function

    ' RGB bytes of the w by h block at x0, y0; what lies past the picture stays black.
    Shared Function Pixels(colour As Func(Of Integer, Integer, Integer), x0 As Integer, y0 As Integer, w As Integer, h As Integer) As Byte()
        ' The new array starts zeroed, so any part of the block outside the 100 by 150 picture
        ' stays black.
        Dim b(w * h * 3 - 1) As Byte
        For y = y0 To Math.Min(y0 + h, 150) - 1
            For x = x0 To Math.Min(x0 + w, 100) - 1
                ' The offset is relative to the block: with x0 = 96, y0 = 32 and w = 32, pixel
                ' (99, 33) lands at ((1 * 32) + 3) * 3 = 105.
                Dim c = colour(x, y), i = ((y - y0) * w + x - x0) * 3
                ' Splits &HRRGGBB into its three bytes; c >> 16 fits a byte because every colour
                ' used is below 2^24.
                b(i) = c >> 16 : b(i + 1) = (c >> 8) And 255 : b(i + 2) = c And 255
            Next
        Next
        Return b
    End Function

    ' Strips of 8 rows, the last one short, or 32 by 32 tiles that overhang both edges.
    Sub WriteTiff(name As String, tiled As Boolean, colour As Func(Of Integer, Integer, Integer))
        Using t = Tiff.Open(Path.Combine(work, name), "w")
            t.SetField(TiffTag.IMAGEWIDTH, 100)
            t.SetField(TiffTag.IMAGELENGTH, 150)
            t.SetField(TiffTag.SAMPLESPERPIXEL, 3)
            t.SetField(TiffTag.BITSPERSAMPLE, 8)
            t.SetField(TiffTag.PHOTOMETRIC, Photometric.RGB)
            t.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG)
            If tiled Then
                t.SetField(TiffTag.TILEWIDTH, 32)
                t.SetField(TiffTag.TILELENGTH, 32)
                ' Tile origins are y = 0, 32, 64, 96, 128 and x = 0, 32, 64, 96, giving 20 tiles;
                ' the last row and column run past 150 and 100.
                For y = 0 To 149 Step 32
                    For x = 0 To 99 Step 32
                        t.WriteTile(Pixels(colour, x, y, 32, 32), x, y, 0, 0)
                    Next
                Next
            Else
                ' 150 rows in strips of 8 make 18 full strips and a last strip of 6 rows.
                t.SetField(TiffTag.ROWSPERSTRIP, 8)
                For y = 0 To 149
                    t.WriteScanline(Pixels(colour, 0, y, 100, 1), y)
                Next
            End If
        End Using
    End Sub

    Function Run(ParamArray args() As String) As String
        ' Mono receives the exe path first and then the converter's own arguments.
        Dim start As New ProcessStartInfo("mono", {Exe}.Concat(args)) With {
            .WorkingDirectory = work, .RedirectStandardOutput = True, .RedirectStandardInput = True}
        start.Environment("MONO_IOMAP") = "all"
        Using p = Process.Start(start)
            ' Closing stdin gives the program end of input at once, so any read from the console
            ' cannot wait forever.
            p.StandardInput.Close()
            ' Output is read to the end before WaitForExit, so a full pipe buffer cannot block
            ' both processes.
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    ' The pixels of a tile file, row by row, from its runs up to the -1 that ends them.
    Shared Function Decode(file As String) As List(Of Integer)
        Dim bytes = IO.File.ReadAllBytes(file), px As New List(Of Integer)
        For i = 0 To bytes.Length - 4 Step 4
            Dim e = BitConverter.ToInt32(bytes, i)
            If e = -1 Then Exit For
            ' The top byte holds the run length minus one and the low 24 bits hold the colour:
            ' &H7F0000FF expands to 128 pixels of &HFF.
            px.AddRange(Enumerable.Repeat(e And &HFFFFFF, ((e >> 24) And 255) + 1))
        Next
        Return px
    End Function

    <Fact>
    Sub Strip_tiff_becomes_a_header_and_run_coded_tiles()
        WriteTiff("strips.tif", False, AddressOf Picture)
        Dim out = Run("strips.tif", "Map.VIF", "64", "true")
        Dim header = File.ReadAllBytes(Path.Combine(work, "Map.VIF"))
        Dim tiles = Directory.GetFiles(Path.Combine(work, "mapvif"))
        ' The expected total is 17 header bytes plus the sizes of all tile files.
        Dim bytes = 17 + tiles.Sum(Function(f) New FileInfo(f).Length)
        ' 64-pixel tiles over 150 rows by 100 columns give 3 by 2 = 6 tiles.
        Assert.Equal(6, tiles.Length)
        Assert.Equal(bytes, BitConverter.ToInt64(header, 0))
        Assert.Equal(150, BitConverter.ToInt32(header, 8))
        Assert.Equal(100, BitConverter.ToInt32(header, 12))
        ' Standard output must end with the tile count, a "$" and the total byte count.
        Assert.EndsWith("6$" & bytes, out.TrimEnd())
        ' An output name without ".vif" gets the same header, and its tiles go to "plainvif".
        Run("strips.tif", "plain", "64", "true")
        Assert.Equal(header, File.ReadAllBytes(Path.Combine(work, "plain")))
        Assert.Equal(6, Directory.GetFiles(Path.Combine(work, "plainvif")).Length)
        For ty = 0 To 149 Step 64
            For tx = 0 To 99 Step 64
                ' Tiles are named by row origin, then column origin; edge tiles still decode to a
                ' full 64 by 64, and only the part inside the picture is compared.
                Dim px = Decode(Path.Combine(work, "mapvif", $"vif_1_{ty}_{tx}.vif"))
                Assert.Equal(64 * 64, px.Count)
                For y = ty To Math.Min(ty + 64, 150) - 1
                    For x = tx To Math.Min(tx + 64, 100) - 1
                        Assert.Equal(Picture(x, y), px((y - ty) * 64 + x - tx))
                    Next
                Next
            Next
        Next
    End Sub

    <Fact>
    Sub Tiled_tiff_converts_as_the_same_picture_in_strips()
        WriteTiff("strips.tif", False, AddressOf Picture)
        WriteTiff("tiles.tif", True, AddressOf Picture)
        Run("strips.tif", "s.vif", "64", "true")
        Run("tiles.tif", "t.vif", "64", "true")
        ' Both inputs hold the same picture, so the header and every tile must match byte for
        ' byte.
        Assert.Equal(File.ReadAllBytes(Path.Combine(work, "s.vif")), File.ReadAllBytes(Path.Combine(work, "t.vif")))
        For Each f In Directory.GetFiles(Path.Combine(work, "svif"))
            Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(Path.Combine(work, "tvif", Path.GetFileName(f))))
        Next
    End Sub

    <Fact>
    Sub Unregistered_conversion_stamps_red_crosses()
        WriteTiff("green.tif", False, Function(x, y) &HFF00)
        ' With "false" as the fourth argument, an all-green picture must still yield red pixels in
        ' at least one tile.
        Run("green.tif", "g.vif", "64", "false")
        Assert.Contains(&HFF0000, Directory.GetFiles(Path.Combine(work, "gvif")).SelectMany(AddressOf Decode))
    End Sub

    <Fact>
    Sub Input_checks_stop_with_a_message()
        ' Three arguments, one short of the four used elsewhere, must be rejected.
        Assert.Contains("Parameter error", Run("a.tif", "a.vif", "64"))
        Assert.Contains("Missing input file : none.tif", Run("none.tif", "a.vif", "64", "true"))
        Using big = File.Create(Path.Combine(work, "big.tif"))
            ' One byte past 2^32, with no TIFF content written.
            big.SetLength(4294967297)
        End Using
        Assert.Contains("BigTiff files are not handled", Run("big.tif", "a.vif", "64", "true"))
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(work, True)
    End Sub
End Class
