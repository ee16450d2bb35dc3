' Loads STL triangle meshes from text or binary files into the STL array, shows them in a WPF
' Viewport3D, lets the mouse orbit, pan and dolly the camera, and exports the model as binary or
' text STL or the view as an image. Import checks the file's lines to pick a format, parses facets
' into STLData entries and recomputes normals from the corners. ShowSTL then rebuilds Group3D with
' lights and one mesh, and SetCenter places the camera above the model's bounding box. The mouse
' handlers share mDown, mLastPos and mCenter: MouseDown records the button and start point, each
' MouseMove composes a new step onto Camera3D.Transform, and MouseUp ends the drag. mCenter,
' DataMax and DataMin are set only by SetCenter through CenterRotation, so a ShowSTL must run
' before rotation and slicing use them.
Imports System.Text
Imports System.Threading
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32

Partial Public Class MainWindow

#Region "Variables"
    ''' <summary>
    ''' Pivot for left-drag rotations and the reference point for the pan step size; SetCenter sets
    ''' it to the middle of the model's bounding box.
    ''' </summary>
    Private mCenter As Point3D
    ''' <summary>
    ''' Drag mode, set on mouse press and cleared on release: 0 none, 1 left rotates, 2 middle
    ''' dollies, 3 right pans.
    ''' </summary>
    Private mDown As Integer
    Private mMove As Boolean
    ''' <summary>
    ''' Pointer position at the previous press or move, measured from the viewport centre with Y
    ''' pointing up, so that successive moves give pixel deltas.
    ''' </summary>
    Private mLastPos As Point

    ''' <summary>
    ''' Current model, one entry per triangle. Each entry's P holds three corners and Normal holds
    ''' three normals, which the loaders and ComputeNormals set equal within a facet.
    ''' </summary>
    Public STL() As STLData
    ''' <summary>
    ''' Bounding box corners from the last CenterRotation run, passed to the slice window.
    ''' </summary>
    Private DataMax As Point3D
    Private DataMin As Point3D

    ''' <summary>
    ''' Because P and Normal are arrays, copying an STLData copies only the array references, so
    ''' changing a corner through a copy changes the stored model.
    ''' </summary>
    Public Structure STLData
        Public P() As Point3D
        Public Normal() As Vector3D
    End Structure


    ''' <summary>
    ''' Encoding used to turn raw bytes into characters when binary STL is written through a text
    ''' writer.
    ''' </summary>
    Public SysEncoding As Encoding = Encoding.GetEncoding(1252)
#End Region

#Region "Main Menu"
    ''' <summary>
    ''' Asks for a file, picks text or binary parsing from a sample of its lines, loads it, replaces
    ''' STL with facets whose normals are recomputed, and redraws. Any exception from loading or
    ''' drawing ends in a message box.
    ''' </summary>
    Private Sub FileImport() Handles mnuImport.Click
        Dim ofd As OpenFileDialog
        Dim fname, s As String
        Dim d() As STLData
        Dim r As IO.StreamReader
        Dim vcount As Integer
        Dim linecount As Integer

        ofd = New OpenFileDialog
        d = Nothing
        Try

            ' Makes later parsing and formatting on this thread, such as Double.Parse in ToolScale
            ' and Format in SaveASTL, use a period as the decimal separator.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US", True)

            With ofd
                .Filter = "Stereolithography Files(*.stl)|*.stl|All Files(*.*)|*.*"
                .CheckFileExists = True
                .Multiselect = False
                .Title = "Import File"
            End With

            ofd.FilterIndex = 1

            If ofd.ShowDialog = True Then

                fname = ofd.FileName
                ' The second argument lets the reader detect a byte order mark. This reader only
                ' samples the file and is closed before the real load reopens it.
                r = New StreamReader(fname, True)

                'Determine File Format   
                vcount = 0
                ' Three VERTEX lines, one facet's worth, mark the file as text; more than a
                ' hundred other lines first means binary. Example: a text file reaches vcount 3 on
                ' its sixth line (solid, facet normal, outer loop, then three vertex lines). A
                ' file that ends before either limit counts as binary unless it held three vertex
                ' lines.
                linecount = 0
                Do While Not r.EndOfStream
                    s = r.ReadLine
                    If s.ToUpper.Contains("VERTEX") Then
                        vcount += 1
                    Else
                        linecount += 1
                    End If

                    If vcount > 2 Then Exit Do
                    If linecount > 100 Then Exit Do
                Loop
                r.Close()

                ' Cancelling the dialog skips loading, so d stays Nothing and only the redraw
                ' below runs.
                If vcount > 2 Then d = LoadAsciiSTL(fname) Else d = LoadBinSTL(fname)

            End If

            ' A result with no facet leaves the previous model in STL unchanged.
            If Not d Is Nothing AndAlso d.Length > 0 Then

                ' Normals read from the file are replaced by normals computed from each triangle's
                ' corners.
                STL = ComputeNormals(d)
            End If

            ' Runs even after a cancel and redraws whatever STL already held; ShowSTL returns at
            ' once if no model was ever loaded.
            ShowSTL()

        Catch ex As Exception
            MsgBox("Error:" & ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Offers STL and image formats in one dialog and acts on the chosen filter entry: 1 writes
    ''' binary STL, 2 text STL, 3 to 6 a PNG, JPEG, BMP or GIF snapshot of the viewport, and 7 (all
    ''' files) binary STL.
    ''' </summary>
    Private Sub FileExport() Handles mnuExport.Click
        Dim sfd As SaveFileDialog
        Dim fname As String

        sfd = New SaveFileDialog

        ' A model is required even when only an image is exported.
        If STL Is Nothing OrElse STL.Length = 0 Then Exit Sub

        Try
            With sfd
                .Filter = "Binary STL Files(*.stl)|*.stl|ASCII STL Files(*.stl)|*.stl|PNG Files (*.png)|*.png|JPEG Files (*.jpg)|*.jpg|Bitmap Files (*.bmp)|*.bmp|GIF Files (*.gif)|*.gif|All Files(*.*)|*.*"
                .FilterIndex = 1
                .OverwritePrompt = True
            End With

            If sfd.ShowDialog = True Then

                ' FilterIndex is one-based and follows the order of the pipe-separated pairs in
                ' the Filter string, so reordering that string changes which writer runs.
                If sfd.FilterIndex = 1 Then
                    With sfd
                        fname = .FileName
                        SaveBSTL(fname)
                        .FileName = fname
                    End With
                ElseIf sfd.FilterIndex = 2 Then
                    With sfd
                        fname = .FileName
                        SaveASTL(fname)
                        .FileName = fname
                    End With
                ElseIf sfd.FilterIndex = 7 Then
                    With sfd
                        fname = .FileName
                        SaveBSTL(fname)
                        .FileName = fname
                    End With

                End If


                If sfd.FilterIndex = 3 Then ViewPortToImage("png", sfd.FileName)
                If sfd.FilterIndex = 4 Then ViewPortToImage("jpg", sfd.FileName)
                If sfd.FilterIndex = 5 Then ViewPortToImage("bmp", sfd.FileName)
                If sfd.FilterIndex = 6 Then ViewPortToImage("gif", sfd.FileName)

                ' Shown after any accepted dialog; a failure inside a writer jumps to the catch
                ' instead.
                MsgBox("Done")
            End If

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Scales every corner about the origin by a factor the user types, then redraws and refits the
    ''' camera. Example: factor 2 moves corner (1, 2, 3) to (2, 4, 6). Normals are left as they
    ''' were. A non-number or a cancelled box (an empty string) makes Double.Parse throw, and the
    ''' model stays untouched.
    ''' </summary>
    Private Sub ToolScale() Handles mnuScale.Click
        Dim s As String
        Dim factor As Double
        Dim m As Matrix3D
        Dim n As Integer

        If STL Is Nothing Then Exit Sub

        s = InputBox("Scale factor:", "Scale", "1")

        Try
            factor = Double.Parse(s)

            m = New Matrix3D
            m.Scale(New Vector3D(factor, factor, factor))
            ' Matrix3D.Transform on a Point3D array writes the results back into that array. P is
            ' a reference held by the STL element, so the model itself changes.
            For n = 0 To STL.Length - 1
                ' Transforms the three corners in place.
                m.Transform(STL(n).P)
            Next

            ShowSTL()

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a fixed multi-line message and shows it in an information box.
    ''' </summary>
    Private Sub MenuAbout() Handles mnuAbout.Click
        Dim s As String = ""

        s &= "Free STL Viewer" & vbNewLine
        s &= "Version 1.0.0" & vbNewLine
        s &= "Made available by" & vbNewLine
        s &= "Valvatix LLC" & vbNewLine
        s &= "(http://www.valvatix.example)" & vbNewLine
        s &= vbNewLine
        s &= "Free = As-Is !" & vbNewLine

        MsgBox(s, MsgBoxStyle.Information, "")
    End Sub


