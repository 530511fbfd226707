' Launcher playing the CAD host's part: CadHost.exe <plug-in dll> <command> [drawing path]
' opens a new empty drawing (its Filename is the path; no DWG is read), loads the plug-in and runs
' the method carrying that command's attribute, as the host does after loading a plug-in.
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime

Module CadHost

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: CadHost.exe <plug-in dll> <command> [drawing path]")
            Return 2
        End If
        If args.Length > 2 Then Application.DocumentManager.Open(IO.Path.GetFullPath(args(2))) Else Application.DocumentManager.Add("")
        For Each t As Type In Assembly.LoadFrom(args(0)).GetTypes
            For Each m As MethodInfo In t.GetMethods
                Dim cmd As CommandMethodAttribute = m.GetCustomAttribute(Of CommandMethodAttribute)
                If cmd IsNot Nothing AndAlso String.Equals(cmd.GlobalName, args(1), StringComparison.OrdinalIgnoreCase) Then
                    m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(t)), Nothing)
                    Return 0
                End If
            Next
        Next
        Console.Error.WriteLine("Unknown command: " & args(1))
        Return 1
    End Function

End Module
