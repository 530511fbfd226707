' Exports drawing curves to a line shapefile. Each curve can be paired with one nearby label
' object (block reference, text or point), and that label's entity becomes the attribute source of
' the curve's record. executeFunction does all the work inside one document lock and one
' transaction: it selects the curves, then collects label candidates, then picks for each curve
' the closest label that touches it, and finally writes the .shp file with optional .prj content.
' The browsable properties hold the settings it reads, and two nested StringConverter classes map
' the stored type codes to localized names in the property grid.
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn

''' <summary>
''' Marked Serializable so that the private setting fields behind the browsable properties can be
''' serialized together with the item.
''' </summary>
<Serializable()> _
Public Class AcScriptObjects_GIS_ShpExport_Line
    Inherits CBoxBase

#Region "CBoxBase-Properties"
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Every language switch in this class upper-cases the short language code: any code
            ' starting with "DE" gets German text, and every other code gets English.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "SHP Export - Linie"
            Else
                Return "SHP Export - Line"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description always starts with the localized group name, followed by a line
                ' break.
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                    "SHP Datensatz exportieren (Linie)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & _
                    "SHP dataset export (Line)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a table indexed by the integer form of the current
            ' language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            ' Returns the same localized text as AcScriptItemName.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "SHP Export - Linie"
            Else
                Return "SHP Export - Line"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim pRetVal As String = ""

        ' The long description is two sentences joined by a line break, with the second one
        ' describing how attributes are picked from objects on the line.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            pRetVal = "Diese Funktion exportiert CAD-Daten aus Modellbereich in einen SHP-Datensatz (Linie)."
            pRetVal &= vbNewLine & _
                "Wenn ein Objekt für Attributsdaten angegeben ist, dann wird das erste Element, " & _
                "das auf der Linie liegt, mit als attributive Information ausgegeben."
        Else
            pRetVal = "This function exports CAD-objects from the modelspace to a SHP dataset (Line)."
            pRetVal &= vbNewLine & _
                "If there is an object defined for attributes, then the first object that sits " & _
                "on that line will be exported as attributes."
        End If

        Return pRetVal
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-12-10"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-03-04"
        End Get
    End Property
#End Region

