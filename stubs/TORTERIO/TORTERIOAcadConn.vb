' Replacement for the maker's CAD connection library (TORTERIO.TORTERIOAcadConn): command line,
' active editor and selection through the host's selection filter.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace TORTERIO.TORTERIOAcadConn

    Public Class TORTERIOAcConn

        Public Shared ReadOnly Property AcadDocEditor_Current As Editor
            Get
                Return Application.DocumentManager.MdiActiveDocument.Editor
            End Get
        End Property

        ''' <summary>Writes the text to the active drawing's command line (standard output without a drawing).</summary>
        Public Shared Sub AcSendMessage(ByVal MessageText As String, ByVal NewLineBefore As Boolean, ByVal ShowMsgBox As Boolean, ByVal NewLineAfter As Boolean)
            Dim msg As String = If(NewLineBefore, vbLf, "") & MessageText & If(NewLineAfter, vbLf, "")
            If Application.DocumentManager.MdiActiveDocument Is Nothing Then Console.Out.Write(msg) Else AcadDocEditor_Current.WriteMessage(msg)
            If ShowMsgBox Then MsgBox(MessageText)
        End Sub

    End Class

    Public Class TORTERIOAcTools

        ''' <summary>
        ''' Objects whose DXF name matches one of the comma-separated types, on one of the layers
        ''' (wildcards allowed); Nothing when none. The host's SelectAll works on model space alone and
        ''' there is no screen to pick on, so ModelSpaceOnly, SelectOnScreen and Prompt change nothing here.
        ''' </summary>
        Public Shared Function getSelectionSet_ByObjectType(ByVal Ed As Editor, ByVal ObjectTypes As String, ByVal Layers As String, ByVal ModelSpaceOnly As Boolean, ByVal SelectOnScreen As Boolean, ByVal Prompt As String) As SelectionSet
            Return selectAll(Ed, New TypedValue(0, ObjectTypes), New TypedValue(8, Layers))
        End Function

        ''' <summary>Block references whose block name matches one of the comma-separated names, on one of the layers.</summary>
        Public Shared Function getSelectionSet_ByBlockNames(ByVal Ed As Editor, ByVal BlockNames As String, ByVal Layers As String, ByVal ModelSpaceOnly As Boolean, ByVal SelectOnScreen As Boolean, ByVal Prompt As String) As SelectionSet
            Return selectAll(Ed, New TypedValue(0, "INSERT"), New TypedValue(2, BlockNames), New TypedValue(8, Layers))
        End Function

        Private Shared Function selectAll(ByVal Ed As Editor, ByVal ParamArray Filter As TypedValue()) As SelectionSet
            Dim res As PromptSelectionResult = Ed.SelectAll(New SelectionFilter(Filter))
            If res.Status = PromptStatus.OK Then Return res.Value
            Return Nothing
        End Function

        ''' <summary>The point a text is drawn at: its position when aligned left on the base line, else its alignment point.</summary>
        Public Shared Function getTextPositionPoint2(ByVal Txt As DBText) As Point3d
            If Txt.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Txt.VerticalMode = TextVerticalMode.TextBase Then Return Txt.Position
            Return Txt.AlignmentPoint
        End Function

    End Class

End Namespace
