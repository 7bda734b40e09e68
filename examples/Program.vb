''' <summary>
''' Builds a small dataset of trees, saves it to the .shp path given as argument, imports it into a
''' new dataset and prints each imported item.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim trees As New TORTERIOGisDataSet("Trees", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.Point)
        Dim species As String() = {"Oak", "Beech", "Pine"}
        For i As Integer = 0 To species.Length - 1
            Dim tree As TORTERIOGisObject = trees.addGisData(New TORTERIOGisGeomPoint(100 + i * 10, 200 + i * 5, 300 + i))
            tree.addAttValue("Species", species(i))
            tree.addAttValue("Height", 12.5 + i)
        Next
        trees.saveToFile(args(0), True)

        Dim imported As New TORTERIOGisDataSet("Imported", TORTERIOGisDataSet.TORTERIOGeomTypeEnum.notDefined)
        imported.importFromFile(args(0))
        For Each loopItem As TORTERIOGisObject In imported.GISItems
            Dim pt As TORTERIOGisGeomPoint = loopItem.GeomObj
            Console.WriteLine("{0} {1} {2}: {3}", pt.X, pt.Y, pt.Z, String.Join(", ", loopItem.GeomAttributes.Items.Select(Function(loopAtt) loopAtt.Name & "=" & loopAtt.Value)))
        Next
    End Sub
End Module
