' Exports closed polygon geometry from the drawing as a SHP dataset, optionally with a PRJ file
' and with attributes taken from a centroid object lying inside each polygon. executeFunction does
' all the work inside one document lock and one read transaction, in this order: collect polygon
' candidates and convert them to MPolygon, optionally turn block references into outline records,
' collect centroid objects, match each polygon to at most one centroid, then save. The browsable
' properties hold the settings that run reads. The two nested converters map the stored selection
' filters to display names in the property grid.
Imports TORTERIO.CBox.BASE

Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.Runtime

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

''' <summary>
''' SHP-Datensatz erzeugen.
''' </summary>
''' <remarks></remarks>
<Serializable> Public Class AcScriptObjects_GIS_ShpExport_Polygon
    Inherits CBoxBase
    '
    ' ############# all the variables
    '
    Private pGeomLayerPolygon As String = "*"
    ''' <summary>
    ''' Type filter passed to the selection helper for polygons. Through the property grid it holds
    ''' one of GISGeomTypeConverter's keys, such as "HATCH,*POLYLINE*,MPOLYGON".
    ''' </summary>
    Private pGeomTypePolygon As String = ""
    ''' <summary>
    ''' Layer filter for centroid objects. The value "-" means the polygon layer filter is reused,
    ''' and a centroid only matches a polygon on the same layer.
    ''' </summary>
    Private pGeomLayerCentroid As String = "*"
    ''' <summary>
    ''' Empty disables centroid collection and matching. "INSERT" switches both the block outline
    ''' pass and centroid selection to block-name filtering.
    ''' </summary>
    Private pGeomTypeCentroid As String = ""
    ''' <summary>
    ''' Only read when the centroid type is "INSERT". Semicolons become commas, and an empty value
    ''' is widened to "*".
    ''' </summary>
    Private pGeomCentroidBlockNames As String = ""
    '
    Private pDestEpsgCode As Integer = -1
    ''' <summary>
    ''' Resolved by GISGlobals.convertFileName at export time; ".shp" is appended first if the name
    ''' lacks that extension.
    ''' </summary>
    Private pDestFileName As String = "<<DrawingName>>.SHP"
    ''' <summary>
    ''' Forwarded unchanged to saveDatasetToSHP.
    ''' </summary>
    Private pDestFileOverwrite As Boolean = False
    ''' <summary>
    ''' Forwarded as the last argument of every addRecord call, both for polygon records and for
    ''' block outline records.
    ''' </summary>
    Private pGeomBlockExportTextValues As Boolean = False
    ''' <summary>
    ''' Enables the pass that turns centroid block references into their own outline polygons before
    ''' ordinary matching.
    ''' </summary>
    Private pGeomCentroidToPolygon As Boolean = False
    '
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' German is chosen when LanguageCodeShort starts with "DE" in any case, so "de" and
            ' "de-AT" both select it. Both branches here return the same text.
            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "SHP Export - Polygon"
            Else
                Return "SHP Export - Polygon"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                ' The group name comes first, followed by a line feed, so the description shows
                ' the group on its own line.
                Return Me.AcScriptItemGroupName & ": " & vbLf & "SHP Datensatz exportieren (Polygon)"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbLf & "SHP dataset export (Polygon)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' Looks up the group label by the integer language code rather than by the two-letter
            ' prefix used elsewhere.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(BASE.CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                Return "SHP Export - Polygon"
            Else
                Return "SHP Export - Polygon"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns two sentences joined by vbNewLine, in German or English by the same prefix test.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim strDescription As String = ""
        If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            strDescription = "Diese Funktion exportiert CAD-Daten aus Modellbereich in einen SHP-Datensatz (Polygon)."
            strDescription &= vbNewLine & "Wenn Innenpunktobjekte angegeben werden, dann werden dessen Daten als attributive Information mit exportiert"
        Else
            strDescription = "This function exports CAD-objects from the modelspace to a SHP dataset (Polygon)."
            strDescription &= vbNewLine & "If centroids are defined and found, then these data will be exported as attributes."
        End If
        Return strDescription
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-10-21"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-12-14"
        End Get
    End Property

    ''' <summary>
    ''' Sets iSuccess to True inside the Try, and nothing there can throw, so the method returns
    ''' True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim iSuccess As Boolean = False
        Try
            iSuccess = True
        Catch ex As Exception
        End Try
        Return iSuccess
    End Function

    ''' <summary>
    ''' Runs the export and returns False when any reported failure occurs: no objects, no usable
    ''' file name, or an exception. The lock and transaction are released in the outer Finally on
    ''' every path.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim iSuccess As Boolean = True
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' When IsActivated is False nothing is selected or written, and the method returns True
        ' because iSuccess starts as True.
        If (Me.IsActivated(asm)) Then
            Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
            Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try
                Try
                    'LOCK document
                    docLock = AcadDoc.LockDocument

                    ' The transaction is only used to open objects for reading and is never
                    ' committed, so the drawing itself is not changed.
                    Dim db As Teigha.DatabaseServices.Database = AcadDoc.Database
                    '
                    TrAct = db.TransactionManager.StartTransaction()
                    '
                    Dim dsDest As New TORTERIO.TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Polygon, TORTERIOGisDataset.GisSubType.None)
                    '
                    Dim iPolygons As New List(Of MPolygon)
                    '
                    Dim stLayer As String = Me.pGeomLayerPolygon.Replace(";", ",")
                    ' Semicolons in the layer list have already been turned into commas, so "A;B*"
                    ' reaches the helper as "A,B*". A Nothing or empty result skips polygon
                    ' collection entirely.
                    Dim selSet As Bricscad.EditorInput.SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, Me.pGeomTypePolygon, stLayer, True, False, "")
                    If (Not (selSet Is Nothing)) Then
                        If (selSet.Count > 0) Then
                            For Each ObjId As ObjectId In selSet.GetObjectIds
                                If (ObjId.IsValid) Then
                                    If Not (ObjId.IsErased) Then
                                        ' Objects stay open only while TrAct lives. Every later
                                        ' use of them, including the MPolygons held in iPolygons,
                                        ' happens before the Finally disposes it.
                                        Dim DbObj As DBObject = TrAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForRead)
                                        Try
                                            ' MPolygon, Region and Hatch are tested before the
                                            ' general Curve case. Any other type is reported and
                                            ' skipped while the loop continues with the next
                                            ' object.
                                            If (TypeOf (DbObj) Is MPolygon) Then
                                                ' Existing MPolygons are used as they are, while the
                                                ' other accepted types are converted into new
                                                ' in-memory MPolygons.
                                                iPolygons.Add(DbObj)
                                            ElseIf (TypeOf (DbObj) Is Region) Then
                                                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekttyp 'REGION' (noch) nicht unterstützt.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                Else
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Object 'REGION' not supported (yet).", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                End If
                                            ElseIf (TypeOf (DbObj) Is Hatch) Then
                                                ' A hatch the helper cannot convert returns Nothing
                                                ' and is dropped without a message.
                                                Dim GPoly As Teigha.DatabaseServices.MPolygon = TORTERIO.TORTERIOGisGeom.GisPolygon.hatchToMPolygon(DbObj)
                                                If (Not (GPoly Is Nothing)) Then
                                                    iPolygons.Add(GPoly)
                                                End If
                                            ElseIf (TypeOf (DbObj) Is Teigha.DatabaseServices.Curve) Then
                                                Dim crv As Teigha.DatabaseServices.Curve = DbObj
                                                ' Curves flagged Closed are converted directly. Open
                                                ' curves get a second chance based on the distance
                                                ' between their ends.
                                                If (crv.Closed) Then
                                                    Dim GPoly As Teigha.DatabaseServices.MPolygon = TORTERIO.TORTERIOGisGeom.GisPolygon.curveToMPolygon(DbObj)
                                                    If (Not (GPoly Is Nothing)) Then
                                                        iPolygons.Add(GPoly)
                                                    End If
                                                Else
                                                    ' An open curve counts as closed when its start and
                                                    ' end are no further apart than 1% of the global
                                                    ' tolerance. For example, a tolerance of 0.01 allows
                                                    ' a gap of 0.0001. Curves with a larger gap fall
                                                    ' into the empty Else and are skipped silently.
                                                    If (crv.StartPoint.DistanceTo(crv.EndPoint) <= (TORTERIO.TORTERIOGisGlobals.Tolerance * 0.01)) Then
                                                        ' die Polylinie ist quasi geschlossen, weil anfangs- und endpunkt ausreichend genau zusammenfallen
                                                        Dim GPoly As Teigha.DatabaseServices.MPolygon = TORTERIO.TORTERIOGisGeom.GisPolygon.curveToMPolygon(DbObj)
                                                        If (Not (GPoly Is Nothing)) Then
                                                            iPolygons.Add(GPoly)
                                                        End If
                                                    Else
                                                    End If
                                                End If
                                            Else
                                                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekttyp (noch) nicht unterstützt ('" & DbObj.GetType.Name & "').", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                Else
                                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Object type not supported (yet) ('" & DbObj.GetType.Name & "').", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                End If
                                            End If
                                        Catch exObji As Exception
                                            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                                ' Per-object failures are reported with the DXF
                                                ' class name and the hex handle, and the loop goes
                                                ' on. One bad object therefore does not abort the
                                                ' export.
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Polygonerkennung (Typ: " & DbObj.GetRXClass.DxfName & " / Handle: &H" & Hex(DbObj.Handle) & ").", exObji, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                            Else
                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error evaluating polygon (Typ: " & DbObj.GetRXClass.DxfName & " / Handle: &H" & Hex(DbObj.Handle) & ").", exObji, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                            End If
                                        End Try
                                    End If
                                End If
                            Next
                        End If
                    End If
                    '
                    Dim stInnerpointLayer As String = Me.pGeomLayerCentroid.Replace(";", ",")
                    ' With "-" the centroid selection uses the polygon layer filter. The
                    ' same-layer requirement itself is enforced later, during matching.
                    If (stInnerpointLayer = "-") Then stInnerpointLayer = stLayer.Replace(";", ",")
                    ' Collects the ids of block references already exported by the outline pass,
                    ' so the centroid selection below skips them.
                    Dim selCentroidSet As Teigha.DatabaseServices.ObjectIdCollection = New Teigha.DatabaseServices.ObjectIdCollection
                    '
                    If (Me.pGeomCentroidToPolygon = True) Then
                        ' handle BLOCK
                        Dim selBlSet As Bricscad.EditorInput.SelectionSet = Nothing
                        ' The outline pass only selects anything when the centroid type is
                        ' "INSERT". For any other type selBlSet stays Nothing and the pass does
                        ' nothing.
                        If (Me.pGeomTypeCentroid = "INSERT") Then
                            Dim stBlName As String = Me.pGeomCentroidBlockNames.Replace(";", ",").Trim
                            If (String.IsNullOrEmpty(stBlName)) Then stBlName = "*"
                            '
                            selBlSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, stBlName, stInnerpointLayer, True, False, "")
                        End If
                        If (Not (selBlSet Is Nothing)) Then
                            If (selBlSet.GetObjectIds.Length > 0) Then
                                For Each ObjId As ObjectId In selBlSet.GetObjectIds
                                    If (ObjId.IsValid) Then
                                        If Not (ObjId.IsErased) Then
                                            Dim AcBlRef As BlockReference = TrAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForRead)
                                            ' Builds a world-space closed polyline from the
                                            ' largest closed curve in the block definition. Blocks
                                            ' without one are left for ordinary centroid matching.
                                            Dim AcPolyline As Curve = Me.getPolygonFromBlRef(TrAct, AcBlRef)
                                            If (AcPolyline IsNot Nothing) Then
                                                selCentroidSet.Add(AcBlRef.ObjectId)
                                                ' Each such block becomes its own record, with its
                                                ' outline as geometry and the block as attribute
                                                ' source. These records are added before any
                                                ' MPolygon record.
                                                dsDest.addRecord(TrAct, AcPolyline, AcBlRef, True, True, True, Me.pGeomBlockExportTextValues)
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                    '
                    Dim cntCentroids As Teigha.DatabaseServices.DBObjectCollection = New Teigha.DatabaseServices.DBObjectCollection
                    '
                    If (Not (iPolygons Is Nothing)) Then
                        ' Centroids are only gathered when at least one polygon was found and a
                        ' centroid type is set. Otherwise cntCentroids stays empty and every
                        ' polygon is exported without attributes.
                        If (iPolygons.Count > 0) Then
                            If (Not (String.IsNullOrEmpty(Me.pGeomTypeCentroid))) Then
                                Dim selCtrSet As Bricscad.EditorInput.SelectionSet = Nothing
                                ' Blocks are selected by name, and the other types by object type,
                                ' both within the centroid layer filter.
                                If (Me.pGeomTypeCentroid = "INSERT") Then
                                    Dim stBlName As String = Me.pGeomCentroidBlockNames.Replace(";", ",").Trim
                                    If (String.IsNullOrEmpty(stBlName)) Then stBlName = "*"
                                    '
                                    selCtrSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, stBlName, stInnerpointLayer, True, False, "")
                                Else
                                    selCtrSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, Me.pGeomTypeCentroid, stInnerpointLayer, True, False, "")
                                End If
                                '
                                If (Not (selCtrSet Is Nothing)) Then
                                    If (selCtrSet.GetObjectIds.Length > 0) Then
                                        For Each ObjId As ObjectId In selCtrSet.GetObjectIds
                                            If (ObjId.IsValid) Then
                                                If Not (ObjId.IsErased) Then
                                                    ' Blocks already consumed by the outline pass are
                                                    ' skipped, so the same block cannot feed two
                                                    ' records.
                                                    If Not (selCentroidSet.Contains(ObjId)) Then
                                                        Dim DbObj As DBObject = TrAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForRead)
                                                        ' Only block references, single-line texts and
                                                        ' points are accepted, because only these three have
                                                        ' an anchor point computed below. Other types are
                                                        ' reported and skipped.
                                                        If (TypeOf (DbObj) Is Teigha.DatabaseServices.BlockReference) Then
                                                            cntCentroids.Add(DbObj)
                                                        ElseIf (TypeOf (DbObj) Is Teigha.DatabaseServices.DBText) Then
                                                            cntCentroids.Add(DbObj)
                                                        ElseIf (TypeOf (DbObj) Is DBPoint) Then
                                                            cntCentroids.Add(DbObj)
                                                        Else
                                                            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekttyp (noch) nicht unterstützt als Innenpunktobjekt ('" & DbObj.GetType.Name & "').", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                            Else
                                                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Object type not supported as centroid object (yet) ('" & DbObj.GetType.Name & "').", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    End If
                    '
                    If (Not (iPolygons Is Nothing) AndAlso (iPolygons.Count > 0)) Then
                        ' For each polygon, the first centroid in collection order whose anchor
                        ' lies inside wins. Matching is greedy and depends on order: a centroid
                        ' claimed by an earlier polygon is no longer available to later ones.
                        For Each mpGeom As MPolygon In iPolygons
                            Dim blFound As Boolean = False
                            For Each cntPt1 As Entity In cntCentroids
                                Dim blContinue1 As Boolean = True
                                ' Implements the "-" layer rule. Centroids on another layer than
                                ' the polygon are ignored for it.
                                If (Me.pGeomLayerCentroid = "-") Then
                                    If (cntPt1.Layer <> mpGeom.Layer) Then blContinue1 = False
                                End If
                                If (blContinue1 = True) Then
                                    ' The anchor is Position for blocks and points. For texts the
                                    ' helper supplies the point.
                                    Dim ptCheck As Teigha.Geometry.Point3d
                                    If (TypeOf (cntPt1) Is Teigha.DatabaseServices.BlockReference) Then
                                        Dim cnt1 As BlockReference = cntPt1
                                        ptCheck = cnt1.Position
                                    ElseIf (TypeOf (cntPt1) Is Teigha.DatabaseServices.DBText) Then
                                        Dim cnt2 As DBText = cntPt1
                                        ptCheck = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint2(cnt2)
                                    ElseIf (TypeOf (cntPt1) Is Teigha.DatabaseServices.DBPoint) Then
                                        Dim cnt3 As DBPoint = cntPt1
                                        ptCheck = cnt3.Position
                                    End If
                                    '
                                    Dim cntMPolys As Teigha.DatabaseServices.DBObjectCollection = mpGeom.IsPointInsideMPolygon(ptCheck, TORTERIO.TORTERIOGisGlobals.Tolerance)
                                    If (cntMPolys.Count = 1) Then
                                        dsDest.addRecord(TrAct, mpGeom, cntPt1, True, True, True, Me.pGeomBlockExportTextValues)
                                        ' The matched centroid is removed so it cannot attach to a
                                        ' second polygon. Exit For follows at once, so the
                                        ' enumerator of the modified collection is never advanced.
                                        cntCentroids.Remove(cntPt1)
                                        blFound = True
                                        Exit For
                                    End If
                                End If
                            Next
                            ' Polygons with no centroid inside them are still exported, with
                            ' Nothing as attribute source.
                            If (blFound = False) Then
                                dsDest.addRecord(TrAct, mpGeom, Nothing, True, True, True, Me.pGeomBlockExportTextValues)
                            End If
                        Next
                    End If

                    If (dsDest IsNot Nothing) Then
                        ' An empty dataset, meaning no polygons and no outline records, is
                        ' reported and makes the run return False without writing a file.
                        If (dsDest.Count > 0) Then
                            Dim stFileName As String = Me.pDestFileName
                            ' set default extension
                            If Not (stFileName.ToUpper.EndsWith(".SHP")) Then stFileName &= ".shp"
                            ' An empty result means the name could not be resolved. That case is
                            ' reported and the run fails.
                            stFileName = GISGlobals.convertFileName(stFileName, db, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError)
                            If Not (String.IsNullOrEmpty(stFileName)) Then
                                Dim stPrjContent As String = ""
                                ' Only positive codes produce PRJ content. With -1, an empty
                                ' string is passed and saveDatasetToSHP receives no projection
                                ' text.
                                If (Me.pDestEpsgCode > 0) Then
                                    stPrjContent = GISGlobals.getPrjContent(Me.pDestEpsgCode)
                                End If
                                dsDest.saveDatasetToSHP(stFileName, Me.pDestFileOverwrite, True, True, True, stPrjContent)
                            Else
                                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                Else
                                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid filename defined.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                                End If
                                iSuccess = False
                            End If
                        Else
                            If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Objekte lt. Layer und Objekttyp vorhanden.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects found matching layer And objecttype filter.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                            End If
                            iSuccess = False
                        End If
                    End If
                Catch ex As Exception
                    ' Catches anything thrown by selection, conversion or saving that was not
                    ' handled per object. It reports the error and returns False, while the
                    ' Finally still releases the resources.
                    If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.FatalError, False, Nothing)
                    End If
                    iSuccess = False
                End Try
                '
            Finally
                ' The transaction is disposed without Commit before the document lock is released,
                ' so nothing read or created is written back to the database.
                If (TrAct IsNot Nothing) Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If (docLock IsNot Nothing) Then docLock.Dispose()
            End Try
        End If
        '
        Return iSuccess
    End Function

    ''' <summary>
    ''' The property grid shows the converter's display names, while this property stores the
    ''' matching filter key. Nothing becomes an empty string, and other values are trimmed.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.TypeConverter(GetType(GISGeomTypeConverter))>
    <System.ComponentModel.DisplayName("Polygon Geometry Type")>
    <System.ComponentModel.Description("Type of geometry to be selected as polygon. " & vbNewLine & "Geometrietyp des Polygons, der zu selektieren ist.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property GeomTypePolygon() As String
        Get
            Return Me.pGeomTypePolygon
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                Me.pGeomTypePolygon = ""
            Else
                Me.pGeomTypePolygon = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored value may contain wildcards and semicolons. The semicolons are converted to
    ''' commas only at execution.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Polygon Geometry Layers")>
    <System.ComponentModel.Description("Layer of geometry objects to be exported (wildchar allowed, multiple layernames separated by ';'). " & vbNewLine & "Layer der Polygonobjekte, die zu exportieren sind (Wildchar zulässig, Mehrfachangaben mit ';' getrennt).")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GeomLayerPolygon() As String
        Get
            Return Me.pGeomLayerPolygon
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                Me.pGeomLayerPolygon = ""
            Else
                Me.pGeomLayerPolygon = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' The stored key drives the branch tests in executeFunction, where "INSERT" selects block-name
    ''' filtering. Nothing becomes an empty string.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.TypeConverter(GetType(GISGeomCentroidTypeConverter))>
    <System.ComponentModel.DisplayName("Centroid Geometry Type")>
    <System.ComponentModel.Description("Type of geometry of centroid object to be selected. " & vbNewLine & "Geometrietyp des Innenpunktobjekts, der zu selektieren ist.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property GeomTypeCentroid() As String
        Get
            Return Me.pGeomTypeCentroid
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                Me.pGeomTypeCentroid = ""
            Else
                Me.pGeomTypeCentroid = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Centroid Blocknames")>
    <System.ComponentModel.Description("If Centroid Geometry Type is block then you can define the blocknames to be filtered here (wildchar allowed, multiple names separated by ;)." & vbNewLine & "Wenn der Centroid Geometry Type = Block ist, dann kann hier definiert werden, welche Blocknamen selektiert werden (Wildchar zulässig, Mehrfachangaben mit ; getrennt).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property CentroidBlockNames() As String
        Get
            Return Me.pGeomCentroidBlockNames
        End Get
        Set(ByVal value As String)
            ' Trims the incoming value before storing it.
            Me.pGeomCentroidBlockNames = value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.DisplayName("Centroid Block - Export Text")>
    <System.ComponentModel.Description("If Centroid Geometry Type is block then we can export not just attributes inside the block, but also text content from inside the block definition." & vbNewLine & "Wenn der Centroid Geometry Type = Block ist, dann kann hier definiert werden, dass nicht nur Attributwerte, sondern auch Textwerte innerhalb des Block exportiert werden.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property CentroidExpertTextValuesToo() As Boolean
        Get
            ' Read by every addRecord call in executeFunction, not only for block centroids.
            Return Me.pGeomBlockExportTextValues
        End Get
        Set(ByVal value As Boolean)
            Me.pGeomBlockExportTextValues = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Centroid Geometry Layers")>
    <System.ComponentModel.Description("Layer of centroid objects to be exported, if set to '-' then the centroid object has the same layer as the geometry object (wildchar allowed, multiple layernames separated by ';'). " & vbNewLine & "Layer der Innenpunktobjekte, die zu exportieren sind, wenn auf '-' gesetzt, dann muss das Innenpunktobjekt auf dem gleichen Layer wie das Geometrieobject liegen  (Wildchar zulässig, Mehrfachangaben mit ';' getrennt).")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GeomLayerCentroid() As String
        Get
            ' "-" is stored as given, after trimming. executeFunction compares against exactly
            ' "-".
            Return Me.pGeomLayerCentroid
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                Me.pGeomLayerCentroid = ""
            Else
                Me.pGeomLayerCentroid = value.Trim
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Centroid Geometry To Polygon")>
    <System.ComponentModel.Description("Internal option, don't use!" & vbNewLine & "Interne Option, bitte nicht aktivieren")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GeomCentroidToPolygon() As Boolean
        Get
            ' Read at the start of the centroid stage in executeFunction to decide whether the
            ' block outline pass runs.
            Return Me.pGeomCentroidToPolygon
        End Get
        Set(ByVal value As Boolean)
            Me.pGeomCentroidToPolygon = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("<<DrawingName>>.SHP")>
    <System.ComponentModel.DisplayName("FileName (to save to)")>
    <System.ComponentModel.Description("Name of SHP-File to be created." & vbNewLine & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbNewLine & "Name der Exportdatei (SHP). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(GISGlobals.FileSelectTypeEditor_SHP_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property DestFileName() As String
        Get
            Return Me.pDestFileName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored before any check. A name without ".SHP" therefore stays
            ' set after the message, and executeFunction later appends ".shp" to it.
            Me.pDestFileName = value.Trim
            If (value.Trim.Length = 0) Then
            ElseIf Not (Me.pDestFileName.ToUpper.EndsWith(".SHP")) Then
                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MsgBox("Angegebener Dateiname 'FileName (to save to)' ist kein gültiger Typ (zulässig: *.SHP).")
                Else
                    MsgBox("File specified in 'FileName (to save to)' does not have an allowed extension (allowed: .SHP).")
                End If
                Exit Property
            Else
                If Not (My.Computer.FileSystem.FileExists(value.Trim)) Then
                    Exit Property
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("PRJ-EPSGCode")>
    <System.ComponentModel.Description("EPSG Code to create PRJ File (-1 for no PRJ-File)." & vbNewLine & "EPSG-Code um das PRJ-File zu erzeugen (-1 wenn kein PRJ-FIle erzeugt werden soll).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property DestEpsgCode() As Integer
        Get
            Return Me.pDestEpsgCode
        End Get
        Set(ByVal value As Integer)
            ' Only the listed codes and -1 are accepted. Any other value shows a message and
            ' leaves the previous code in place.
            Select Case value
                Case -1, 3844, 31254, 31255, 31256, 31468
                    Me.pDestEpsgCode = value
                Case Else
                    MsgBox("EPSGCode " & value.ToString & " not supported yet.")
            End Select
        End Set
    End Property


    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue(False)>
    <System.ComponentModel.DisplayName("File overwrite")>
    <System.ComponentModel.Description("Flag to define if an existing file should be overwritten / Flag für automatisch überschreiben (ohne Rückfrage).")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property DestFileOverwrite() As Boolean
        Get
            ' Read once per run and handed to saveDatasetToSHP.
            Return Me.pDestFileOverwrite
        End Get
        Set(ByVal value As Boolean)
            Me.pDestFileOverwrite = value
        End Set
    End Property

#Region "SHP_EXPORT - helper functions"
    ''' <summary>
    ''' Returns a closed 2D polyline in world coordinates built from the closed curve with the
    ''' largest area in the block definition, or Nothing when there is none or it yields fewer than
    ''' three points. The polyline is not added to the database.
    ''' </summary>
    Private Function getPolygonFromBlRef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef BlRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.Curve
        Dim GeoPoly As Teigha.DatabaseServices.Curve = Nothing
        '
        If ((TrAct Is Nothing = False) AndAlso (BlRef Is Nothing = False)) Then
            ' Starting at Double.MinValue lets any closed curve win the first comparison, even one
            ' with zero area. For equal areas the first one found is kept.
            Dim fppArea As Double = Double.MinValue
            Dim fppKante As Teigha.DatabaseServices.Curve = Nothing
            '
            Dim btrefL As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead)
            For Each objId As Teigha.DatabaseServices.ObjectId In btrefL
                ' Entities that are not curves, such as texts or nested block references, give
                ' Nothing here and are ignored.
                Dim objKante As Teigha.DatabaseServices.Curve = TryCast(TrAct.GetObject(objId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.Curve)
                If (objKante IsNot Nothing) AndAlso (objKante.Closed = True) Then
                    If (objKante.Area > fppArea) Then
                        fppKante = objKante
                        fppArea = objKante.Area
                    End If
                End If
            Next
            '
            If (fppKante IsNot Nothing) Then
                ' get stretch points
                Dim grpP As New Teigha.Geometry.Point3dCollection
                ' For a polyline the stretch points are its vertices, so a rectangle gives four
                ' points.
                fppKante.GetStretchPoints(grpP)
                '
                Dim polyL As New Teigha.DatabaseServices.Polyline()
                Dim cntL As Integer = 0
                For Each pt As Teigha.Geometry.Point3d In grpP
                    ' BlockTransform moves each point from definition space into the insertion's
                    ' world position, scale and rotation.
                    Dim pB As Teigha.Geometry.Point3d = pt.TransformBy(BlRef.BlockTransform)
                    ' Z is dropped, and bulge and widths are 0, so arc segments of the source
                    ' curve become straight chords between the stretch points.
                    polyL.AddVertexAt(cntL, New Teigha.Geometry.Point2d(pB.X, pB.Y), 0, 0, 0)
                    cntL += 1
                Next
                ' Fewer than three points cannot enclose an area, so the function then returns
                ' Nothing and the block is left out of the outline pass.
                If (cntL > 2) Then
                    polyL.Closed = True
                    ' The block reference's layer is copied so the record carries the layer of the
                    ' insertion rather than that of the definition entity.
                    polyL.Layer = BlRef.Layer
                    GeoPoly = polyL
                End If
            End If
        End If
        '
        Return GeoPoly
    End Function

#End Region

#Region "GISGeom - type converter"
    ''' <summary>
    ''' Offers a closed list of polygon filters in the property grid. The three arrays are parallel:
    ''' index i pairs a stored key with its English and German label.
    ''' </summary>
    Public Class GISGeomTypeConverter
        Inherits System.ComponentModel.StringConverter

        ''' <summary>
        ''' Stored keys passed to the selection helper. The last entry combines all three types and
        ''' is shown as "*".
        ''' </summary>
        Private pGeomTypeVersionsToUse() As String = New String() {"HATCH", "*POLYLINE*", "MPOLYGON", "HATCH,*POLYLINE*,MPOLYGON"}
        Private pGeomTypeVersionsToShowEn() As String = New String() {"Hatch", "Polyline", "MPolygon", "*"}
        Private pGeomTypeVersionsToShowDE() As String = New String() {"Schraffur", "Polylinie", "MPolygon", "*"}
        Private pColl As Collection

        Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' Supplies the stored keys as the standard values; the grid renders them through
            ' ConvertTo.
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        ''' <summary>
        ''' Maps a label in the current language back to its key. In German, "Polylinie" gives
        ''' "*POLYLINE*". An unknown label yields an empty string.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim res As String = ""
            Dim baFound As Boolean = False
            For cnt As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    If (pGeomTypeVersionsToShowDE(cnt) = CType(value, String)) Then
                        res = pGeomTypeVersionsToUse(cnt)
                        baFound = True
                        Exit For
                    End If
                Else
                    If (pGeomTypeVersionsToShowEn(cnt) = CType(value, String)) Then
                        res = pGeomTypeVersionsToUse(cnt)
                        baFound = True
                        Exit For
                    End If
                End If
            Next
            Return res
        End Function

        ''' <summary>
        ''' Maps a stored key to its label in the current language, so "MPOLYGON" shows as
        ''' "MPolygon". An unmatched key, such as the initial empty string, shows as empty.
        ''' destinationType is not consulted.
        ''' </summary>
        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            Dim res As String = ""
            Dim baFound As Boolean = False
            For cnt As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If (pGeomTypeVersionsToUse(cnt) = value.ToString) Then
                    If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        res = pGeomTypeVersionsToShowDE(cnt)
                    Else
                        res = pGeomTypeVersionsToShowEn(cnt)
                    End If
                    baFound = True
                    Exit For
                End If
            Next
            Return res
        End Function

    End Class

    ''' <summary>
    ''' Works like GISGeomTypeConverter, but for centroid types. Its key "INSERT" is the value
    ''' executeFunction tests to switch to block-name selection.
    ''' </summary>
    Public Class GISGeomCentroidTypeConverter
        Inherits System.ComponentModel.StringConverter

        ''' <summary>
        ''' Parallel arrays: "INSERT", "TEXT" and "POINT" pair with the labels at the same index.
        ''' </summary>
        Private pGeomTypeVersionsToUse() As String = New String() {"INSERT", "TEXT", "POINT"}
        Private pGeomTypeVersionsToShowEn() As String = New String() {"Block", "Text", "Point"}
        Private pGeomTypeVersionsToShowDE() As String = New String() {"Block", "Text", "Punkt"}
        Private pColl As Collection

        Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        ''' <summary>
        ''' In German, "Punkt" maps to "POINT". Any label not in the current language's array gives
        ''' an empty string, which disables centroid matching.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim res As String = ""
            Dim baFound As Boolean = False
            For cnt As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    If (pGeomTypeVersionsToShowDE(cnt) = CType(value, String)) Then
                        res = pGeomTypeVersionsToUse(cnt)
                        baFound = True
                        Exit For
                    End If
                Else
                    If (pGeomTypeVersionsToShowEn(cnt) = CType(value, String)) Then
                        res = pGeomTypeVersionsToUse(cnt)
                        baFound = True
                        Exit For
                    End If
                End If
            Next
            Return res
        End Function

        ''' <summary>
        ''' Key to label by the same index. "INSERT" shows as "Block" in both languages.
        ''' </summary>
        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As Type) As Object
            Dim res As String = ""
            Dim baFound As Boolean = False
            For cnt As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If (pGeomTypeVersionsToUse(cnt) = value.ToString) Then
                    If (BASE.CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        res = pGeomTypeVersionsToShowDE(cnt)
                    Else
                        res = pGeomTypeVersionsToShowEn(cnt)
                    End If
                    baFound = True
                    Exit For
                End If
            Next
            Return res
        End Function


    End Class
#End Region

End Class
