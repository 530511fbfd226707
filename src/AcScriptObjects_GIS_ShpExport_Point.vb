' Exports point-like CAD objects (block inserts, texts or points) from the open drawing into a SHP
' point dataset. The private fields hold the settings that the property grid edits through the
' public properties. executeFunction reads those fields: it builds a layer filter, selects objects
' either by block name or by object type, and adds each valid, non-erased object to a point
' dataset. It then resolves the destination file name, optionally builds PRJ content from the EPSG
' code, and saves. User-facing strings switch between German and English on the language code, and
' the nested converter maps stored type keywords to the labels the grid shows.
Imports TD = Teigha.DatabaseServices
Imports TGeom = Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Imports TORTERIO.CBox.CBoxToolsCAD.CBoxTypeConverters.FTextEditor

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design

<Serializable()> Public Class AcScriptObjects_GIS_ShpExport_Point
    Inherits CBoxBase

    ''' <summary>
    ''' Layer filter for the selection. It is written with ';' separators, and executeFunction turns
    ''' them into ',' before selecting. The default "*" matches every layer.
    ''' </summary>
    Private pGeomLayerPoint As String = "*"
    ''' <summary>
    ''' Stored type keyword, normally one of the converter's values. Only the exact string "INSERT"
    ''' switches to block-name selection. Any other value, including the empty default, is passed as
    ''' an object-type filter.
    ''' </summary>
    Private pGeomTypePoint As String = ""
    ''' <summary>
    ''' Read only when the type is "INSERT". An empty value is widened to "*" at export time.
    ''' </summary>
    Private pGeomBlockNames As String = ""
    ''' <summary>
    ''' The placeholder is left in the string as is and handed to GISGlobals.convertFileName when
    ''' the export runs.
    ''' </summary>
    Private pDestFileName As String = "<<DrawingName>>.SHP"
    Private pDestFileOverwrite As Boolean = False
    ''' <summary>
    ''' -1 means no PRJ content. Only positive values reach getPrjContent, and the setter admits
    ''' only a fixed list of codes.
    ''' </summary>
    Private pDestEpsgCode As Integer = -1
    ''' <summary>
    ''' Passed as the last argument of addRecord for every selected object.
    ''' </summary>
    Private pGeomBlockExportTextValues As Boolean = False

    ''' <summary>
    ''' Small holder that pairs an insertion point with the entity reference it belongs to.
    ''' </summary>
    Private Class myLabel
        Friend pInsPnt As New Teigha.Geometry.Point3d
        Friend pEnt As TD.Entity = Nothing

        ''' <summary>
        ''' Ent is ByRef, but only the reference is stored. Reassigning pEnt later does not affect
        ''' the caller's variable.
        ''' </summary>
        Public Sub New(ByVal InsPnt As TGeom.Point3d, ByRef Ent As TD.Entity)
            pInsPnt = InsPnt
            pEnt = Ent
        End Sub
    End Class

    ''' <summary>
    ''' The language check is a prefix test on the upper-cased short code, so "de" and "DE-AT" both
    ''' select German.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "SHP Export - Punkt"
            Else
                Return "SHP Export - Point"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name comes first, followed by a line break, so the description shows the group on
    ''' its own line.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "SHP Datensatz exportieren (Punkt)"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "SHP dataset export (Point)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike the other texts, the group name is looked up with the numeric language code rather
    ''' than the "DE" prefix test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "SHP Export - Punkt"
            Else
                Return "SHP Export - Point"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns one localized sentence that ends with a line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim pDescription As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            pDescription = "Diese Funktion exportiert CAD-Daten aus Modellbereich in einen SHP-Datensatz (Punkt)." & vbNewLine
        Else
            pDescription = "This function exports CAD-objects from the modelspace to a SHP dataset (Point)." & vbNewLine
        End If
        Return pDescription
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-12-10"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2020-02-27"
        End Get
    End Property

    ''' <summary>
    ''' The Try body only sets the flag, so the function returns True.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim pFunctionOK As Boolean = False
        Try

            'its ok when we got here
            pFunctionOK = True
        Catch ex As System.Exception
        End Try

        Return pFunctionOK
    End Function
    ''' <summary>
    ''' If IsActivated is False, nothing runs and True is returned, because pFunctionOK starts as
    ''' True. Otherwise the result is False on any reported problem or exception. The document lock
    ''' and the transaction are always released in Finally.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean

        Dim pFunctionOK As Boolean = True

        Dim pTrans As TD.Transaction = Nothing
        Dim pDWGLock As DocumentLock = Nothing

        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly) = True Then
            Try

                ' The lock is taken before the transaction starts and is released after the
                ' transaction is disposed.
                pDWGLock = AcadDoc.LockDocument
                pTrans = AcadDoc.Database.TransactionManager.StartTransaction()

                ' An empty, unnamed point dataset. It is filled only through addRecord below.
                Dim pGisDataset As New TORTERIOGisDataset("", TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.None)

                ' For example, "0;Points*" becomes "0,Points*", the comma-separated form handed to
                ' both selection helpers.
                Dim myLayerFilter As String = pGeomLayerPoint.Replace(";", ",")

                Dim pSelset As Bricscad.EditorInput.SelectionSet = Nothing
                ' The comparison is exact and case-sensitive. The converter's combined
                ' "INSERT,TEXT,POINT" does not match, so it goes to the object-type branch as a
                ' comma list.
                If pGeomTypePoint = "INSERT" Then
                    Dim myBlocknames As String = pGeomBlockNames.Replace(";", ",").Trim
                    ' Trim runs after the replace, so a value of only spaces also falls back to
                    ' "*", meaning all block names.
                    If String.IsNullOrEmpty(myBlocknames) Then myBlocknames = "*"
                    pSelset = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, myBlocknames, myLayerFilter, True, False, "")
                Else
                    ' An empty type string is passed through unchanged. What it selects depends on
                    ' the helper.
                    pSelset = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, pGeomTypePoint, myLayerFilter, True, False, "")
                End If
                If pSelset Is Nothing = False Then
                    If pSelset.GetObjectIds.Length > 0 Then
                        For Each pObjId In pSelset.GetObjectIds
                            ' Ids that are invalid or erased are skipped silently. They do not
                            ' count toward the "no objects" message below.
                            If pObjId.IsValid = True Then
                                If pObjId.IsErased = False Then
                                    ' Each object is read inside the open transaction. The final
                                    ' flag asks for text values from within blocks as well as
                                    ' attributes.
                                    pGisDataset.addRecord(pTrans, pObjId, True, True, True, pGeomBlockExportTextValues)
                                End If
                            End If
                        Next
                    End If
                End If

                If pGisDataset Is Nothing = False Then
                    ' An empty dataset, meaning nothing matched or everything was skipped, is
                    ' reported as "no objects" and makes the function return False.
                    If pGisDataset.Count > 0 Then

                        Dim myDestFilename As String = pDestFileName
                        ' The check ignores case. "out" becomes "out.shp", while "Out.SHP" is left
                        ' unchanged.
                        If myDestFilename.ToUpper.EndsWith(".SHP") = False Then
                            myDestFilename = myDestFilename & ".shp"
                        End If

                        ' The converted name is used only if it is non-empty. An empty result goes
                        ' to the "no valid filename" branch.
                        myDestFilename = GISGlobals.convertFileName(myDestFilename, AcadDoc.Database, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL)

                        If String.IsNullOrEmpty(myDestFilename) = False Then

                            Dim myPrjContent As String = ""
                            ' With the default -1, an empty PRJ string is passed to the save call.
                            If pDestEpsgCode > 0 Then
                                myPrjContent = GISGlobals.getPrjContent(pDestEpsgCode)
                            End If

                            ' The overwrite setting goes straight to the save. No extra
                            ' confirmation happens here.
                            pGisDataset.saveDatasetToSHP(myDestFilename, pDestFileOverwrite, True, True, True, myPrjContent)
                        Else
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine gültiger Dateiname angegeben.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                            Else
                                TORTERIOTools.TORTERIOMessaging.MessageAdd2("No valid filename defined.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                            End If
                            pFunctionOK = False
                        End If

                    Else
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Objekte lt. Layer und Objekttyp vorhanden.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("No objects found matching layer And objecttype filter.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                        End If
                        pFunctionOK = False
                    End If
                End If


                ' The commit happens only when every step succeeded. Otherwise the transaction is
                ' disposed without a commit in Finally, which discards it.
                If pFunctionOK = True Then
                    pTrans.Commit()
                End If

            Catch ex As System.Exception
                ' Any exception in the export path produces this message with the exception
                ' attached and sets the result to False.
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ALL, False, Nothing)
                End If
                pFunctionOK = False
            Finally

                ' Runs on success, failure and exception alike, so neither the transaction nor the
                ' lock stays open.
                If pTrans Is Nothing = False Then
                    pTrans.Dispose()
                    pTrans = Nothing
                End If

                If pDWGLock Is Nothing = False Then
                    pDWGLock.Dispose()
                End If
            End Try
        End If

        Return pFunctionOK
    End Function

    'GEOMTYPE
    Public Class GISGeomTypeConverter
        Inherits StringConverter

        ''' <summary>
        ''' These three arrays run in parallel by index. Stored keyword i is shown as label i, for
        ''' example "POINT" as "Punkt" in German, and "INSERT,TEXT,POINT" as "*".
        ''' </summary>
        Private pGeomTypeVersionsToUse() As String = {"INSERT", "TEXT", "POINT", "INSERT,TEXT,POINT"}
        Private pGeomTypeVersionsToShowEN() As String = {"Block", "Text", "Point", "*"}
        Private pGeomTypeVersionsToShowDE() As String = {"Block", "Text", "Punkt", "*"}

        Private pColl As Collection

        Public Overrides Function GetStandardValuesSupported(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Exclusive values make the grid offer a drop-down list only, with no free text.
        ''' </summary>
        Public Overrides Function GetStandardValuesExclusive(context As System.ComponentModel.ITypeDescriptorContext) As Boolean
            Return True
        End Function
        ''' <summary>
        ''' The standard values are the stored keywords. The grid then shows each one through
        ''' ConvertTo as its localized label.
        ''' </summary>
        Public Overrides Function GetStandardValues(context As System.ComponentModel.ITypeDescriptorContext) As System.ComponentModel.TypeConverter.StandardValuesCollection
            Return New StandardValuesCollection(pGeomTypeVersionsToUse)
        End Function
        ''' <summary>
        ''' Turns a shown label back into its stored keyword by matching it in the label array for
        ''' the current language. An unmatched label returns "", which the GeomTypePoint setter
        ''' stores as an empty type.
        ''' </summary>
        Public Overrides Function ConvertFrom(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            Dim pOutValue As String = ""
            Dim pDoneOK As Boolean = False
            For iCnt = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    If pGeomTypeVersionsToShowDE(iCnt) = CStr(value) Then
                        pOutValue = pGeomTypeVersionsToUse(iCnt)
                        pDoneOK = True
                        Exit For
                    End If
                Else
                    If pGeomTypeVersionsToShowEN(iCnt) = CStr(value) Then
                        pOutValue = pGeomTypeVersionsToUse(iCnt)
                        pDoneOK = True
                        Exit For
                    End If
                End If
            Next
            Return pOutValue
        End Function
        ''' <summary>
        ''' Turns a stored keyword into its localized label. A keyword not in the list, such as the
        ''' empty default, is shown as "".
        ''' </summary>
        Public Overrides Function ConvertTo(context As System.ComponentModel.ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
            Dim pOutValue As String = ""
            Dim pDoneOK As Boolean = False
            For iCnt = pGeomTypeVersionsToUse.GetLowerBound(0) To pGeomTypeVersionsToUse.GetUpperBound(0)
                If pGeomTypeVersionsToUse(iCnt) = value.ToString Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        pOutValue = pGeomTypeVersionsToShowDE(iCnt)
                    Else
                        pOutValue = pGeomTypeVersionsToShowEN(iCnt)
                    End If
                    pDoneOK = True
                    Exit For
                End If
            Next
            Return pOutValue
        End Function
    End Class

    ''' <summary>
    ''' Null and empty values become "", and others are trimmed. For example, " INSERT " is stored
    ''' as "INSERT", so it still matches the exact check in executeFunction.
    ''' </summary>
    <Browsable(True),
    DisplayName("Point Geometry Type"),
    Description("Type of geometry to be selected as lines. " & vbNewLine & "Geometrietyp der Linien, der zu selektieren ist."),
    Category("Function-Details"),
    TypeConverter(GetType(GISGeomTypeConverter))> Public Property GeomTypePoint As String
        Get
            Return pGeomTypePoint
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) = True Then
                pGeomTypePoint = ""
            Else
                pGeomTypePoint = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored trimmed with ';' separators. The conversion to ',' and the "*" fallback for empty
    ''' happen only at export time.
    ''' </summary>
    <Browsable(True),
    DisplayName("Blocknames"),
    Description("If Point-Geometry-Type is block then you can define the blocknames to be filtered here (wildchar allowed, multiple names separated by ;)." & vbNewLine & "Wenn der Geometrietyp = Block ist, dann kann hier definiert werden, welche Blocknamen selektiert werden (Wildchar zulässig, Mehrfachangaben mit ; getrennt)."),
    Category("Function-Details")> Public Property BlockNames As String
        Get
            Return pGeomBlockNames
        End Get
        Set(ByVal value As String)
            pGeomBlockNames = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' Copied into addRecord's last argument for every record, whatever the geometry type.
    ''' </summary>
    <Browsable(True),
    DefaultValue(False),
    DisplayName("Block - Export Text"),
    Description("If Point Geometry Type is block then we can export not just attributes inside the block, but also text content from inside the block definition." & vbNewLine & "Wenn der Point Geometry Type = Block ist, dann kann hier definiert werden, dass nicht nur Attributwerte, sondern auch Textwerte innerhalb des Block exportiert werden."),
    Category("Function-Details")> Public Property BlockExpertTextValuesToo As Boolean
        Get
            Return pGeomBlockExportTextValues
        End Get
        Set(ByVal value As Boolean)
            pGeomBlockExportTextValues = value
        End Set
    End Property

    ''' <summary>
    ''' Null and empty values become "", and anything else is trimmed. An empty filter is passed on
    ''' as is and is not widened to "*".
    ''' </summary>
    <Browsable(True),
    DisplayName("Point Geometry Layers"),
    Description("Layer of geometry objects to be exported (wildchar allowed, multiple layernames separated by ';'). " & vbNewLine & "Layer der Polygonobjekte, die zu exportieren sind (Wildchar zulässig, Mehrfachangaben mit ';' getrennt)."),
    Category("Function-Details"),
    Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(UITypeEditor))> Public Property GeomLayerPoint As String
        Get
            Return pGeomLayerPoint
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) = True Then
                pGeomLayerPoint = ""
            Else
                pGeomLayerPoint = value.Trim
            End If
        End Set
    End Property

    ''' <summary>
    ''' The trimmed value is stored before any check. A wrong extension only shows a warning box and
    ''' does not reject the value, and the export adds ".shp" anyway.
    ''' </summary>
    <Browsable(True),
    DefaultValue("<<DrawingName>>.SHP"),
    DisplayName("FileName (to save to)"),
    Description("Name of SHP-File to be created." & vbNewLine & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbNewLine & "Name der Exportdatei (SHP). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist."),
    Category("Function-Details"),
    Editor(GetType(GISGlobals.FileSelectTypeEditor_SHP_CREATE), GetType(UITypeEditor))> Public Property DestFileName As String
        Get
            Return pDestFileName
        End Get
        Set(ByVal value As String)
            pDestFileName = value.Trim
            If value.Trim.Length = 0 Then
                Exit Property
            Else
                If pDestFileName.ToUpper.EndsWith(".SHP") = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        MsgBox("Angegebener Dateiname 'FileName (to save to)' ist kein gültiger Typ (zulässig: *.SHP).")
                    Else
                        MsgBox("File specified in 'FileName (to save to)' does not have an allowed extension (allowed: .SHP).")
                    End If
                Else
                    If My.Computer.FileSystem.FileExists(value.Trim) = False Then
                        Exit Property
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only -1 and the five codes listed below are accepted. Any other value shows a message box
    ''' and keeps the previous code.
    ''' </summary>
    <Browsable(True),
    DisplayName("PRJ-EPSGCode"),
    Description("EPSG Code to create PRJ File (-1 for no PRJ-File)." & vbNewLine & "EPSG-Code um das PRJ-File zu erzeugen (-1 wenn kein PRJ-FIle erzeugt werden soll)."),
    Category("Function-Details")> Public Property DestEpsgCode As Integer
        Get
            Return pDestEpsgCode
        End Get
        Set(ByVal value As Integer)
            Select Case value
                Case -1
                    pDestEpsgCode = value
                Case 3844
                    pDestEpsgCode = value
                Case 31254
                    pDestEpsgCode = value
                Case 31255
                    pDestEpsgCode = value
                Case 31256
                    pDestEpsgCode = value
                Case 31468
                    pDestEpsgCode = value
                Case Else
                    MsgBox("EPSGCode " & value.ToString & " not supported yet.")
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Passed directly as the overwrite argument of saveDatasetToSHP.
    ''' </summary>
    <Browsable(True),
    DefaultValue(False),
    DisplayName("File overwrite"),
    Description("Flag to define if an existing file should be overwritten / Flag für automatisch überschreiben (ohne Rückfrage)."),
    Category("Function-Details")> Public Property DestFileOverwrite As Boolean
        Get
            Return pDestFileOverwrite
        End Get
        Set(ByVal value As Boolean)
            pDestFileOverwrite = value
        End Set
    End Property

End Class