#End Region

#Region "Load & Save"
    ''' <summary>
    ''' Parses text STL line by line. A line containing NORMAL opens a new facet and stores its
    ''' normal for all three corners, and each line containing VERTEX fills the next corner of the
    ''' newest facet. Lines with neither word are ignored, and a line that fails to parse is dropped
    ''' by the catch, so reading continues to the end.
    ''' </summary>
    Private Function LoadAsciiSTL(ByRef FileName As String) As STLData()
        Dim r As StreamReader
        Dim d() As STLData
        Dim p As Integer
        Dim facetCount As Integer
        Dim n As Integer
        Dim s As String
        Dim bits() As String
        Dim bitsLine() As String

        r = New StreamReader(FileName, True)

        '   Allocate a big array to start with and we can trim it later
        ReDim d(10000)
        ' Every slot needs its own three-element arrays before facets are written into it.
        For n = 0 To d.Length - 1
            ReDim d(n).P(2)
            ReDim d(n).Normal(2)
        Next

        ' Starts at -1 so that the first NORMAL line makes it 0; after the loop it holds the last
        ' used index.
        facetCount = -1
        ReDim bits(0)

        p = 0   'point count (indicates edges of triangles)

        Do
            s = r.ReadLine

            Try
                If s.ToUpper.Contains("NORMAL") Then
                    'Increment the facet counter
                    facetCount += 1

                    ' The array grows in blocks of 10000 once the index passes its end. Example:
                    ' the facet at index 10001 raises the upper bound to 20000 and gives slots
                    ' 10001 to 20000 fresh arrays.
                    If facetCount > d.Length - 1 Then
                        'Expand the array to keep up
                        ReDim Preserve d(facetCount + 10000 - 1)
                        For n = facetCount To d.Length - 1
                            ReDim d(n).P(2)
                            ReDim d(n).Normal(2)
                        Next
                    End If

                    ' Splitting on runs of spaces turns "facet normal 0 0 1" into five pieces, so
                    ' the components sit at indices 2 to 4.
                    bits = s.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                    Dim tNormal As Vector3D = Vector3D.Parse(bits(2) & "," & bits(3) & "," & bits(4))

                    'Add normal to all vertices
                    d(facetCount).Normal(0) = tNormal
                    d(facetCount).Normal(1) = tNormal
                    d(facetCount).Normal(2) = tNormal
                Else
                    If s.ToUpper.Contains("VERTEX") Then
                        'Read vertex value and store in newest facet
                        bitsLine = s.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                        ' Pieces 1 to 3 follow the word vertex. A vertex line before any facet
                        ' indexes -1 and is dropped by the catch.
                        d(facetCount).P(p) = Point3D.Parse(bitsLine(1) & "," & bitsLine(2) & "," & bitsLine(3))
                        p += 1
                        ' p cycles 0, 1, 2, 0, so each facet's vertex lines fill P(0) to P(2) in
                        ' the order they appear.
                        If p > 2 Then p = 0
                    End If
                End If

            Catch ex As Exception
                ' Errors from one line are swallowed so that the rest of the file is still read.
                p = p ' Do Nothing
            End Try

        Loop Until Not r Is Nothing AndAlso r.EndOfStream

        r.Close()

        'Trim the list
        ReDim Preserve d(facetCount)

        ' Input with no NORMAL line leaves facetCount at -1, so the trim above yields an empty
        ' array, which FileImport ignores.
        Return d
    End Function

    ''' <summary>
    ''' Reads binary STL: an 80-byte header, a four-byte facet count, then for each facet twelve
    ''' four-byte floats and a two-byte attribute, 50 bytes in all. The array is sized from the
    ''' stored count, so a count of 0 gives an empty array. A file shorter than its count claims
    ''' throws from ConvertHexToSingle to the caller once the Finally has closed the file.
    ''' </summary>
    Private Function LoadBinSTL(ByRef FileName As String) As STLData()
        Dim r As BinaryReader
        Dim d() As STLData
        Dim facetCount As Integer
        Dim n, j As Integer
        Dim v(11) As Single

        r = New BinaryReader(File.OpenRead(FileName))

        Try
            ' 80-byte header, then the little-endian facet count.
            r.ReadBytes(80)
            ' IntFromChars reads the four bytes low byte first.
            facetCount = IntFromChars(r.ReadBytes(4))

            ReDim d(facetCount - 1)
            For n = 0 To facetCount - 1
                ' Twelve singles: the normal, then corners 1, 2 and 3; a short file throws here.
                For j = 0 To 11
                    v(j) = ConvertHexToSingle(r.ReadBytes(4))
                Next
                ' Read only to move past the facet's two-byte attribute, which is discarded.
                r.ReadBytes(2) 'Attribute

                With d(n)
                    ReDim .P(2)
                    ReDim .Normal(2)
                    ' The facet normal is copied to all three corners so that the mesh can use one
                    ' normal per position.
                    .Normal(0) = New Vector3D(v(0), v(1), v(2))
                    .Normal(1) = .Normal(0)
                    .Normal(2) = .Normal(0)
                    .P(0) = New Point3D(v(3), v(4), v(5))
                    .P(1) = New Point3D(v(6), v(7), v(8))
                    .P(2) = New Point3D(v(9), v(10), v(11))
                End With
            Next

        Finally
            r.Close()
        End Try

        Return d
    End Function

    Private Sub LoadOBJ(ByRef FileName As String, Optional UseDirectParse As Boolean = False)

    End Sub

    ''' <summary>
    ''' Writes the current model as text STL. Each facet's normal is taken from its first corner,
    ''' and every value is rounded to six decimal places.
    ''' </summary>
    Private Sub SaveASTL(ByRef FileName As String)
        Dim DecimalPlaces As Integer = 6
        Dim w As StreamWriter
        Dim i, j As Integer
        Dim x, y, z As Double
        Dim v As Vector3D
        Dim sx, sy, sz As String

        w = New StreamWriter(FileName, False)

        'Header
        'Write header stuff (ASCII file must be 'solid')
        w.WriteLine("solid ascii")

        For i = 0 To STL.Length - 1

            'Facet
            v = STL(i).Normal(0)

            x = Math.Round(v.X, DecimalPlaces)
            y = Math.Round(v.Y, DecimalPlaces)
            z = Math.Round(v.Z, DecimalPlaces)

            ' Non-negative values get one more mantissa digit, so they are as wide as negatives
            ' with their minus sign. Example: 0.5 becomes 5.0000000e-001 and -0.25 becomes
            ' -2.500000e-001, both 14 characters.
            If x >= 0 Then sx = Format(x, "0.0000000e+000") Else sx = Format(x, "0.000000e+000")
            If y >= 0 Then sy = Format(y, "0.0000000e+000") Else sy = Format(y, "0.000000e+000")
            If z >= 0 Then sz = Format(z, "0.0000000e+000") Else sz = Format(z, "0.000000e+000")

            'Facet
            w.WriteLine("  facet normal " & sx & " " & sy & " " & sz)   'Normal
            w.WriteLine("    outer loop")
            'Vertices
            For j = 0 To 2
                x = Math.Round(STL(i).P(j).X, DecimalPlaces)
                y = Math.Round(STL(i).P(j).Y, DecimalPlaces)
                z = Math.Round(STL(i).P(j).Z, DecimalPlaces)

                If x >= 0 Then sx = Format(x, "0.0000000e+000") Else sx = Format(x, "0.000000e+000")
                If y >= 0 Then sy = Format(y, "0.0000000e+000") Else sy = Format(y, "0.000000e+000")
                If z >= 0 Then sz = Format(z, "0.0000000e+000") Else sz = Format(z, "0.000000e+000")

                w.WriteLine("      vertex   " & sx & " " & sy & " " & sz)
            Next

            w.WriteLine("    endloop")
            w.WriteLine("  endfacet")

        Next


        w.WriteLine("endsolid")

        w.Close()

    End Sub

    ''' <summary>
    ''' Writes binary STL through a StreamWriter. Each byte is turned into a character with
    ''' SysEncoding, and the writer encodes it back with the same encoding. The output is an
    ''' 80-character header and the facet count, then for each facet the normal, the three corners
    ''' as singles and two null characters for the attribute.
    ''' </summary>
    Private Sub SaveBSTL(ByRef FileName As String)
        Dim w As StreamWriter
        Dim i, j As Integer
        Dim v As Vector3D

        Dim byteLong(3) As Byte
        Dim byteSng(3) As Byte

        Dim s As String

        w = New StreamWriter(FileName, False, SysEncoding)

        'Header
        s = "STL file generated by Free InStep Viewer "
        ' The header is truncated or padded with spaces to exactly 80 characters, the fixed size
        ' the loader skips.
        If s.Length > 80 Then
            s = Mid(s, 1, 80)
        Else
            s &= Space(80 - s.Length)
        End If
        w.Write(s)

        'Number of Faces 
        byteLong = BitConverter.GetBytes(STL.Length)
        ' BitConverter gives the count's bytes in the machine's byte order, and CharsFromBytes
        ' decodes them one byte at a time.
        w.Write(CharsFromBytes(byteLong))

        For i = 0 To STL.Length - 1
            'Facet
            v = STL(i).Normal(0)
            ' CSng narrows each double to the four-byte single that the format stores.
            byteSng = BitConverter.GetBytes(CSng(v.X))
            w.Write(SysEncoding.GetString(byteSng))
            byteSng = BitConverter.GetBytes(CSng(v.Y))
            w.Write(SysEncoding.GetString(byteSng))
            byteSng = BitConverter.GetBytes(CSng(v.Z))
            w.Write(SysEncoding.GetString(byteSng))

            'Points
            For j = 0 To 2
                byteSng = BitConverter.GetBytes(CSng(STL(i).P(j).X))
                w.Write(SysEncoding.GetChars(byteSng))
                byteSng = BitConverter.GetBytes(CSng(STL(i).P(j).Y))
                w.Write(SysEncoding.GetChars(byteSng))
                byteSng = BitConverter.GetBytes(CSng(STL(i).P(j).Z))
                w.Write(SysEncoding.GetChars(byteSng))
            Next
            ' Two null characters stand for the two-byte attribute field, written as zero.
            w.Write(ControlChars.NullChar & ControlChars.NullChar)
        Next

        w.Close()

    End Sub

    ''' <summary>
    ''' Renders the viewport at its current on-screen size and 96 DPI over a white background, then
    ''' saves it with the encoder chosen by Extension. An extension other than the four handled
    ''' leaves an empty file.
    ''' </summary>
    Private Sub ViewPortToImage(Extension As String, FileName As String)
        ' Lets capture the RenderTargetBitmap
        ' with the same size as the ViewPort3D.
        Dim w As Integer
        Dim h As Integer

        w = CInt(V3D.ActualWidth)
        h = CInt(V3D.ActualHeight)
        Dim rtb As RenderTargetBitmap = New RenderTargetBitmap(w, h, 96, 96, PixelFormats.Pbgra32)


        'Add the background color to the RTB that will cover the ViewPort3D. 
        Dim rec1 As Rectangle = New Rectangle()
        rec1.Width = w
        rec1.Height = h

        ' Create and fill an linear gradient brush.
        Dim lgb As LinearGradientBrush = New LinearGradientBrush()
        ' Both gradient stops are white, so the fill is a flat white backdrop. Without it,
        ' transparent areas of the viewport would stay transparent in the bitmap.
        Dim gs1 As GradientStop = New GradientStop()
        Dim gs2 As GradientStop = New GradientStop()
        gs1.Offset = 0.0
        gs2.Offset = 1.0
        gs1.Color = Colors.White
        gs2.Color = Colors.White
        lgb.StartPoint = New Point(0, 0)
        lgb.EndPoint = New Point(0, 1)
        lgb.GradientStops.Add(gs1)
        lgb.GradientStops.Add(gs2)

        ' Use the brush to paint the rectangle.
        rec1.Fill = lgb

        'Do the background rtb first
        ' Arrange and render the Visual.
        rec1.Arrange(New Rect(0, 0, rec1.Width, rec1.Height))
        ' RenderTargetBitmap.Render draws on top of what is already there, so the background must
        ' be rendered before the viewport.
        rtb.Render(rec1)

        Dim view3d As Viewport3D

        ' view3d is the on-screen V3D itself, rendered at its current size; no Width or Height
        ' is set, so it keeps following the window.
        view3d = V3D

        'Measure and Arrange Viewport
        view3d.Measure(New Size(w, h))
        ' Measure and Arrange use the bitmap's size, so the viewport's layout matches the bitmap
        ' and nothing is clipped or shifted.
        view3d.Arrange(New Rect(0, 0, w, h))

        'Lets render rtb
        rtb.Render(view3d)


        ' Save the rendered TargetBitMap to the file.
        Dim fs As Stream = File.Create(FileName)
        Try
            ' Matching ignores case; FileExport passes lower-case names.
            Select Case Extension.ToLower
                Case "png"
                    Dim pngEncoder = New PngBitmapEncoder()
                    pngEncoder.Frames.Add(BitmapFrame.Create(rtb))
                    pngEncoder.Save(fs)
                Case "jpg"
                    Dim encoder = New JpegBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(rtb))
                    encoder.Save(fs)

                Case "bmp"
                    Dim bmpEncoder = New BmpBitmapEncoder()
                    bmpEncoder.Frames.Add(BitmapFrame.Create(rtb))
                    bmpEncoder.Save(fs)

                Case "gif"
                    Dim gifEncoder = New GifBitmapEncoder()
                    gifEncoder.Frames.Add(BitmapFrame.Create(rtb))
                    gifEncoder.Save(fs)

            End Select

        Finally
            ' The stream is disposed even if encoding throws, so the file is not left open.
            If fs IsNot Nothing Then
                fs.Dispose()
            End If
        End Try
    End Sub

#End Region

#Region "Display"
    ''' <summary>
    ''' Rebuilds the scene from STL: clears Group3D, adds the four-light set and then one mesh of
    ''' all facets, and refits the camera. Errors while building are reported, but SetCenter still
    ''' runs. SetCenter, through CenterRotation, reads STL(0), so an empty STL array throws from
    ''' there to the caller.
    ''' </summary>
    Private Sub ShowSTL()
        'Alternate method to letting the Model3DGroup paint the 
        'geometry in the front and geometry in the back of by
        'setting the BackMaterial
        Try
            If STL Is Nothing Then Exit Sub
            Group3D.Children.Clear()
            Group3D.Children.Add(SetTetLights)
            Group3D.Children.Add(GetGeometry3D(STL))

        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try

        SetCenter()
    End Sub

    ''' <summary>
    ''' Builds a mesh without shared corners. Each facet adds its own three positions and normals
    ''' plus the next three sequential indices, so every triangle is shaded flat with its facet
    ''' normal. Example: facet 1 uses indices 3, 4 and 5. Any exception returns Nothing.
    ''' </summary>
    Private Function GetGeometry3D(_stl() As STLData) As GeometryModel3D
        Dim g3 As GeometryModel3D
        Dim mg As MaterialGroup
        Dim m As MeshGeometry3D
        Dim i3 As Integer

        Try
            m = New MeshGeometry3D
            g3 = New GeometryModel3D


            For i1 As Integer = 0 To _stl.Length - 1
                For i2 As Integer = 0 To 2
                    With m
                        .Positions.Add(STL(i1).P(i2))
                        .Normals.Add(STL(i1).Normal(i2))
                        ' i3 starts at 0 by default and always equals the number of positions
                        ' added so far.
                        .TriangleIndices.Add(i3)
                        i3 += 1
                    End With
                Next
            Next

            mg = CreateMaterial()

            With g3
                .Geometry = m
                .Transform = New Transform3DGroup
                .Material = mg
                ' Using the same material on the back keeps triangles visible whichever way their
                ' corners wind.
                .BackMaterial = mg
            End With

            Return g3

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a square two billion units wide at height zValue, with every normal along +Z and the
    ''' standard material on both sides. Any exception returns Nothing.
    ''' </summary>
    Private Function GetPlane3D(zValue As Double) As GeometryModel3D
        'A Test function to verify that all lights are working
        Dim g3 As GeometryModel3D
        Dim mg As MaterialGroup
        Dim m As MeshGeometry3D

        Try
            m = New MeshGeometry3D
            g3 = New GeometryModel3D

            With m
                .Positions.Add(New Point3D(-1E+09, -1E+09, zValue))
                .Positions.Add(New Point3D(+1E+09, +1E+09, zValue))
                .Positions.Add(New Point3D(-1E+09, +1E+09, zValue))
                .Positions.Add(New Point3D(-1E+09, -1E+09, zValue))
                .Positions.Add(New Point3D(+1E+09, -1E+09, zValue))
                .Positions.Add(New Point3D(+1E+09, +1E+09, zValue))
                .Normals.Add(New Vector3D(0, 0, 1))
                .Normals.Add(New Vector3D(0, 0, 1))
                .Normals.Add(New Vector3D(0, 0, 1))
                .Normals.Add(New Vector3D(0, 0, 1))
                .Normals.Add(New Vector3D(0, 0, 1))
                .Normals.Add(New Vector3D(0, 0, 1))
                .TriangleIndices.Add(1)
                .TriangleIndices.Add(2)
                .TriangleIndices.Add(3)
                .TriangleIndices.Add(4)
                .TriangleIndices.Add(5)
                .TriangleIndices.Add(6)
            End With

            mg = CreateMaterial()

            With g3
                .Geometry = m
                .Transform = New Transform3DGroup
                .Material = mg
                .BackMaterial = mg
            End With

            Return g3

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