#Region "ICBox"
    ''' <summary>
    ''' Does no setup: the Try body only sets the flag, so the result is always True and Path is
    ''' ignored.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim pFlagOK As Boolean = False
        Try
            pFlagOK = True

        Catch ex As Exception
        End Try
        Return pFlagOK
    End Function

    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' Starts as True and is set to False on each failure path; the transaction is committed
        ' only while it is still True.
        Dim pFlagOK As Boolean = True
        ' The executing assembly is passed to IsActivated. When the function is not activated,
        ' nothing below runs and the method returns the initial True.
        Dim pFuncInfo = System.Reflection.Assembly.GetExecutingAssembly

        '-- check if function is activated (allowed / locked)
        If Me.IsActivated(pFuncInfo) Then

            ' Declared outside the Try so that the Finally block can dispose them even when an
            ' exception is thrown part-way.
            Dim pTrans As Teigha.DatabaseServices.Transaction = Nothing
            Dim pDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

            Try

                '-- lock document for adding data
                pDocLock = AcadDoc.LockDocument

                '-- set new transaction
                pTrans = AcadDoc.Database.TransactionManager.StartTransaction()

                '-- dataset with lines
                Dim pDatasetLines As New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Line, TORTERIOGisDataset.GisSubType.LN)
                ' Collects every selected object that is a Curve; these are the geometries that
                ' become dataset records.
                Dim pAllLines As New List(Of Teigha.DatabaseServices.Curve)

                '-- get all dataset-lines
                Dim pLayersLine As String = pGeomLayerLine.Replace(";", ",")
                ' The filter is converted from ';' to ',' separators before selection, so a layer
                ' setting of "ROAD;RAIL*" is passed as "ROAD,RAIL*" together with the line type
                ' code.
                Dim pSelSet As Bricscad.EditorInput.SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, pGeomTypeLine, pLayersLine, True, False, "")
                ' A null or empty selection leaves pAllLines empty, which later produces the "No
                ' objects found" message and a False result.
                If Not pSelSet Is Nothing AndAlso pSelSet.Count > 0 Then
                    Dim pObjIds() As Teigha.DatabaseServices.ObjectId = pSelSet.GetObjectIds
                    For i As Integer = 0 To pObjIds.Length - 1
                        Dim pObjId As Teigha.DatabaseServices.ObjectId = pObjIds(i)
                        ' Invalid or erased ids are skipped silently instead of being opened.
                        If pObjId.IsValid AndAlso Not pObjId.IsErased Then
                            ' Opened for read only; the object stays usable for as long as the
                            ' transaction is open, and the later steps rely on that.
                            Dim pObj As Teigha.DatabaseServices.DBObject = pTrans.GetObject(pObjId, Teigha.DatabaseServices.OpenMode.ForRead)

                            '------------------------------------------------------
                            Try
                                ' Any Curve subtype is accepted here, such as lines, arcs, circles
                                ' and polylines; other objects are only reported and left out of
                                ' the export.
                                If TypeOf pObj Is Teigha.DatabaseServices.Curve Then
                                    pAllLines.Add(DirectCast(pObj, Teigha.DatabaseServices.Curve))
                                Else
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Objekttyp (noch) nicht unterstützt ('" & pObj.GetType.Name & "').", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Object type not supported (yet) ('" & pObj.GetType.Name & "').", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                    End If
                                End If

                            Catch ex As Exception
                                ' This catch only covers one object, so a single bad entity is
                                ' reported with its DXF name and hex handle while the loop
                                ' continues with the rest.
                                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Fehler bei Linienerkennung (Typ: " & pObj.GetRXClass.DxfName & " / Handle: &H" & Hex(pObj.Handle) & ").", ex, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Error evaluating line (Typ: " & pObj.GetRXClass.DxfName & " / Handle: &H" & Hex(pObj.Handle) & ").", ex, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                End If
                            End Try
                        End If
                    Next
                End If

                '-- find attribute-class objects
                Dim pLabels As New List(Of myLabel) 'Graphical entities (INSERT, TEXT or POINT)
                ' Labels are collected only when there are curves and an attribute type is set.
                ' Otherwise pLabels stays empty, and every record is added without an attribute
                ' source.
                If Not pAllLines Is Nothing AndAlso pAllLines.Count > 0 AndAlso Not String.IsNullOrEmpty(pGeomTypeAttObj) Then

                    '-- get attribute objects (from attribute-layer)
                    Dim pLayersAttobj As String = pGeomLayerAttObj.Replace(";", ",")
                    ' '-' means the attribute object sits on the layer of its line: the labels are
                    ' selected with the line layer filter, and each line only takes one of its own layer.
                    If pLayersAttobj = "-" Then pLayersAttobj = pLayersLine
                    Dim pSelSet2 As Bricscad.EditorInput.SelectionSet = Nothing

                    ' Blocks are selected by block name and layer, while TEXT and POINT are
                    ' selected by object type and layer.
                    If pGeomTypeAttObj = "INSERT" Then

                        Dim pBlockNames As String = pGeomBlockNames.Replace(";", ",").Trim
                        ' An empty block-name setting is widened to "*", so every block reference
                        ' on the attribute layers becomes a candidate.
                        If String.IsNullOrEmpty(pBlockNames) Then pBlockNames = "*"
                        pSelSet2 = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, pBlockNames, pLayersAttobj, True, False, "")
                    Else
                        pSelSet2 = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, pGeomTypeAttObj, pLayersAttobj, True, False, "")
                    End If

                    ' Uses the same validity and erased checks as the curve loop before opening
                    ' each candidate.
                    If Not pSelSet2 Is Nothing AndAlso pSelSet2.GetObjectIds.Length > 0 Then
                        Dim pObjIds() As Teigha.DatabaseServices.ObjectId = pSelSet2.GetObjectIds
                        For i As Integer = 0 To pObjIds.Length - 1
                            Dim pObjId As Teigha.DatabaseServices.ObjectId = pObjIds(i)
                            If pObjId.IsValid AndAlso Not pObjId.IsErased Then
                                Dim pObj As Teigha.DatabaseServices.DBObject = pTrans.GetObject(pObjId, Teigha.DatabaseServices.OpenMode.ForRead)

                                ' Each label keeps the point used for distance tests and the
                                ' entity handed to addRecord. For blocks, that point is the
                                ' insertion position.
                                If TypeOf pObj Is Teigha.DatabaseServices.BlockReference Then
                                    pLabels.Add(New myLabel(DirectCast(pObj, Teigha.DatabaseServices.BlockReference).Position, DirectCast(pObj, Teigha.DatabaseServices.Entity)))
                                ElseIf TypeOf pObj Is Teigha.DatabaseServices.DBText Then
                                    ' Text uses a position point from the shared helper instead of
                                    ' the raw Position property, so the text's alignment can
                                    ' affect which curve it matches.
                                    Dim pPos As Teigha.Geometry.Point3d = TORTERIOAcTools.getTextPositionPoint2(DirectCast(pObj, Teigha.DatabaseServices.DBText))
                                    pLabels.Add(New myLabel(pPos, DirectCast(pObj, Teigha.DatabaseServices.Entity)))
                                ElseIf TypeOf pObj Is Teigha.DatabaseServices.DBPoint Then
                                    pLabels.Add(New myLabel(DirectCast(pObj, Teigha.DatabaseServices.DBPoint).Position, DirectCast(pObj, Teigha.DatabaseServices.Entity)))
                                Else
                                    ' Objects of any other type are reported and ignored; they
                                    ' never become labels.
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Objekttyp (noch) nicht unterstützt als Att-Objekt ('" & pObj.GetType.Name & "').", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Object type not supported as att-object (yet) ('" & pObj.GetType.Name & "').", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

                '-- put dataset together
                If Not pAllLines Is Nothing AndAlso pAllLines.Count > 0 Then
                    ' Each curve produces exactly one record, whether or not a label is found for
                    ' it.
                    For Each pLine As Teigha.DatabaseServices.Curve In pAllLines
                        Dim pHandle As String = Hex(pLine.Handle.Value)

                        '-- get closest point
                        Dim pEndParam As Double = pLine.EndParam
                        ' The end and interior candidates are tracked separately. Double.MaxValue
                        ' marks "none yet", so the tolerance tests below fail for a side that
                        ' found no label.
                        Dim pMinEndLbl As myLabel = Nothing
                        Dim pMinEndDist As Double = Double.MaxValue
                        Dim pMinMidLbl As myLabel = Nothing
                        Dim pMinMidDist As Double = Double.MaxValue

                        ' Every label is tested against every curve, so the work grows as curves
                        ' times labels.
                        For Each pLabel As myLabel In pLabels
                            ' In "-" mode, only labels on the curve's own layer are considered,
                            ' which matches the layer filter used to select them.
                            If pGeomLayerAttObj = "-" AndAlso pLabel.pEnt.Layer <> pLine.Layer Then Continue For

                            ' Passing False projects the label onto the curve itself, not onto its
                            ' extension. A label beyond a line's end therefore measures to that
                            ' end point.
                            Dim pClPnt As Teigha.Geometry.Point3d = pLine.GetClosestPointTo(pLabel.pInsPnt, False)
                            Dim pDist As Double = pLabel.pInsPnt.DistanceTo(pClPnt)
                            ' The parameter of the projected point decides whether the label
                            ' touches an end or the interior of the curve.
                            Dim pParam As Double = pLine.GetParameterAtPoint(pClPnt)

                            ' Only labels within TORTERIOGisGlobals.Tolerance of the curve count
                            ' at all, so a line with no label nearby is exported without an
                            ' attribute source.
                            If pDist <= TORTERIOGisGlobals.Tolerance Then
                                ' A label touching the start (parameter exactly StartParam) or the end
                                ' (within tolerance of EndParam) is kept apart from labels
                                ' touching the interior, so a label sitting on a vertex shared
                                ' with a neighbouring curve is only used as a fallback.
                                If pParam = pLine.StartParam OrElse Math.Abs(pParam - pEndParam) <= TORTERIOGisGlobals.Tolerance Then
                                    ' The strict less-than keeps the first label in selection
                                    ' order when two labels are equally close.
                                    If pDist < pMinEndDist Then
                                        pMinEndLbl = pLabel
                                        pMinEndDist = pDist
                                    End If
                                Else
                                    ' Example: on a curve with parameters 0 to 3, label A projects
                                    ' to parameter 3 at distance 0 and label B projects to 1.5 at
                                    ' a small distance within tolerance. B becomes the interior
                                    ' candidate and wins below, even though A is closer.
                                    If pDist < pMinMidDist Then
                                        pMinMidLbl = pLabel
                                        pMinMidDist = pDist

                                        '-- Sonderfall - wenn gar kein abstand zu feld, dann abbrechen
                                        If pDist = 0 Then Exit For
                                    End If
                                End If
                            End If
                        Next

                        '-- add to record-list
                        If pMinMidDist <= TORTERIOGisGlobals.Tolerance Then
                            ' The interior candidate is preferred over any end candidate. Its
                            ' entity is passed with three True flags and the block-text setting,
                            ' unchanged for every record.
                            pDatasetLines.addRecord(pTrans, pLine, pMinMidLbl.pEnt, True, True, True, pGeomBlockExportTextValues)
                        ElseIf pMinEndDist <= TORTERIOGisGlobals.Tolerance Then
                            ' Falls back to a label touching the start or end only when no
                            ' interior label lies within tolerance.
                            pDatasetLines.addRecord(pTrans, pLine, pMinEndLbl.pEnt, True, True, True, pGeomBlockExportTextValues)
                        Else
                            ' With no label within tolerance, the record is added with Nothing as
                            ' its attribute source.
                            pDatasetLines.addRecord(pTrans, pLine, Nothing, True, True, True, pGeomBlockExportTextValues)
                        End If
                    Next
                End If

                '-- save dataset
                If Not pDatasetLines Is Nothing AndAlso pDatasetLines.Count > 0 Then

                    '-- check filename
                    Dim pDestFileFull As String = pDestFileName
                    ' The extension check ignores case, so "roads" becomes "roads.shp" and
                    ' "roads.SHP" is kept as it is.
                    If Not pDestFileFull.ToUpper.EndsWith(".SHP") Then pDestFileFull &= ".shp"
                    ' Resolves the name against the drawing's database; the property description
                    ' says a "<<DrawingName>>" placeholder is replaced here. An empty result is
                    ' treated as an invalid name.
                    pDestFileFull = GISGlobals.convertFileName(pDestFileFull, AcadDoc.Database, TORTERIOMessaging.MsgTypes.Automatic)
                    If Not String.IsNullOrEmpty(pDestFileFull) Then

                        Dim pPrjContent As String = ""
                        ' PRJ content is requested only for a positive code, so the default -1
                        ' passes an empty string.
                        If pDestEpsgCode > 0 Then pPrjContent = GISGlobals.getPrjContent(pDestEpsgCode)
                        ' The overwrite setting is forwarded so that the save step decides how to
                        ' handle an existing file.
                        pDatasetLines.saveDatasetToSHP(pDestFileFull, pDestFileOverwrite, True, True, True, pPrjContent)
                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben.", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No valid filename defined.", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                        End If
                        ' Clearing the flag here and below skips the commit, and the transaction
                        ' is then discarded when it is disposed.
                        pFlagOK = False
                    End If
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Keine Objekte lt. Layer und Objekttyp vorhanden.", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("No objects found matching layer And objecttype filter.", Nothing, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                    End If
                    ' Reached when no curves were selected, since every selected curve adds one
                    ' record.
                    pFlagOK = False
                End If

                '-- commit transaction
                If pFlagOK Then pTrans.Commit()

            Catch ex As Exception

                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    ' Any exception from the steps above is reported together with the exception
                    ' object, and the method then returns False.
                    TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex, TORTERIOMessaging.MsgTypes.Automatic, False, Nothing)
                End If

                pFlagOK = False
            Finally

                '-- delete transaction
                If Not pTrans Is Nothing Then
                    ' Disposing a transaction that was not committed aborts it. The transaction is
                    ' disposed before the document lock is released below.
                    pTrans.Dispose()
                    pTrans = Nothing
                End If

                '-- unlock document
                If Not pDocLock Is Nothing Then pDocLock.Dispose()
            End Try
        End If

        Return pFlagOK
    End Function
#End Region

#Region "Private Class myLabel - TORTERIOGisDataset"
    ''' <summary>
    ''' Pairs a label entity with the point used for distance tests, so texts and blocks are
    ''' measured from a single position.
    ''' </summary>
    Private Class myLabel
        Friend pInsPnt As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d

        Friend pEnt As Teigha.DatabaseServices.Entity = Nothing

        Public Sub New(ByVal InsPnt As Teigha.Geometry.Point3d, ByRef Ent As Teigha.DatabaseServices.Entity)
            pInsPnt = InsPnt
            pEnt = Ent
        End Sub

    End Class
#End Region

#Region "Function Properties"
    ''' <summary>
    ''' Stores a type code chosen through GISGeomTypeConverter, for example
    ''' "ARC,CIRCLE,LINE,*POLYLINE*" when "*" is picked. The setter turns null or empty into "" and
    ''' trims everything else.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Line Geometry Type")> _
    <Description("Type of geometry to be selected as lines. " & vbNewLine & _
                 "Geometrietyp der Linien, der zu selektieren ist.")> _
    <Category("Function-Details")> _
    <TypeConverter(GetType(GISGeomTypeConverter))> _
    Public Property GeomTypeLine() As String
        Get
            Return pGeomTypeLine
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                pGeomTypeLine = ""
            Else
                pGeomTypeLine = value.Trim
            End If
        End Set
    End Property
    Private pGeomTypeLine As String = ""

    ''' <summary>
    ''' Layer filter for the curves; ';' separators are converted to ',' before selection. It
    ''' defaults to "*".
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Line Geometry Layers")> _
    <Description("Layer of geometry objects to be exported (wildchar allowed, " & _
                 "multiple layernames separated by ';'). " & vbNewLine & _
                 "Layer der Polygonobjekte, die zu exportieren sind (Wildchar zulässig, " & _
                 "Mehrfachangaben mit ';' getrennt).")> _
    <Category("Function-Details")> _
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property GeomLayerLine() As String
        Get
            Return pGeomLayerLine
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                pGeomLayerLine = ""
            Else
                pGeomLayerLine = value.Trim
            End If
        End Set
    End Property
    Private pGeomLayerLine As String = "*"

    ''' <summary>
    ''' Leaving this empty turns label matching off completely (see the check before the label
    ''' selection). "INSERT" switches selection to block names.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Attribute Geometry Type")> _
    <Description("Type of geometry of centroid object to be selected. " & vbNewLine & _
                 "Geometrietyp des Innenpunktobjekts, der zu selektieren ist.")> _
    <Category("Function-Details")> _
    <TypeConverter(GetType(GISGeomAttobjTypeConverter))> _
    Public Property GeomTypeAttObj() As String
        Get
            Return pGeomTypeAttObj
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                pGeomTypeAttObj = ""
            Else
                pGeomTypeAttObj = value.Trim
            End If
        End Set
    End Property
    Private pGeomTypeAttObj As String = ""

    ''' <summary>
    ''' Read only when the attribute type is "INSERT"; an empty value is treated as "*".
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Attribute Blocknames")> _
    <Description("If Attribute Geometry Type is block then you can define the " & _
                 "blocknames to be filtered here (wildchar allowed, multiple names separated by ;)." & vbNewLine & _
                 "Wenn der Attribute Geometry Type = Block ist, dann kann hier definiert werden, " & _
                 "welche Blocknamen selektiert werden (Wildchar zulässig, Mehrfachangaben mit ; getrennt).")> _
    <Category("Function-Details")> _
    Public Property BlockNames() As String
        Get
            Return pGeomBlockNames
        End Get
        Set(ByVal value As String)
            ' Unlike the other string setters, this one has no empty check and trims the value
            ' directly.
            pGeomBlockNames = value.Trim
        End Set
    End Property
    Private pGeomBlockNames As String = ""

    ''' <summary>
    ''' Forwarded to addRecord for every record, whether or not a label was found.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(False)> _
    <DisplayName("Attribute Block - Export Text")> _
    <Description("If Attribute Geometry Type is block then we can export not just attributes inside the block, but also text content from inside the block definition." & vbNewLine & _
                 "Wenn der Attribute Geometry Type = Block ist, dann kann hier definiert werden, " & _
                 "dass nicht nur Attributwerte, sondern auch Textwerte innerhalb des Block exportiert werden.")> _
    <Category("Function-Details")> _
    Public Property BlockExpertTextValuesToo() As Boolean
        Get
            Return pGeomBlockExportTextValues
        End Get
        Set(ByVal value As Boolean)
            pGeomBlockExportTextValues = value
        End Set
    End Property
    Private pGeomBlockExportTextValues As Boolean = False

    ''' <summary>
    ''' "-" ties labels to the curve's own layer, both in selection and in the per-curve layer
    ''' check. Any other value is used as an independent layer filter, with "*" as the default.
    ''' </summary>
    <Browsable(True)> _
    <DisplayName("Attribute Geometry Layers")> _
    <Description("Layer of attribute objects to be exported, if set to '-' then the attribute object has the same layer as the geometry object " & _
                 "(wildchar allowed, multiple layernames separated by ';'). " & vbNewLine & _
                 "Layer der Attributsobjekte, die zu exportieren sind, wenn dieser Wert auf '-' " & _
                 "gesetzt ist, dann muss wird das Attribut-Objekt auf dem gleichen Layer wie das " & _
                 "Geometrieobjekt erwartet (Wildchar zulässig, Mehrfachangaben mit ';' getrennt).")> _
    <Category("Function-Details")> _
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property GeomLayerAttObj() As String
        Get
            Return pGeomLayerAttObj
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) Then
                pGeomLayerAttObj = ""
            Else
                pGeomLayerAttObj = value.Trim
            End If
        End Set
    End Property
    Private pGeomLayerAttObj As String = "*"

    ''' <summary>
    ''' Holds the target shapefile name, which may contain the "&lt;&lt;DrawingName&gt;&gt;"
    ''' placeholder resolved at export time.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue("<<DrawingName>>.SHP")> _
    <DisplayName("FileName (to save to)")> _
    <Description("Name of SHP-File to be created." & vbNewLine & _
                 "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbNewLine & _
                 "Name der Exportdatei (SHP). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist.")> _
    <Category("Function-Details")> _
    <Editor(GetType(GISGlobals.FileSelectTypeEditor_SHP_CREATE), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property DestFileName() As String
        Get
            Return pDestFileName
        End Get
        Set(ByVal value As String)
            ' The trimmed value is stored before any check. A name without .SHP only triggers a
            ' message box and is still kept, and the export later appends ".shp" to it.
            pDestFileName = value.Trim
            If value.Trim.Length = 0 Then
            ElseIf Not pDestFileName.ToUpper.EndsWith(".SHP") Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to save to)' ist kein gültiger Typ (zulässig: *.SHP).")
                Else
                    MsgBox("File specified in 'FileName (to save to)' does not have an allowed extension (allowed: .SHP).")
                End If
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
                'ok
                Exit Property
            End If
        End Set
    End Property
    ''' <summary>
    ''' Default name resolved at export time from the drawing's name and folder.
    ''' </summary>
    Private pDestFileName As String = "<<DrawingName>>.SHP"

    <Browsable(True)> _
    <DisplayName("PRJ-EPSGCode")> _
    <Description("EPSG Code to create PRJ File (-1 for no PRJ-File)." & vbNewLine & _
                 "EPSG-Code um das PRJ-File zu erzeugen (-1 wenn kein PRJ-FIle erzeugt werden soll).")> _
    <Category("Function-Details")> _
    Public Property DestEpsgCode() As Integer
        Get
            Return pDestEpsgCode
        End Get
        Set(ByVal value As Integer)
            ' Only -1 and the listed codes are stored. Any other value shows a message box and
            ' leaves the previous code in place.
            Select Case value
                Case -1
                    pDestEpsgCode = value
                Case 3844, 31254, 31255, 31256, 31468
                    pDestEpsgCode = value
                    Exit Select
                Case Else
                    MsgBox("EPSGCode " & value.ToString & " not supported yet.")
            End Select
        End Set
    End Property
    Private pDestEpsgCode As Integer = -1

    ''' <summary>
    ''' Passed straight to the save step; defaults to False.
    ''' </summary>
    <Browsable(True)> _
    <DefaultValue(False)> _
    <DisplayName("File overwrite")> _
    <Description("Flag to define if an existing file should be overwritten / Flag für automatisch überschreiben (ohne Rückfrage).")> _
    <Category("Function-Details")> _
    Public Property DestFileOverwrite() As Boolean
        Get
            Return pDestFileOverwrite
        End Get
        Set(ByVal value As Boolean)
            pDestFileOverwrite = value
        End Set
    End Property
    Private pDestFileOverwrite As Boolean = False
#End Region

#Region "Class GISGeomTypeConverter"
    ''' <summary>
    ''' Three parallel arrays are indexed together: entry i of the code list is shown as entry i of
    ''' the English or German list. For example, the English "Polyline" maps to "*POLYLINE*", and
    ''' "*" maps to the combined list of all codes.
    ''' </summary>
    Public Class GISGeomTypeConverter
        Inherits StringConverter

        Dim pGeomTypeVersionsToUse() As String = {"ARC", "CIRCLE", "LINE", "*POLYLINE*", "ARC,CIRCLE,LINE,*POLYLINE*"}
        Dim pGeomTypeVersionsToShowEN() As String = {"Arc", "Circle", "Line", "Polyline", "*"}
        Dim pGeomTypeVersionsToShowDE() As String = {"Bogen", "Kreis", "Linie", "Polylinie", "*"}

        Private pColl As Collection

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean 'Combobox
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean 'Limited to combobox-list
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            ' The grid receives the internal codes and shows them through ConvertTo. Because the
            ' list is exclusive, only these entries can be picked.
            Return New StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        Public Overloads Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim pFlagFound As Boolean = False
            Dim pRetVal As String = ""

            ' Matches only against the current language's display list. A German name entered
            ' while English is active is not found and converts to "".
            For i As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    If pGeomTypeVersionsToShowDE(i) = CStr(value) Then
                        pRetVal = pGeomTypeVersionsToUse(i)
                        pFlagFound = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(i) = CStr(value) Then
                        pRetVal = pGeomTypeVersionsToUse(i)
                        pFlagFound = True
                        Exit For
                    End If
                End If
            Next

            Return pRetVal
        End Function

        ''' <summary>
        ''' Maps a stored code back to its localized display name. Codes not in the list, including
        ''' the default "", are shown as "".
        ''' </summary>
        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim pFlagFound As Boolean = False
            Dim pRetVal As String = ""

            For i As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                ' The match is exact and case-sensitive, so the code has to be stored exactly as
                ' it appears in the list.
                If pGeomTypeVersionsToUse(i) = value.ToString Then

                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        pRetVal = pGeomTypeVersionsToShowDE(i)
                    Else
                        pRetVal = pGeomTypeVersionsToShowEN(i)
                    End If

                    pFlagFound = True
                    Exit For
                End If
            Next

            Return pRetVal
        End Function
    End Class
#End Region

#Region "Class GISGeomAttobjTypeConverter"
    ''' <summary>
    ''' Same parallel-array mapping for label types. "INSERT" is shown as "Block" and makes
    ''' executeFunction select by block name.
    ''' </summary>
    Public Class GISGeomAttobjTypeConverter
        Inherits StringConverter

        ''' <summary>
        ''' These codes are also the object types passed to the selection helper for "TEXT" and
        ''' "POINT".
        ''' </summary>
        Dim pGeomTypeVersionsToUse() As String = {"INSERT", "TEXT", "POINT"}
        Dim pGeomTypeVersionsToShowEN() As String = {"Block", "Text", "Point"}
        Dim pGeomTypeVersionsToShowDE() As String = {"Block", "Text", "Punkt"}

        Private pColl As Collection

        Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean 'Combobox
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean 'Limited to combobox-list
            Return True
        End Function

        Public Overloads Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        ''' <summary>
        ''' Returns "" when the display name is not found in the current language's list, which
        ''' disables label matching.
        ''' </summary>
        Public Overloads Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim pFlagFound As Boolean = False
            Dim pRetVal As String = ""

            For i As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    If pGeomTypeVersionsToShowDE(i) = CStr(value) Then
                        pRetVal = pGeomTypeVersionsToUse(i)
                        pFlagFound = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(i) = CStr(value) Then
                        pRetVal = pGeomTypeVersionsToUse(i)
                        pFlagFound = True
                        Exit For
                    End If
                End If
            Next

            Return pRetVal
        End Function

        Public Overloads Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim pFlagFound As Boolean = False
            Dim pRetVal As String = ""

            For i As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If pGeomTypeVersionsToUse(i) = value.ToString Then

                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        pRetVal = pGeomTypeVersionsToShowDE(i)
                    Else
                        pRetVal = pGeomTypeVersionsToShowEN(i)
                    End If

                    pFlagFound = True
                    Exit For
                End If
            Next

            Return pRetVal
        End Function
    End Class
#End Region
End Class
