' The modules behind the licence check: their own subclasses whose IsActivated answers True.

Public Class ActiveECKtoTFW
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ECKtoTFW
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpExportPoint
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpExport_Point
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpExportLine
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpExport_Line
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpExportPolygon
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpExport_Polygon
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpImportPoint
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpImport_Point
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpImportLine
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpImport_Line
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class

Public Class ActiveShpImportPolygon
    Inherits TORTERIO.CBox.AcScriptObjects_GIS_ShpImport_Polygon
    Public Overrides Function IsActivated(Product As Reflection.Assembly) As Boolean
        Return True
    End Function
End Class
