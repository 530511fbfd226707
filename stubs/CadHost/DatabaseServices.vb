' Stand-in for the CAD host's API (Teigha.DatabaseServices, Teigha.Runtime): a drawing held in memory,
' its objects, ids, handles and transactions. No undo, no DWG reading or writing.
Imports Teigha.Geometry

Namespace Teigha.Runtime

    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Friend Sub New(name As String)
            DxfName = name
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long
        Friend Sub New(value As Long)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(h As Handle) As Long
            Return h.Value
        End Operator
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        ''' <summary>Nothing is ever erased in this stand-in.</summary>
        Public ReadOnly Property IsErased As Boolean
            Get
                Return False
            End Get
        End Property
    End Structure

    Public MustInherit Class DBObject
        Public ReadOnly Property ObjectId As ObjectId
        Public ReadOnly Property Handle As Handle
        Public ReadOnly Property Database As Database
        Friend MustOverride ReadOnly Property DxfName As String
        Public Function GetRXClass() As Teigha.Runtime.RXClass
            ' A new RXClass is made on each call, so two results are never the same object even
            ' for one type, unlike the host, which keeps one class object per type.
            Return New Teigha.Runtime.RXClass(DxfName)
        End Function
        ''' <summary>Gives the object its id and a handle unique in the drawing.</summary>
        Friend Function AddTo(db As Database) As ObjectId
            _Database = db
            db.pLastHandle += 1
            _Handle = New Handle(db.pLastHandle)
            _ObjectId = New ObjectId(Me)
            Return _ObjectId
        End Function
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
    End Class

    Public Class Database
        Friend pLastHandle As Long = &H1F
        Public ReadOnly Property Filename As String
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Friend Sub New(fileName As String)
            Me.Filename = fileName
            Dim bt As New BlockTable
            BlockTableId = bt.AddTo(Me)
            ' Only the model space record is made, while a drawing from the host also holds paper
            ' space records.
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
        End Sub
        Friend ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(BlockTableId.Obj, BlockTable)(BlockTableRecord.ModelSpace).Obj
            End Get
        End Property
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Objects are changed in place; Commit and Dispose have nothing to do (no undo).</summary>
    Public Class Transaction
        Implements IDisposable
        Friend Sub New()
        End Sub
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' The mode is ignored and the object itself is handed out, so changing one opened
            ' ForRead raises no error here, unlike the host, which throws.
            Return id.Obj
        End Function
        ''' <summary>
        ''' The object is not registered with any transaction here, and the host's undo and rollback
        ''' have no counterpart.
        ''' </summary>
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BlockTable
        Inherits DBObject
        Private ReadOnly pRecords As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Friend Overrides ReadOnly Property DxfName As String = "TABLE"
        Public Function Has(name As String) As Boolean
            Return pRecords.ContainsKey(name)
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return pRecords(name)
            End Get
        End Property
        Public Function Add(record As BlockTableRecord) As ObjectId
            pRecords.Add(record.Name, record.AddTo(Database))
            Return record.ObjectId
        End Function
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly pEntities As New List(Of ObjectId)
        Friend Overrides ReadOnly Property DxfName As String = "BLOCK_RECORD"
        Public Property Name As String = ""
        Public Function AppendEntity(ent As Entity) As ObjectId
            pEntities.Add(ent.AddTo(Database))
            Return ent.ObjectId
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEntities.GetEnumerator
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TypedValue
        Public ReadOnly Property TypeCode As Integer
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Class

    Public Class ObjectIdCollection
        Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits System.Collections.ObjectModel.Collection(Of DBObject)
    End Class

    Public Class DoubleCollection
        Inherits System.Collections.ObjectModel.Collection(Of Double)
    End Class

End Namespace
