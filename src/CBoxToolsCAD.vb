Imports System.ComponentModel
Imports System.Drawing.Design

Namespace CBoxToolsCAD

    ''' <summary>
    ''' Shared texts used by the modules, picked by the language index that
    ''' CBoxBase.LanguageCodeAsInt gives.
    ''' </summary>
    Public Class CBoxConstants

        ''' <summary>Name of the group of GIS modules by language index (0 English, 1 German).</summary>
        Public Shared Function CBoxGroupName_GISDIV(ByVal LanguageCode As Integer) As String
            ' Only index 1 gives German; 0 and any other number, even one out of range such as 2
            ' or -1, fall through to the English name.
            If LanguageCode = 1 Then Return "GIS - Diverses"
            Return "GIS - Miscellaneous"
        End Function

    End Class

    Public Class CBoxTypeConverters

        ''' <summary>
        ''' Edits a setting in a small window with a multi-line text box. OK returns the text converted
        ''' to the property's type, Cancel leaves the value as it is.
        ''' </summary>
        Public Class FTextEditor
            Inherits UITypeEditor

            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
                ' Modal makes the property grid show a "..." button on the row, and clicking it
                ' calls EditValue.
                Return UITypeEditorEditStyle.Modal
            End Function

            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using tForm As New Form With {.Size = New Size(400, 250), .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False}
                    Dim tText As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Both, .Dock = DockStyle.Fill, .Text = If(value Is Nothing, "", value.ToString)}
                    Dim tOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
                    Dim tCancel As New Button With {.DialogResult = DialogResult.Cancel}
                    ' This is the same test as CBoxBase.LanguageCodeAsInt, so "de", "DE-AT" or
                    ' "deu" all give the German caption.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then tCancel.Text = "Abbrechen" Else tCancel.Text = "Cancel"
                    Dim tButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .AutoSize = True}
                    ' With right-to-left flow the first control goes to the right edge, so Cancel
                    ' ends up rightmost with OK to its left.
                    tButtons.Controls.AddRange({tCancel, tOK})
                    ' WinForms docks from the last control in the collection back to the first, so
                    ' tButtons takes the bottom strip before tText fills what is left; in the
                    ' other order the text box would reach under the buttons.
                    tForm.Controls.AddRange({tText, tButtons})
                    ' Escape closes the form as Cancel; no AcceptButton is set, so Enter stays in
                    ' the text box and starts a new line.
                    tForm.CancelButton = tCancel
                    If context IsNot Nothing AndAlso context.PropertyDescriptor IsNot Nothing Then tForm.Text = context.PropertyDescriptor.DisplayName

                    If tForm.ShowDialog = DialogResult.OK Then
                        If context Is Nothing OrElse context.PropertyDescriptor Is Nothing Then Return tText.Text
                        ' For an Integer property "42" becomes 42, while text the type can't
                        ' parse, such as "abc", makes ChangeType throw a FormatException.
                        Return Convert.ChangeType(tText.Text, context.PropertyDescriptor.PropertyType)
                    End If
                End Using
                ' This is reached on Cancel or when the window is closed, so the grid gets back
                ' the value it passed in.
                Return value
            End Function
        End Class

    End Class

End Namespace
