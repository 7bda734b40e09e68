''' <summary>
''' Checks the in-memory model on the shared sample point set. The first test adds items and
''' verifies geometry, attribute lookup and the derived attribute definitions. The second test
''' verifies the exceptions for a blank dataset name, a second type assignment, a duplicate
''' attribute and an unknown key.
''' </summary>
Public Class GisObjectsTests
    <Fact>
    Public Sub BuildsDataSetInMemory()
        Dim ds As TORTERIOGisDataSet = newDataSet(TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point)
        ' Depth is added as Nothing here. Its type in the definitions therefore comes from the
        ' Long on the third item.
        ds.GISItems(1).addAttValue("Depth", Nothing)
        Dim thirdAtts As New TORTERIOGisAttributes
        thirdAtts.add("Depth", 3L)
        thirdAtts.add("Height", "tall")
        ds.addGisData(New TORTERIOGisObject(New TORTERIOGisGeomPoint(6, 7), thirdAtts))

        Assert.Equal(3, ds.GISItems.Count)
        Assert.Equal(5.0, DirectCast(ds.GISItems(1).GeomObj, TORTERIOGisGeomPoint).Z)
        ' Lookup ignores case and surrounding spaces, so " height " finds Height.
        Assert.Equal(1.5, ds.GISItems(0).GeomAttributes.Item(" height ").Value)
        Assert.Equal("second item", ds.GISItems(1).GeomAttributes.Item("NAME").Value)
        Assert.False(ds.GISItems(1).GeomAttributes.containsName("Count"))
        Dim defs As Dictionary(Of String, Type) = ds.getAttDefs()
        ' Keys come out upper-cased in first-seen order, which means DEPTH ends up last even
        ' though the first item lacks it.
        Assert.Equal({"NAME", "COUNT", "HEIGHT", "OK", "DAY", "DEPTH"}, defs.Keys)
        Assert.Equal({GetType(String), GetType(Integer), GetType(Double), GetType(Boolean), GetType(Date), GetType(Long)}, defs.Values)
    End Sub

    <Fact>
    Public Sub RejectsInvalidNamesTypesAndAttributes()
        Assert.Equal("GIS-Dataset Name invalid", Assert.Throws(Of Exception)(Function() New TORTERIOGisDataSet("  ", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point)).Message)

        Dim ds As New TORTERIOGisDataSet("Open", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined)
        ds.GISGeomtype = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line
        Assert.Equal("GIS-Geom-Type can't be changed after it was initialized", Assert.Throws(Of Exception)(Sub() ds.GISGeomtype = TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point).Message)
        ' The failed assignment leaves the type that was set first.
        Assert.Equal(TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Line, ds.GISGeomtype)

        Dim atts As New TORTERIOGisAttributes
        atts.add("Height", 1)
        ' The duplicate check uses the same case and space rules as lookup.
        Assert.Equal("Attribute already exists", Assert.Throws(Of Exception)(Sub() atts.add(" HEIGHT ", 2)).Message)
        Assert.Equal("Attribute-Key does not exist", Assert.Throws(Of Exception)(Function() atts.Item("Width")).Message)
    End Sub
End Class
