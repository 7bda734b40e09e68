''' <summary>
''' Shared fixtures for the tests: the list of the three geometry types, a fresh temp path per call,
''' and builders for lines, nested squares and a two-item sample dataset per type. newSquare builds
''' on newLine, and newDataSet uses both, so every sample line and square has Z 0.
''' </summary>
Friend Module TestData
    Friend ReadOnly GeomTypes As TORTERIOGisDataSet.TORTERIOGeomTypeEnum() = {TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point, TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line, TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Polygon}

    Friend Function newShpPath() As String
        ' A new GUID folder per call keeps tests from sharing or overwriting files.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return IO.Path.Combine(folder, "data.shp")
    End Function

    Friend Function newLine(Closed As Boolean, ParamArray Coords As Double()) As TORTERIOGisGeomLine
        Dim pts As New List(Of TORTERIOGisGeomPoint)
        ' Coordinates come in x, y, z triples, so their count must be a multiple of three.
        For i As Integer = 0 To Coords.Length - 1 Step 3
            pts.Add(New TORTERIOGisGeomPoint(Coords(i), Coords(i + 1), Coords(i + 2)))
        Next
        Return New TORTERIOGisGeomLine(pts, New List(Of Double), Closed)
    End Function

    Friend Function newSquare(Low As Double, High As Double, ParamArray Islands As TORTERIOGisGeomPolygon()) As TORTERIOGisGeomPolygon
        ' The four corners are listed without repeating the first. The closed flag marks the ring,
        ' and the bulge list is empty.
        Return New TORTERIOGisGeomPolygon(newLine(True, Low, Low, 0, Low, High, 0, High, High, 0, High, Low, 0), Islands.ToList)
    End Function

    ''' <summary>
    ''' Two items: points (1,2) and (3,4,5); an open line and a closed square; a square with a hole
    ''' that holds an island, and a plain square. The first has five attributes, the second a Name.
    ''' </summary>
    Friend Function newDataSet(GeomType As TORTERIOGisDataSet.TORTERIOGeomTypeEnum) As TORTERIOGisDataSet
        Dim geoms As TORTERIOGisGeom()
        Select Case GeomType
            Case TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point
                geoms = {New TORTERIOGisGeomPoint(1, 2), New TORTERIOGisGeomPoint(3, 4, 5)}
            Case TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line
                geoms = {newLine(False, 0, 0, 0, 1, 0, 0, 1, 1, 0), newLine(True, 0, 0, 0, 2, 0, 0, 2, 2, 0)}
            Case Else
                geoms = {newSquare(0, 10, newSquare(2, 8, newSquare(4, 6))), newSquare(20, 30)}
        End Select
        ' The function name serves as the result variable.
        newDataSet = New TORTERIOGisDataSet("Sample", GeomType)
        Dim first As TORTERIOGisObject = newDataSet.addGisData(geoms(0))
        first.addAttValue("Name", "first")
        first.addAttValue("Count", 7)
        first.addAttValue("Height", 1.5)
        first.addAttValue("Ok", True)
        first.addAttValue("Day", #2020-03-04#)
        Dim atts As New TORTERIOGisAttributes
        atts.add("Name", "second item")
        ' The second item gets its attributes as a ready collection rather than one at a time.
        newDataSet.addGisData(geoms(1), atts)
    End Function
End Module