#Region "Interface"
    ''' <summary>
    ''' Aims the camera down -Z at the middle of the model's bounding box, from far enough away to
    ''' frame it, and stores that middle in mCenter as the pivot for mouse rotation.
    ''' </summary>
    Private Sub SetCenter()
        Dim boxMin As New Point3D
        Dim boxMax As New Point3D
        Dim dist As Double
        Dim CamUp As New Vector3D(0, 1, 0)
        Dim CamPos As Point3D
        Dim CamLook As Vector3D

        ' CenterRotation fills boxMin and boxMax through its ByRef parameters and returns their
        ' midpoint.
        mCenter = CenterRotation(boxMax, boxMin)

        ' Compares the box extent per pixel in each direction and fits whichever fills more of the
        ' viewport. Example: a box 10 by 4 in an 800 by 600 viewport gives 0.0125 against about
        ' 0.0067, so the width 10 is used.
        If (boxMax.X - boxMin.X) / V3D.ActualWidth >= (boxMax.Y - boxMin.Y) / V3D.ActualHeight Then
            dist = boxMax.X - boxMin.X
        Else
            dist = boxMax.Y - boxMin.Y
        End If

        ' The factor 2.5 leaves a margin around the model. FieldOfView is in degrees, so dividing
        ' by 360 and multiplying by pi gives half the angle in radians, and dist / (2 tan) is the
        ' distance at which dist spans the view. Example: dist 25 at 45 degrees gives 25 / 0.828,
        ' about 30.2 units above the top of the box.
        dist *= 2.5

        '   Set Camera Position and LookAt
        CamPos = New Point3D With _
            { _
            .X = (boxMax.X + boxMin.X) / 2, _
            .Y = (boxMax.Y + boxMin.Y) / 2, _
            .Z = boxMax.Z + dist / (2 * Math.Tan(Camera3D.FieldOfView / 360 * Math.PI)) _
            }

        ' LookDirection runs from the camera to the box centre and is not normalized, so its
        ' length equals the viewing distance; the wheel and middle-drag steps scale with it.
        CamLook = New Vector3D With _
            { _
            .X = (boxMax.X + boxMin.X) / 2 - CamPos.X, _
            .Y = (boxMax.Y + boxMin.Y) / 2 - CamPos.Y, _
            .Z = (boxMax.Z + boxMin.Z) / 2 - CamPos.Z _
            }

        With Camera3D
            ' A fresh identity transform drops any rotation, pan or zoom that the mouse handlers
            ' accumulated.
            .Transform = New MatrixTransform3D
            .Position = CamPos
            .LookDirection = CamLook
            .UpDirection = CamUp
        End With

    End Sub

    ''' <summary>
    ''' Scans every corner of STL for the per-axis minimum and maximum and returns the box midpoint.
    ''' STL must hold at least one facet, because the scan is seeded from STL(0).P(0).
    ''' </summary>
    Private Function CenterRotation(ByRef boxMax As Point3D, ByRef boxMin As Point3D) As Point3D
        Dim i, j As Integer
        Dim p As Point3D

        ' The box around every corner of STL, also kept in DataMax and DataMin.
        boxMin = STL(0).P(0)
        boxMax = STL(0).P(0)
        For i = 0 To STL.Length - 1
            For j = 0 To 2
                p = STL(i).P(j)
                boxMin = New Point3D(Math.Min(boxMin.X, p.X), Math.Min(boxMin.Y, p.Y), Math.Min(boxMin.Z, p.Z))
                boxMax = New Point3D(Math.Max(boxMax.X, p.X), Math.Max(boxMax.Y, p.Y), Math.Max(boxMax.Z, p.Z))
            Next
        Next

        DataMax = boxMax
        DataMin = boxMin

        Return New Point3D((boxMax.X + boxMin.X) / 2, (boxMax.Y + boxMin.Y) / 2, (boxMax.Z + boxMin.Z) / 2)
    End Function

    ''' <summary>
    ''' Adds eight white directional lights, one along each cube diagonal, straight into Group3D
    ''' without clearing it, so repeated calls stack more lights.
    ''' </summary>
    Private Sub SetLights()

        Dim d1, d2, d3, d4, d5, d6, d7, d8 As DirectionalLight
        Dim col As Color = Colors.White
        With Group3D.Children
            d1 = New DirectionalLight(col, New Vector3D(1, 1, 1))
            d2 = New DirectionalLight(col, New Vector3D(1, -1, 1))
            d3 = New DirectionalLight(col, New Vector3D(-1, 1, 1))
            d4 = New DirectionalLight(col, New Vector3D(-1, -1, 1))
            d5 = New DirectionalLight(col, New Vector3D(1, 1, -1))
            d6 = New DirectionalLight(col, New Vector3D(1, -1, -1))
            d7 = New DirectionalLight(col, New Vector3D(-1, 1, -1))
            d8 = New DirectionalLight(col, New Vector3D(-1, -1, -1))

            .Add(d1)
            .Add(d2)
            .Add(d3)
            .Add(d4)
            .Add(d5)
            .Add(d6)
            .Add(d7)
            .Add(d8)
        End With

    End Sub

    ''' <summary>
    ''' Returns a new group holding the same eight diagonal white lights, for scenes built outside
    ''' Group3D such as the slice window.
    ''' </summary>
    Private Function SetCubeLights() As Model3DGroup
        Dim Lights As New Model3DGroup()
        Dim col As Color = Colors.White

        With Lights.Children
            .Add(New DirectionalLight(col, New Vector3D(1, 1, 1)))
            .Add(New DirectionalLight(col, New Vector3D(1, -1, 1)))
            .Add(New DirectionalLight(col, New Vector3D(-1, 1, 1)))
            .Add(New DirectionalLight(col, New Vector3D(-1, -1, 1)))
            .Add(New DirectionalLight(col, New Vector3D(1, 1, -1)))
            .Add(New DirectionalLight(col, New Vector3D(1, -1, -1)))
            .Add(New DirectionalLight(col, New Vector3D(-1, 1, -1)))
            .Add(New DirectionalLight(col, New Vector3D(-1, -1, -1)))
        End With
        Return Lights
    End Function

    ''' <summary>
    ''' Returns four light gray directional lights: one shining along -Z, one along +X, and two
    ''' toward -X and +Z, one tilted to +Y and one to -Y. It is Shared because it reads no window
    ''' state.
    ''' </summary>
    Public Shared Function SetTetLights() As Model3DGroup
        Dim Lights As New Model3DGroup()
        Dim ColorDefault As Color = Colors.LightGray
        Dim d1, d2, d3, d4 As DirectionalLight

        d1 = New DirectionalLight(ColorDefault, New Vector3D(0, 0, -1))
        d2 = New DirectionalLight(ColorDefault, New Vector3D(-0.3F, 0.3F, 0.3F))
        d3 = New DirectionalLight(ColorDefault, New Vector3D(-0.3F, -0.3F, 0.3F))
        d4 = New DirectionalLight(ColorDefault, New Vector3D(1, 0, 0))

        Lights.Children.Add(d1)
        Lights.Children.Add(d2)
        Lights.Children.Add(d3)
        Lights.Children.Add(d4)

        Return Lights
    End Function

    ''' <summary>
    ''' Removes children of Group3D whose upper-cased ToString text contains the type name
    ''' DirectionalLight. Any exception ends the scan without a message.
    ''' </summary>
    Private Sub RemoveAllDirectionalLights()
        Try
            For i As Integer = 0 To Group3D.Children.Count - 1
                If Group3D.Children.Item(i).ToString.ToUpper.Contains("DirectionalLight".ToUpper) Then
                    Group3D.Children.Remove(Group3D.Children(i))
                    i = 0
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Works like RemoveAllDirectionalLights but matches AmbientLight.
    ''' </summary>
    Private Sub RemoveAllAmbientLights()
        Try
            For i As Integer = 0 To Group3D.Children.Count - 1
                If Group3D.Children.Item(i).ToString.ToUpper.Contains("AmbientLight".ToUpper) Then
                    Group3D.Children.Remove(Group3D.Children(i))
                    i = 0
                End If
            Next
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Combines a faint white emissive layer at 0.1 opacity, which keeps unlit faces from going
    ''' fully black, a gray diffuse layer for the main shading, and a white specular highlight with
    ''' power 20. Each call builds new brushes and materials.
    ''' </summary>
    Private Function CreateMaterial() As MaterialGroup
        Dim ColorDefault As Color = Colors.Gray
        Dim Brush As New SolidColorBrush(ColorDefault)
        Dim BrushEmis As New SolidColorBrush(Colors.White)
        Dim MatDif As DiffuseMaterial
        Dim MatEmis As EmissiveMaterial
        Dim MatSpe As SpecularMaterial
        Dim MatG As New MaterialGroup()

        Brush.Opacity = 1
        BrushEmis.Opacity = 0.1F
        MatEmis = New EmissiveMaterial(BrushEmis)
        MatDif = New DiffuseMaterial(Brush)
        MatSpe = New SpecularMaterial(BrushEmis, 20)
        MatG.Children.Add(MatEmis)
        MatG.Children.Add(MatDif)
        MatG.Children.Add(MatSpe)

        Return MatG

    End Function
#End Region

#Region "Controls"
    ''' <summary>
    ''' Moves the camera along LookDirection by Delta/500 of its length. The translation comes first
    ''' in the group, so the step follows the current rotated view direction. Example: one notch
    ''' forward (Delta 120) with a look vector 30 long moves 0.24 × 30 = 7.2 units toward the model.
    ''' </summary>
    Private Sub Zoom_MouseWheel(sender As Object, e As MouseWheelEventArgs) Handles Track3DElement.MouseWheel
        'Zoom out or in by transforming the Camera's Position.
        Dim ztranstransform As Transform3DGroup = New Transform3DGroup()

        Cursor = Cursors.SizeNS
        ztranstransform.Children.Add(New TranslateTransform3D(e.Delta / 500 * Camera3D.LookDirection))
        ztranstransform.Children.Add(Camera3D.Transform)
        Camera3D.Transform = ztranstransform
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Starts a drag by recording the mode in mDown and the press point in mLastPos; only later
    ''' MouseMove events change the camera.
    ''' </summary>
    Private Sub Button_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Track3DElement.MouseDown
        Dim p0 As Point

        ' Left rotates, middle dollies, right pans; any other button starts no drag.
        Select Case e.ChangedButton
            Case MouseButton.Left
                mDown = 1
            Case MouseButton.Middle
                mDown = 2
            Case MouseButton.Right
                mDown = 3
            Case Else
                Exit Sub
        End Select

        ' The same coordinates as Track3D_MouseMove, so the first move starts from the press.
        p0 = e.GetPosition(Track3DElement)
        mLastPos = New Point(p0.X - Track3DElement.ActualWidth / 2, Track3DElement.ActualHeight / 2 - p0.Y)
    End Sub

    ''' <summary>
    ''' Ends any drag, so MouseMove ignores the pointer until the next press, and restores the
    ''' default cursor.
    ''' </summary>
    Private Sub Button_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles Track3DElement.MouseUp
        mDown = 0
        Cursor = Nothing
    End Sub

    ''' <summary>
    ''' Turns the pointer movement since the last event into one camera step for the current drag
    ''' mode and composes it with Camera3D.Transform. Left drag rotates about mCenter, right drag
    ''' pans and middle drag dollies along the view direction. The new position then becomes
    ''' mLastPos for the next event.
    ''' </summary>
    Private Sub Track3D_MouseMove(sender As Object, e As Input.MouseEventArgs) Handles Track3DElement.MouseMove
        Dim p0, p As Point
        Dim delta, adelta, alpha As Double
        Dim m As Matrix3D
        Dim phi As Double
        Dim axis As Vector3D
        Dim viewAxis As Vector3D
        Dim cTrack As Boolean


        If mDown = 0 Then Exit Sub  'Not Grabbed
        p0 = Mouse.GetPosition(Track3DElement)


        ' Centred coordinates with Y up, matching mLastPos; delta is the horizontal movement and
        ' adelta the vertical movement in pixels.
        p = New Point(p0.X - Track3DElement.ActualWidth / 2, Track3DElement.ActualHeight / 2 - p0.Y)

        delta = p.X - mLastPos.X
        adelta = p.Y - mLastPos.Y

        ' The current camera matrix carries camera-space axes into world space; Vector3D.Multiply
        ' ignores its translation.
        m = Camera3D.Transform.Value

        alpha = 0

        Dim t3d As New Transform3DGroup


        If mDown = 1 Then
            mMove = True
            If delta <> 0 AndAlso adelta <> 0 Then
                alpha = Math.Asin(Math.Abs(adelta) / Math.Sqrt(Math.Pow(delta, 2) + Math.Pow(adelta, 2)))
                If (delta) < 0 AndAlso adelta > 0 Then      ' 2nd quadrant
                    alpha += Math.PI / 2
                ElseIf delta < 0 AndAlso adelta < 0 Then    ' 3rd quadrant
                    alpha += Math.PI
                ElseIf delta > 0 AndAlso adelta < 0 Then    ' 4th quadrant
                    alpha += Math.PI * 1.5
                End If
            ElseIf delta = 0 AndAlso adelta <> 0 Then
                alpha = If(Math.Sign(adelta) > 0, Math.PI / 2, Math.PI * 1.5)
            ElseIf delta <> 0 AndAlso adelta = 0 Then
                alpha = If(Math.Sign(delta) > 0, 0, Math.PI)
            End If


            phi = alpha + Math.PI / 2
            axis = New Vector3D(Math.Cos(phi) * 4, Math.Sin(phi) * 4, 0)
            ' The rotation angle in radians is the drag length times 0.02. Example: a 30 by 40
            ' pixel move is 50 pixels long, giving 1 radian, about 57.3 degrees after the
            ' conversion below.
            Dim r As Double = Math.Sqrt(Math.Pow(delta, 2) + Math.Pow(adelta, 2)) * 0.02
            Dim aWidth As Double


            ' The circle's radius is half the smaller viewport side. Outside it a drag rolls the
            ' view; inside it the model turns like a trackball. If the viewport has no size, no
            ' step is added, and the empty t3d replaces the camera transform.
            aWidth = V3D.ActualHeight
            If V3D.ActualWidth < aWidth Then aWidth = V3D.ActualWidth
            If aWidth > 0 Then
                aWidth /= 2
                'check whether the mouse is outside of the circle with radius aWidth
                If (Math.Pow(p.X, 2) + Math.Pow(p.Y, 2)) > Math.Pow(aWidth, 2) Then
                    ' In each quadrant, the sign of the roll depends on which way the movement
                    ' runs around the centre, and the scroll cursor shows that direction.
                    If p.X >= 0 AndAlso p.Y >= 0 Then
                        If delta >= 0 OrElse adelta < 0 Then
                            cTrack = True
                            Cursor = Cursors.ScrollSE
                        Else
                            cTrack = False
                            Cursor = Cursors.ScrollNW
                        End If
                    ElseIf p.X < 0 AndAlso p.Y >= 0 Then
                        If delta >= 0 OrElse adelta >= 0 Then
                            cTrack = True
                            Cursor = Cursors.ScrollNE
                        Else
                            cTrack = False
                            Cursor = Cursors.ScrollSW
                        End If
                    ElseIf p.X < 0 AndAlso p.Y < 0 Then
                        If delta < 0 OrElse adelta >= 0 Then
                            cTrack = True
                            Cursor = Cursors.ScrollNW
                        Else
                            cTrack = False
                            Cursor = Cursors.ScrollSE
                        End If
                    Else
                        If delta < 0 OrElse adelta < 0 Then
                            cTrack = True
                            Cursor = Cursors.ScrollSW
                        Else
                            cTrack = False
                            Cursor = Cursors.ScrollNE
                        End If
                    End If

                    viewAxis = New Vector3D(0, 0, 1)
                    ' The roll axis is the camera's own Z axis expressed in world coordinates.
                    axis = Vector3D.Multiply(viewAxis, m)

                    If cTrack Then
                        Dim q As New Quaternion(axis, r * 180 / (Math.PI))
                        Dim qr As New QuaternionRotation3D(q)

                        ' The existing transform comes first and the rotation about mCenter after
                        ' it, so the pivot stays fixed at the model centre in world space.
                        t3d.Children.Add(Camera3D.Transform)

                        t3d.Children.Add(New RotateTransform3D(qr, mCenter))
                    Else
                        Dim q As New Quaternion(axis, -r * 180 / (Math.PI))
                        Dim qr As New QuaternionRotation3D(q)

                        t3d.Children.Add(Camera3D.Transform)

                        t3d.Children.Add(New RotateTransform3D(qr, mCenter))

                    End If
                Else
                    Cursor = Cursors.ScrollAll
                    ' The axis lies in the screen plane at right angles to the drag, so the model
                    ' appears to turn the way the pointer moves.
                    viewAxis = New Vector3D(-adelta, delta, 0)
                    axis = Vector3D.Multiply(viewAxis, m)
                    ' A zero axis, from a move with no displacement, gives no direction for a
                    ' quaternion, so the event is dropped without updating mLastPos.
                    If axis.X = 0 AndAlso axis.Y = 0 AndAlso axis.Z = 0 Then Exit Sub
                    Dim q As New Quaternion(axis, -r * 180 / (Math.PI))
                    Dim qr As New QuaternionRotation3D(q)

                    t3d.Children.Add(Camera3D.Transform)

                    t3d.Children.Add(New RotateTransform3D(qr, mCenter))
                End If
            End If
        ElseIf mDown = 3 Then
            mMove = True
            Cursor = Cursors.SizeAll
            Dim cm As Vector3D = Point3D.Subtract(mCenter, Camera3D.Position)
            ' WPF's FieldOfView is horizontal, so proj is half the visible width at the rotation
            ' center's distance; a drag across the full viewport width moves the camera by 2 *
            ' proj, keeping the model under the cursor. Pixels are square, so a vertical drag
            ' takes the same step per pixel.
            Dim proj As Double = cm.Length * Math.Tan(Camera3D.FieldOfView / 360 * Math.PI)
            ' vright is perpendicular to both the line of sight and the up direction, which is
            ' sideways on screen. Example: in a viewport 800 wide with proj 10, a drag 80 pixels
            ' to the right gives a step of 2 × 80 / 800 × 10 = 2 units against vright.
            Dim vright As Vector3D = Vector3D.CrossProduct(cm, Camera3D.UpDirection)
            Dim vector As Vector3D = (-2 * adelta / Track3DElement.ActualWidth) * proj * Camera3D.UpDirection - (2 * delta / Track3DElement.ActualWidth) * proj * vright / vright.Length

            t3d.Children.Add(New TranslateTransform3D(vector))
            t3d.Children.Add(Camera3D.Transform)
        ElseIf mDown = 2 Then
            mMove = True
            Cursor = Cursors.SizeNS
            ' Dragging up (positive adelta) moves back along LookDirection by adelta/100 of its
            ' length, and dragging down moves forward. Example: 50 pixels up moves back by half
            ' the look vector.
            t3d.Children.Add(New TranslateTransform3D(-adelta / 100 * Camera3D.LookDirection))
            t3d.Children.Add(Camera3D.Transform)

        End If
        ' Each event replaces the transform with a group that nests the previous one, so the steps
        ' accumulate until SetCenter resets them.
        Camera3D.Transform = t3d
        mLastPos = p

    End Sub

