Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox

Public Class ShpExportTests

    Private Function Trees() As Bricscad.ApplicationServices.Document
        Dim doc = NewDrawing()
        Dim tree = DefineBlock(doc, "TREE", New AttributeDefinition With {.Tag = "SPECIES"})
        Insert(doc, tree, Pt(10, 20), "A", "SPECIES", "Oak")
        Insert(doc, tree, Pt(30, 40), "A", "SPECIES", "Elm")
        Add(doc, New DBText With {.TextString = "T1", .Position = Pt(5, 5)}, "A")
        Add(doc, New DBPoint(Pt(7, 8)), "B")
        Return doc
    End Function

    <Fact> Sub PointExportWritesBlocksWithAttributes()
        Dim doc = Trees()
        Dim ok As Boolean
        Run(New ActiveShpExportPoint With {.GeomTypePoint = "INSERT", .GeomLayerPoint = "A"}, ok)

        Assert.True(ok)
        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP"))
        Assert.Equal(2, features.Length)
        Assert.Equal({"FEATID", "LAYNAME", "BLOCKNAME", "SPECIES"}, features(0).Attributes.GetNames)
        Assert.Equal({10.0, 20.0}, {features(0).Geometry.Coordinate.X, features(0).Geometry.Coordinate.Y})
        Assert.Equal({"A", "TREE", "Oak"}, {features(0).Attributes("LAYNAME"), features(0).Attributes("BLOCKNAME"), features(0).Attributes("SPECIES")})
        Assert.Equal("Elm", features(1).Attributes("SPECIES"))
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder(doc), "Site.prj")))
    End Sub

    <Fact> Sub PointExportOfAllTypesWithPrj()
        Dim doc = Trees()
        Dim ok As Boolean
        Dim m As New ActiveShpExportPoint With {.GeomTypePoint = "INSERT,TEXT,POINT", .GeomLayerPoint = "A;B", .DestEpsgCode = 31256}
        ' A name without .SHP is warned about, kept, and exported with ".shp" appended.
        AnswerDialog(Sub(f) ClickButton(f, "OK"))
        m.DestFileName = "points"
        Run(m, ok)

        Assert.True(ok)
        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "points.shp"))
        Assert.Equal(4, features.Length)
        Assert.Equal("A", features.Single(Function(f) f.Attributes("TEXT") = "T1").Attributes("LAYNAME"))
        Assert.Equal(GISGlobals.getPrjContent(31256), IO.File.ReadAllText(IO.Path.Combine(Folder(doc), "points.prj")))
    End Sub

    <Fact> Sub ExportRefusesUnsavedDrawingAndEmptySelection()
        Trees()
        Dim ok As Boolean = True
        Assert.Contains("No objects found matching layer And objecttype filter.", Run(New ActiveShpExportPoint With {.GeomTypePoint = "INSERT", .GeomLayerPoint = "EMPTY"}, ok))
        Assert.False(ok)

        Bricscad.ApplicationServices.Application.DocumentManager.Add("")
        Add(Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument, New DBPoint(Pt(1, 1)))
        ok = True
        Assert.Contains("Current drawing is not saved, ", Run(New ActiveShpExportPoint With {.GeomTypePoint = "POINT"}, ok))
        Assert.False(ok)
    End Sub

    <Fact> Sub LineExportTakesAttributesFromTouchingLabels()
        Dim doc = NewDrawing()
        Add(doc, New Line(Pt(0, 0), Pt(10, 0)), "L")
        Add(doc, Poly(False, 0, 5, 10, 5, 10, 15), "L")
        Add(doc, New DBText With {.TextString = "Main St", .Position = Pt(5, 0)}, "LBL")
        Insert(doc, DefineBlock(doc, "SIGN"), Pt(10, 15), "LBL", "NAME", "Stop")
        Dim ok As Boolean
        Run(New ActiveShpExportLine With {.GeomTypeLine = "ARC,CIRCLE,LINE,*POLYLINE*", .GeomLayerLine = "L", .GeomTypeAttObj = "TEXT,INSERT", .GeomLayerAttObj = "LBL"}, ok)

        Assert.True(ok)
        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP"))
        Assert.Equal(2, features.Length)
        Assert.Equal("Main St", features(0).Attributes("TEXT"))
        Assert.Equal({"SIGN", "Stop", ""}, {features(1).Attributes("BLOCKNAME"), features(1).Attributes("NAME"), features(1).Attributes("TEXT")})
        Assert.Equal(3, features(1).Geometry.NumPoints)
    End Sub

    <Fact> Sub LineExportRules_FarLabelArcPointsAndSameLayer()
        Dim doc = NewDrawing()
        Add(doc, New Arc With {.Center = Pt(0, 0), .Radius = 10, .StartAngle = 0, .EndAngle = Math.PI / 2}, "L")
        Add(doc, New DBText With {.TextString = "far", .Position = Pt(10.02, 0)}, "LBL")
        Dim ok As Boolean
        Run(New ActiveShpExportLine With {.GeomTypeLine = "ARC", .GeomLayerLine = "L", .GeomTypeAttObj = "TEXT", .GeomLayerAttObj = "LBL"}, ok)

        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP"))
        Dim line = features.Single.Geometry
        Assert.False(features.Single.Attributes.Exists("TEXT"))
        Assert.True(line.NumPoints > 2)
        Assert.All(line.Coordinates, Sub(c) Assert.Equal(10, Math.Sqrt(c.X ^ 2 + c.Y ^ 2), 6))
        Assert.Equal({10.0, 0.0, 0.0, 10.0}, {line.Coordinates.First.X, line.Coordinates.First.Y, Math.Round(line.Coordinates.Last.X, 9), line.Coordinates.Last.Y})

        ' '-' takes the labels from the lines' layers, each line only its own layer's label.
        doc = NewDrawing()
        Add(doc, New Line(Pt(0, 0), Pt(10, 0)), "L1")
        Add(doc, New Line(Pt(0, 5), Pt(10, 5)), "L2")
        Add(doc, New DBText With {.TextString = "one", .Position = Pt(5, 0)}, "L1")
        Add(doc, New DBText With {.TextString = "other layer", .Position = Pt(5, 5)}, "L1")
        Add(doc, New DBText With {.TextString = "two", .Position = Pt(8, 5)}, "L2")
        Run(New ActiveShpExportLine With {.GeomTypeLine = "LINE", .GeomLayerLine = "L*", .GeomTypeAttObj = "TEXT", .GeomLayerAttObj = "-"}, ok)
        Assert.Equal({"one", "two"}, ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP")).Select(Function(f) f.Attributes("TEXT")))
    End Sub

    Private Function Square(x As Double, y As Double, size As Double) As Polyline
        Return Poly(True, x, y, x + size, y, x + size, y + size, x, y + size)
    End Function

    ''' <summary>A 10 x 10 MPolygon at the origin with a 2 x 2 hole in its middle.</summary>
    Private Function AddMPolygonWithHole(doc As Bricscad.ApplicationServices.Document, layer As String) As MPolygon
        Dim mp As New MPolygon
        mp.AppendLoopFromBoundary(Square(0, 0, 10), True, 0.01)
        mp.AppendLoopFromBoundary(Square(4, 4, 2), True, 0.01)
        Return Add(doc, mp, layer)
    End Function

    <Fact> Sub PolygonExportTakesAttributesFromCentroids()
        Dim doc = NewDrawing()
        AddMPolygonWithHole(doc, "P")
        Dim hch As New Hatch
        hch.AppendLoop(HatchLoopTypes.Default, New Point2dCollection From {New Point2d(20, 0), New Point2d(30, 0), New Point2d(30, 10), New Point2d(20, 10)}, New DoubleCollection From {0, 0, 0, 0})
        Add(doc, hch, "P")
        Add(doc, Poly(False, 40, 0, 50, 0, 50, 10, 40, 10, 40, 0.00005), "P")
        Add(doc, New DBText With {.TextString = "A", .Position = Pt(2, 2)}, "C")
        Add(doc, New DBText With {.TextString = "B", .Position = Pt(25, 5)}, "C")
        Add(doc, New DBText With {.TextString = "C", .Position = Pt(45, 5)}, "C")
        Dim ok As Boolean
        Run(New ActiveShpExportPolygon With {.GeomTypePolygon = "HATCH,*POLYLINE*,MPOLYGON", .GeomLayerPolygon = "P", .GeomTypeCentroid = "TEXT", .GeomLayerCentroid = "C"}, ok)

        Assert.True(ok)
        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP"))
        Assert.Equal({"A", "B", "C"}, features.Select(Function(f) f.Attributes("TEXT")))
        Assert.Equal(1, DirectCast(features(0).Geometry.GetGeometryN(0), NetTopologySuite.Geometries.Polygon).NumInteriorRings)
        Assert.Equal(96, features(0).Geometry.Area, 6)
        Assert.Equal(100, features(2).Geometry.Area, 2)
    End Sub

    <Fact> Sub PolygonExportRules_HoleAndSameLayer()
        Dim doc = NewDrawing()
        AddMPolygonWithHole(doc, "P1")
        Add(doc, Square(20, 0, 10), "P2")
        Add(doc, New DBText With {.TextString = "in hole", .Position = Pt(5, 5)}, "P1")
        Add(doc, New DBText With {.TextString = "other layer", .Position = Pt(1, 1)}, "P2")
        Add(doc, New DBText With {.TextString = "own layer", .Position = Pt(25, 5)}, "P2")
        Dim ok As Boolean
        Run(New ActiveShpExportPolygon With {.GeomTypePolygon = "*POLYLINE*,MPOLYGON", .GeomLayerPolygon = "P*", .GeomTypeCentroid = "TEXT", .GeomLayerCentroid = "-"}, ok)

        Dim features = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP"))
        Assert.Equal({"", "own layer"}, features.Select(Function(f) f.Attributes("TEXT")))
    End Sub

    <Fact> Sub PolygonExportOfBlockOutline()
        Dim doc = NewDrawing()
        Dim house = DefineBlock(doc, "HOUSE", Square(0, 0, 2), New AttributeDefinition With {.Tag = "NAME"})
        Insert(doc, house, Pt(100, 100), "C", "NAME", "H1").ScaleFactors = New Scale3d(2, 2, 1)
        Dim ok As Boolean
        Run(New ActiveShpExportPolygon With {.GeomTypePolygon = "MPOLYGON", .GeomLayerPolygon = "P", .GeomTypeCentroid = "INSERT", .GeomLayerCentroid = "C", .GeomCentroidToPolygon = True}, ok)

        Dim feature = ReadShp(IO.Path.Combine(Folder(doc), "Site.SHP")).Single
        Assert.Equal("H1", feature.Attributes("NAME"))
        Assert.Equal(16, feature.Geometry.Area, 6)
        Assert.Equal(104, feature.Geometry.EnvelopeInternal.MaxX, 6)
    End Sub

End Class
