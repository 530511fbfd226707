' Replacement for the maker's GIS libraries (TORTERIO.TORTERIOGisDataset, TORTERIOGisDisplay, TORTERIOGisConn,
' TORTERIOGisGeom, TORTERIOGisGlobals): a dataset of drawing objects or shapefile records, its
' display settings and drawing. Shapefiles are read and written by NetTopologySuite.IO.Esri.Shapefile.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Bricscad.ApplicationServices
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports Point3d = Teigha.Geometry.Point3d
Imports Point2d = Teigha.Geometry.Point2d
Imports Polygon = NetTopologySuite.Geometries.Polygon

Namespace TORTERIO

    Public Class TORTERIOGisGlobals
        ''' <summary>Distance under which two points count as one.</summary>
        Public Shared Tolerance As Double = 0.01
    End Class

    Public Class TORTERIOGisConn
        ''' <summary>A new set of display properties with one item of plain defaults.</summary>
        Public Shared Function getGenericDispProps() As TORTERIOGisDisplay.GisDisplayProperties
            Dim res As New TORTERIOGisDisplay.GisDisplayProperties
            res.DisplayPropertyItems.Add(New TORTERIOGisDisplay.GisDisplayPropertyItem)
            Return res
        End Function
    End Class

    Public Class TORTERIOGisDataset

        Public Enum GisType
            Point
            Line
            Polygon
        End Enum

        Public Enum GisSubType
            None
            LN
        End Enum

        Public Class GisDataField
            Public Property FieldName As String
        End Class

        Private Shared ReadOnly pFactory As New GeometryFactory
        Private ReadOnly pName As String
        Private ReadOnly pFields As New List(Of String)
        Private ReadOnly pRecords As New List(Of IFeature)

        Public ReadOnly Property GisGeomType As GisType

        ''' <summary>A new empty dataset; the sub type (e.g. LN for lines) changes nothing in this replacement.</summary>
        Public Sub New(ByVal Name As String, ByVal GeomType As GisType, ByVal SubType As GisSubType)
            pName = Name
            GisGeomType = GeomType
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return pRecords.Count
            End Get
        End Property

        Public Function getFields() As List(Of GisDataField)
            Return pFields.ConvertAll(Function(f) New GisDataField With {.FieldName = f})
        End Function

#Region "Export"
        ''' <summary>Adds a block reference, text or point of the drawing as a point record with its own attributes.</summary>
        Public Function addRecord(ByVal Trans As Transaction, ByVal Id As ObjectId, ByVal AddFeatId As Boolean, ByVal AddLayerName As Boolean, ByVal AddAttributes As Boolean, ByVal ExportBlockTexts As Boolean) As Boolean
            Dim ent As Entity = Trans.GetObject(Id, OpenMode.ForRead)
            Return addRecord(Trans, ent, ent, AddFeatId, AddLayerName, AddAttributes, ExportBlockTexts)
        End Function

        ''' <summary>
        ''' Adds the geometry of an entity as a record: FEATID and LAYNAME from it, the other attributes
        ''' from the attribute entity (Nothing for none).
        ''' </summary>
        Public Function addRecord(ByVal Trans As Transaction, ByVal Geometry As Entity, ByVal AttributeEntity As Entity, ByVal AddFeatId As Boolean, ByVal AddLayerName As Boolean, ByVal AddAttributes As Boolean, ByVal ExportBlockTexts As Boolean) As Boolean
            Dim geom As Geometry = toGeometry(Geometry)
            If geom Is Nothing Then Return False
            Dim atts As New List(Of KeyValuePair(Of String, String))
            If AddFeatId Then atts.Add(New KeyValuePair(Of String, String)("FEATID", Hex(Geometry.Handle)))
            If AddLayerName Then atts.Add(New KeyValuePair(Of String, String)("LAYNAME", Geometry.Layer))
            If AddAttributes Then
                If TypeOf AttributeEntity Is BlockReference Then
                    Dim blRef As BlockReference = AttributeEntity
                    atts.Add(New KeyValuePair(Of String, String)("BLOCKNAME", blRef.Name))
                    For Each attId As ObjectId In blRef.AttributeCollection
                        Dim att As AttributeReference = Trans.GetObject(attId, OpenMode.ForRead)
                        atts.Add(New KeyValuePair(Of String, String)(att.Tag.ToUpper, att.TextString))
                    Next
                    If ExportBlockTexts Then
                        Dim cnt As Integer = 0
                        For Each entId As ObjectId In DirectCast(Trans.GetObject(blRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                            Dim txt As DBText = TryCast(Trans.GetObject(entId, OpenMode.ForRead), DBText)
                            If txt IsNot Nothing AndAlso Not TypeOf txt Is AttributeDefinition Then
                                cnt += 1
                                atts.Add(New KeyValuePair(Of String, String)("TEXT" & cnt, txt.TextString))
                            End If
                        Next
                    End If
                ElseIf TypeOf AttributeEntity Is DBText Then
                    atts.Add(New KeyValuePair(Of String, String)("TEXT", DirectCast(AttributeEntity, DBText).TextString))
                End If
            End If
            Dim table As New AttributesTable
            For Each kvp As KeyValuePair(Of String, String) In atts
                If Not pFields.Contains(kvp.Key) Then pFields.Add(kvp.Key)
                If Not table.Exists(kvp.Key) Then table.Add(kvp.Key, kvp.Value)
            Next
            pRecords.Add(New Feature(geom, table))
            Return True
        End Function

        ''' <summary>The geometry of an entity for this dataset's type; Nothing when it has none.</summary>
        Private Function toGeometry(ByVal Ent As Entity) As Geometry
            Select Case GisGeomType
                Case GisType.Point
                    Dim pt As Point3d
                    If TypeOf Ent Is BlockReference Then
                        pt = DirectCast(Ent, BlockReference).Position
                    ElseIf TypeOf Ent Is DBText Then
                        pt = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint2(Ent)
                    ElseIf TypeOf Ent Is DBPoint Then
                        pt = DirectCast(Ent, DBPoint).Position
                    Else
                        Return Nothing
                    End If
                    Return pFactory.CreatePoint(New Coordinate(pt.X, pt.Y))
                Case GisType.Line
                    If Not TypeOf Ent Is Curve Then Return Nothing
                    Return pFactory.CreateLineString(curveCoordinates(Ent))
                Case Else
                    Dim rings As New List(Of LinearRing)
                    If TypeOf Ent Is MPolygon Then
                        Dim mp As MPolygon = Ent
                        For i As Integer = 0 To mp.NumMPolygonLoops - 1
                            Dim coords As New List(Of Coordinate)
                            For Each v As BulgeVertex In mp.GetMPolygonLoopAt(i)
                                coords.Add(New Coordinate(v.Vertex.X, v.Vertex.Y))
                            Next
                            rings.Add(toRing(coords))
                        Next
                    ElseIf TypeOf Ent Is Curve Then
                        rings.Add(toRing(New List(Of Coordinate)(curveCoordinates(Ent))))
                    Else
                        Return Nothing
                    End If
                    ' A ring inside an odd number of other rings is a hole of the ring just around it.
                    Dim depth As Integer() = rings.Select(Function(r As LinearRing) rings.Where(Function(o) o IsNot r AndAlso pFactory.CreatePolygon(o).Contains(r)).Count).ToArray
                    Dim polys As New List(Of Polygon)
                    For s As Integer = 0 To rings.Count - 1
                        If depth(s) Mod 2 = 1 Then Continue For
                        Dim area As Polygon = pFactory.CreatePolygon(rings(s)), holeDepth As Integer = depth(s) + 1
                        polys.Add(pFactory.CreatePolygon(rings(s), rings.Where(Function(r, i) depth(i) = holeDepth AndAlso area.Contains(r)).ToArray))
                    Next
                    If polys.Count = 1 Then Return polys(0)
                    Return pFactory.CreateMultiPolygon(polys.ToArray)
            End Select
        End Function

        ''' <summary>The points of a curve, its first point again at the end when it is closed.</summary>
        Private Shared Function curveCoordinates(ByVal Crv As Curve) As Coordinate()
            Dim pts As New Teigha.Geometry.Point3dCollection
            Crv.GetStretchPoints(pts)
            Dim coords As List(Of Coordinate) = pts.Select(Function(p) New Coordinate(p.X, p.Y)).ToList
            If Crv.Closed Then coords.Add(coords(0))
            Return coords.ToArray
        End Function

        Private Shared Function toRing(ByVal Coords As List(Of Coordinate)) As LinearRing
            If Not Coords(0).Equals2D(Coords(Coords.Count - 1)) Then Coords.Add(Coords(0).Copy)
            Return pFactory.CreateLinearRing(Coords.ToArray)
        End Function

        ''' <summary>
        ''' Writes the records to a shapefile (.shp, .shx, .dbf) and, when PrjContent is not empty, a .prj.
        ''' An existing file is replaced without asking only when Overwrite is set.
        ''' </summary>
        Public Function saveDatasetToSHP(ByVal FileName As String, ByVal Overwrite As Boolean, ByVal CreateFolder As Boolean, ByVal ReportResult As Boolean, ByVal ReportErrors As Boolean, ByVal PrjContent As String) As Boolean
            If IO.File.Exists(FileName) AndAlso Not Overwrite Then
                If MsgBox("File '" & FileName & "' exists. Overwrite?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
                    TORTERIOMessaging.MessageAdd2("File not overwritten: " & FileName)
                    Return False
                End If
            End If
            Try
                If CreateFolder Then IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(FileName)))
                ' Every record gets every field, so the .dbf has one column per field.
                For Each rec As IFeature In pRecords
                    For Each f As String In pFields
                        If Not rec.Attributes.Exists(f) Then rec.Attributes.Add(f, "")
                    Next
                Next
                ' The .shp keeps its name as given, the files beside it take lower-case extensions.
                Using shp As IO.Stream = IO.File.Create(FileName), shx As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(FileName, ".shx")),
                      dbf As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(FileName, ".dbf")),
                      prj As IO.Stream = If(String.IsNullOrEmpty(PrjContent), Nothing, IO.File.Create(IO.Path.ChangeExtension(FileName, ".prj")))
                    Shapefile.WriteAllFeatures(pRecords, shp, shx, dbf, prj, If(String.IsNullOrEmpty(PrjContent), Nothing, PrjContent), Nothing)
                End Using
                If ReportResult Then TORTERIOMessaging.MessageAdd2(pRecords.Count & " records written to " & FileName)
                Return True
            Catch ex As Exception
                If ReportErrors Then TORTERIOMessaging.MessageAdd2("Error writing " & FileName, ex)
                Return False
            End Try
        End Function