#End Region

#Region "Reporting"
    ''' <summary>
    ''' Reports the facet count and the total surface area, summing half the cross-product length of
    ''' two edges for each triangle. Example: corners (0,0,0), (2,0,0) and (0,3,0) give the cross
    ''' product (0,0,6) and an area of 3, shown as 3.000E00. Any error ends the report without a
    ''' message.
    ''' </summary>
    Private Sub ShowInfo() Handles mnuInfo.Click
        Dim msg As String
        Dim tCount As Integer
        Dim totalArea As Double
        Dim ab, v3 As Vector3D

        If STL Is Nothing Then Exit Sub

        Try
            tCount = STL.Length

            totalArea = 0

            For n As Integer = 0 To STL.Length - 1
                With STL(n)

                    ab = Point3D.Subtract(.P(1), .P(0))
                    v3 = Point3D.Subtract(.P(2), .P(0))

                    totalArea = totalArea + (1 / 2 * Vector3D.CrossProduct(ab, v3).Length)

                End With
            Next

            msg = ""
            msg &= "Information for loaded data:" & vbNewLine
            msg &= " Number of Facets (Triangles): " & tCount.ToString & vbNewLine
            msg &= " Total Surface Area          : " & Format(totalArea, "0.000E00")

            MsgBox(msg, MsgBoxStyle.Information, "")


        Catch ex As Exception

        End Try

    End Sub


