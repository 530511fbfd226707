Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class ShpImportTests

    ''' <summary>A drawing Site.dwg with Site.SHP beside it holding the features.</summary>
    Private Function DrawingWithShp(ParamArray features As Tuple(Of NetTopologySuite.Geometries.Geometry, Object())()) As Bricscad.ApplicationServices.Document
        Dim doc = NewDrawing()
        WriteShp(IO.Path.Combine(Folder(doc), "Site.SHP"), features)
        Return doc
    End Function

    Private Function Points() As Bricscad.ApplicationServices.Document
        Return DrawingWithShp(Feature("POINT (10 20)", "ID", 1, "NAME", "Oak", "LAYNAME", "TREES", "BLOCKNAME", "TREE", "H", 2.5, "ROT", 90.0),
                              Feature("POINT (30 40)", "ID", 2, "NAME", "Elm", "LAYNAME", "TREES2", "BLOCKNAME", "TREE", "H", 1.5, "ROT", 0.0))
    End Function

    <Fact> Sub PointImportDrawsTextsFromFields()
        Dim doc = Points()
        Dim ok As Boolean
        Run(New ActiveShpImportPoint With {.GeomType = "TEXT", .GeomTextContent = "<<ID>>-<<NAME>>", .GeomSizeStr = "<<h>>", .GeomRotateStr = "<<ROT>>"}, ok)

        Assert.True(ok)
        Dim texts = Entities(Of DBText)(doc)
        Assert.Equal({"1-Oak", "2-Elm"}, texts.Select(Function(t) t.TextString))
        Assert.Equal({2.5, 1.5}, texts.Select(Function(t) t.Height))
        Assert.Equal({Math.PI / 2, 0}, texts.Select(Function(t) t.Rotation))
        Assert.Equal({"TREES", "TREES2"}, texts.Select(Function(t) t.Layer))
        Assert.Equal(Pt(30, 40), texts(1).Position)
    End Sub

    <Fact> Sub PointImportDrawsBlocksAndPoints()
        Dim doc = Points()
        DefineBlock(doc, "TREE", New AttributeDefinition With {.Tag = "NAME", .TextString = "?"}, New AttributeDefinition With {.Tag = "HEIGHT", .TextString = "default"})
        Dim ok As Boolean
        Run(New ActiveShpImportPoint With {.GeomType = "INSERT", .GeomSizeStr = "<<H>>"}, ok)
        Run(New ActiveShpImportPoint With {.GeomType = "POINT", .GeomLayer = "PTS"}, ok)

        Assert.True(ok)
        Dim blocks = Entities(Of BlockReference)(doc)
        Assert.Equal({"TREE", "TREE"}, blocks.Select(Function(b) b.Name))
        Assert.Equal(Pt(10, 20), blocks(0).Position)
        Assert.Equal({2.5, 1.5}, blocks.Select(Function(b) b.ScaleFactors.X))
        Dim atts = blocks(1).AttributeCollection.Cast(Of ObjectId).Select(Function(id) DirectCast(Obj(id), AttributeReference)).ToList
        Assert.Equal({"NAME=Elm", "HEIGHT=default"}, atts.Select(Function(a) a.Tag & "=" & a.TextString))
        Assert.Equal({"PTS", "PTS"}, Entities(Of DBPoint)(doc).Select(Function(p) p.Layer))
    End Sub

    <Fact> Sub PointImportRules_MissingBlockWrongTypeMissingFile()
        Points()
        Dim ok As Boolean
        Dim output = Run(New ActiveShpImportPoint With {.GeomType = "INSERT", .GeomBlockName = "NOBLOCK"}, ok)
        Assert.Contains("Block definition not found: 'NOBLOCK'", output)
        Assert.Empty(Entities(Of BlockReference)(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument))

        DrawingWithShp(Feature("LINESTRING (0 0, 1 1)", "ID", 1))
        Assert.Contains("Type of Shape-file is not 'Point' (", Run(New ActiveShpImportPoint With {.GeomType = "POINT"}, ok))
        Assert.False(ok)

        Assert.Contains("No valid filename defined (", Run(New ActiveShpImportPoint With {.GeomType = "POINT", .SourceFileName = "missing.shp"}, ok))
        Assert.False(ok)
    End Sub

    <Fact> Sub LineImportDrawsPolylines()
        Dim doc = DrawingWithShp(Feature("LINESTRING (0 0, 10 0, 10 10)", "LAYNAME", "ROADS"), Feature("LINESTRING (5 5, 6 6)", "LAYNAME", "PATHS"))
        Dim ok As Boolean
        Run(New ActiveShpImportLine(), ok)

        Assert.True(ok)
        Dim lines = Entities(Of Polyline)(doc)
        Assert.Equal({"ROADS", "PATHS"}, lines.Select(Function(l) l.Layer))
        Assert.Equal({3, 2}, lines.Select(Function(l) l.NumberOfVertices))
        Assert.Equal(Pt(10, 10), lines(0).EndPoint)
        Assert.False(lines(0).Closed)
    End Sub

    <Fact> Sub LineImportRules_ZPolygonsAndPoints()
        Dim doc = DrawingWithShp(Feature("LINESTRING Z (0 0 5, 10 0 7)", "LAYNAME", "3D"))
        Dim ok As Boolean
        Run(New ActiveShpImportLine(), ok)
        Dim poly3d = Entities(Of Polyline3d)(doc).Single
        Assert.Equal({New Point3d(0, 0, 5), New Point3d(10, 0, 7)}, {poly3d.StartPoint, poly3d.EndPoint})

        doc = DrawingWithShp(Feature("POLYGON ((0 0, 10 0, 10 10, 0 0), (2 1, 8 1, 8 6, 2 1))", "LAYNAME", "AREAS"))
        Run(New ActiveShpImportLine(), ok)
        Dim rings = Entities(Of Polyline)(doc)
        Assert.Equal(2, rings.Count)
        Assert.All(rings, Sub(r) Assert.True(r.Closed AndAlso r.NumberOfVertices = 3))

        DrawingWithShp(Feature("POINT (1 1)", "LAYNAME", "X"))
        Assert.Contains("Type of Shape-file is not 'Line' or 'Polygon' (", Run(New ActiveShpImportLine(), ok))
        Assert.False(ok)
    End Sub

    Private Function Parcels() As Bricscad.ApplicationServices.Document
        Return DrawingWithShp(Feature("POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0), (4 4, 6 4, 6 6, 4 6, 4 4))", "NAME", "P1", "LAYNAME", "PARCELS"),
                              Feature("POLYGON ((20 0, 30 0, 30 10, 20 10, 20 0))", "NAME", "P2", "LAYNAME", "PARCELS"))
    End Function

    <Fact> Sub PolygonImportDrawsMPolygonsWithCentroidTexts()
        Dim doc = Parcels()
        Dim ok As Boolean
        Run(New ActiveShpImportPolygon With {.GeomType = "MPOLYGON", .CentroidType = "TEXT", .CentroidTextContent = "<<NAME>>"}, ok)

        Assert.True(ok)
        Dim mps = Entities(Of MPolygon)(doc)
        Assert.Equal({2, 1}, mps.Select(Function(m) m.NumMPolygonLoops))
        Assert.Equal({"PARCELS", "PARCELS"}, mps.Select(Function(m) m.Layer))
        Dim texts = Entities(Of DBText)(doc)
        Assert.Equal({"P1", "P2"}, texts.Select(Function(t) t.TextString))
        For i As Integer = 0 To 1
            Assert.Equal(1, mps(i).IsPointInsideMPolygon(texts(i).AlignmentPoint, 0.01).Count)
            Assert.Equal(TextHorizontalMode.TextCenter, texts(i).HorizontalMode)
        Next
    End Sub

    <Fact> Sub PolygonImportRules_FillAndCentroidTypes()
        Dim doc = Parcels()
        DefineBlock(doc, "MARK")
        Dim ok As Boolean
        Run(New ActiveShpImportPolygon With {.GeomType = "HATCH", .CentroidType = "INSERT", .GeomBlockName = "MARK", .CentroidSizeStr = "2"}, ok)
        Assert.Equal({2, 1}, Entities(Of Hatch)(doc).Select(Function(h) h.NumberOfLoops))
        Assert.Equal({2.0, 2.0}, Entities(Of BlockReference)(doc).Select(Function(b) b.ScaleFactors.Y))

        doc = Parcels()
        Run(New ActiveShpImportPolygon With {.GeomType = "POLYLINE", .CentroidType = "POINT"}, ok)
        Dim lines = Entities(Of Polyline)(doc)
        Assert.Equal({4, 4, 4}, lines.Select(Function(p) p.NumberOfVertices))
        Assert.Equal({Pt(0, 0), Pt(4, 4), Pt(20, 0)}, lines.Select(Function(p) p.StartPoint))
        Assert.Equal(2, Entities(Of DBPoint)(doc).Count)

        doc = Parcels()
        Run(New ActiveShpImportPolygon With {.GeomType = "MPOLYGON", .CentroidType = "NONE"}, ok)
        Assert.Equal(2, Entities(Of Entity)(doc).Count)

        DrawingWithShp(Feature("LINESTRING (0 0, 1 1)", "NAME", "L"))
        Assert.Contains("Type of Shape-file is not 'Polygon' (", Run(New ActiveShpImportPolygon(), ok))
        Assert.False(ok)
    End Sub

End Class
