Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

Public Class ShapeToolsTests
    <Fact>
    Public Sub SavesEachGeometryTypeAsShapefile()
        ' Each path gets its own fresh folder, so saving without overwrite never meets an existing
        ' file.
        Dim paths As String() = GeomTypes.Select(Function(loopType) newShpPath()).ToArray
        For i As Integer = 0 To 2
            Assert.True(newDataSet(GeomTypes(i)).saveToFile(paths(i), False))
        Next
        ' Only the point set carries a nonzero Z, so only it becomes PointZM.
        Assert.Equal(New ShapeType() {ShapeType.PointZM, ShapeType.PolyLine, ShapeType.Polygon}, paths.Select(Function(loopPath) Shapefile.GetShapeType(loopPath)).ToArray)
        Dim points As Feature() = Shapefile.ReadAllFeatures(paths(0))
        Assert.Equal(New CoordinateZ(3, 4, 5), points(1).Geometry.Coordinate)
        ' Values come back in column order, with the whole number read back as 7.
        Assert.Equal({"first", 7, 1.5, True, #2020-03-04#}, points(0).Attributes.GetValues)
        ' The second item has only Name, so its other four cells read back as Nothing.
        Assert.Equal({"second item", Nothing, Nothing, Nothing, Nothing}, points(1).Attributes.GetValues)
        Dim lines As Feature() = Shapefile.ReadAllFeatures(paths(1))
        Assert.Equal("MULTILINESTRING ((0 0, 1 0, 1 1))", lines(0).Geometry.AsText)
        Assert.Equal("MULTILINESTRING ((0 0, 2 0, 2 2, 0 0))", lines(1).Geometry.AsText)
        Dim polygon As Geometry = Shapefile.ReadAllFeatures(paths(2))(0).Geometry
        ' The island square 4-6 is written as its own polygon, giving 100 - 36 + 4.
        Assert.Equal(100 - 36 + 4, polygon.Area)
        Assert.Equal(1, DirectCast(polygon.GetGeometryN(0), Polygon).NumInteriorRings)
    End Sub

    <Fact>
    Public Sub WritesBulgeAsArcOnItsSide()
        Dim bulges As Double() = {1, -0.5}
        Dim ds As New TORTERIOGisDataSet("Arcs", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line)
        For Each bulge As Double In bulges
            ' The chord runs from (0,0) to (2,0), with Z rising from 0 to 4.
            Dim arc As TORTERIOGisGeomLine = newLine(False, 0, 0, 0, 2, 0, 4)
            arc.BulgeArr.Add(bulge)
            ds.addGisData(arc)
        Next
        Dim path As String = newShpPath()
        ds.saveToFile(path, False)
        Dim arcs As Feature() = Shapefile.ReadAllFeatures(path)
        For i As Integer = 0 To 1
            ' From (0,0) to (2,0) the centre lies at (1, (1 - bulge^2) / (2 * bulge)).
            Dim centerY As Double = (1 - bulges(i) ^ 2) / (2 * bulges(i))
            Dim coords As Coordinate() = arcs(i).Geometry.Coordinates
            ' Bulge 1 spans π in 36 steps, giving 37 coordinates. Bulge -0.5 spans about 1.85 rad
            ' in 22 steps, giving 23.
            Assert.InRange(coords.Length, 12, 60)
            ' Both end points lie on y 0, where the sign check would give 0, so they are skipped.
            For Each loopCoord As Coordinate In coords.Skip(1).Take(coords.Length - 2)
                Assert.Equal(Math.Sqrt(1 + centerY ^ 2), loopCoord.Distance(New Coordinate(1, centerY)), 9)
                ' A positive bulge runs below the chord and a negative one above it. Bulge 1
                ' passes through (1,-1).
                Assert.Equal(-Math.Sign(bulges(i)), Math.Sign(loopCoord.Y))
                Assert.InRange(loopCoord.Z, 0, 4)
            Next
        Next
    End Sub

    <Fact>
    Public Sub SaveRejectsBadInputWithItsReason()
        Dim path As String = newShpPath()
        Dim open As New TORTERIOGisDataSet("Open", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined)
        open.addGisData(New TORTERIOGisGeomPoint(1, 1))
        ' A dataset without a geometry type cannot be saved, even with items.
        Assert.Equal("Unknown SHP-DataType", Assert.Throws(Of Exception)(Function() open.saveToFile(path, False)).Message)
        Dim empty As New TORTERIOGisDataSet("Empty", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point)
        Assert.Equal("Dataset is not valid", Assert.Throws(Of Exception)(Function() empty.saveToFile(path, False)).Message)

        Dim points As TORTERIOGisDataSet = newDataSet(TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point)
        Assert.Equal("No Filename given", Assert.Throws(Of Exception)(Function() points.saveToFile(" ", False)).Message)
        ' Only the .shp extension is accepted.
        Assert.Equal("Filename with invalid Extension", Assert.Throws(Of Exception)(Function() points.saveToFile(path & ".txt", False)).Message)
        points.saveToFile(path, False)
        ' Without the overwrite flag an existing file is refused.
        Assert.Equal("File already exists", Assert.Throws(Of Exception)(Function() points.saveToFile(path, False)).Message)

        Dim lines As TORTERIOGisDataSet = newDataSet(TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line)
        lines.addGisData(New TORTERIOGisGeomPoint(1, 1))
        ' The point in a line dataset is skipped, so two of three items are written and saving
        ' reports it.
        Assert.Equal("GIS-Dataset writing failed, not all items exported", Assert.Throws(Of Exception)(Function() lines.saveToFile(newShpPath(), False)).Message)
        lines.GISItems.RemoveAt(2)
        ' The overwrite flag allows replacing the earlier point file at the same path.
        Assert.True(lines.saveToFile(path, True))
        Assert.Equal(ShapeType.PolyLine, Shapefile.GetShapeType(path))
    End Sub

    <Fact>
    Public Sub ImportsWhatWasSaved()
        Dim imported As New List(Of TORTERIOGisDataSet)
        For Each geomType As TORTERIOGisDataSet.TORTERIOGeomTypeEnum In GeomTypes
            Dim path As String = newShpPath()
            newDataSet(geomType).saveToFile(path, False)
            Dim ds As New TORTERIOGisDataSet("Imported", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined)
            Assert.True(ds.importFromFile(path))
            Assert.Equal(geomType, ds.GISGeomtype)
            Assert.Equal(2, ds.GISItems.Count)
            ' The first item's attributes come back in their original order and types.
            Assert.Equal({"first", 7, 1.5, True, #2020-03-04#}, ds.GISItems(0).GeomAttributes.Items.Select(Function(loopAtt) loopAtt.Value))
            ' Every record carries every column, so the second item has Ok with a Nothing value.
            Assert.Null(ds.GISItems(1).GeomAttributes.Item("Ok").Value)
            imported.Add(ds)
        Next
        Dim point As TORTERIOGisGeomPoint = imported(0).GISItems(1).GeomObj
        Assert.Equal({3.0, 4.0, 5.0}, {point.X, point.Y, point.Z})
        Dim openLine As TORTERIOGisGeomLine = imported(1).GISItems(0).GeomObj
        Dim closedLine As TORTERIOGisGeomLine = imported(1).GISItems(1).GeomObj
        Assert.False(openLine.isClosed)
        Assert.True(closedLine.isClosed)
        ' The repeated closing point is dropped on import, so the square keeps three distinct
        ' points.
        Assert.Equal({0.0, 2.0, 2.0}, closedLine.PointArr.Select(Function(loopPt) loopPt.X))
        Dim outer As TORTERIOGisGeomPolygon = imported(2).GISItems(0).GeomObj
        Assert.Equal(4, outer.Outline.PointArr.Count)
        ' The hole 2-8 returns as the island, and the separately written square 4-6 is nested back
        ' inside it.
        Assert.Equal(2.0, Assert.Single(outer.Islands).Outline.PointArr.Min(Function(loopPt) loopPt.X))
        Assert.Equal(4.0, Assert.Single(outer.Islands(0).Islands).Outline.PointArr.Min(Function(loopPt) loopPt.X))
    End Sub

    <Fact>
    Public Sub ImportRefusesOtherTypeAndMissingFile()
        Dim path As String = newShpPath()
        newDataSet(TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point).saveToFile(path, False)
        Dim lines As New TORTERIOGisDataSet("Lines", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line)
        Assert.Equal("SHP-DataType does not match the GIS-Dataset", Assert.Throws(Of Exception)(Function() lines.importFromFile(path)).Message)
        ' The type check comes before reading, so nothing is added.
        Assert.Empty(lines.GISItems)
        ' A fresh folder holds no file, so the import throws.
        Assert.Throws(Of Exception)(Function() lines.importFromFile(newShpPath()))
    End Sub

    <Fact>
    Public Sub ImportsEachPartOfARecordAsItem()
        Dim path As String = newShpPath()
        Dim parts As New MultiLineString({New LineString({New Coordinate(0, 0), New Coordinate(1, 1)}), New LineString({New Coordinate(5, 5), New Coordinate(6, 5)})})
        Shapefile.WriteAllFeatures({New Feature(parts, New AttributesTable From {{"Kind", "road"}})}, path)
        Dim ds As New TORTERIOGisDataSet("Parts", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line)
        Assert.True(ds.importFromFile(path))
        Assert.Equal(2, ds.GISItems.Count)
        Assert.Equal(6.0, DirectCast(ds.GISItems(1).GeomObj, TORTERIOGisGeomLine).PointArr(1).X)
        ' The record's single attribute is copied to both parts. Lookup uses the upper-cased
        ' column name.
        Assert.All(ds.GISItems, Sub(loopItem) Assert.Equal("road", loopItem.GeomAttributes.Item("KIND").Value))
        Assert.NotSame(ds.GISItems(0).GeomAttributes, ds.GISItems(1).GeomAttributes)
    End Sub
End Class
