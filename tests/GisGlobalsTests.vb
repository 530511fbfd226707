Imports TORTERIO.CBox

Public Class GisGlobalsTests

    <Fact> Sub PrjContentForListedAndUnlistedCodes()
        Assert.StartsWith("PROJCS[""MGI_Austria_GK_East""", GISGlobals.getPrjContent(31256))
        Assert.StartsWith("PROJCS[""DHDN_3_Degree_Gauss_Zone_4""", GISGlobals.getPrjContent(31468))
        Assert.Equal("Not supported: 4326", GISGlobals.getPrjContent(4326))
    End Sub

    <Fact> Sub ConvertFileNameRules()
        Dim doc = NewDrawing()
        Dim db = doc.Database
        Assert.Equal(IO.Path.Combine(Folder(doc), "Site_EXPORT.SHP"), GISGlobals.convertFileName("<<drawingname>>_export.shp", db, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err))
        Assert.Equal(IO.Path.Combine(Folder(doc), "out.shp"), GISGlobals.convertFileName("out.shp", db, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err))
        Assert.Equal("/tmp/x/out.shp", GISGlobals.convertFileName("/tmp/x/out.shp", db, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err))

        Dim unsaved = Bricscad.ApplicationServices.Application.DocumentManager.Add("")
        Dim result As String = Nothing
        Dim output As String = CommandLine(Sub() result = GISGlobals.convertFileName("<<DrawingName>>.SHP", unsaved.Database, TORTERIOTools.TORTERIOMessaging.MsgTypes.Err))
        Assert.Equal("", result)
        Assert.Contains("Current drawing is not saved", output)
    End Sub

End Class
