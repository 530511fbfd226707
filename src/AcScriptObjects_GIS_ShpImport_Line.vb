Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Xml.Serialization
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOGisDisplay
Imports TORTERIO.TORTERIOGisConn
Imports TORTERIO.TORTERIOGisDataset
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.CBox.TypeConverters
Imports CBoxToolsCAD.CBoxTypeConverters
Imports app = Bricscad.ApplicationServices.Application
Imports Line = Teigha.DatabaseServices.Line
Imports DBConstants = Teigha.DatabaseServices.OpenMode
Imports TORTERIO.CBox.GISGlobals

''' <summary>
''' Script module that reads a shape file and draws its line or polygon features into the given
''' drawing on a configurable layer.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_GIS_ShpImport_Line
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                'Eigenschaft, die bei Auswahl in Baumansicht angezeigt wird
                AcScriptItemName = "SHP Import - Linien"
            Else
                'Property displayed when selected in treeview
                AcScriptItemName = "SHP Import - Lines"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                AcScriptItemDescription = AcScriptItemGroupName & ": " & vbCrLf & "SHP Datensatz importieren (Linien)"
            Else
                AcScriptItemDescription = AcScriptItemGroupName & ": " & vbCrLf & "SHP dataset import (Lines)"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            AcScriptItemGroupName = CBoxToolsCAD.CBoxConstants.CBoxGroupName_GISDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            AcScriptItemEnabled = True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                'Eigenschaft, die bei Auswahl & Execute per Rechtsklick angezeigt wird
                'und auch in Exceltabellen verwendet wird 
                AcScriptItemName_DISPLAY = "SHP Import - Linien"
            Else
                'Property displayed when selected in treeview
                AcScriptItemName_DISPLAY = "SHP Import - Lines"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim xStr As String = ""

        If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            xStr = "Diese Funktion importiert SHP-Daten (Linien)."
            xStr &= vbCrLf & "Es werden Polylinien oder 3D-Polylinien erzeugt, je nach Typ des Shape-Files."
        Else
            xStr = "This function imports SHP-objects (Lines)."
            xStr &= vbCrLf & "There iwll be polylines or 3D-polylines generated, depending on the type of the shape-file."
        End If

        AcScriptItemDescriptionsLong = xStr
    End Function


    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            '* for all
            Return "*"

        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2019-12-13"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2019-12-13"
        End Get
    End Property

    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim retVal As Boolean = False

        Try
            retVal = True
        Catch ex As Exception
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' An inactive module returns True here without a message. The checks below log their error and
    ''' return False instead.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        executeFunction = True
        If (Not Me.IsActivated(Reflection.Assembly.GetExecutingAssembly)) Then
            Exit Function
        End If

        ' A stored property value is used first. The picker opens only when the value is empty.
        Dim sourceFileName As String = pSourceFileName
        Dim selectResult As Boolean = False

        'Datei auswählen
        If (String.IsNullOrEmpty(sourceFileName)) Then
            selectResult = FileSelectTypeEditor_SHP_OPEN.getFileName("", sourceFileName)
            If (selectResult = True) Then
                'Abgebrochen
            Else
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MessageAdd2("Keine gültiger Dateiname angegeben ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    MessageAdd2("No valid filename defined ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                executeFunction = False
            End If

        End If

        If (executeFunction = True) AndAlso (selectResult = False) Then
            Try
                ' Placeholders such as <<DrawingName>> are resolved against the drawing's database
                ' at this point, so the extension and existence checks below see the final path.
                sourceFileName = convertFileName(sourceFileName, AcadDoc.Database, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Warn)

                ' Only an existing file ending in .SHP, in any letter case, passes this check.
                If (Not String.IsNullOrEmpty(sourceFileName)) AndAlso (sourceFileName.ToUpper.EndsWith(".SHP")) AndAlso (My.Computer.FileSystem.FileExists(sourceFileName)) Then
                    'Datei existiert
                Else
                    If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        MessageAdd2("Keine gültiger Dateiname angegeben ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        MessageAdd2("No valid filename defined ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    executeFunction = False
                End If

            Catch ex As Exception
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MessageAdd2("Keine gültiger Dateiname angegeben ('" & sourceFileName & "').", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    MessageAdd2("No valid filename defined ('" & sourceFileName & "').", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                executeFunction = False
            End Try
        End If

        'import datasets ----------------------------------------------------------
        Dim currentDataSet As TORTERIOGisDataset
        ' The dataset stays Nothing on every failure path. Drawing runs only while executeFunction
        ' is still True, so the dataset is never used there while it is Nothing.
        currentDataSet = Nothing

        'read file ---------------------------------------------------------------------------------------------
        If (executeFunction = True) Then
            Try
                currentDataSet = getDatasetFromSHP(sourceFileName, False)

                If (currentDataSet Is Nothing) Then
                    If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        MessageAdd2("Error reading shape-file ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    executeFunction = False
                ElseIf (Not (currentDataSet.GisGeomType = TORTERIOGisDataset.GisType.Line OrElse currentDataSet.GisGeomType = TORTERIOGisDataset.GisType.Polygon)) Then
                    If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                        MessageAdd2("Shape-Datei ist nicht vom Typ 'Linie' oder 'Polygon' ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    Else
                        MessageAdd2("Type of Shape-file is not 'Line' or 'Polygon' ('" & sourceFileName & "').", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    End If
                    executeFunction = False
                End If
            Catch ex As Exception
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & sourceFileName & "').", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    MessageAdd2("Error reading shape-file ('" & sourceFileName & "').", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                executeFunction = False
            End Try

        End If


        'Abbruch oder Fehler ------------------------------------------------------
        If (executeFunction = True) Then
            Try
                ' Starts from the generic display settings, and only the layer of the first item
                ' is replaced.
                Dim x_GisDispProps As TORTERIOGisDisplay.GisDisplayProperties = TORTERIOGisConn.getGenericDispProps()
                ' An empty GeomLayer keeps the generic layer. A value like <<LAYNAME>> is passed
                ' on unchanged, and the property description says the shape column with that name
                ' then supplies the layer.
                If (Not String.IsNullOrEmpty(pGeomLayer)) Then 'LayNameField->{GeomLayer}
                    x_GisDispProps.DisplayPropertyItems(0).LayerName = pGeomLayer
                End If

                ' The drawing result becomes the module's return value. The screen is refreshed
                ' only when drawing succeeded.
                executeFunction = currentDataSet.drawObjects(AcadDoc, x_GisDispProps, False)

                If (executeFunction = True) Then
                    TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
                End If

            Catch ex As Exception
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MessageAdd2("Fehler bei Erstellung der Geometrie aus Shape.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    MessageAdd2("Error creating geometry from shape.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                executeFunction = False
            Finally
            End Try
        End If

    End Function
    ''' <summary>
    ''' The setter trims the value and stores Nothing as an empty string, which keeps the generic
    ''' layer at run time.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Geometry Layername")>
    <Description("Layer to be used for points. This value can contain fieldnames from the shape like <<LAYNAME>>, if a column named 'LAYNAME' exists it will use the layer from that field" & vbCrLf & "Layer, auf welchem die Punktobjekte zu erstellen sind. " _
                 & "Hier kann man einen Feldnamen angeben in der Form <<LAYNAME>>, wenn diese Spalte 'LAYNAME' existiert, wird dieses als Layername verwendet.")>
    <Category("Function-Details")>
    <EditorAttribute(GetType(CBoxToolsCAD.CBoxTypeConverters.FTextEditor), GetType(UITypeEditor))>
    Public Property GeomLayer As String
        Get
            Return pGeomLayer
        End Get
        Set(ByVal value As String)
            If (String.IsNullOrEmpty(value)) Then
                pGeomLayer = ""
            Else
                pGeomLayer = value.Trim
            End If
        End Set
    End Property
    ''' <summary>
    ''' By default the layer comes from a shape column named LAYNAME.
    ''' </summary>
    Dim pGeomLayer As String = "<<LAYNAME>>"
    Dim pGeomType As String = ""
    ''' <summary>
    ''' By default the module expects a shape file named after the drawing.
    ''' </summary>
    Dim pSourceFileName As String = "<<DrawingName>>.SHP"
    <Browsable(True)>
    <DisplayName("FileName (to import from)")>
    <Description("Name of SHP-File to import. If not defined here CBox will ask for the filename while processing this module." & vbCrLf & "If '<<DrawingName>>' is part of this value the destination file will automatically be read from the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf & "Name der Importdatei (SHP), wenn kein Name angegeben ist, wird nach diesem gefragt, wenn dieses Modul ausgeführt wird. Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt.")>
    <Category("Function-Details")>
    <DefaultValue("<<DrawingName>>.SHP")>
    <EditorAttribute(GetType(GISGlobals.FileSelectTypeEditor_SHP_OPEN), GetType(UITypeEditor))>
    Public Property SourceFileName As String
        Get
            Return pSourceFileName
        End Get
        Set(ByVal value As String)
            ' The value is always stored. A wrong extension only shows a message box, and an empty
            ' value means the file is asked for at run time.
            pSourceFileName = value.Trim
            If (value.Trim.Length = 0) Then

            ElseIf (Not pSourceFileName.ToUpper.EndsWith(".SHP")) Then
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MsgBox("Angegebener Dateiname 'FileName (to import from)' ist kein gültiger Typ (zulässig: *.SHP).")
                Else
                    MsgBox("File specified in 'FileName (to import from)' does not have an allowed extension (allowed: .SHP).")
                End If
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
            Else
            End If
        End Set
    End Property
End Class
