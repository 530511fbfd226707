' Imports point features from a shapefile into the open drawing as blocks, text or points, driven
' by settings the user edits in a property grid. executeFunction runs the stages in order: resolve
' the source file name, validate it, read the dataset and check that it holds points, then build
' display properties from the configured fields and let the dataset draw them. A single actRes
' flag links the stages, so each one runs only if every earlier one succeeded. Each failure is
' reported through MessageAdd2, in German or English depending on the language code. The nested
' converter maps the stored codes INSERT, TEXT and POINT to the labels shown in the grid.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

<Serializable()> Public Class AcScriptObjects_GIS_ShpImport_Point
    Inherits CBoxBase

    ''' <summary>
    ''' Like the block-name and text defaults, this is a field token in &lt;&lt;NAME&gt;&gt; form;
    ''' executeFunction passes it unchanged into the display properties.
    ''' </summary>
    Private pGeomLayer As String = "<<LAYNAME>>"
    Private pGeomType As String = ""
    Private pGeomBlockName As String = "<<BLOCKNAME>>"
    Private pGeomTextContent As String = "<<FEATID>>"
    ''' <summary>
    ''' Rotation and size are kept as strings so they can hold field tokens as well as numbers, e.g.
    ''' "45" or a &lt;&lt;FIELDNAME&gt;&gt; token.
    ''' </summary>
    Private pGeomRotateStr As String = "0"
    Private pGeomSizeStr As String = "1"
    ''' <summary>
    ''' No property here exposes these X/Y/Z fields and they are not read: GeomSizeStr gives the
    ''' text size and the block scale.
    ''' </summary>
    Private pGeomSizeStrX As String = "1"
    Private pGeomSizeStrY As String = "1"
    Private pGeomSizeStrZ As String = "1"

    ''' <summary>
    ''' Because this default is not empty, the file dialog in executeFunction appears only after the
    ''' user clears this value.
    ''' </summary>
    Private pSourceFileName As String = "<<DrawingName>>.SHP"

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' A language code starting with "DE" (any case) selects German; any other code falls
            ' back to English. The other localized members use the same test.
            If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcScriptItemName = "SHP Import - Punkt"
            Else
                AcScriptItemName = "SHP Import - Point"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' Builds "<group name>: " and then a line break before the localized description
                ' text.
                AcScriptItemDescription = Me.AcScriptItemGroupName & ": " + vbNewLine + "SHP Datensatz importieren (Punkt)"
            Else
                AcScriptItemDescription = Me.AcScriptItemGroupName & ": " + vbNewLine + "SHP dataset import (Point)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group label is looked up with the integer form of the language code, not the
            ' short string used elsewhere.
            AcScriptItemGroupName = CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(Me.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            AcScriptItemEnabled = True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                AcScriptItemName_DISPLAY = "SHP Import - Punkt"
            Else
                AcScriptItemName_DISPLAY = "SHP Import - Point"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmp As String = ""
        If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmp = "Diese Funktion importiert SHP-Daten (Punkt)."
            tmp = tmp + vbNewLine + "Diese können als Blöcke, Texte oder Punkte generiert werden. Bei Blöcken werden Attribute mit gleichem Namen wie Attributsbez. im Shape automatisch ausgefüllt"
        Else
            tmp = "This function imports SHP-objects (Point)."
            tmp = tmp + vbNewLine + "These can be imported as blocks, text or points. For block-attributes: if a block-attribute has the same name as an attribute in the shape-dataset the attribute will be filled automatically with that value."
        End If
        Return tmp
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            ModuleLimitedToCompanies = "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-12-10"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-12-10"
        End Get
    End Property

    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' The Try body only sets the flag, so this method always returns True.
        Dim actRes As Boolean = False
        Try
            actRes = True
        Catch ex As Exception

        End Try
        Return actRes
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' actRes starts True, so when the module is not activated below, nothing runs and the
        ' method still reports success.
        Dim actRes As Boolean = True

        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then

            Dim fileNameToImportFrom As String = pSourceFileName
            Dim tmpFilenameIsReady As Boolean = False
            ' An empty configured name falls back to the file dialog. If the dialog is cancelled,
            ' the message shows the possibly empty name and every later stage is skipped.
            If String.IsNullOrEmpty(fileNameToImportFrom) Then
                ' A file picked in the dialog sets tmpFilenameIsReady. That skips the
                ' convertFileName call and the extension and existence checks below, so only
                ' configured names go through them.
                If GISGlobals.FileSelectTypeEditor_SHP_OPEN.getFileName("", fileNameToImportFrom) Then
                    tmpFilenameIsReady = True
                Else
                    If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & fileNameToImportFrom & "').")
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & fileNameToImportFrom & "').")
                    End If
                    actRes = False
                End If
            End If
            ' FileName defined: Do sanity check for FileName (check if this is allowed filetype (*.shp) and if file exists)
            If actRes AndAlso tmpFilenameIsReady = False Then
                Try
                    ' convertFileName receives the drawing's database. Any exception it throws is
                    ' caught below and reported as an invalid name.
                    fileNameToImportFrom = GISGlobals.convertFileName(fileNameToImportFrom, AcadDoc.Database, MsgTypes.Automatic)
                    ' The extension test is case-insensitive through ToUpper, so "C:\data\pts.shp"
                    ' passes, while a name with no extension, or a missing file, fails.
                    If Not String.IsNullOrEmpty(fileNameToImportFrom) AndAlso fileNameToImportFrom.ToUpper.EndsWith(".SHP") AndAlso My.Computer.FileSystem.FileExists(fileNameToImportFrom) Then
                        ' filename looks valid ...
                    Else
                        If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & fileNameToImportFrom & "').")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & fileNameToImportFrom & "').")
                        End If
                        actRes = False
                    End If
                Catch ex As Exception
                    If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben ('" & fileNameToImportFrom & "').", ex)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid filename defined ('" & fileNameToImportFrom & "').", ex)
                    End If
                    actRes = False
                End Try
            End If

            ' Stays Nothing when reading fails. The drawing stage is guarded by actRes, so it
            ' never dereferences a Nothing dataset.
            Dim pGISDataset As TORTERIO.TORTERIOGisDataset = Nothing
            ' #### read data from Dataset 
            If actRes Then
                Try
                    ' Neuen GISDataset einlesen -----------------------------------------------------------------------
                    pGISDataset = TORTERIO.TORTERIOGisDataset.getDatasetFromSHP(fileNameToImportFrom, False)
                    If pGISDataset Is Nothing Then
                        If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & fileNameToImportFrom & "').")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & fileNameToImportFrom & "').")
                        End If
                        actRes = False
                    ElseIf Not pGISDataset.GisGeomType = TORTERIO.TORTERIOGisDataset.GisType.Point Then
                        If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Shape-Datei ist nicht vom Typ 'Point' ('" & fileNameToImportFrom & "').")
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Type of Shape-file is not 'Point' ('" & fileNameToImportFrom & "').")
                        End If
                        actRes = False
                    End If
                Catch ex As Exception
                    If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & fileNameToImportFrom & "').", ex)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & fileNameToImportFrom & "').", ex)
                    End If
                    actRes = False
                End Try
            End If


            ' ########################################################################################
            If actRes Then
                Try
                    ' 20181117: geoms are no longer section to be handled by dataset, they are handled on basis of the GenericDispProps ...

                    Dim genericDispProps As TORTERIO.TORTERIOGisDisplay.GisDisplayProperties = TORTERIO.TORTERIOGisConn.getGenericDispProps()

                    If Not String.IsNullOrEmpty(Me.pGeomLayer) Then genericDispProps.DisplayPropertyItems(0).LayerName = Me.pGeomLayer
                    If Not String.IsNullOrEmpty(Me.pGeomRotateStr) Then genericDispProps.DisplayPropertyItems(0).EntRotationDegree = Me.pGeomRotateStr
                    ' All three Use flags and the block name are reset before the Select Case, so
                    ' only the chosen type is enabled. If pGeomType matches none of the three
                    ' codes, for example the empty default, all three flags stay False.
                    genericDispProps.DisplayPropertyItems(0).BlockName = ""
                    genericDispProps.DisplayPropertyItems(0).BlockUse = False
                    genericDispProps.DisplayPropertyItems(0).TextUse = False
                    genericDispProps.DisplayPropertyItems(0).PointUse = False

                    Select Case Me.pGeomType
                        Case "INSERT"
                            genericDispProps.DisplayPropertyItems(0).BlockUse = True
                            If Not String.IsNullOrEmpty(Me.pGeomBlockName) Then genericDispProps.DisplayPropertyItems(0).BlockName = Me.pGeomBlockName
                            ' The same size string feeds X, Y and Z, so blocks always scale
                            ' uniformly: a size of "2" gives a scale of 2 on every axis.
                            If Not String.IsNullOrEmpty(Me.pGeomSizeStr) Then genericDispProps.DisplayPropertyItems(0).BlockScaleX = Me.pGeomSizeStr
                            If Not String.IsNullOrEmpty(Me.pGeomSizeStr) Then genericDispProps.DisplayPropertyItems(0).BlockScaleY = Me.pGeomSizeStr
                            If Not String.IsNullOrEmpty(Me.pGeomSizeStr) Then genericDispProps.DisplayPropertyItems(0).BlockScaleZ = Me.pGeomSizeStr
                        Case "TEXT"
                            genericDispProps.DisplayPropertyItems(0).TextUse = True
                            ' Unlike the other settings, the text content is assigned even when it
                            ' is empty.
                            genericDispProps.DisplayPropertyItems(0).TextValue = Me.pGeomTextContent
                            If Not String.IsNullOrEmpty(Me.pGeomSizeStr) Then genericDispProps.DisplayPropertyItems(0).TextSize = Me.pGeomSizeStr
                        Case "POINT"
                            ' Point output uses only the layer and rotation set above; size and
                            ' block name are ignored.
                            genericDispProps.DisplayPropertyItems(0).PointUse = True
                    End Select

                    ' draw geometries accordingly ....
                    actRes = pGISDataset.drawObjects(AcadDoc, genericDispProps, False)

                    If actRes Then
                        ' The screen is refreshed only after a successful draw.
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
                    End If
                Catch ex As Exception
                    ' This handler covers both the display-property setup and the drawing call.
                    If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Geometrie aus Shape.", ex)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating geometry from shape.", ex)
                    End If
                    actRes = False
                Finally
                End Try
            End If
        End If

        Return actRes
    End Function
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Geometry Type")>
    <System.ComponentModel.Description("Object type to be created. " & vbNewLine &
                                       "Geometrietyp der für die Punkte zu importieren ist.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.TypeConverter(GetType(GISGeomTypeConverter))>
    Public Property GeomType() As String
        Get
            Return pGeomType
        End Get
        Set(value As String)
            ' Nothing or an empty value becomes "", which leaves every Use flag False at
            ' execution.
            If String.IsNullOrEmpty(value) Then
                pGeomType = ""
            Else
                pGeomType = value.Trim
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Geometry Layername")>
    <System.ComponentModel.Description("Layer to be used for points. This value can contain fieldnames from the shape like <<LAYNAME>>, if a column named 'LAYNAME' exists it will use the layer from that field" & vbNewLine &
                                       "Layer, auf welchem die Punktobjekte zu erstellen sind. Hier kann man einen Feldnamen angeben in der Form <<LAYNAME>>, wenn diese Spalte 'LAYNAME' existiert, wird dieses als Layername verwendet.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property GeomLayer() As String
        Get
            Return pGeomLayer
        End Get
        Set(value As String)
            ' An empty layer name makes executeFunction keep the layer from the generic display
            ' properties.
            If String.IsNullOrEmpty(value) Then
                pGeomLayer = ""
            Else
                pGeomLayer = value.Trim
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Blockname")>
    <System.ComponentModel.Description("Blockname to be used (if 'Block' is selected). This value can contain fieldnames from the shape like <<BLNAME>> if the column 'BLNAME' exists and holds the blockname as attribute." & vbNewLine &
                                       "Blockname (wenn 'Block' gewählt ist). Hier kann man Feldnamen angeben in der Form <<BLNAME>>, wenn die Spalte 'BLNAME' existiert und Blocknamen enthält.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property GeomBlockName() As String
        Get
            Return pGeomBlockName
        End Get
        Set(value As String)
            ' An empty block name leaves BlockName at the "" that executeFunction sets before
            ' applying the geometry type.
            pGeomBlockName = value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Text-Content")>
    <System.ComponentModel.Description("Textcontent to be created from fields, e.g. <<ID>>-<<AREA>> get's content of attributes 'ID' and 'AREA' to create a text from that." & vbNewLine &
                                       "Textinhalt, der zu verwenden ist, aufgebaut auf Attributsbezeichnungen im SHP, z.B. <<ID>>-<<AREA>> verwendet die Shp-Spalten 'ID' und 'AREA' und setzt diese in den Text ein.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(Drawing.Design.UITypeEditor))>
    Public Property GeomTextContent() As String
        Get
            Return pGeomTextContent
        End Get
        Set(value As String)
            ' This string is copied into TextValue only when the geometry type is TEXT.
            pGeomTextContent = value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Rotation")>
    <System.ComponentModel.Description("Rotation of object (degree), using fields as rotation value can be done using the syntax: <<FIELDNAME>>." & vbNewLine &
                                       "Drehung (in Grad), sollte die Drehung aus Attributsdaten abgeleitet werden, dann bitte diesen Syntax verwenden: <<ATTBEZEICHNUNG>>")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property GeomRotateStr() As String
        Get
            Return Me.pGeomRotateStr
        End Get
        Set(value As String)
            ' An empty rotation keeps the generic EntRotationDegree, because executeFunction
            ' applies this value only when it is not empty.
            pGeomRotateStr = value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Size/Scale")>
    <System.ComponentModel.Description("Size of object (size for text, scale factor for block), using fields as scale value can be done using the syntax: <<FIELDNAME>>." & vbNewLine &
                                       "Größe bzw. Skalierung (Größe bei Text, Skalierung bei Block), sollte die Skalierung aus Attributsdaten abgeleitet werden, dann bitte diesen Syntax verwenden: <<ATTBEZEICHNUNG>>")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property GeomSizeStr() As String
        Get
            Return Me.pGeomSizeStr
        End Get
        Set(value As String)
            ' The one value serves as text height for TEXT and as the X/Y/Z block scale for
            ' INSERT; when empty, both keep their generic values.
            pGeomSizeStr = value.Trim
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DefaultValue("<<DrawingName>>.SHP")>
    <System.ComponentModel.DisplayName("FileName (to import from)")>
    <System.ComponentModel.Description("Name of SHP-File to import. If not defined here CBox will ask for the filename while processing this module." & vbNewLine &
                                       "If '<<DrawingName>>' is part of this value the destination file will automatically be read from the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbNewLine &
                                       "Name der Importdatei (SHP), wenn kein Name angegeben ist, wird nach diesem gefragt, wenn dieses Modul ausgeführt wird. Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt.")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(GISGlobals.FileSelectTypeEditor_SHP_OPEN), GetType(Drawing.Design.UITypeEditor))>
    Public Property SourceFileName() As String
        Get
            Return pSourceFileName
        End Get
        Set(value As String)
            ' The trimmed value is stored before it is checked, so a name with a wrong extension
            ' is kept even though a warning box appears. An empty value is accepted silently and
            ' leads to the file dialog at execution.
            pSourceFileName = value.Trim
            If value.Trim.Length = 0 Then
            ElseIf Not pSourceFileName.ToUpper.EndsWith(".SHP") Then
                If Me.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to import from)' ist kein gültiger Typ (zulässig: *.SHP).")
                Else
                    MsgBox("File specified in 'FileName (to import from)' does not have an allowed extension (allowed: .SHP).")
                End If
            ElseIf My.Computer.FileSystem.FileExists(value.Trim()) = False Then
                ' File does not exist
            End If
        End Set
    End Property

    ' DropDownListe für Geometrietypen 
    Public Class GISGeomTypeConverter
        Inherits ComponentModel.StringConverter
        ''' <summary>
        ''' The three arrays are parallel: the same index links each internal code to its English
        ''' and German label, so they must keep the same order and length.
        ''' </summary>
        Private pGeomTypeVersionsToUse As String() = {"INSERT", "TEXT", "POINT"}
        Private pGeomTypeVersionsToShowEN As String() = {"Block", "Text", "Point"}
        Private pGeomTypeVersionsToShowDE As String() = {"Block", "Text", "Punkt"}

        Private pColl As Collection
        ''' <summary>
        ''' Supported plus exclusive makes the grid show a closed dropdown with no free text entry.
        ''' </summary>
        Public Overrides Function GetStandardValuesSupported(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValuesExclusive(context As ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        Public Overrides Function GetStandardValues(context As ComponentModel.ITypeDescriptorContext) As ComponentModel.TypeConverter.StandardValuesCollection
            ' The grid receives the internal codes here and shows each one through ConvertTo.
            Return New ComponentModel.TypeConverter.StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function

        Public Overrides Function ConvertFrom(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo,
       ByVal value As Object) As Object
            ' Converts the string from display to real value
            Dim tmp As String = ""
            Dim wasFound As Boolean = False
            ' Finds the label in the current language's array and returns the code at the same
            ' index, e.g. "Punkt" in German or "Point" in English gives "POINT". A label that is
            ' not found returns "".
            For ictr As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    If pGeomTypeVersionsToShowDE(ictr) = CStr(value) Then
                        tmp = pGeomTypeVersionsToUse(ictr)
                        wasFound = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(ictr) = CStr(value) Then
                        tmp = pGeomTypeVersionsToUse(ictr)
                        wasFound = True
                        Exit For
                    End If
                End If
            Next
            Return tmp
        End Function

        Public Overrides Function ConvertTo(context As ComponentModel.ITypeDescriptorContext, culture As Globalization.CultureInfo,
        ByVal value As Object, ByVal destinationType As Type) As Object
            ' Converts the real string value to the shown string value
            Dim tmp As String = ""
            Dim wasFound As Boolean = False
            ' Maps a stored code to the label for the current language, e.g. "INSERT" to "Block".
            ' destinationType is not consulted, and an unknown code, including "", is shown as an
            ' empty label.
            For ictr As Integer = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If pGeomTypeVersionsToUse(ictr) = value.ToString Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        tmp = pGeomTypeVersionsToShowDE(ictr)
                    Else
                        tmp = pGeomTypeVersionsToShowEN(ictr)
                    End If
                    wasFound = True
                    Exit For
                End If
            Next
            Return tmp
        End Function

    End Class

End Class
