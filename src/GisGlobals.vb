' Holds shared helpers for GIS export and import work on a CAD drawing: WKT projection text for a
' few EPSG codes, output file name resolution against the drawing's own path, and two
' property-grid editors for picking SHP files. convertFileName reads the drawing's Filename from
' the passed Database, so the drawing must be saved for placeholder names to resolve. The two
' editors follow the same steps: seed the dialog from the current value, set a language-dependent
' filter, show the dialog modally, and return either the chosen path or the unchanged value.
' Messages and filter labels switch to German when LanguageCodeShort starts with "DE".
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TE = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageTextConvert

''' <summary>
''' Only shared members and nested editor classes, so it is used without creating an instance.
''' </summary>
Public Class GISGlobals


#Region "      Additions"

    ''' <summary>
    ''' Return content of the PRJ file related to the specified EPSG.
    ''' </summary>
    ''' <param name="EPSGCode">descipe EPSG you want ...</param>
    Public Shared Function getPrjContent(ByVal EPSGCode As Integer) As String
        Dim ret As String = ""

        ' Each supported code maps to a fixed ESRI-style WKT string, the text a .prj file beside a
        ' shapefile holds; the caller writes it out unchanged.
        Select Case EPSGCode
            Case 31254
                ret = "PROJCS[""MGI_Austria_GK_West"",GEOGCS[""GCS_MGI"",DATUM[""D_MGI"",SPHEROID[""Bessel_1841"",6377397.155,299.15281535],TOWGS84[577.3260,90.1290,463.9190,-5.137000,-1.474000,-5.297000,2.42320000]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",0.000],PARAMETER[""False_Northing"",-5000000.000],PARAMETER[""Scale_Factor"",1.000000000000],PARAMETER[""Central_Meridian"",10.33333333333333],PARAMETER[""Latitude_Of_Origin"",0.00000000000000],UNIT[""Meter"",1.00000000000000]]"
            Case 31255
                ret = "PROJCS[""MGI_Austria_GK_Central"",GEOGCS[""GCS_MGI"",DATUM[""D_MGI"",SPHEROID[""Bessel_1841"",6377397.155,299.15281535],TOWGS84[577.3260,90.1290,463.9190,-5.137000,-1.474000,-5.297000,2.42320000]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",0.000],PARAMETER[""False_Northing"",-5000000.000],PARAMETER[""Scale_Factor"",1.000000000000],PARAMETER[""Central_Meridian"",13.33333333333333],PARAMETER[""Latitude_Of_Origin"",0.00000000000000],UNIT[""Meter"",1.00000000000000]]"
            Case 31256
                ret = "PROJCS[""MGI_Austria_GK_East"",GEOGCS[""GCS_MGI"",DATUM[""D_MGI"",SPHEROID[""Bessel_1841"",6377397.155,299.15281535],TOWGS84[577.3260,90.1290,463.9190,-5.137000,-1.474000,-5.297000,2.42320000]],PRIMEM[""Greenwich"",0],UNIT[""Degree"",0.017453292519943295]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",0.000],PARAMETER[""False_Northing"",-5000000.000],PARAMETER[""Scale_Factor"",1.000000000000],PARAMETER[""Central_Meridian"",16.33333333333333],PARAMETER[""Latitude_Of_Origin"",0.00000000000000],UNIT[""Meter"",1.00000000000000]]"
            Case 31468
                ret = "PROJCS[""DHDN_3_Degree_Gauss_Zone_4"",GEOGCS[""GCS_Deutsches_Hauptdreiecksnetz"",DATUM[""D_Deutsches_Hauptdreiecksnetz"",SPHEROID[""Bessel_1841"",6377397.155,299.1528128]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Gauss_Kruger""],PARAMETER[""False_Easting"",4500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",12.0],PARAMETER[""Scale_Factor"",1.0],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
            Case 3844
                ret = "PROJCS[""Pulkovo_1942_Adj_58_Stereo_70"",GEOGCS[""GCS_Pulkovo_1942_Adj_1958"",DATUM[""D_Pulkovo_1942_Adj_1958"",SPHEROID[""Krasovsky_1940"",6378245.0,298.3]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Double_Stereographic""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",500000.0],PARAMETER[""Central_Meridian"",25.0],PARAMETER[""Scale_Factor"",0.99975],PARAMETER[""Latitude_Of_Origin"",46.0],UNIT[""Meter"",1.0]]"
            ' Unknown codes still return a non-empty string, so callers must compare against the
            ' "Not supported: " prefix rather than test for an empty result; for example 4326
            ' yields "Not supported: 4326".
            Case Else
                ret = "Not supported: " & EPSGCode.ToString
        End Select


        Return ret
    End Function

    ''' <summary>
    ''' convert a </summary>
    ''' <param name="FileName">filename including "file open dialog saved variables": <<DrawingName>>. e.g: "D:\<<DrawingName>>.jpg"</param>
    ''' <param name="AcadDocDB">Database of the CAD Document</param>
    ''' <returns>filename of filename with <<DrawingName>> replace by drawingpath/drawingname</returns>
    Friend Shared Function convertFileName(ByVal FileName As String, ByRef AcadDocDB As Database, ErrMsgType As MsgTypes) As String
        ' An empty return signals that the name could not be resolved; otherwise the result is a
        ' full path.
        Dim retStr As String = FileName

        ' The placeholder check ignores case, so "<<DrawingName>>" and "<<DRAWINGNAME>>" both
        ' match.
        If retStr.ToUpper.Contains("<<DRAWINGNAME>>") Then
            ' An unsaved drawing has no ".dwg" file name, so there is no folder or base name to
            ' substitute.
            If AcadDocDB.Filename.ToUpper.EndsWith(".DWG") Then
                Dim DwgPath As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName
                Dim DwgName As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).Name
                ' Strips the 4-character extension: "Plan.dwg" becomes "Plan".
                If DwgName.ToUpper.EndsWith(".DWG") Then DwgName = Left(DwgName, DwgName.Length - 4)

                ' The name is split around the placeholder and the drawing name is put between the
                ' two pieces; for drawing C:\Work\Plan.dwg and file name "<<DRAWINGNAME>>.SHP" the
                ' pieces are "" and ".SHP", giving "C:\Work\Plan.SHP".
                Dim lPreName() As String = Split(retStr.ToUpper, "<<DRAWINGNAME>>")
                retStr = My.Computer.FileSystem.CombinePath(DwgPath, lPreName(0) & DwgName & lPreName(1))
            Else
                ' The message text is picked from the UI language, while ErrMsgType lets the
                ' caller choose how the message is reported.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Aktuelle DWG nicht gesichert, daher hat diese keinen gültige Dateinamen. Funktion abgebrochen!", Nothing, ErrMsgType, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Current drawing is not saved, and so has no valid filename, yet. Function cancelled!", Nothing, ErrMsgType, False, Nothing)
                End If
                ' Clearing the result also skips the path step below, because that step needs a
                ' non-empty string.
                retStr = ""
            End If
        End If

        ' A bare name with no slash or backslash is placed in the drawing's folder; for example
        ' "out.osm" next to C:\Work\Plan.dwg becomes "C:\Work\out.osm". Names that already hold a
        ' path are returned as built.
        If retStr <> "" AndAlso retStr.Contains("\") = False And retStr.Contains("/") = False Then
            ' if no path is defined in the osm filename, use the path of the current drawing
            Dim DwgPath As String = My.Computer.FileSystem.GetFileInfo(AcadDocDB.Filename).DirectoryName
            retStr = My.Computer.FileSystem.CombinePath(DwgPath, retStr)
        End If

        Return retStr
    End Function

    ''' <summary>
    ''' File open/save dialog for SHP files - selection of file not existing is allowed
    ''' </summary>
    Public Class FileSelectTypeEditor_SHP_CREATE
        Inherits System.Drawing.Design.UITypeEditor

        ''' <summary>
        ''' One dialog per editor instance is kept and reused; every EditValue call resets its
        ''' folder, name, filter and flags before it is shown.
        ''' </summary>
        Private tFileDialog As New SaveFileDialog
        ''' <summary>
        ''' Modal style makes the property grid show a "..." button that calls EditValue.
        ''' </summary>
        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

            Dim tFileInfo As System.IO.FileInfo = Nothing

            ' A null value, an empty string or an invalid path throws here; the exception is
            ' swallowed and the dialog falls back to C:\ with no file name.
            Try
                tFileInfo = My.Computer.FileSystem.GetFileInfo(value.ToString.Trim)
            Catch ex As Exception
            End Try
            ' With a valid previous value the dialog opens in that file's folder with the name
            ' prefilled, so the user can keep or change it.
            If tFileInfo Is Nothing Then
                tFileDialog.InitialDirectory = "C:\"
                tFileDialog.FileName = ""
            Else
                tFileDialog.InitialDirectory = tFileInfo.Directory.FullName
                tFileDialog.FileName = tFileInfo.Name
            End If
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                tFileDialog.Filter = "Shape Datei|*.shp"
            Else
                tFileDialog.Filter = "Shape File|*.shp"
            End If
            tFileDialog.CheckPathExists = True
            tFileDialog.OverwritePrompt = True
            tFileDialog.DefaultExt = ".shp"

            ' OverwritePrompt asks before an existing file is replaced, and DefaultExt adds ".shp"
            ' when the typed name has no extension.
            If tFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                Return tFileDialog.FileName
            Else
                ' On cancel the base editor returns the incoming value, so the property keeps its
                ' old path.
                Return MyBase.EditValue(context, provider, value)
            End If
        End Function
    End Class

    ''' <summary>
    ''' File open dialog for SHP files - selection of file existing is needed
    ''' </summary>
    Public Class FileSelectTypeEditor_SHP_OPEN
        Inherits System.Drawing.Design.UITypeEditor

        ''' <summary>
        ''' Call the OpenFileDialog 
        ''' </summary>
        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            Dim retStr As String = ""
            ' Convert.ToString turns a null value into an empty string, so Trim cannot fail here;
            ' the real work is shared with getFileName.
            If FileSelectTypeEditor_SHP_OPEN.getFileName(Convert.ToString(value).Trim, retStr) = True Then
                Return retStr
            Else
                Return MyBase.EditValue(context, provider, value)
            End If
        End Function

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return Drawing.Design.UITypeEditorEditStyle.Modal
        End Function

        ''' <summary>
        ''' Also usable outside the property grid; it returns True and sets retStr only when the
        ''' user confirms, and leaves retStr untouched on cancel.
        ''' </summary>
        Public Shared Function getFileName(ByVal CurrentFileName As String, ByRef retStr As String) As Boolean
            Dim retBool As Boolean = False

            ' A fresh dialog is made on each call, so no state carries over between selections.
            Dim tFileDialog As New OpenFileDialog

            Dim tFileInfo As System.IO.FileInfo = Nothing

            Try
                tFileInfo = My.Computer.FileSystem.GetFileInfo(CurrentFileName)
            Catch ex As Exception
            End Try
            ' Same fallback as the create editor: any failure to read the current name opens the
            ' dialog at C:\ with an empty name.
            If tFileInfo Is Nothing Then
                tFileDialog.InitialDirectory = "C:\"
                tFileDialog.FileName = ""
            Else
                tFileDialog.InitialDirectory = tFileInfo.Directory.FullName
                tFileDialog.FileName = tFileInfo.Name
            End If
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                tFileDialog.Filter = "Shape Datei|*.shp"
            Else
                tFileDialog.Filter = "Shape File|*.shp"
            End If
            tFileDialog.CheckPathExists = True
            ' Unlike the create editor, the user can only confirm a file that already exists,
            ' which suits reading a shapefile.
            tFileDialog.CheckFileExists = True
            tFileDialog.DefaultExt = ".shp"

            ' ShowDialog blocks until the user closes the dialog; only OK counts as a selection.
            If tFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                retStr = tFileDialog.FileName
                retBool = True
            Else
                retBool = False
            End If

            Return retBool
        End Function

    End Class
#End Region

End Class