#End Region

#Region "Import"
        ''' <summary>The records and fields of a shapefile; Nothing, with a message, when it can't be read.</summary>
        Public Shared Function getDatasetFromSHP(ByVal FileName As String, ByVal ReportResult As Boolean) As TORTERIOGisDataset
            Try
                Dim dbfName As String = IO.Path.ChangeExtension(FileName, ".dbf")
                If Not IO.File.Exists(dbfName) Then dbfName = IO.Path.ChangeExtension(FileName, ".DBF")
                Dim res As TORTERIOGisDataset
                Using shp As IO.Stream = IO.File.OpenRead(FileName), dbf As IO.Stream = IO.File.OpenRead(dbfName)
                    Using reader As Shapefiles.Readers.ShapefileReader = Shapefile.OpenRead(shp, dbf)
                        Dim geomType As GisType
                        Select Case reader.ShapeType
                            Case ShapeType.Point, ShapeType.PointM, ShapeType.PointZM, ShapeType.MultiPoint, ShapeType.MultiPointM, ShapeType.MultiPointZM
                                geomType = GisType.Point
                            Case ShapeType.PolyLine, ShapeType.PolyLineM, ShapeType.PolyLineZM
                                geomType = GisType.Line
                            Case Else
                                geomType = GisType.Polygon
                        End Select
                        res = New TORTERIOGisDataset(IO.Path.GetFileNameWithoutExtension(FileName), geomType, GisSubType.None)
                        For Each f As Dbf.Fields.DbfField In reader.Fields
                            res.pFields.Add(f.Name)
                        Next
                        While reader.Read()
                            Dim table As New AttributesTable
                            For Each f As Dbf.Fields.DbfField In reader.Fields
                                table.Add(f.Name, f.Value)
                            Next
                            res.pRecords.Add(New Feature(reader.Geometry, table))
                        End While
                    End Using
                End Using
                If ReportResult Then TORTERIOMessaging.MessageAdd2(res.Count & " records read from " & FileName)
                Return res
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Shapefile can't be read: " & FileName, ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Draws every record with the first display item, its &lt;&lt;FIELD&gt;&gt; placeholders filled
        ''' from the record: points as blocks, texts or points; lines as polylines (3D with Z); polygons as
        ''' MPolygons, hatches, outline and island polylines with a marker inside, or as closed polylines
        ''' of their rings when no fill is chosen.
        ''' </summary>
        Public Function drawObjects(ByVal Doc As Document, ByVal DispProps As TORTERIOGisDisplay.GisDisplayProperties, ByVal ReportResult As Boolean) As Boolean
            Dim item As TORTERIOGisDisplay.GisDisplayPropertyItem = DispProps.DisplayPropertyItems(0)
            Dim drawn As Integer = 0
            Using docLock As DocumentLock = Doc.LockDocument, trans As Transaction = Doc.Database.TransactionManager.StartTransaction
                Dim bt As BlockTable = trans.GetObject(Doc.Database.BlockTableId, OpenMode.ForRead)
                Dim ms As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim add As Action(Of Entity, String) = Sub(ent, layer)
                                                           ent.Layer = If(layer = "", "0", layer)
                                                           ms.AppendEntity(ent)
                                                           trans.AddNewlyCreatedDBObject(ent, True)
                                                           drawn += 1
                                                       End Sub
                For Each rec As IFeature In pRecords
                    Dim fill As Func(Of String, String) = Function(s) Regex.Replace(If(s, ""), "<<(.*?)>>", Function(m) fieldValue(rec, m.Groups(1).Value))
                    Dim layer As String = fill(item.LayerName)
                    Dim rotation As Double = Val(fill(item.EntRotationDegree)) * Math.PI / 180
                    Dim marker As Coordinate = Nothing
                    Select Case GisGeomType
                        Case GisType.Point
                            marker = rec.Geometry.Coordinate
                        Case GisType.Line
                            For i As Integer = 0 To rec.Geometry.NumGeometries - 1
                                Dim coords As Coordinate() = rec.Geometry.GetGeometryN(i).Coordinates
                                If coords.Any(Function(c) Not Double.IsNaN(c.Z)) Then
                                    Dim pts As New Teigha.Geometry.Point3dCollection
                                    For Each c As Coordinate In coords
                                        pts.Add(New Point3d(c.X, c.Y, If(Double.IsNaN(c.Z), 0, c.Z)))
                                    Next
                                    add(New Polyline3d(Poly3dType.SimplePoly, pts, False), layer)
                                Else
                                    add(toPolyline(coords, False), layer)
                                End If
                            Next
                        Case GisType.Polygon
                            Dim fillLayer As String = fill(item.FillLayerName)
                            Dim anyFill As Boolean = item.FillMPolygonUse OrElse item.FillHatchUse OrElse item.FillOutlineUse OrElse item.FillIslandlineUse
                            For i As Integer = 0 To rec.Geometry.NumGeometries - 1
                                Dim poly As Polygon = rec.Geometry.GetGeometryN(i)
                                Dim rings As New List(Of LineString) From {poly.ExteriorRing}
                                rings.AddRange(poly.InteriorRings)
                                If item.FillMPolygonUse Then
                                    Dim mp As New MPolygon
                                    rings.ForEach(Sub(r) mp.AppendLoopFromBoundary(toPolyline(r.Coordinates, True), True, TORTERIOGisGlobals.Tolerance))
                                    add(mp, fillLayer)
                                End If
                                If item.FillHatchUse Then
                                    Dim hch As New Hatch
                                    For Each r As LineString In rings
                                        Dim pts As New Teigha.Geometry.Point2dCollection, bulges As New DoubleCollection
                                        For Each c As Coordinate In r.Coordinates.Take(r.NumPoints - 1)
                                            pts.Add(New Point2d(c.X, c.Y))
                                            bulges.Add(0)
                                        Next
                                        hch.AppendLoop(HatchLoopTypes.Default, pts, bulges)
                                    Next
                                    add(hch, fillLayer)
                                End If
                                If item.FillOutlineUse Then add(toPolyline(poly.ExteriorRing.Coordinates, True), fillLayer)
                                If item.FillIslandlineUse Then
                                    For Each r As LineString In poly.InteriorRings
                                        add(toPolyline(r.Coordinates, True), fillLayer)
                                    Next
                                End If
                                If Not anyFill Then rings.ForEach(Sub(r) add(toPolyline(r.Coordinates, True), layer))
                            Next
                            marker = rec.Geometry.InteriorPoint.Coordinate
                    End Select
                    If marker Is Nothing Then Continue For
                    Dim pt As New Point3d(marker.X, marker.Y, 0)
                    If item.BlockUse Then
                        Dim blockName As String = fill(item.BlockName)
                        If Not bt.Has(blockName) Then
                            TORTERIOMessaging.MessageAdd2("Block definition not found: '" & blockName & "'.")
                            Continue For
                        End If
                        Dim blRef As New BlockReference(pt, bt(blockName)) With {.Rotation = rotation}
                        blRef.ScaleFactors = New Teigha.Geometry.Scale3d(Val(fill(item.BlockScaleX)), Val(fill(item.BlockScaleY)), Val(fill(item.BlockScaleZ)))
                        add(blRef, layer)
                        For Each entId As ObjectId In DirectCast(trans.GetObject(bt(blockName), OpenMode.ForRead), BlockTableRecord)
                            Dim def As AttributeDefinition = TryCast(trans.GetObject(entId, OpenMode.ForRead), AttributeDefinition)
                            If def Is Nothing Then Continue For
                            Dim att As New AttributeReference
                            att.SetAttributeFromBlock(def, blRef.BlockTransform)
                            If findField(def.Tag) IsNot Nothing Then att.TextString = fieldValue(rec, def.Tag)
                            blRef.AttributeCollection.AppendAttribute(att)
                            trans.AddNewlyCreatedDBObject(att, True)
                        Next
                    End If
                    If item.TextUse Then
                        Dim txt As New DBText With {.TextString = fill(item.TextValue), .Height = Val(fill(item.TextSize)), .Rotation = rotation, .Position = pt}
                        If item.TextAlignment = "MC" Then
                            txt.HorizontalMode = TextHorizontalMode.TextCenter
                            txt.VerticalMode = TextVerticalMode.TextVerticalMid
                            txt.AlignmentPoint = pt
                        End If
                        add(txt, layer)
                    End If
                    If item.PointUse Then add(New DBPoint(pt), layer)
                Next
                trans.Commit()
            End Using
            If ReportResult Then TORTERIOMessaging.MessageAdd2(drawn & " objects drawn from " & pName)
            Return True
        End Function

        ''' <summary>The dataset's name of a field, found without regard to case; Nothing when it has none.</summary>
        Private Function findField(ByVal Name As String) As String
            Return pFields.Find(Function(f) String.Equals(f, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A record's value of a field as text; "" for a field the dataset lacks.</summary>
        Private Function fieldValue(ByVal Rec As IFeature, ByVal Name As String) As String
            Dim field As String = findField(Name)
            If field Is Nothing Then Return ""
            Return Convert.ToString(Rec.Attributes(field), CultureInfo.InvariantCulture)
        End Function

        Private Shared Function toPolyline(ByVal Coords As Coordinate(), ByVal Closed As Boolean) As Polyline
            Dim pl As New Polyline
            For Each c As Coordinate In Coords.Take(If(Closed, Coords.Length - 1, Coords.Length))
                pl.AddVertexAt(pl.NumberOfVertices, New Point2d(c.X, c.Y), 0, 0, 0)
            Next
            pl.Closed = Closed
            Return pl
        End Function
#End Region

    End Class

    Namespace TORTERIOGisDisplay

        Public Class GisDisplayProperties
            Public ReadOnly Property DisplayPropertyItems As New List(Of GisDisplayPropertyItem)
        End Class

        ''' <summary>How records are drawn; the texts may hold &lt;&lt;FIELD&gt;&gt; placeholders.</summary>
        Public Class GisDisplayPropertyItem
            Public Property LayerName As String = "0"
            Public Property FillLayerName As String = "0"
            Public Property EntRotationDegree As String = "0"
            Public Property BlockUse As Boolean
            Public Property BlockName As String = ""
            Public Property BlockScaleX As String = "1"
            Public Property BlockScaleY As String = "1"
            Public Property BlockScaleZ As String = "1"
            Public Property TextUse As Boolean
            Public Property TextValue As String = ""
            Public Property TextSize As String = "1"
            Public Property TextAlignment As String = ""
            Public Property PointUse As Boolean
            Public Property FillHatchUse As Boolean
            Public Property FillMPolygonUse As Boolean
            Public Property FillOutlineUse As Boolean
            Public Property FillIslandlineUse As Boolean
        End Class

    End Namespace

    Namespace TORTERIOGisGeom

        Public Class GisPolygon

            ''' <summary>An MPolygon with the loops of the hatch, on its layer; Nothing when it has none.</summary>
            Public Shared Function hatchToMPolygon(ByVal Hch As Hatch) As MPolygon
                If Hch.NumberOfLoops = 0 Then Return Nothing
                Dim mp As New MPolygon With {.Layer = Hch.Layer}
                For i As Integer = 0 To Hch.NumberOfLoops - 1
                    Dim pl As New Polyline With {.Closed = True}
                    For Each v As BulgeVertex In Hch.GetLoopAt(i).Polyline
                        pl.AddVertexAt(pl.NumberOfVertices, v.Vertex, v.Bulge, 0, 0)
                    Next
                    mp.AppendLoopFromBoundary(pl, True, TORTERIOGisGlobals.Tolerance)
                Next
                Return mp
            End Function

            ''' <summary>An MPolygon with the curve as its one loop, on its layer; Nothing for fewer than three points.</summary>
            Public Shared Function curveToMPolygon(ByVal Crv As Curve) As MPolygon
                Dim pts As New Teigha.Geometry.Point3dCollection
                Crv.GetStretchPoints(pts)
                If pts.Count < 3 Then Return Nothing
                Dim pl As New Polyline With {.Closed = True}
                For Each p As Point3d In pts
                    pl.AddVertexAt(pl.NumberOfVertices, New Point2d(p.X, p.Y), 0, 0, 0)
                Next
                Dim mp As New MPolygon With {.Layer = Crv.Layer}
                mp.AppendLoopFromBoundary(pl, True, TORTERIOGisGlobals.Tolerance)
                Return mp
            End Function

        End Class

    End Namespace

End Namespace
