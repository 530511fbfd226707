Imports TORTERIO.CBox

Public Class EckToTfwTests

    Private Function EckFolder() As String
        Return Folder(NewDrawing())
    End Function

    <Fact> Sub ConvertsPickedEckFileToTfw()
        Dim dir As String = EckFolder()
        IO.File.WriteAllText(IO.Path.Combine(dir, "site.ECK"), "0 0 500000.0 5200000.0" & vbCrLf & "4000 0 501000.0 5200000.0" & vbCrLf & "4000 4000 501000.0 5199000.0" & vbCrLf & "0 4000 500000.0 5199000.0" & vbCrLf)
        PickFiles(IO.Path.Combine(dir, "site.ECK"))
        Dim result As Boolean
        Dim output As String = Run(New ActiveECKtoTFW(), result)

        Assert.True(result)
        Assert.Contains("Files handled: 1", output)
        Assert.Equal({"0.25", "0.00000000", "0.00000000", "-0.25", "500000.125", "5199999.875", ""}, IO.File.ReadAllText(IO.Path.Combine(dir, "site.tfw")).Split({vbCrLf}, StringSplitOptions.None))

        ' Under a culture with a decimal comma the points in the file are still decimal marks.
        Dim before As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        IO.File.Delete(IO.Path.Combine(dir, "site.tfw"))
        PickFiles(IO.Path.Combine(dir, "site.ECK"))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Run(New ActiveECKtoTFW(), result)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = before
        End Try
        Assert.Equal({"0.25", "0.00000000", "0.00000000", "-0.25", "500000.125", "5199999.875", ""}, IO.File.ReadAllText(IO.Path.Combine(dir, "site.tfw")).Split({vbCrLf}, StringSplitOptions.None))
    End Sub

    <Fact> Sub InvalidEckFilesGetNoTfwButAMessage()
        Dim dir As String = EckFolder()
        IO.File.WriteAllText(IO.Path.Combine(dir, "short.ECK"), "0 0 500000.0 5200000.0" & vbLf & "4000 0 501000.0 5200000.0" & vbLf & "4000 4000 501000.0 5199000.0")
        IO.File.WriteAllText(IO.Path.Combine(dir, "bad.ECK"), "0 0 500000.0 5200000.0" & vbLf & "4000 0 501000.0 5200000.0" & vbLf & "4000 4000 501000.0" & vbLf & "0 4000 500000.0 5199000.0")
        IO.File.WriteAllText(IO.Path.Combine(dir, "word.ECK"), "0 0 500000.0 5200000.0" & vbLf & "4000 x 501000.0 5200000.0" & vbLf & "4000 4000 501000.0 5199000.0" & vbLf & "0 4000 500000.0 5199000.0")
        PickFiles(IO.Path.Combine(dir, "word.ECK"), IO.Path.Combine(dir, "short.ECK"), IO.Path.Combine(dir, "bad.ECK"))
        Dim output As String = Run(New ActiveECKtoTFW(), Nothing)

        Assert.Contains("Sourcefile not valid (less than 4 lines): " & IO.Path.Combine(dir, "short.ECK"), output)
        Assert.Contains("Sourcefile not valid (error in line 2): " & IO.Path.Combine(dir, "bad.ECK"), output)
        Assert.Contains("Sourcefile not valid (error in line 1): " & IO.Path.Combine(dir, "word.ECK"), output)
        Assert.Contains("Files handled: 3", output)
        Assert.Empty(IO.Directory.GetFiles(dir, "*.tfw"))
    End Sub

    <Fact> Sub LicenceRefusesTheModuleItself()
        EckFolder()
        Dim result As Boolean = True
        Dim output As String = Run(New AcScriptObjects_GIS_ECKtoTFW(), result)

        Assert.False(result)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", output)
    End Sub

End Class
