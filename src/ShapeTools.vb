Imports NetTopologySuite.Algorithm
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf.Fields

''' <summary>
''' Maps a TORTERIOGisDataSet to and from an ESRI shapefile (.shp, .shx, .dbf).
''' </summary>
Public Module ShapeTools
    ' Angular step, in radians, of the points that stand for an arc (bulge).
    Private Const ArcStep As Double = Math.PI / 36

    ''' <summary>
    ''' Writes the items whose geometry is of the dataset's type and returns how many were written.
    ''' </summary>
    Public Function createShape(GisDataSet As TORTERIOGisDataSet, FileName As String) As Integer
        ' The function name doubles as the running count of written records. Items of other
        ' geometry kinds are skipped, so the result can be lower than GISItems.Count.
        createShape = 0
        ' The enum value is used as an array index, so Point, Line and Polygon must be 0, 1 and 2
        ' in that order. Any other value falls outside the array and throws.
        Dim geomType As Type = {GetType(TORTERIOGisGeomPoint), GetType(TORTERIOGisGeomLine), GetType(TORTERIOGisGeomPolygon)}(GisDataSet.GISGeomtype)
        ' IsInstanceOfType also accepts subclasses of the chosen geometry class. Everything else
        ' stays out of the file.
        Dim shpItems As List(Of TORTERIOGisObject) = GisDataSet.GISItems.Where(Function(loopItem) geomType.IsInstanceOfType(loopItem.GeomObj)).ToList
        Dim shpTypes As ShapeType() = {ShapeType.Point, ShapeType.PolyLine, ShapeType.Polygon}
        ' One item with Z makes the whole file a ZM type. In the test data the point set holds
        ' (3,4,5) and is written as PointZM, while lines and squares with Z 0 stay PolyLine and
        ' Polygon.
        If shpItems.Any(Function(loopItem) isGeom3D(loopItem.GeomObj)) Then shpTypes = {ShapeType.PointZM, ShapeType.PolyLineZM, ShapeType.PolygonZM}

        Dim fields As New List(Of DbfField)
        ' Column order follows getAttDefs. The writer loop below walks the same list, so values
        ' and columns stay aligned.
        For Each loopDef As KeyValuePair(Of String, Type) In GisDataSet.getAttDefs()
            Select Case Type.GetTypeCode(loopDef.Value)
                Case TypeCode.Int32, TypeCode.Int16, TypeCode.Byte
                    fields.AddNumericInt32Field(loopDef.Key)
                Case TypeCode.Int64
                    fields.AddNumericInt64Field(loopDef.Key)
                Case TypeCode.Double, TypeCode.Single, TypeCode.Decimal
                    fields.AddNumericDoubleField(loopDef.Key)
                Case TypeCode.Boolean
                    fields.AddLogicalField(loopDef.Key)
                Case TypeCode.DateTime
                    fields.AddDateField(loopDef.Key)
                Case Else
                    ' The text width is the longest UTF-8 byte count over all items, but at least
                    ' 1, so a column whose values are all missing still gets a width. For "first"
                    ' and "second item" it is 11.
                    fields.AddCharacterField(loopDef.Key, Math.Max(1, GisDataSet.GISItems.Max(Function(loopItem) Text.Encoding.UTF8.GetByteCount(If(getAttValue(loopItem, loopDef.Key), "").ToString))))
            End Select
        Next

        ' The 2D or ZM type array is indexed the same way as at the start, so the file type
        ' matches the filtered geometry kind.
        Using shpWriter As Shapefiles.Writers.ShapefileWriter = Shapefile.OpenWrite(FileName, New Shapefiles.Writers.ShapefileWriterOptions(shpTypes(GisDataSet.GISGeomtype), fields.ToArray))
            For Each loopItem As TORTERIOGisObject In shpItems
                ' The field objects are reused for every record. Geometry and values are set fresh
                ' before each Write.
                shpWriter.Geometry = toGeometry(loopItem.GeomObj)
                For Each loopField As DbfField In fields
                    ' Numeric fields convert the value themselves.
                    Dim attValue As Object = getAttValue(loopItem, loopField.Name)
                    ' Text columns get the value's string form. Nothing stays Nothing and is
                    ' written as an empty cell.
                    If Not attValue Is Nothing AndAlso loopField.FieldType = Dbf.DbfType.Character Then attValue = attValue.ToString
                    ' Every field is assigned on every record, Nothing included. This keeps a
                    ' value from the previous record from carrying over into a record that lacks
                    ' that attribute.
                    loopField.Value = attValue
                Next
                shpWriter.Write()
                ' The count only grows after a successful Write, so an exception leaves it short
                ' of shpItems.Count.
                createShape += 1
            Next
        End Using
    End Function

    ''' <summary>
    ''' Adds one item per point, line part or outer ring of the file's records and returns how many
    ''' were added.
    ''' </summary>
    Public Function importShape(GisDataSet As TORTERIOGisDataSet, FileName As String) As Integer
        ' The function name holds the count of added items, one per point, line part or top-level
        ' polygon.
        importShape = 0
        Dim shpType As ShapeType = Shapefile.GetShapeType(FileName)
        Dim newType As TORTERIOGisDataSet.TORTERIOGeomTypeEnum = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined
        ' A multipoint file still maps to Point, because each of its parts becomes its own point
        ' item below.
        If shpType.IsPoint OrElse shpType.IsMultiPoint Then newType = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point
        If shpType.IsPolyLine Then newType = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line
        If shpType.IsPolygon Then newType = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Polygon
        ' A dataset without a type adopts the file's type. This must happen before the check on
        ' the next line so that it passes.
        If GisDataSet.GISGeomtype = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined Then GisDataSet.GISGeomtype = newType
        ' The check runs before any feature is read, so a refused file leaves the dataset
        ' unchanged.
        If newType = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined OrElse Not GisDataSet.GISGeomtype = newType Then Throw New Exception("SHP-DataType does not match the GIS-Dataset")

        For Each loopFeature As NetTopologySuite.Features.IFeature In Shapefile.ReadAllFeatures(FileName)
            ' The lists are per record, because islands are only matched against holes of the same
            ' record.
            Dim newGeoms As New List(Of TORTERIOGisGeom)
            Dim shells As New Dictionary(Of TORTERIOGisGeomPolygon, LinearRing)
            Dim holes As New Dictionary(Of TORTERIOGisGeomPolygon, LinearRing)
            ' A single Point or LineString reports one geometry, a multi geometry one per part, so
            ' each part becomes its own item.
            For i As Integer = 0 To loopFeature.Geometry.NumGeometries - 1
                Dim part As Geometry = loopFeature.Geometry.GetGeometryN(i)
                If TypeOf part Is Point Then
                    newGeoms.Add(toGisPoint(part.Coordinate))
                ElseIf TypeOf part Is LineString Then
                    newGeoms.Add(toGisLine(part.Coordinates))
                Else
                    ' Anything that is not a point or line is taken as a Polygon here.
                    Dim shpPolygon As Polygon = part
                    Dim newPolygon As New TORTERIOGisGeomPolygon(toGisLine(shpPolygon.Shell.Coordinates), New List(Of TORTERIOGisGeomPolygon))
                    For Each loopHole As LinearRing In shpPolygon.Holes
                        Dim newIsland As New TORTERIOGisGeomPolygon(toGisLine(loopHole.Coordinates), New List(Of TORTERIOGisGeomPolygon))
                        newPolygon.Islands.Add(newIsland)
                        ' Holes are remembered with their rings so that later shells can be tested
                        ' against them.
                        holes.Add(newIsland, loopHole)
                    Next
                    shells.Add(newPolygon, shpPolygon.Shell)
                End If
            Next
            ' A polygon whose shell lies inside a hole of the same record is an island of that hole,
            ' the smallest such hole being its direct parent.
            For Each loopShell As KeyValuePair(Of TORTERIOGisGeomPolygon, LinearRing) In shells
                ' Only the shell's first coordinate is tested, and ascending area picks the
                ' smallest containing hole. For squares 0-10 with hole 2-8 and a separate polygon
                ' 4-6, the 4-6 shell lies in hole 2-8 and becomes that hole's island, while the
                ' 0-10 shell finds no hole.
                Dim parent As TORTERIOGisGeomPolygon = holes.Where(Function(loopHole) PointLocation.IsInRing(loopShell.Value.Coordinate, loopHole.Value.Coordinates)).
                    OrderBy(Function(loopHole) Area.OfRing(loopHole.Value.Coordinates)).Select(Function(loopHole) loopHole.Key).FirstOrDefault
                ' Attaching to the hole restores the nesting: outer square, its island (the former
                ' hole), and that island's own island.
                If parent Is Nothing Then newGeoms.Add(loopShell.Key) Else parent.Islands.Add(loopShell.Key)
            Next

            For Each loopGeom As TORTERIOGisGeom In newGeoms
                Dim newItem As TORTERIOGisObject = GisDataSet.addGisData(loopGeom)
                ' Every item made from one record receives all of that record's columns, so the
                ' parts of a multi-part record share equal values.
                For Each loopName As String In loopFeature.Attributes.GetNames
                    Dim attValue As Object = loopFeature.Attributes(loopName)
                    ' An empty text value is taken as missing, so a text written as Nothing comes
                    ' back as Nothing.
                    If TypeOf attValue Is String AndAlso attValue = "" Then attValue = Nothing
                    newItem.addAttValue(TORTERIOGisAttribute.getNameFromKey(loopName), attValue)
                Next
                importShape += 1
            Next
        Next
    End Function

    Private Function getAttValue(GisItem As TORTERIOGisObject, AttName As String) As Object
        ' Returning Nothing for a missing name avoids the exception that Item throws for an
        ' unknown key.
        If GisItem.GeomAttributes Is Nothing OrElse Not GisItem.GeomAttributes.containsName(AttName) Then Return Nothing
        Return GisItem.GeomAttributes.Item(AttName).Value
    End Function

    Private Function isGeom3D(GeomObj As TORTERIOGisGeom) As Boolean
        If TypeOf GeomObj Is TORTERIOGisGeomPoint Then Return DirectCast(GeomObj, TORTERIOGisGeomPoint).is3D
        If TypeOf GeomObj Is TORTERIOGisGeomLine Then Return DirectCast(GeomObj, TORTERIOGisGeomLine).is3D
        Dim gisPolygon As TORTERIOGisGeomPolygon = GeomObj
        ' A polygon counts as 3D when its outline or any island at any depth is 3D, checked
        ' recursively.
        Return gisPolygon.Outline.is3D OrElse (Not gisPolygon.Islands Is Nothing AndAlso gisPolygon.Islands.Any(Function(loopIsland) isGeom3D(loopIsland)))
    End Function

    Private Function toGeometry(GeomObj As TORTERIOGisGeom) As Geometry
        If TypeOf GeomObj Is TORTERIOGisGeomPoint Then Return New Point(toCoordinate(GeomObj))
        ' A line is always written as a one-part MultiLineString. A closed line gets its first
        ' point repeated at the end, as in (0 0, 2 0, 2 2, 0 0).
        If TypeOf GeomObj Is TORTERIOGisGeomLine Then Return New MultiLineString({New LineString(toCoordinates(GeomObj, DirectCast(GeomObj, TORTERIOGisGeomLine).isClosed).ToArray)})
        Dim shpPolygons As New List(Of Polygon)
        addPolygons(GeomObj, shpPolygons)
        ' A nested polygon can yield several shapefile polygons, so the result is always a
        ' MultiPolygon.
        Return New MultiPolygon(shpPolygons.ToArray)
    End Function

    ''' <summary>
    ''' The outline becomes a shell, each island's outline a hole, and each island's own islands
    ''' further polygons. The writer orients the rings as the format wants.
    ''' </summary>
    Private Sub addPolygons(GisPolygon As TORTERIOGisGeomPolygon, ShpPolygons As List(Of Polygon))
        Dim islands As List(Of TORTERIOGisGeomPolygon) = If(GisPolygon.Islands, New List(Of TORTERIOGisGeomPolygon))
        ' Rings are always closed. Only the island outlines become holes here; deeper islands are
        ' handled by the loop below.
        ShpPolygons.Add(New Polygon(New LinearRing(toCoordinates(GisPolygon.Outline, True).ToArray), islands.Select(Function(loopIsland) New LinearRing(toCoordinates(loopIsland.Outline, True).ToArray)).ToArray))
        For Each loopIsland As TORTERIOGisGeomPolygon In islands
            ' For squares 0-10 with island 2-8 holding 4-6, the result is the polygon 0-10 with
            ' hole 2-8, plus the polygon 4-6. Its area is 100-36+4.
            If Not loopIsland.Islands Is Nothing Then loopIsland.Islands.ForEach(Sub(loopInner) addPolygons(loopInner, ShpPolygons))
        Next
    End Sub

    ''' <summary>
    ''' The line's points in order, a closed line ending on its first point. BulgeArr(i) belongs to
    ''' the segment from point i to the next one, and a nonzero bulge adds the points of its arc.
    ''' </summary>
    Private Function toCoordinates(GisLine As TORTERIOGisGeomLine, Closed As Boolean) As List(Of Coordinate)
        Dim pts As List(Of TORTERIOGisGeomPoint) = GisLine.PointArr
        ' The line needs at least one point, because pts(0) is read unconditionally.
        toCoordinates = New List(Of Coordinate) From {toCoordinate(pts(0))}
        ' A closed line runs one extra segment, and Mod wraps its end back to point 0. Three
        ' closed points give segments 0-1, 1-2 and 2-0, which yields four coordinates.
        For i As Integer = 0 To If(Closed, pts.Count, pts.Count - 1) - 1
            Dim startPt As TORTERIOGisGeomPoint = pts(i)
            Dim endPt As TORTERIOGisGeomPoint = pts((i + 1) Mod pts.Count)
            Dim bulge As Double = 0
            ' A missing bulge list, or one shorter than the segment count, means straight
            ' segments.
            If Not GisLine.BulgeArr Is Nothing AndAlso i < GisLine.BulgeArr.Count Then bulge = GisLine.BulgeArr(i)
            If Not bulge = 0 Then
                ' The arc's centre lies on the chord's left normal, and its included angle is
                ' 4*atan(bulge), counter-clockwise when positive.
                Dim offset As Double = (1 - bulge * bulge) / (4 * bulge)
                Dim centerX As Double = (startPt.X + endPt.X) / 2 - (endPt.Y - startPt.Y) * offset
                Dim centerY As Double = (startPt.Y + endPt.Y) / 2 + (endPt.X - startPt.X) * offset
                Dim radius As Double = Math.Sqrt((startPt.X - centerX) ^ 2 + (startPt.Y - centerY) ^ 2)
                Dim startAngle As Double = Math.Atan2(startPt.Y - centerY, startPt.X - centerX)
                Dim angle As Double = 4 * Math.Atan(bulge)
                ' Steps are at most 5 degrees wide. A half circle (bulge 1) takes 36 steps and
                ' adds 35 points; bulge -0.5 spans about 1.85 rad in 22 steps.
                Dim stepCount As Integer = Math.Ceiling(Math.Abs(angle) / ArcStep)
                ' Starting at 1 and stopping before stepCount leaves out both ends, which are
                ' added as exact points elsewhere. Z is interpolated linearly along the arc.
                For k As Integer = 1 To stepCount - 1
                    toCoordinates.Add(New CoordinateZ(centerX + radius * Math.Cos(startAngle + angle * k / stepCount),
                                                      centerY + radius * Math.Sin(startAngle + angle * k / stepCount),
                                                      startPt.Z + (endPt.Z - startPt.Z) * k / stepCount))
                Next
            End If
            ' The end point is added from its stored values, so the arc ends exactly on it and not
            ' on a computed approximation.
            toCoordinates.Add(toCoordinate(endPt))
        Next
    End Function

    Private Function toCoordinate(GisPoint As TORTERIOGisGeomPoint) As Coordinate
        Return New CoordinateZ(GisPoint.X, GisPoint.Y, GisPoint.Z)
    End Function

    Private Function toGisPoint(Coord As Coordinate) As TORTERIOGisGeomPoint
        ' Files without Z report NaN, which is stored as 0 so the points stay plain numbers.
        Return New TORTERIOGisGeomPoint(Coord.X, Coord.Y, If(Double.IsNaN(Coord.Z), 0, Coord.Z))
    End Function

    ''' <summary>
    ''' A line whose last point equals its first is closed, and the repeated point is dropped.
    ''' </summary>
    Private Function toGisLine(Coords As Coordinate()) As TORTERIOGisGeomLine
        ' Closure also requires equal Z. A closed ring of five coordinates becomes four points.
        Dim isClosed As Boolean = Coords.Length > 1 AndAlso Coords(0).Equals2D(Coords.Last) AndAlso Coords(0).Z.Equals(Coords.Last.Z)
        Dim pts As List(Of TORTERIOGisGeomPoint) = Coords.Take(If(isClosed, Coords.Length - 1, Coords.Length)).Select(Function(loopCoord) toGisPoint(loopCoord)).ToList
        ' The bulge list is empty, so arcs read back as ordinary vertices.
        Return New TORTERIOGisGeomLine(pts, New List(Of Double), isClosed)
    End Function
End Module
