' Lets the user map fields of a source shapefile onto fields of a destination shapefile, using a
' grid whose second column is a combo box. Setting SourceFileName or DestFileName reads that
' file's fields and rebuilds the grid from the current mapping, so ColumnMappingStr must be
' assigned before the file names for saved choices to appear. Each destination combo is filled
' only when its cell is entered. Clicking OK rebuilds the mapping from the grid, and
' ColumnMappingStr turns it into text.
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging 

Public Class F_ColumnMapping

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()


        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private pSourceFileName As String = ""
    Private pDestFileName As String = ""
    ''' <summary>
    ''' Both lists stay Nothing while no file is set or when reading the file failed.
    ''' </summary>
    Private pSourceColumns As List(Of TORTERIOGisDataset.GisDataField) = Nothing
    Private pDestColumns As List(Of TORTERIOGisDataset.GisDataField) = Nothing
    ''' <summary>
    ''' SplitChar1 joins a source name to its destination name, and SplitChar2 joins pairs, as in
    ''' "A;X|||B;Y".
    ''' </summary>
    Public Const SplitChar1 As String = ";"
    Public Const SplitChar2 As String = "|||"
    ''' <summary>
    ''' Marks a source field as unmapped; such entries are kept in the dictionary but left out of
    ''' ColumnMappingStr.
    ''' </summary>
    Private Const ComboIgnoreItemStr As String = "<ignore>"

#Region "Properties"
    ''' <summary>
    ''' Keyed by source field name; when keys repeat, the first entry wins, both when parsing text
    ''' and when reading the grid.
    ''' </summary>
    Private pColumnMapping As Dictionary(Of String, String) = Nothing
    Friend Property ColumnMappingStr As String
        Get
            Dim res As String = ""
            If Not (pColumnMapping Is Nothing) Then
                For Each kvp As KeyValuePair(Of String, String) In pColumnMapping
                    If kvp.Value <> ComboIgnoreItemStr Then
                        ' For {A→X, B→<ignore>, C→Y} this builds "A;X|||C;Y|||", and the loop
                        ' below trims it to "A;X|||C;Y".
                        res &= kvp.Key & SplitChar1 & kvp.Value & SplitChar2
                    End If
                Next
                Do While res.EndsWith(SplitChar2)
                    res = Microsoft.VisualBasic.Left(res, res.Length - SplitChar2.Length)
                Loop
            End If
            Return res
        End Get
        Set(value As String)
            ' Null or whitespace input leaves the mapping Nothing, so the getter then returns an
            ' empty string.
            pColumnMapping = Nothing
            If Not (String.IsNullOrWhiteSpace(value)) Then
                pColumnMapping = New Dictionary(Of String, String)
                Dim pairs As String() = Split(value.Trim(), SplitChar2, -1)
                For Each pair As String In pairs
                    Dim kv As String() = Split(pair, SplitChar1, -1)
                    ' Only pieces with exactly one SplitChar1 are used, so "A" or "A;X;Z" are
                    ' skipped; names are trimmed, so "A ; X" maps A to X.
                    If kv.GetUpperBound(0) = 1 Then
                        If Not (pColumnMapping.ContainsKey(kv(0).Trim())) Then
                            pColumnMapping.Add(kv(0).Trim(), kv(1).Trim())
                        End If
                    End If
                Next
            End If
        End Set
    End Property


#End Region

#Region "Properties"
    Friend Property SourceFileName As String
        Get
            Return pSourceFileName
        End Get
        Set(value As String)
            pSourceFileName = value
            ' Rebuilding the grid drops combo choices that OK has not yet copied into the mapping.
            pSourceColumns = getCols(pSourceFileName)
            fillDGV()
        End Set
    End Property
    Friend Property DestFileName As String
        Get
            Return pDestFileName
        End Get
        Set(value As String)
            pDestFileName = value
            pDestColumns = getCols(pDestFileName)
            fillDGV()
        End Set
    End Property
    ''' <summary>
    ''' Adds one row per source field, and each combo gets a single item, the mapped name or
    ''' &lt;ignore&gt;, so its value is also one of its items. The full list is built in CellEnter.
    ''' Always returns True; with no source columns the grid is left empty.
    ''' </summary>
    Private Function fillDGV() As Boolean
        Dim res As Boolean = True
        DGV_ColumnMapping.SuspendLayout()
        DGV_ColumnMapping.Rows.Clear()
        If Not (pSourceColumns Is Nothing) Then
            For Each oSourceCol As TORTERIOGisDataset.GisDataField In pSourceColumns
                Dim sourcename As String = oSourceCol.FieldName
                ' Rows.Add returns the new row's index, used to reach that row's combo cell in
                ' column 1.
                Dim di As Integer = DGV_ColumnMapping.Rows.Add({oSourceCol.FieldName})
                Dim dccDestCol As DataGridViewComboBoxCell = DirectCast(DGV_ColumnMapping.Item(1, di), DataGridViewComboBoxCell)
                If Not (pColumnMapping Is Nothing) AndAlso pColumnMapping.ContainsKey(sourcename) Then
                    Dim destname As String = pColumnMapping.Item(sourcename)
                    dccDestCol.Items.Add(destname)
                    dccDestCol.Value = destname
                Else
                    dccDestCol.Items.Add(ComboIgnoreItemStr)
                    dccDestCol.Value = ComboIgnoreItemStr
                End If
            Next
        End If
        DGV_ColumnMapping.ResumeLayout()

        Return res
    End Function
    ''' <summary>
    ''' Returns the field list, or Nothing after posting a German or English message chosen by the
    ''' interface language, when the shapefile cannot be read or throws.
    ''' </summary>
    Private Function getCols(ByVal FileName As String) As List(Of TORTERIOGisDataset.GisDataField)
        Dim res As List(Of TORTERIOGisDataset.GisDataField) = Nothing

        Dim oDataset As TORTERIOGisDataset = Nothing
        Try
            oDataset = TORTERIOGisDataset.getDatasetFromSHP(FileName, False)
            If Not (oDataset Is Nothing) Then
            Else
                If CBoxBase.LanguageCodeShort.ToUpper().StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & FileName & "').", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If

            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.ToUpper().StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Fehler beim Einlesen der Shape-Datei ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error reading shape-file ('" & FileName & "').", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End Try
        ' Also reached after an exception, when oDataset is still Nothing.
        If Not (oDataset Is Nothing) Then
            res = oDataset.getFields
        End If
        Return res
    End Function
