''' <summary>
''' File pickers of the modules.
''' </summary>
Public Class CBoxFileSelect

    ''' <summary>
    ''' Lets the user pick one or more files matching the pattern (e.g. "*.ECK"), starting in the folder.
    ''' Returns Nothing when cancelled.
    ''' </summary>
    Public Shared Function getFiles(ByVal StartFolder As String, ByVal FilePattern As String) As List(Of String)
        Using tFileDialog As New OpenFileDialog With {.Multiselect = True, .CheckFileExists = True, .InitialDirectory = StartFolder, .Filter = FilePattern & "|" & FilePattern}
            If tFileDialog.ShowDialog = DialogResult.OK Then Return tFileDialog.FileNames.ToList
        End Using
        Return Nothing
    End Function

End Class