#End Region

#Region "Helper Routines"
    ''' <summary>
    ''' Combines the bytes low byte first, weighting byte n by 256^n. Example: 16, 1, 0, 0 gives 16
    ''' + 256 = 272.
    ''' </summary>
    Private Function IntFromChars(Chars() As Byte) As Integer
        'Return a value from an array of Bytes
        Dim value As Integer = 0
        Dim n As Integer

        For n = 0 To Chars.Length - 1
            value += CInt(Chars(n) * (256 ^ n))
        Next

        Return value
    End Function

    ''' <summary>
    ''' Reads a four-byte single in the machine's byte order. A short or missing array makes
    ''' BitConverter throw, and that exception is rethrown as a FormatException carrying the
    ''' original.
    ''' </summary>
    Private Function ConvertHexToSingle(ByVal byteArray() As Byte) As Single
        Try
            Return BitConverter.ToSingle(byteArray, 0)
        Catch ex As Exception
            Throw New System.FormatException("The supplied hex value is either empty or in an incorrect format. Use the following format: 00000000", ex)
        End Try
    End Function

    ''' <summary>
    ''' Sums 2^n for each true entry at indices 0 to 4, then multiplies by 8 to move the bits up
    ''' three places. Example: entries 0 and 2 true give 1 + 4 = 5, returned as 40. Bits needs at
    ''' least five entries.
    ''' </summary>
    Private Function ByteFrom4Bits(Bits() As Boolean) As Byte
        'Converts the bits into a byte
        Dim n As Integer
        Dim value As Double

        For n = 0 To 4
            If Bits(n) = True Then value += 2 ^ n
        Next

        Return CByte(value * 8) 'Shift left 3 bits
    End Function


    ''' <summary>
    ''' Sets each facet's three normals to the unit cross product of its edges P1−P0 and P2−P0, so
    ''' corners that appear counter-clockwise to a viewer give a normal pointing toward that viewer.
    ''' Example: (0,0,0), (1,0,0), (0,1,0) gives (0,0,1). The facets are changed in place and the
    ''' same array is returned.
    ''' </summary>
    Private Function ComputeNormals(_stl() As STLData) As STLData()
        Dim n As Integer
        Dim v1, v2, v3 As Vector3D
        'Computes normals from the vertices
        For n = 0 To _stl.Length - 1
            With _stl(n)
                v1 = Point3D.Subtract(.P(1), .P(0))
                v2 = Point3D.Subtract(.P(2), .P(0))
                v3 = Vector3D.CrossProduct(v1, v2)
                v3.Normalize()
                .Normal = {v3, v3, v3}
            End With
        Next

        Return _stl
    End Function

    ''' <summary>
    ''' Decodes each byte on its own with SysEncoding and joins the results, so bytes are never
    ''' decoded together.
    ''' </summary>
    Private Function CharsFromBytes(Bytes() As Byte) As String
        Dim s As String = ""
        Dim n As Integer
        For n = 0 To Bytes.Length - 1
            s &= SysEncoding.GetString(Bytes, n, 1)
        Next
        Return s
    End Function

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Opens a slice window on a separate scene. The local Group3D hides the window's field of the
    ''' same name and gets a fresh mesh plus the eight-light set. DataMax and DataMin come from the
    ''' last CenterRotation, so the box matches the model as of the latest redraw.
    ''' </summary>
    Public Sub SliceViewport()
        Dim Group3D As New Model3DGroup
        Dim slice As windowSlice
        If STL Is Nothing Then Exit Sub

        Group3D.Children.Add(GetGeometry3D(STL))
        Group3D.Children.Add(SetCubeLights())
        slice = New windowSlice(Group3D, DataMax, DataMin)
        slice.Show()

    End Sub

#End Region

#Region "Developer"
    ''' <summary>
    ''' Lets the user edit the camera's near and far clipping distances, typed as near,far. A failed
    ''' parse shows a message, but values parsed before the failure are still applied: a bad first
    ''' number keeps both distances, and a bad second changes only the near one. Cancelling returns
    ''' an empty string and changes nothing.
    ''' </summary>
    Private Sub SetClip()
        Dim s As String
        Dim xs() As String
        Dim zNear As Double
        Dim zFar As Double

        zNear = Camera3D.NearPlaneDistance
        zFar = Camera3D.FarPlaneDistance

        s = InputBox("Define Clip (zNear, zFar):", "Define Clip", zNear.ToString & "," & zFar.ToString)

        xs = s.Split(",".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

        Try
            zNear = Double.Parse(xs(0))
            zFar = Double.Parse(xs(1))
        Catch ex As Exception
            MsgBox("Error: " & ex.Message)
        End Try

        Camera3D.NearPlaneDistance = zNear
        Camera3D.FarPlaneDistance = zFar

    End Sub

#End Region

    ''' <summary>
    ''' Sets the thread culture at startup as well, so parsing and formatting before any import also
    ''' use en-US conventions.
    ''' </summary>
    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US", True)
    End Sub

End Class
