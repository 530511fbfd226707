Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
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
''' Script module that turns each chosen ECK corner file into a TFW world file next to it, so the
''' raster can be placed on map coordinates.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_GIS_ECKtoTFW
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' Any language code beginning with "DE" selects German text and every other code falls
            ' back to English. The same test chooses every message in this class.
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                'Eigenschaft, die bei Auswahl in Baumansicht angezeigt wird
                AcScriptItemName = "Konvertierung ECK to TFW Dateien"
            Else
                'Property displayed when selected in treeview
                AcScriptItemName = "Convert ECK to TFW files"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                AcScriptItemDescription = AcScriptItemGroupName & ": " & vbCrLf & "Konvertierung ECK to TFW Dateien"
            Else
                AcScriptItemDescription = AcScriptItemGroupName & ": " & vbCrLf & "Convert ECK to TFW files"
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
                AcScriptItemName_DISPLAY = "Konvertierung ECK to TFW Dateien"
            Else
                'Property displayed when selected in treeview
                AcScriptItemName_DISPLAY = "Convert ECK to TFW files"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim xStr As String = ""

        If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            xStr = "Diese Funktion konvertiert ECK-Dateien zu TFW-Dateien."
            xStr &= vbCrLf & "ECK-Datei-Format ist eine Art World-File, welches aber nicht mehr aktiv verwendet wird, aber es gibt noch vereinzelt bestehende Daten mit diesem Standard."
        Else
            xStr = "This function converts ECK-files to TFW-files."
            xStr &= vbCrLf & "ECK-file-format is also a type of world-file, which is not used any more, but some data exists with this standard."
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
            Return "2020-02-25"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2020-02-25"
        End Get
    End Property

    Dim pTORTERIORegAppName As String = "CBox_Advanced"
    Dim pTORTERIORegAppID As String = "5930"
    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return pTORTERIORegAppName
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return pTORTERIORegAppID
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

    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        executeFunction = True
        ' Without activation nothing is selected or written, an error is logged and False is
        ' returned. Past this point the function always returns True.
        If (Not Me.IsActivated(Reflection.Assembly.GetExecutingAssembly)) Then
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
            executeFunction = False
            Exit Function
        End If

        'File selector -----------------------------------------------------------------------------------------
        Dim currentfileCounter As Integer = 0
        ' The picker starts at C:\ and filters for ECK files. Nothing or an empty list skips the
        ' loop, and a count of zero is still reported.
        Dim currentFiles As List(Of String) = CBoxFileSelect.getFiles("C:\", "*.ECK")
        If (currentFiles Is Nothing) OrElse (currentFiles.Count <= 0) Then
        Else
            'File Processing Loop --------------------------------------------------------------------------------------
            For Each currentfile As String In currentFiles

                ' Files that disappeared after selection are skipped. The counter counts files
                ' handed to the converter, not files written, because invalid content is only
                ' reported inside createTFWFromECK.
                If My.Computer.FileSystem.FileExists(currentfile) Then
                    createTFWFromECK(currentfile)
                    currentfileCounter += 1
                End If
            Next
        End If

        If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
            TORTERIOAcConn.AcSendMessage("Anzahl Dateien bearbeitet: " & currentfileCounter.ToString, True, False, True)
        Else
            TORTERIOAcConn.AcSendMessage("Files handled: " & currentfileCounter.ToString, True, False, True)
        End If

    End Function

    ''' <summary>
    ''' Reads the first four rows of an ECK file, each "int int double double", and writes a .tfw
    ''' with the same base name. Any problem is logged through MessageAdd2 and then no file is
    ''' written.
    ''' </summary>
    Private Sub createTFWFromECK(ByVal SourceFileName As String)
        If My.Computer.FileSystem.FileExists(SourceFileName) Then
            Dim cancel As Boolean = False

            Dim fileContent As String = My.Computer.FileSystem.ReadAllText(SourceFileName)
            ' CR is removed before splitting on LF, so Windows and Unix line endings both work. A
            ' trailing line break yields an extra empty element, which counts toward the four-row
            ' minimum.
            Dim lines() As String = Split(fileContent.Replace(vbCr, ""), vbLf)
            If lines.GetUpperBound(0) < 3 Then
                If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                    MessageAdd2("Quelldatei nicht gültig (weniger als 4 Zeilen): " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                Else
                    MessageAdd2("Sourcefile not valid (less than 4 lines): " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                End If
                cancel = True
            Else
                ' Two values come from each of the four rows. The first two columns are integers
                ' and serve as divisors below, and the last two are doubles.
                Dim pointsGis(7) As Integer
                Dim pointsCad(7) As Double

                For row As Integer = 0 To 3
                    ' Columns are separated by exactly one space, so repeated spaces create empty
                    ' tokens and shift the columns. Columns after the fourth are ignored.
                    Dim itemLine() As String = Split(lines(row), " ")
                    If itemLine.GetUpperBound(0) >= 3 Then
                        Try
                            pointsGis(row * 2) = CInt(itemLine(0))
                            pointsGis(row * 2 + 1) = CInt(itemLine(1))
                            ' A comma decimal mark is changed to a point before parsing, so files with
                            ' either mark are read the same way, whatever the current culture.
                            pointsCad(row * 2) = Double.Parse(itemLine(2).Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                            pointsCad(row * 2 + 1) = Double.Parse(itemLine(3).Replace(",", "."), Globalization.CultureInfo.InvariantCulture)
                        Catch ex As Exception
                            ' A column that is no number makes the row invalid, like a missing column.
                            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                                MessageAdd2("Quelldatei nicht gültig (Fehler in Zeile " & row.ToString & "): " & SourceFileName, ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            Else
                                MessageAdd2("Sourcefile not valid (error in line " & row.ToString & "): " & SourceFileName, ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                            cancel = True
                            Exit For
                        End Try
                    Else
                        If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                            MessageAdd2("Quelldatei nicht gültig (Fehler in Zeile " & row.ToString & "): " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            MessageAdd2("Sourcefile not valid (error in line " & row.ToString & "): " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                        cancel = True
                        Exit For
                    End If
                Next
                If (cancel = False) Then
                    ' Only rows 0 to 2 are used. The x difference of rows 0 and 1 gives the
                    ' horizontal edge, and the y difference of rows 1 and 2 gives the vertical
                    ' edge. Row 3 is checked but not used in the result.
                    Dim lowerGis As Integer = pointsGis(2) - pointsGis(0)
                    Dim leftGis As Integer = pointsGis(5) - pointsGis(3)
                    Dim lowerCad As Double = pointsCad(2) - pointsCad(0)
                    Dim leftCad As Double = pointsCad(5) - pointsCad(3)

                    ' Map units per pixel: 1000.0 over 4000 gives 0.25. The vertical value keeps
                    ' its sign, so -1000.0 over 4000 gives -0.25. The divisor is widened to
                    ' Double, so a zero difference gives Infinity or NaN instead of an exception.
                    Dim pixelSize As Double = lowerCad / lowerGis
                    Dim pixelSizeB As Double = leftCad / leftGis

                    ' World file order: x pixel size, two rotation terms fixed at zero (no
                    ' rotation or shear), y pixel size, then x and y of the first pixel.
                    Dim dataStr As String = ""
                    ' ToString follows the current culture, and the replace keeps a point as the
                    ' decimal mark in the output.
                    dataStr &= pixelSize.ToString.Replace(",", ".") & vbCrLf
                    dataStr &= "0.00000000" & vbCrLf
                    dataStr &= "0.00000000" & vbCrLf
                    dataStr &= pixelSizeB.ToString.Replace(",", ".") & vbCrLf
                    ' World files refer to the centre of the first pixel, so the row 0 corner is
                    ' shifted by half a pixel: 500000.0 + 0.25 / 2 = 500000.125.
                    dataStr &= (pointsCad(0) + pixelSize / 2).ToString.Replace(",", ".") & vbCrLf
                    dataStr &= (pointsCad(1) + pixelSizeB / 2).ToString.Replace(",", ".") & vbCrLf

                    ' Drops the last four characters, the dot and a three-letter extension, so
                    ' "plan.ECK" becomes "plan.tfw".
                    Dim destFileName As String = Left(SourceFileName, SourceFileName.Length - 4) & ".tfw"
                    Try
                        ' Append is False, so an existing .tfw with the same name is replaced.
                        My.Computer.FileSystem.WriteAllText(destFileName, dataStr, False, System.Text.Encoding.ASCII)
                    Catch ex As Exception
                        If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                            MessageAdd2("Zieldatei kann nicht geschrieben werden: " & destFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        Else
                            MessageAdd2("Destinationfile can't be written: " & destFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                    End Try
                End If

            End If
        Else
            If (CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")) Then
                MessageAdd2("Quelldatei existiert nicht: " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            Else
                MessageAdd2("Sourcefile does not exist: " & SourceFileName, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err, False, Nothing)
            End If
        End If
    End Sub

End Class
