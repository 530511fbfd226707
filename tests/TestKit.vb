Imports Form = System.Windows.Forms.Form
Imports Button = System.Windows.Forms.Button
Imports ComboBox = System.Windows.Forms.ComboBox
Imports ComboBoxStyle = System.Windows.Forms.ComboBoxStyle
Imports Timer = System.Windows.Forms.Timer
Imports Control = System.Windows.Forms.Control
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: drawings, the command line, shapefiles and answers to dialogs.</summary>
Public Module TestKit

    ''' <summary>A new empty drawing named Site.dwg in a new folder, the active one of the host.</summary>
    Function NewDrawing() As Document
        ' Each drawing gets its own randomly named folder under the temp path, so every test can
        ' use the same file name Site.dwg, and Folder can later recover this folder from the file
        ' path.
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)
        IO.Directory.CreateDirectory(folder)
        ' The language code is a shared setting on CBoxBase, so it is set again each time a
        ' drawing is made, before the drawing opens.
        TORTERIO.CBox.BASE.CBoxBase.LanguageCodeShort = "EN"
        Return Application.DocumentManager.Open(IO.Path.Combine(folder, "Site.dwg"))
    End Function

    ''' <summary>
    ''' Only meaningful once the database has a file name, as drawings from NewDrawing do.
    ''' </summary>
    Function Folder(doc As Document) As String
        Return IO.Path.GetDirectoryName(doc.Database.Filename)
    End Function

    ''' <summary>
    ''' Each call starts its own transaction on the active document's database, not on a given
    ''' document's, and opens the object for read in it; the transaction is left open, which keeps
    ''' the returned object usable after the call.
    ''' </summary>
    Function Obj(id As ObjectId) As DBObject
        Return Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction().GetObject(id, OpenMode.ForRead)
    End Function

    Function ModelSpace(doc As Document) As BlockTableRecord
        ' The block table is opened first to look up the model space record's id, and that record
        ' is then opened through Obj as well.
        Return Obj(DirectCast(Obj(doc.Database.BlockTableId), BlockTable)(BlockTableRecord.ModelSpace))
    End Function

    Function Add(Of T As Entity)(doc As Document, ent As T, Optional layer As String = "0") As T
        ' The layer is set before the entity is appended, and the same entity is returned so
        ' callers can keep using it.
        ent.Layer = layer
        ModelSpace(doc).AppendEntity(ent)
        Return ent
    End Function

    Function Entities(Of T As Entity)(doc As Document) As List(Of T)
        ' Enumerating the record yields ObjectIds; each one is opened, and entities of other types
        ' are dropped, in the record's order.
        Return ModelSpace(doc).Select(Function(id) Obj(id)).OfType(Of T).ToList
    End Function

    Function Pt(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ''' <summary>
    ''' Coordinates are read in x, y pairs, and the vertex index is i \ 2; for example 0,0,10,0,10,5
    ''' gives vertices 0, 1 and 2 at (0,0), (10,0) and (10,5), with zero bulge and widths, so
    ''' segments are straight; an odd count fails with an index out of range.
    ''' </summary>
    Function Poly(closed As Boolean, ParamArray xy As Double()) As Polyline
        Dim pl As New Polyline With {.Closed = closed}
        For i As Integer = 0 To xy.Length - 1 Step 2
            pl.AddVertexAt(i \ 2, New Point2d(xy(i), xy(i + 1)), 0, 0, 0)
        Next
        Return pl
    End Function

    Function DefineBlock(doc As Document, name As String, ParamArray ents As Entity()) As ObjectId
        Dim bt As BlockTable = Obj(doc.Database.BlockTableId)
        Dim btr As New BlockTableRecord With {.Name = name}
        ' The record goes into the block table before its entities are appended, and its ObjectId
        ' is returned after that.
        bt.Add(btr)
        For Each e As Entity In ents
            btr.AppendEntity(e)
        Next
        Return btr.ObjectId
    End Function

    ''' <summary>A block reference with attributes given as tag, value, tag, value ...</summary>
    Function Insert(doc As Document, block As ObjectId, at As Point3d, layer As String, ParamArray tagValues As String()) As BlockReference
        ' The reference is placed in model space on the given layer first, then receives its
        ' attributes.
        Dim br As BlockReference = Add(doc, New BlockReference(at, block), layer)
        ' Arguments are taken in pairs, so "ID", "7" gives one attribute tagged ID with the text
        ' 7.
        For i As Integer = 0 To tagValues.Length - 1 Step 2
            br.AttributeCollection.AppendAttribute(New AttributeReference With {.Tag = tagValues(i), .TextString = tagValues(i + 1)})
        Next
        Return br
    End Function

    ''' <summary>Runs the module on the active drawing and returns what it wrote to the command line.</summary>
    Function Run(m As TORTERIO.CBox.BASE.CBoxBase, ByRef result As Boolean) As String
        Dim res As Boolean
        ' A ByRef parameter cannot be used inside a lambda in Visual Basic, so the lambda sets a
        ' local that is copied to result afterwards.
        Dim output As String = CommandLine(Sub() res = m.executeFunction(Application.DocumentManager.MdiActiveDocument))
        result = res
        Return output
    End Function

    ''' <summary>Runs the action and returns what it wrote to the command line.</summary>
    Function CommandLine(action As Action) As String
        Dim before As IO.TextWriter = Console.Out, sw As New IO.StringWriter
        Console.SetOut(sw)
        Try
            action()
        Finally
            ' Restoring in Finally puts the console back even when the action throws; the
            ' exception then propagates and the captured text is lost.
            Console.SetOut(before)
        End Try
        Return sw.ToString
    End Function

    Function ReadShp(file As String) As NetTopologySuite.Features.Feature()
        ' The .dbf file is found by changing the extension of the given path, and both streams
        ' close when the method returns.
        Using shp As IO.Stream = IO.File.OpenRead(file), dbf As IO.Stream = IO.File.OpenRead(IO.Path.ChangeExtension(file, ".dbf"))
            Return NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(shp, dbf)
        End Using
    End Function

    ''' <summary>Writes a shapefile, under exactly the given name, of geometries with attributes given as name, value, name, value ... per feature.</summary>
    Sub WriteShp(file As String, ParamArray features As Tuple(Of NetTopologySuite.Geometries.Geometry, Object())())
        Dim list As New List(Of NetTopologySuite.Features.IFeature)
        For Each f In features
            Dim table As New NetTopologySuite.Features.AttributesTable
            For i As Integer = 0 To f.Item2.Length - 1 Step 2
                table.Add(f.Item2(i), f.Item2(i + 1))
            Next
            list.Add(New NetTopologySuite.Features.Feature(f.Item1, table))
        Next
        ' The .shx and .dbf files take the given path with only the extension changed.
        Using shp As IO.Stream = IO.File.Create(file), shx As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(file, ".shx")), dbf As IO.Stream = IO.File.Create(IO.Path.ChangeExtension(file, ".dbf"))
            NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(list, shp, shx, dbf, Nothing, Nothing, Nothing)
        End Using
    End Sub

    Function Feature(wkt As String, ParamArray attributes As Object()) As Tuple(Of NetTopologySuite.Geometries.Geometry, Object())
        ' For example "POINT (1 2)" gives a point; the old coordinate syntax is disabled, so only
        ' standard WKT is accepted, and the attributes pass through unchanged.
        Return Tuple.Create(New NetTopologySuite.IO.WKTReader() With {.IsOldNtsCoordinateSyntaxAllowed = False}.Read(wkt), attributes)
    End Function

    ''' <summary>Answers the newest window, once one is shown, with the action.</summary>
    Sub AnswerDialog(answer As Action(Of Form))
        ' A Windows Forms timer ticks on the message loop of the thread that started it, so the
        ' check runs only while messages are pumped, such as while a modal dialog is shown.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim open = System.Windows.Forms.Application.OpenForms
                               If open.Count = 0 Then Return
                               ' The timer stops before answering, so the answer runs just once
                               ' even if it opens another window.
                               t.Stop()
                               answer(open(open.Count - 1))
                           End Sub
        t.Start()
    End Sub

    Function AllControls(Of T As Control)(parent As Control) As List(Of T)
        Dim res As New List(Of T)
        ' Recursion walks nested containers depth first; the parent itself is never included.
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then res.Add(c)
            res.AddRange(AllControls(Of T)(c))
        Next
        Return res
    End Function

    Sub ClickButton(f As Form, text As String)
        ' First throws when no button's text matches exactly.
        AllControls(Of Button)(f).First(Function(b) b.Text = text).PerformClick()
    End Sub

    ''' <summary>Picks the files, given with their full paths, in the next file dialog.</summary>
    Sub PickFiles(ParamArray paths As String())
        AnswerDialog(Sub(f)
                         ' The first editable combo box is taken as the file name box; several
                         ' paths are written quoted and space separated, for example "a.shp"
                         ' "b.shp".
                         AllControls(Of ComboBox)(f).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = """" & String.Join(""" """, paths) & """"
                         ClickButton(f, "Open")
                     End Sub)
    End Sub

End Module
