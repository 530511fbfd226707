' Stand-in for the CAD host's API (Bricscad.ApplicationServices, Bricscad.EditorInput): the open
' drawings, the command line (standard output) and selection by filter. There is no screen.
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared Function ShowModalDialog(form As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return form.ShowDialog()
        End Function
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document
        ''' <summary>A new drawing that was never saved (empty Filename).</summary>
        Public Function Add(templateFileName As String) As Document
            MdiActiveDocument = New Document(New Database(""))
            Return MdiActiveDocument
        End Function
        ''' <summary>A new empty drawing under the given path: no DWG is read.</summary>
        Public Function Open(fileName As String) As Document
            MdiActiveDocument = New Document(New Database(fileName))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
        Friend Sub New(db As Database)
            Database = db
            Editor = New Bricscad.EditorInput.Editor(db)
        End Sub
        Public Function LockDocument() As DocumentLock
            ' Nothing is locked here: the host's LockDocument locks the drawing until the lock is
            ' disposed, while this lock's Dispose does nothing.
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Class Editor
        Private ReadOnly pDatabase As Database
        Friend Sub New(db As Database)
            pDatabase = db
        End Sub
        Public Sub WriteMessage(message As String)
            Console.Out.Write(message)
        End Sub
        Public Sub UpdateScreen()
        End Sub
        ''' <summary>
        ''' Model-space entities matching every value of the filter: 0 entity type, 8 layer, 2 block
        ''' name, each a comma list of wildcard patterns matched without regard to case.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim ids As New List(Of ObjectId)
            For Each id As ObjectId In pDatabase.ModelSpace
                Dim ent As Entity = id.Obj, found As Boolean = True
                For Each tv As TypedValue In filter.GetFilter
                    Dim name As String = Nothing
                    Select Case tv.TypeCode
                        Case 0 : name = ent.GetRXClass.DxfName
                        Case 8 : name = ent.Layer
                        Case 2 : If TypeOf ent Is BlockReference Then name = DirectCast(ent, BlockReference).Name
                    End Select
                    ' Only codes 0, 8 and 2 are read; any other code leaves name Nothing, so no
                    ' entity matches, whereas the host's filters take many more codes. Patterns go
                    ' through VB Like, so host wildcards such as @ or ~ are plain characters here.
                    found = found AndAlso name IsNot Nothing AndAlso Array.Exists(CStr(tv.Value).Split(","c), Function(p) p.Trim <> "" AndAlso name.ToUpperInvariant Like p.Trim.ToUpperInvariant)
                Next
                If found Then ids.Add(id)
            Next
            If ids.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(ids.ToArray))
        End Function
    End Class

    Public Class SelectionFilter
        Private ReadOnly pValues As TypedValue()
        Public Sub New(values As TypedValue())
            pValues = values
        End Sub
        Public Function GetFilter() As TypedValue()
            Return pValues
        End Function
    End Class

    Public Enum PromptStatus
        [Error] = -5002
        OK = 5100
    End Enum

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Friend Sub New(ids As ObjectId())
            pIds = ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
    End Class

End Namespace