#End Region

#Region "EVENTS"
    ''' <summary>
    ''' Builds the dropdown again each time a destination cell is entered: &lt;ignore&gt; first,
    ''' then destination fields not chosen in any other row. With fields X, Y, Z and X picked
    ''' elsewhere, the list is &lt;ignore&gt;, Y, Z. The current row's own value is not excluded, so
    ''' it stays selectable.
    ''' </summary>
    Private Sub DGV_ColumnMapping_CellEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DGV_ColumnMapping.CellEnter
        If e.ColumnIndex = 1 Then
            Dim dccDest As DataGridViewComboBoxCell = TryCast(DGV_ColumnMapping.Item(e.ColumnIndex, e.RowIndex), DataGridViewComboBoxCell)
            If Not (dccDest Is Nothing) Then
                dccDest.Items.Clear()
                dccDest.Items.Add(ComboIgnoreItemStr)
                If Not (pDestColumns Is Nothing) AndAlso pDestColumns.Count > 0 Then
                    Dim excludes As List(Of String) = New List(Of String)
                    For Each dgvr As DataGridViewRow In DGV_ColumnMapping.Rows
                        If dgvr.Index <> e.RowIndex Then
                            Dim val As Object = DirectCast(dgvr.Cells(1), DataGridViewComboBoxCell).Value
                            If Not (val Is Nothing) AndAlso Not (String.IsNullOrWhiteSpace(val.ToString)) AndAlso val.ToString <> ComboIgnoreItemStr Then
                                excludes.Add(val.ToString)
                            End If
                        End If
                    Next


                    For Each f As TORTERIOGisDataset.GisDataField In pDestColumns
                        If Not excludes.Contains(f.FieldName) Then
                            dccDest.Items.Add(f.FieldName)
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the mapping with the grid contents; rows with a null cell are skipped, values are
    ''' trimmed, and an empty grid leaves the mapping Nothing.
    ''' </summary>
    Private Sub CMD_OK_Click(sender As System.Object, e As System.EventArgs) Handles CMD_OK.Click
        pColumnMapping = Nothing
        If DGV_ColumnMapping.Rows.Count > 0 Then
            pColumnMapping = New Dictionary(Of String, String)
            For Each dgvr As DataGridViewRow In DGV_ColumnMapping.Rows
                Dim vs As Object = DirectCast(dgvr.Cells(0), DataGridViewTextBoxCell).Value
                Dim vd As Object = DirectCast(dgvr.Cells(1), DataGridViewComboBoxCell).Value
                If Not (vs Is Nothing) AndAlso Not (vd Is Nothing) Then
                    If Not (pColumnMapping.ContainsKey(vs.ToString.Trim)) Then
                        pColumnMapping.Add(vs.ToString.Trim, vd.ToString.Trim)
                    End If
                End If
            Next
        End If

    End Sub
#End Region

End Class
