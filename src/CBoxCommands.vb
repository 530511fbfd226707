Imports Teigha.Runtime
Imports Bricscad.ApplicationServices

''' <summary>
''' The plug-in's command: creates every script module of the plug-in and shows them in its window.
''' </summary>
Public Class CBoxCommands

    <CommandMethod("CBOX")>
    Public Sub CBox()
        Dim pAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly
        Dim pModules As New List(Of CBoxBase)
        For Each pType As Type In pAssembly.GetTypes
            If pType.IsSubclassOf(GetType(CBoxBase)) AndAlso Not pType.IsAbstract Then
                Dim pModule As CBoxBase = Activator.CreateInstance(pType)
                ' A module that can't be set up is not offered.
                If pModule.initAssembly(IO.Path.GetDirectoryName(pAssembly.Location)) Then pModules.Add(pModule)
            End If
        Next
        Using pForm As New F_CBox(pModules)
            Application.ShowModalDialog(pForm)
        End Using
    End Sub

End Class
