Imports System.ComponentModel
Imports System.Windows.Forms
Imports TORTERIO.CBox
Imports TORTERIO.CBox.BASE

Public Class StartTests

    <Theory, InlineData("EN", "GIS - Miscellaneous", "Convert ECK to TFW files", "Module not activated (CBox_Advanced/TORTERIOCBox)."),
             InlineData("DE", "GIS - Diverses", "Konvertierung ECK to TFW Dateien", "Modul nicht aktiviert (CBox_Advanced/TORTERIOCBox).")>
    Sub CommandListsModulesAndRunsTheSelectedOne(language As String, group As String, eckName As String, refusal As String)
        NewDrawing()
        CBoxBase.LanguageCodeShort = language
        Dim groups As String() = Nothing, modules As String() = Nothing, menuText As String = Nothing, output As String = Nothing
        AnswerDialog(Sub(f)
                         Dim tree As TreeView = AllControls(Of TreeView)(f).Single
                         groups = tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray
                         modules = tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray
                         tree.SelectedNode = tree.Nodes(0).Nodes.Cast(Of TreeNode).First(Function(n) n.Text = eckName)
                         tree.ContextMenuStrip.Show(tree, New Drawing.Point(10, 10))
                         menuText = tree.ContextMenuStrip.Items(0).Text
                         output = CommandLine(Sub() tree.ContextMenuStrip.Items(0).PerformClick())
                         f.Close()
                     End Sub)
        Call New CBoxCommands().CBox()

        Assert.Equal({group}, groups)
        Assert.Equal(7, modules.Length)
        Assert.Contains(If(language = "DE", "SHP Export - Punkt", "SHP Export - Point"), modules)
        Assert.Equal(eckName, menuText)
        Assert.Contains(refusal, output)
    End Sub

    <Fact> Sub ConvertersShowLabelsAndStoreKeywordsInBothLanguages()
        Dim converters = GetType(CBoxBase).Assembly.GetTypes.Where(Function(t) t.IsSubclassOf(GetType(TypeConverter))).ToList
        Assert.Equal(8, converters.Count)
        For Each language In {"EN", "DE"}
            CBoxBase.LanguageCodeShort = language
            For Each t In converters
                Dim conv As TypeConverter = Activator.CreateInstance(t)
                For Each keyword As String In conv.GetStandardValues(Nothing)
                    Dim label As String = conv.ConvertTo(Nothing, Nothing, keyword, GetType(String))
                    Assert.NotEqual("", label)
                    Assert.Equal(keyword, conv.ConvertFrom(Nothing, Nothing, label))
                Next
                Assert.Equal("", conv.ConvertFrom(Nothing, Nothing, "no such label"))
            Next
        Next
        Dim pointTypes As New AcScriptObjects_GIS_ShpExport_Point.GISGeomTypeConverter
        Assert.Equal("Punkt", pointTypes.ConvertTo(Nothing, Nothing, "POINT", GetType(String)))
        CBoxBase.LanguageCodeShort = "EN"
        Assert.Equal("Point", pointTypes.ConvertTo(Nothing, Nothing, "POINT", GetType(String)))
        Assert.Equal("", pointTypes.ConvertFrom(Nothing, Nothing, "Punkt"))
    End Sub

    <Fact> Sub ColumnMappingDialogMapsSourceToDestinationColumns()
        Dim dir = Folder(NewDrawing())
        WriteShp(IO.Path.Combine(dir, "src.shp"), Feature("POINT (1 1)", "ID", 1, "NAME", "a"))
        WriteShp(IO.Path.Combine(dir, "dst.shp"), Feature("POINT (1 1)", "CODE", 1, "LABEL", "b"))
        Dim dialog As New F_ColumnMapping With {.ColumnMappingStr = "ID;CODE"}
        dialog.SourceFileName = IO.Path.Combine(dir, "src.shp")
        dialog.DestFileName = IO.Path.Combine(dir, "dst.shp")
        Dim shown As New List(Of String), choices As String() = Nothing
        AnswerDialog(Sub(f)
                         Dim grid As DataGridView = AllControls(Of DataGridView)(f).Single
                         For Each row As DataGridViewRow In grid.Rows
                             If Not row.IsNewRow Then shown.Add(row.Cells(0).Value & "->" & row.Cells(1).Value)
                         Next
                         grid.CurrentCell = grid.Rows(1).Cells(1)
                         Dim cell As DataGridViewComboBoxCell = grid.Rows(1).Cells(1)
                         choices = cell.Items.Cast(Of String).ToArray
                         cell.Value = "LABEL"
                         ClickButton(f, "OK")
                     End Sub)

        Assert.Equal(DialogResult.OK, dialog.ShowDialog())
        Assert.Equal({"ID->CODE", "NAME-><ignore>"}, shown)
        Assert.Equal({"<ignore>", "LABEL"}, choices)
        Assert.Equal("ID;CODE|||NAME;LABEL", dialog.ColumnMappingStr)
    End Sub

    <Fact> Sub EpsgSetterRefusesUnlistedCode()
        Dim m As New AcScriptObjects_GIS_ShpExport_Line With {.DestEpsgCode = 31256}
        Dim texts As New List(Of String)
        AnswerDialog(Sub(f)
                         ' Mono's message box draws its text itself: it is read from the form's fields.
                         texts.AddRange(f.GetType.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Where(Function(fi) fi.FieldType Is GetType(String)).Select(Function(fi) CStr(fi.GetValue(f))))
                         ClickButton(f, "OK")
                     End Sub)
        m.DestEpsgCode = 1234

        Assert.Contains("EPSGCode 1234 not supported yet.", texts)
        Assert.Equal(31256, m.DestEpsgCode)
    End Sub

    Private Class GridContext
        Implements ITypeDescriptorContext
        Public Property Instance As Object Implements ITypeDescriptorContext.Instance
        Public Property PropertyDescriptor As PropertyDescriptor Implements ITypeDescriptorContext.PropertyDescriptor
        Public ReadOnly Property Container As IContainer Implements ITypeDescriptorContext.Container
        Public Sub OnComponentChanged() Implements ITypeDescriptorContext.OnComponentChanged
        End Sub
        Public Function OnComponentChanging() As Boolean Implements ITypeDescriptorContext.OnComponentChanging
            Return True
        End Function
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return Nothing
        End Function
    End Class

    <Fact> Sub TextEditorReturnsTextAsPropertyTypeAndCancelKeepsValue()
        Dim m As New AcScriptObjects_GIS_ShpExport_Polygon
        Dim props = TypeDescriptor.GetProperties(m)
        Dim editor = props("GeomCentroidToPolygon").GetEditor(GetType(Drawing.Design.UITypeEditor))
        AnswerDialog(Sub(f)
                         AllControls(Of TextBox)(f).Single.Text = "True"
                         ClickButton(f, "OK")
                     End Sub)
        Assert.Equal(True, editor.EditValue(New GridContext With {.Instance = m, .PropertyDescriptor = props("GeomCentroidToPolygon")}, Nothing, False))

        AnswerDialog(Sub(f)
                         AllControls(Of TextBox)(f).Single.Text = "X;Y"
                         ClickButton(f, "Cancel")
                     End Sub)
        Assert.Equal("A;B", editor.EditValue(New GridContext With {.Instance = m, .PropertyDescriptor = props("GeomLayerPolygon")}, Nothing, "A;B"))
    End Sub

    <Fact> Sub ShpOpenPickerTakesAnExistingFile()
        Dim file = IO.Path.Combine(Folder(NewDrawing()), "pick.shp")
        WriteShp(file, Feature("POINT (1 1)", "ID", 1))
        Dim picked As String = ""
        PickFiles(file)
        Assert.True(GISGlobals.FileSelectTypeEditor_SHP_OPEN.getFileName("", picked))
        Assert.Equal(file, picked)

        ' The grid opens the editor on a setting that has no value yet.
        PickFiles(file)
        Assert.Equal(file, New GISGlobals.FileSelectTypeEditor_SHP_OPEN().EditValue(Nothing, Nothing, Nothing))
    End Sub

End Class
