' Imports a polygon shapefile into the active drawing as one configurable script step. A
' serializable settings object exposes layer, fill geometry, centroid and source-file options
' through property-grid attributes. Two nested string converters translate between stored
' upper-case keys and the localized labels the user picks from. At run time executeFunction
' resolves and checks the file name, loads the dataset and confirms it holds polygons, then copies
' the settings onto the first item of a generic display-property set and passes that to the
' dataset's drawing routine. One Boolean carries success through these stages, so each stage runs
' only if every earlier one succeeded.
Imports CBox_BASE
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports CBox_BASEGlobalTools
Imports TORTERIO.TORTERIOGisDataset
Imports TORTERIO.TORTERIOGisDisplay
Imports System.Reflection

''' <summary>
''' Settings object for the polygon import. The fields are filled through the public properties,
''' usually from a property grid, and are read once per run by executeFunction, which never writes
''' them back. Marked Serializable so a configured step can be stored and reloaded with its string
''' fields intact.
''' </summary>
<Serializable()> Public Class AcScriptObjects_GIS_ShpImport_Polygon
    Inherits CBoxBase

    'Parameter und Property-Members
    'Geometrielayer
    Private pGeomLayer As String = "<<LAYNAME>>"
    ''' <summary>
    ''' Holds an internal key (MPOLYGON, HATCH or POLYLINE), not the label shown in the grid. Any
    ''' other value, including an empty one, leaves every fill flag off when the import runs.
    ''' </summary>
    Private pGeomType As String = "MPOLYGON"
    'Innenpunkt
    Private pCentroidType As String = "INSERT"
    ''' <summary>
    ''' Block name, text content, rotation and size are kept as strings so they can hold
    ''' &lt;&lt;FIELD&gt;&gt; placeholders as well as literal values. They are passed unchanged to
    ''' the display properties.
    ''' </summary>
    Private pCentroidBlockName As String = "<<BLOCKNAME>>"
    Private pCentroidTextContent As String = "<<FEATID>>"
    ''' <summary>
    ''' Rotation in degrees, used only for the INSERT and TEXT centroid types.
    ''' </summary>
    Private pCentroidRotateStr As String = "0"
    ''' <summary>
    ''' One value that serves as text height in TEXT mode and as the X, Y and Z block scale in
    ''' INSERT mode.
    ''' </summary>
    Private pCentroidSizeStr As String = "1"
    Private pCentroidSizeStrX As String = "1"
    Private pCentroidSizeStrY As String = "1"
    Private pCentroidSizeStrZ As String = "1"
    'Quelldaten
    Private pSourceFileName As String = "<<DrawingName>>.SHP"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' The language test is made each time the getter runs, so the returned text follows
            ' the current language rather than the language that was active when the object was
            ' created.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "SHP Import - Polygon" 'DE
            Else
                Return "SHP Import - Polygon"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "SHP Datensatz importieren (Polygon)" 'DE
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "SHP dataset import (Polygon)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name comes from a shared table indexed by the numeric language code, so
            ' both languages come from one lookup.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(LanguageCodeAsInt) 'DE + EN
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "SHP Import - Polygon" 'DE
            Else
                Return "SHP Import - Polygon"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the help text line by line. The second sentence explains that block attributes whose
    ''' names match shapefile columns are filled with that column's value.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim Result As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Result = "Diese Funktion importiert SHP-Daten (Polygon)."  'DE
            Result &= vbCrLf & "Attributive Daten können über Innenpunktdefinition als Blöcke, Texte oder Punkte generiert werden. Bei Blöcken werden Attribute mit gleichem Namen wie Attributsbez. im Shape automatisch ausgefüllt"
        Else
            Result = "This function imports SHP-objects (Polygon)."
            Result &= vbCrLf & "Attributes from the shape can be imported using the centroid definitions, ... imported as blocks, text or points. For block-attributes: if a block-attribute has the same name as an attribute in the shape-dataset the attribute will be filled automatically with that value."
        End If
        Return Result
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"  'alle
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-12-13"  'FIX
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2021-11-15"  'FIX
        End Get
    End Property

    ''' <summary>
    ''' Does no setup and simply reports success. The Try holds only an assignment, so the result is
    ''' True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim Result As Boolean = False
        Try
            Result = True
        Catch ex As Exception
            'Nix
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Runs in three gated stages: resolve the file name, load and type-check the dataset, then
    ''' draw. bOK starts True and is only ever set to False, so a failure in any stage skips every
    ''' later stage. Each failure is logged through MessageAdd2 in the current language and is then
    ''' reflected in the returned value.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        'Consistency Tests
        '------------------

        'Globale Variable 'AktivierungsCode' testen
        Dim bOK As Boolean = True
        '1- Test Answer: 
        If Me.IsActivated(Assembly.GetExecutingAssembly) Then

            ' Works on a local copy, so resolving placeholders or choosing a file in the dialog
            ' never changes the stored setting.
            Dim FileName As String = pSourceFileName
            Dim bUseFileDialog As Boolean = False
            ' An empty setting means the user is asked for the file. When getFileName returns
            ' True, the conversion and the extension and existence checks below are skipped, and
            ' FileName goes straight to the reader.
            If String.IsNullOrEmpty(FileName) Then
                'Test if file-Dialog should be used
                bUseFileDialog = GISGlobals.FileSelectTypeEditor_SHP_OPEN.getFileName("", FileName)
                ' A cancelled or failed dialog stops the run here. The message shows whatever
                ' FileName holds at this point.
                If bUseFileDialog = False Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    bOK = False
                End If
            End If
            ' Only a configured name is resolved here. The name is passed together with the
            ' drawing database, so a pattern like the default <<DrawingName>>.SHP can be turned
            ' into a path for this drawing.
            If bOK AndAlso bUseFileDialog = False Then
                Try
                    FileName = GISGlobals.convertFileName(FileName, AcadDoc.Database, TORTERIOMessaging.MsgTypes.ErrorsOnly)
                    ' The resolved name must be non-empty, end in .SHP (ToUpper makes the test
                    ' case-insensitive, so "parcels.shp" passes) and exist on disk. Otherwise the
                    ' run stops before any read is attempted.
                    If (String.IsNullOrEmpty(FileName) = False AndAlso FileName.ToUpper.EndsWith(".SHP") AndAlso My.Computer.FileSystem.FileExists(FileName) = True) Then
                        'Nix
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        bOK = False
                    End If
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    bOK = False
                End Try
            End If

            'Test if shp exists and read it
            Dim aDataset As TORTERIOGisDataset = Nothing
            If bOK Then
                Try
                    ' A Nothing result and a thrown exception are both reported as read errors. In
                    ' either case aDataset is not used further.
                    aDataset = TORTERIOGisDataset.getDatasetFromSHP(FileName, False)
                    If aDataset Is Nothing Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        bOK = False
                    Else
                        ' Point or line shapefiles are rejected here, because the display settings
                        ' below only configure polygon fill and centroid output.
                        If aDataset.GisGeomType <> GisType.Polygon Then
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Shape-Datei ist nicht vom Typ 'Polygon' ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("Type of Shape-file is not 'Polygon' ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                            End If
                            bOK = False
                        End If
                    End If
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    bOK = False
                End Try
            End If

            'Hauptfunktion
            '-----------------
            If bOK Then
                Try
                    ' Only DisplayPropertyItems(0) is changed; every other item keeps the generic
                    ' defaults. An empty layer setting keeps the default layer, while a non-empty
                    ' one, placeholders included, is used for both the outline layer and the fill
                    ' layer.
                    Dim aDisplayprops As GisDisplayProperties = TORTERIOGisConn.getGenericDispProps
                    'Init Displayproperties
                    If Not String.IsNullOrEmpty(pGeomLayer) Then aDisplayprops.DisplayPropertyItems(0).LayerName = pGeomLayer
                    If Not String.IsNullOrEmpty(pGeomLayer) Then aDisplayprops.DisplayPropertyItems(0).FillLayerName = pGeomLayer
                    ' All four fill flags are cleared first so that exactly one mode from the
                    ' Select below is enabled. An unrecognized geometry type leaves all of them
                    ' off.
                    aDisplayprops.DisplayPropertyItems(0).FillHatchUse = False
                    aDisplayprops.DisplayPropertyItems(0).FillMPolygonUse = False
                    aDisplayprops.DisplayPropertyItems(0).FillOutlineUse = False
                    aDisplayprops.DisplayPropertyItems(0).FillIslandlineUse = False
                    ' ToUpper lets a lower-case key such as "hatch" still match. The converter
                    ' itself always stores upper-case keys.
                    Select Case pGeomType.ToUpper
                        Case "MPOLYGON"
                            aDisplayprops.DisplayPropertyItems(0).FillMPolygonUse = True
                        Case "HATCH"
                            aDisplayprops.DisplayPropertyItems(0).FillHatchUse = True
                        ' Polyline mode draws the outer boundary and the island boundaries as
                        ' separate outlines instead of one filled object.
                        Case "POLYLINE"
                            aDisplayprops.DisplayPropertyItems(0).FillOutlineUse = True
                            aDisplayprops.DisplayPropertyItems(0).FillOutlineUse = True
                            aDisplayprops.DisplayPropertyItems(0).FillIslandlineUse = True
                        Case Else
                            'Nix, deactivated ALL
                    End Select

                    ' The centroid flags are reset in the same way. Because there is no Case Else,
                    ' an empty or unknown centroid type behaves like NONE and produces no centroid
                    ' object.
                    aDisplayprops.DisplayPropertyItems(0).BlockUse = False
                    aDisplayprops.DisplayPropertyItems(0).TextUse = False
                    aDisplayprops.DisplayPropertyItems(0).PointUse = False
                    Select Case pCentroidType.ToUpper
                        Case "INSERT"
                            aDisplayprops.DisplayPropertyItems(0).BlockUse = True
                            aDisplayprops.DisplayPropertyItems(0).BlockName = pCentroidBlockName
                            ' The single size string is written to all three block scale axes, so
                            ' a value of "2" scales the block by 2 in X, Y and Z. An empty string
                            ' keeps the generic default scale.
                            If Not String.IsNullOrEmpty(pCentroidSizeStr) Then aDisplayprops.DisplayPropertyItems(0).BlockScaleX = pCentroidSizeStr
                            If Not String.IsNullOrEmpty(pCentroidSizeStr) Then aDisplayprops.DisplayPropertyItems(0).BlockScaleY = pCentroidSizeStr
                            If Not String.IsNullOrEmpty(pCentroidSizeStr) Then aDisplayprops.DisplayPropertyItems(0).BlockScaleZ = pCentroidSizeStr
                            If Not String.IsNullOrEmpty(pCentroidRotateStr) Then aDisplayprops.DisplayPropertyItems(0).EntRotationDegree = pCentroidRotateStr
                        Case "TEXT"
                            aDisplayprops.DisplayPropertyItems(0).TextUse = True
                            aDisplayprops.DisplayPropertyItems(0).TextValue = pCentroidTextContent
                            ' The alignment is fixed for text centroids and cannot be changed
                            ' through the settings.
                            aDisplayprops.DisplayPropertyItems(0).TextAlignment = "MC"
                            If Not String.IsNullOrEmpty(pCentroidSizeStr) Then aDisplayprops.DisplayPropertyItems(0).TextSize = pCentroidSizeStr
                            If Not String.IsNullOrEmpty(pCentroidRotateStr) Then aDisplayprops.DisplayPropertyItems(0).EntRotationDegree = pCentroidRotateStr
                        ' Point centroids take no size or rotation settings.
                        Case "POINT"
                            aDisplayprops.DisplayPropertyItems(0).PointUse = True
                        Case "NONE"
                            'Nix, defaultsettings => Deakt
                    End Select

                    ' The drawing result becomes the overall result. The screen is refreshed only
                    ' when drawing succeeded, so a failed draw leaves the display as it was.
                    bOK = aDataset.drawObjects(AcadDoc, aDisplayprops, False)
                    If bOK Then
                        TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
                    End If
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Geometrie aus Shape.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error creating geometry from shape.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    bOK = False
                Finally
                End Try
            End If
        End If

        ' The caller gets False if any stage failed, otherwise the value returned by drawObjects.
        Return bOK
    End Function

    'Property Handling
    '*****************

    'Property max. Width: max 1-70

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Geometry Type")>
    <System.ComponentModel.Description("Object type to be used to create the polygons. " & vbCrLf & "Geometrietyp der für die zu erstellenden Polygone.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.TypeConverter(GetType(GISGeomTypeConverter))>
    Public Property GeomType() As String
        Get
            ' Returns the stored key. The grid shows the localized label through
            ' GISGeomTypeConverter.
            Return pGeomType
        End Get
        Set(ByVal Value As String)
            ' Null or empty values become "", and anything else is trimmed. An empty value
            ' disables all fill output at run time.
            If String.IsNullOrEmpty(Value) Then
                pGeomType = ""
            Else
                pGeomType = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' Lets the grid show a drop-down of localized geometry labels while the stored value stays a
    ''' language-independent key. The three arrays are parallel, so the entries at index i belong
    ''' together, for example "HATCH", "Hatch" and "Schraffur" at index 0.
    ''' </summary>
    Public Class GISGeomTypeConverter
        Inherits System.ComponentModel.StringConverter

        Private pGeomTypeVersionsToUse() As String = {"HATCH", "POLYLINE", "MPOLYGON"}
        Private pGeomTypeVersionsToShowEN() As String = {"Hatch", "Polyline", "MPolygon"}
        Private pGeomTypeVersionsToShowDE() As String = {"Schraffur", "Polylinie", "MPolygon"}
        Private pColl As Collection

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Exclusive means the grid offers only the drop-down entries and does not accept free
        ''' text.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The standard values are the internal keys. The grid shows them through ConvertTo, so the
        ''' user sees labels while ConvertFrom receives labels.
        ''' </summary>
        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        ''' <summary>
        ''' Maps a displayed label back to its key by exact, case-sensitive comparison with the
        ''' label list of the current language. For example, with a DE language code "Polylinie"
        ''' becomes "POLYLINE", while "polylinie" matches nothing and returns "".
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim Result As String = ""
            Dim bFound As Boolean = False
            For i = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    If pGeomTypeVersionsToShowDE(i) = CType(value, String) Then
                        Result = pGeomTypeVersionsToUse(i)
                        bFound = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(i) = CType(value, String) Then
                        Result = pGeomTypeVersionsToUse(i)
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Maps a stored key to the label for the current language. A key that is not in the list
        ''' yields "", so an empty field is shown.
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim Result As String = ""
            Dim bFound As Boolean = False
            For i = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If pGeomTypeVersionsToUse(i) = value.ToString Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Result = pGeomTypeVersionsToShowDE(i)
                    Else
                        Result = pGeomTypeVersionsToShowEN(i)
                    End If
                    bFound = True
                    Exit For
                End If
            Next
            Return Result
        End Function

    End Class

    ''' <summary>
    ''' The layer name may contain &lt;&lt;FIELD&gt;&gt; placeholders; they are stored and passed on
    ''' unchanged. An empty value means the generic default layer is used.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Geometry Layername")>
    <System.ComponentModel.Description("Layer to be used to create the polygons. This value can contain fieldnames from the shape like <<LAYNAME>>, if a column named 'LAYNAME' exists it will use the layer from that field" & vbCrLf & "Layer, auf welchem die Polygonobjekte zu erstellen sind. Hier kann man einen Feldnamen angeben in der Form <<LAYNAME>>, wenn diese Spalte 'LAYNAME' existiert, wird dieses als Layername verwendet.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GeomLayer() As String
        Get
            Return pGeomLayer
        End Get
        Set(ByVal Value As String)
            ' Null or empty values become "", and anything else is trimmed.
            If String.IsNullOrEmpty(Value) Then
                pGeomLayer = ""
            Else
                pGeomLayer = Value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores one of the four centroid keys. GISGeomCentroidTypeConverter converts them to and from
    ''' the displayed labels.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Centroid Type")>
    <System.ComponentModel.Description("Object type to be used as centroid. " & vbCrLf & "Geometrietyp der für das Innenpunktobjekt zu erzeugen ist.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.TypeConverter(GetType(GISGeomCentroidTypeConverter))>
    Public Property CentroidType() As String
        Get
            Return pCentroidType
        End Get
        Set(ByVal Value As String)
            If String.IsNullOrEmpty(Value) Then
                pCentroidType = ""
            Else
                pCentroidType = Value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as GISGeomTypeConverter, with four parallel entries. The NONE key is shown as
    ''' "None" or "ohne", so the user can turn centroids off explicitly.
    ''' </summary>
    Public Class GISGeomCentroidTypeConverter
        Inherits System.ComponentModel.StringConverter

        Private pGeomTypeVersionsToUse() As String = {"INSERT", "TEXT", "POINT", "NONE"}
        Private pGeomTypeVersionsToShowEN() As String = {"Block", "Text", "Point", "None"}
        Private pGeomTypeVersionsToShowDE() As String = {"Block", "Text", "Punkt", "ohne"}
        Private pColl As Collection

        Public Overrides Function GetStandardValuesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValuesExclusive(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function

        Public Overrides Function GetStandardValues(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New System.ComponentModel.TypeConverter.StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        ''' <summary>
        ''' Exact label match in the current language. For example, with a non-DE language code
        ''' "Point" becomes "POINT", and an unmatched label returns "", which executeFunction treats
        ''' like NONE.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
            Dim Result As String = ""
            Dim bFound As Boolean = False
            For i = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    If pGeomTypeVersionsToShowDE(i) = CType(value, String) Then
                        Result = pGeomTypeVersionsToUse(i)
                        bFound = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(i) = CType(value, String) Then
                        Result = pGeomTypeVersionsToUse(i)
                        bFound = True
                        Exit For
                    End If
                End If
            Next
            Return Result
        End Function

        ''' <summary>
        ''' Turns a stored key into its label for the current language. A key not in the list
        ''' returns "".
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            Dim Result As String = ""
            Dim bFound As Boolean = False
            For i = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If pGeomTypeVersionsToUse(i) = value.ToString Then
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Result = pGeomTypeVersionsToShowDE(i)
                    Else
                        Result = pGeomTypeVersionsToShowEN(i)
                    End If
                    bFound = True
                    Exit For
                End If
            Next
            Return Result
        End Function

    End Class

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Centroid Blockname")>
    <System.ComponentModel.Description("Blockname to be used (if Centroid Type is set to 'Block'). This value can contain fieldnames from the shape like <<BLNAME>> if the column 'BLNAME' exists and holds the blockname as attribute." & vbCrLf & "Blockname der als Innenpunktobjekt zu verwenden ist (wenn 'Block' gewählt ist). Hier kann man Feldnamen angeben in der Form <<BLNAME>>, wenn die Spalte 'BLNAME' existiert und Blocknamen enthält.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property GeomBlockName() As String
        Get
            Return pCentroidBlockName
        End Get
        Set(ByVal Value As String)
            ' Used only when the centroid type is INSERT. Other modes leave this value unused.
            pCentroidBlockName = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Centroid Text-Content")>
    <System.ComponentModel.Description("Textcontent to be created as centroid from fields, e.g. <<ID>>-<<AREA>> get's content of attributes 'ID' and 'AREA' to create a text from that." & vbCrLf & "Textinhalt für den Text als Innenpunktobjekt, der zu verwenden ist, aufgebaut auf Attributsbezeichnungen im SHP, z.B. <<ID>>-<<AREA>> verwendet die Shp-Spalten 'ID' und 'AREA' und setzt diese in den Text ein.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property CentroidTextContent() As String
        Get
            Return pCentroidTextContent
        End Get
        Set(ByVal Value As String)
            ' Used only in TEXT mode and passed on as the text value. The <<ID>>-style
            ' placeholders are kept as typed.
            pCentroidTextContent = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Centroid Rotation")>
    <System.ComponentModel.Description("Rotation of centroid object (degree), using fields as rotation value can be done using the syntax: <<FIELDNAME>>." & vbCrLf & "Drehung des Innenpunktobjekts (in Grad), sollte die Drehung aus Attributsdaten abgeleitet werden, dann bitte diesen Syntax verwenden: <<ATTBEZEICHNUNG>>")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property CentroidRotateStr() As String
        Get
            Return pCentroidRotateStr
        End Get
        Set(ByVal Value As String)
            ' An empty value keeps the generic default rotation, because executeFunction only
            ' copies non-empty strings.
            pCentroidRotateStr = Value.Trim
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Centroid Size/Scale")>
    <System.ComponentModel.Description("Size of centroid object (size for text, scale factor for block), using fields as scale value can be done using the syntax: <<FIELDNAME>>." & vbCrLf & "Größe bzw. Skalierung des Innenpunktobjekts (Größe bei Text, Skalierung bei Block), sollte die Skalierung aus Attributsdaten abgeleitet werden, dann bitte diesen Syntax verwenden: <<ATTBEZEICHNUNG>>")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property CentroidSizeStr() As String
        Get
            Return pCentroidSizeStr
        End Get
        Set(ByVal Value As String)
            ' The text height in TEXT mode and the block scale in INSERT mode. The separate
            ' X/Y/Z fields have no property here and are not read.
            pCentroidSizeStr = Value.Trim
        End Set
    End Property

    ''' <summary>
    ''' The DefaultValue matches the field's initial value, so the grid can mark a changed file name
    ''' and offer a reset to the default.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("<<DrawingName>>.SHP"),
          System.ComponentModel.DisplayName("FileName (to import from)"),
          System.ComponentModel.Description("Name of SHP-File to import. If not defined here CBox will ask for the filename while processing this module." & vbCrLf &
    "If '<<DrawingName>>' is part of this value the destination file will automatically be read from the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf & "Name der Importdatei (SHP), wenn kein Name angegeben ist, wird nach diesem gefragt, wenn dieses Modul ausgeführt wird. Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt."),
          System.ComponentModel.Category("Function-Details"),
          System.ComponentModel.Editor(GetType(GISGlobals.FileSelectTypeEditor_SHP_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SourceFileName() As String
        Get
            Return pSourceFileName
        End Get
        Set(ByVal Value As String)
            ' The trimmed value is stored before it is checked. A name with the wrong extension is
            ' still kept after the message box, and executeFunction rejects it later.
            pSourceFileName = Value.Trim
            If Value.Trim.Length = 0 Then
                'Nix
            ElseIf pSourceFileName.ToUpper.EndsWith(".SHP") = False Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to import from)' ist kein gültiger Typ (zulässig: *.SHP).")
                Else
                    MsgBox("File specified in 'FileName (to import from)' does not have an allowed extension (allowed: .SHP).")
                End If
            ElseIf My.Computer.FileSystem.FileExists(Value.Trim) = False Then
                'Nix: File not found 
                Return
            End If
        End Set
    End Property

End Class
