' Converts a TIFF image, stored as strips or as tiles and no larger than 4 GiB, into a folder of
' run-length-encoded square tiles plus a 16-byte header file. Main checks the four arguments
' (input path, output path, tile size, flag), recreates the tile folder, opens the header file and
' calls vmImage_fromTIF. That routine reads the image as RGBA strips or rows of tiles and repacks
' each pixel into vmTileTable, one band of vmTilesize rows at a time. Each full band goes to
' dumpstrips, which can stamp red crosses and then has tile2buff write one file per tile column.
' Module fields carry the band state (l, ty) and the running byte total that the header ends with.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Collections.ObjectModel
Imports BitMiracle.LibTiff.Classic

Module Module1
    Dim comstr As ReadOnlyCollection(Of String)
    Friend FIDIBVM As FreeImageAPI.FIBITMAP
    Friend vmTilesize As Integer = 1024
    ''' <summary>
    ''' Holds one band of the output, indexed as (tile column, x inside the tile, row inside the
    ''' band); it is reused for every band.
    ''' </summary>
    Friend vmTileTable(,,) As Integer
    ''' <summary>
    ''' One output block of 2048 Int32 values, which is 8192 bytes on disk.
    ''' </summary>
    Friend obuff(2047) As Integer
    Friend rr As Random
    Friend c1 As Long, c2 As Long, c3 As Long
    Friend filenov As Integer
    Friend filenow As Integer
    Friend vfile As String
    Dim vpath As String
    Friend ntilex, ntiley, ntiley1, last_tile, last_index, vmh, vmw, vmx, vmy As Integer
    Dim tx, ty, notilestore, iwide, ihigh, l As Integer
    Dim percp As Integer = 0
    ''' <summary>
    ''' 2^32; larger input files are rejected as BigTIFF.
    ''' </summary>
    Dim t32 As Long = 4294967296
    Dim regok As Boolean
    Dim ifile, perc As String

    Sub Main()
        comstr = My.Application.CommandLineArgs
        If comstr.Count <> 4 Then
            ldisptt("Parameter error")
            Console.ReadLine()
            End
        End If
        ifile = comstr(0)
        vfile = comstr(1)
        ldisptt("TIFF2VIF v6")
        ldisptt("ifile=" & ifile)
        vmTilesize = Val(comstr(2))
        ' Any value other than "true" (case ignored) leaves regok False, which makes dumpstrips
        ' draw red marker crosses.
        regok = LCase(comstr(3)) = "true"
        filenov = FreeFile()
        ldisptt("vfile=" & vfile)
        If File.Exists(vfile) Then Kill(vfile)
        If Not File.Exists(ifile) Then
            ldisptt("Missing input file : " & ifile)
            Console.ReadLine()
            End
        End If
        ldisptt("Input file size : " & FileLen(ifile))
        If FileLen(ifile) > t32 Then
            ldisptt("BigTiff files are not handled")
            Console.ReadLine()
            End
        End If
        ' Every ".vif" in the lowercased path becomes "vif", so "Map.VIF" gives the folder
        ' "mapvif"; a name without ".vif" gets "vif" added, so "map" gives "mapvif".
        vpath = Replace(LCase(vfile), ".vif", "vif")
        If vpath = LCase(vfile) Then vpath &= "vif"
        ' Removing the old folder and everything in it keeps tiles from an earlier run out of the
        ' new set.
        If Directory.Exists(vpath) Then Directory.Delete(vpath, True)
        Directory.CreateDirectory(vpath)
        ' In Binary mode, FilePut without a position writes at the current position, so the three
        ' header values are laid down one after another.
        FileOpen(filenov, vfile, OpenMode.Binary, OpenAccess.ReadWrite)
        vmImage_fromTIF(filenov, ifile)
        FileClose(filenov)
    End Sub

    Friend Sub vmImage_fromTIF(filenov As Int32, ifile As String)
        Dim stripsize As Int32
        Dim tifile As Tiff = Tiff.Open(ifile, "r")
        Dim i, j, k, rawscanline As Int32
        Dim bytesperpixel As Single
        Dim rastermap() As Int32
        Dim tileraster() As Int32
        Dim ip, stih, stiw, notx, noty, r, c, col As Int32
        Dim f As FieldValue()
        Dim j1, rowsperstrip, o As Int32
        Dim ptr As Int64
        Dim voff As Integer
        Dim stile As Int32
        Try
            If tifile Is Nothing Then
                MsgBox("Could not open incoming image")
                Exit Sub
            End If
            f = tifile.GetField(TiffTag.IMAGEWIDTH)
            iwide = f(0).ToInt
            f = tifile.GetField(TiffTag.IMAGELENGTH)
            ihigh = f(0).ToInt
            vmh = ihigh
            vmw = iwide
            ' The header is a Long (8 bytes) and two Integers (4 each). Position 17 is the first
            ' 1-based byte after it, and every tile file's size is later added on top.
            ptr = 17
            perc = "0........20........40........60........80......100"
            FilePut(filenov, ptr)
            FilePut(filenov, vmh)
            FilePut(filenov, vmw)

            ldisptt("height " & ihigh)
            ldisptt("wide " & iwide)

            If tifile.IsTiled Then
                ldisptt("Tiled image")
                ldisptt("Tile size =" & tifile.TileSize)
                ldisptt("Number of tiles =" & tifile.NumberOfTiles)
                ldisptt("Tile row size =" & tifile.TileRowSize)

                f = tifile.GetField(TiffTag.TILELENGTH)
                stih = f(0).ToInt
                f = tifile.GetField(TiffTag.TILEWIDTH)
                stiw = f(0).ToInt

                ldisptt("Tile high =" & stih)
                ldisptt("Tile wide =" & stiw)

                ' Ceiling division, e.g. width 2500 with 256-wide tiles gives (2500+255)\256 = 10
                ' tile columns.
                notx = (iwide + stiw - 1) \ stiw
                noty = (ihigh + stih - 1) \ stih
                ldisptt("Number of tiles wide = " & notx)

                ' In a tiled image one row of source tiles plays the part of a strip.
                rowsperstrip = stih
                ReDim tileraster(stih * stiw - 1)
            Else
                noty = tifile.NumberOfStrips
                stripsize = tifile.StripSize
                ldisptt("Stripsize=" & stripsize)
                rawscanline = tifile.ScanlineSize
                ldisptt("Raw scanline=" & rawscanline)
                ' Rows per strip = strip bytes / bytes per pixel / width,
                ' so 24000 / 3 / 1000 = 8 rows.
                bytesperpixel = rawscanline / iwide
                ldisptt("Pixels per sample=" & bytesperpixel)
                rowsperstrip = CInt(stripsize / bytesperpixel / iwide)
                ldisptt("Stripcount=" & rowsperstrip)
            End If

            ldisptt("Number of strips = " & noty)
            j1 = 0 ' line count on source image
            l = 0 ' tile line counter
            ntiley = 0 ' tile pointer
            ' Last output tile column index, not the count: width 2500 with tile size 1024 gives
            ' (2500+1023)\1024-1 = 2, so columns 0..2.
            ntilex = (iwide + vmTilesize - 1) \ vmTilesize - 1
            ldisptt("ntilex=" & ntilex + 1)
            ntiley = (ihigh + vmTilesize - 1) \ vmTilesize - 1
            ldisptt("ntiley=" & ntiley + 1)
            ntiley1 = ntiley + 1
            notilestore = ntilex

            Try
                ' Needs (ntilex+1)*vmTilesize*vmTilesize integers; if the allocation fails, the
                ' program ends.
                ReDim vmTileTable(notilestore, vmTilesize - 1, vmTilesize - 1)
            Catch
                MsgBox("Unable to create tilestore - image too large")
                End
            End Try
            last_tile = -1
            ty = 0
            voff = 0
            ' One strip, or one row of source tiles, across the full image width.
            ReDim rastermap(rowsperstrip * iwide - 1)
            For stile = 1 To noty
                ' Shortens the last strip, e.g. height 1000 with 64 rows per strip: strip 16 would
                ' end at 1024, so it keeps 1000-960 = 40 rows.
                If stile * rowsperstrip > ihigh Then
                    rowsperstrip = ihigh - j1
                End If
                If tifile.IsTiled Then
                    For col = 0 To notx - 1
                        ' Tiles are addressed by the pixel coordinates of their top-left corner,
                        ' and j1 is the first source row of this tile row.
                        If Not tifile.ReadRGBATile(col * stiw, j1, tileraster) Then
                            MsgBox("Could not read image")
                            Exit Sub
                        End If
                        For i = 0 To stih - 1
                            For j = 0 To stiw - 1
                                ' Right-edge tiles reach past the image width, and those columns
                                ' are dropped.
                                If col * stiw + j < iwide Then
                                    rastermap(i * iwide + col * stiw + j) = tileraster(i * stiw + j)
                                End If
                            Next
                        Next
                    Next
                Else
                    If Not tifile.ReadRGBAStrip(j1, rastermap) Then
                        MsgBox("Could not read image")
                        Exit Sub
                    End If
                End If
                ' Prints one character of the 51-character scale for every 2% of rows already
                ' read, so the bar fills as the image is processed.
                While percp < j1 * 50 / ihigh
                    percp += 1
                    Console.Write(Mid(perc, percp, 1))
                    perc = perc & "z"
                End While
                ' j1 moves ahead before the copy loop; the rows below are indexed only by r.
                j1 += rowsperstrip
                k = iwide - 1
                For r = 0 To rowsperstrip - 1
                    ' RGBA strips and tiles come back bottom row first, so rows are taken in
                    ' reverse to fill the tile table top down. A short last tile still fills
                    ' all stih rows, with the image's rows at the end.
                    ip = (If(tifile.IsTiled, stih, rowsperstrip) - r - 1) * iwide
                    For c = 0 To k
                        o = rastermap(ip + c)
                        ' LibTiff RGBA values hold red in the low byte and alpha in the high byte;
                        ' this swaps red and blue and drops alpha, so &HFF332211 becomes &H112233.
                        vmTileTable(c \ vmTilesize, c Mod vmTilesize, l) = (o And 255) * 65536 + (o And 65280) + (o And 16711680) \ 65536
                    Next
                    l += 1
                    ' A band is complete after vmTilesize rows. voff, the band's top image row,
                    ' goes into the tile file names.
                    If l > vmTilesize - 1 Then dumpstrips(ptr, voff) : voff += vmTilesize : l = 0
                Next
            Next
            ' Writes the last, partly filled band, if there is one.
            If l <> 0 Then dumpstrips(ptr, voff)
            Console.WriteLine()
            tifile.Close()

            ldisptt((ntilex * ntiley1 + ty) & "$" & ptr)
            ' Writing at position 1 overwrites the header's first Long with the final total of 17
            ' plus all tile file bytes.
            FilePut(filenov, ptr, 1)
        Finally
            ' Runs on every exit, including the early Exit Sub paths.
            If Not tifile Is Nothing Then tifile.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the current band, with il as its top image row, and adds each tile file's byte size
    ''' to toff, which is passed by reference so the caller's total grows.
    ''' </summary>
    Private Sub dumpstrips(ByRef toff As Long, il As Int32)
        ' Save entire strip from the tile table to file, tile by tile
        Dim tcol, j, i, k, l, m As Int32

        ' Put ref points on image

        Dim ref1 As Int32
        If Not regok Then
            ' Pure red in the 0xRRGGBB layout that the table uses.
            ref1 = 16711680
            rr = New Random
            ' Draws about iwide/4 crosses at random spots within the band. Each has a 5-wide by
            ' 21-tall bar and a 21-wide by 5-tall bar centred on column l, row m, clipped to the
            ' image width and band height.
            For k = 1 To CInt(iwide / 4)
                l = rr.Next(0, iwide - 1)
                m = rr.Next(0, vmTilesize - 1)
                For j = l - 2 To l + 2
                    For i = m - 10 To m + 10
                        If j >= 0 And j < iwide And i >= 0 And i < vmTilesize Then
                            vmTileTable(j \ vmTilesize, j Mod vmTilesize, i) = ref1
                        End If
                    Next
                Next
                For j = l - 10 To l + 10
                    For i = m - 2 To m + 2
                        If j >= 0 And j < iwide And i >= 0 And i < vmTilesize Then
                            vmTileTable(j \ vmTilesize, j Mod vmTilesize, i) = ref1
                        End If
                    Next
                Next
            Next
        End If

        For tcol = 0 To ntilex
            toff += tile2buff(tcol, il)
        Next
        ' ty counts the bands written so far.
        ty += 1
    End Sub

    ''' <summary>
    ''' Run-length encodes tile column i of the band into its own file, named by band top row and
    ''' tile left x, and returns the file's length in bytes.
    ''' </summary>
    Private Function tile2buff(i As Int32, ll As Int32) As Int32
        Dim c1, c2, tcnt, icolr As Int32
        ' bsize starts at "full", so the first run opens block 1 without writing anything.
        Dim bsize As Int32 = 512 * 4
        Dim boff As Int32 = 0
        Dim runl As Int32 = 0
        Dim lastcolr As Int32 = -1
        filenow = FreeFile()
        FileOpen(filenow, vpath & "\vif_1_" & ll & "_" & i * vmTilesize & ".vif",
                 OpenMode.Binary, OpenAccess.Write)
        tcnt = vmTilesize - 1
        For c2 = 0 To tcnt
            For c1 = 0 To tcnt
                icolr = vmTileTable(i, c1, c2)
                ' The run is capped at 124 extra repeats (125 pixels), so the count fits in the
                ' top byte and the packed value stays below 2^31. For example, 300 equal pixels
                ' give entries with counts 124, 124 and 49.
                If icolr <> lastcolr Or runl > 123 Then
                    If bsize = 512 * 4 Then
                        ' lastcolr is -1 only before the first pixel; real colours are never
                        ' negative, so the first pixel always starts a run.
                        If lastcolr <> -1 Then
                            FilePut(filenow, obuff)
                        End If
                        boff += 1
                        bsize = 0
                    End If
                    ' Each entry is the colour plus (pixels in run - 1) * 2^24.
                    If lastcolr <> -1 Then obuff(bsize) = lastcolr + (runl * 16777216) : bsize += 1
                    lastcolr = icolr
                    runl = 0
                Else
                    runl += 1
                End If
            Next
        Next
        If bsize = 512 * 4 Then
            FilePut(filenow, obuff)
            boff += 1
            bsize = 0
        End If
        obuff(bsize) = lastcolr + runl * 16777216
        bsize += 1
        ' A -1 after the last entry marks the end when the block has room; a completely full block
        ' has no marker.
        If bsize < 512 * 4 Then obuff(bsize) = -1
        FilePut(filenow, obuff)
        FileClose(filenow)
        ' Every write is a whole 2048-entry block, so the size is blocks * 8192.
        Return boff * 4 * 2048
    End Function

    Private Function getSample(offset As Integer, ByVal raster() As Integer) As Int32
        Dim s As Int32
        s = raster(offset)
        ' Rebuilds a 0xRRGGBB value from a packed RGBA sample using LibTiff's channel accessors.
        Return (Tiff.GetR(s) * 65536) + (Tiff.GetG(s) * 256) + Tiff.GetB(s)
    End Function

    Private Sub ldisptt(ByVal s As String)
        ' Every message is prefixed with the current date and time.
        Console.WriteLine(Now & ":" & s)
    End Sub

    Private Function min(a As Int32, b As Int32) As Int32
        If a < b Then
            Return a
        Else : Return b
        End If
    End Function
End Module
