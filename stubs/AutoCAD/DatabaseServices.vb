' Stand-in for AutoCAD's managed drawing database (see Host.vb): a drawing's model space holds
' its entities in file order.
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop.Common

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class HostApplicationServices
        Public Shared WorkingDatabase As Database
    End Class

    Public Class Database
        Friend ReadOnly ModelSpace As New BlockTableRecord
        Public ReadOnly TransactionManager As New TransactionManager
        Public ReadOnly BlockTableId As New ObjectId(New BlockTable From {{BlockTableRecord.ModelSpace, New ObjectId(ModelSpace)}})
    End Class

    Public Structure ObjectId
        Friend ReadOnly Target As Object

        Friend Sub New(ByVal target As Object)
            Me.Target = target
        End Sub
    End Structure

    Public Enum OpenMode
        ForRead
    End Enum

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' Here the object is returned directly and the mode is ignored; in AutoCAD the object is
        ''' opened through the transaction.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As Object
            Return id.Target
        End Function

        ''' <summary>
        ''' Commit here does nothing. In AutoCAD, disposing a transaction that was never committed
        ''' aborts its changes.
        ''' </summary>
        Public Sub Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class BlockTable
        Inherits Dictionary(Of String, ObjectId)
    End Class

    Public Class BlockTableRecord
        Inherits List(Of ObjectId)

        Public Const ModelSpace As String = "*MODEL_SPACE"
    End Class

    Public Class Entity
        Implements AcadEntity

        ' The drawing line that the entity was read from, written again by Wblock.
        Friend Line As String
        Private ReadOnly Xs As New List(Of Double)
        Private ReadOnly Ys As New List(Of Double)

        Friend Function HasPoints() As Boolean
            Return Xs.Count > 0
        End Function

        ' The box round the entity's points. An entity with no points has none and throws.
        Public ReadOnly Property GeometricExtents As Extents3d
            Get
                ' These extents carry only X and Y, while AutoCAD's points also have a Z.
                Return New Extents3d(New Point3d(Xs.Min, Ys.Min), New Point3d(Xs.Max, Ys.Max))
            End Get
        End Property

        ' Makes the entity of a drawing line: its type, then its points as x y pairs.
        Friend Shared Function Read(ByVal words As String()) As Entity
            Dim ent As Entity
            Select Case words(0)
                Case "Curve" : ent = New Curve
                Case "Arc" : ent = New Arc
                Case "Leader" : ent = New Leader
                Case "Polyline3d" : ent = New Polyline3d
                Case "BlockReference" : ent = New BlockReference
                Case Else : ent = New Entity
            End Select
            ent.Line = String.Join(" ", words)
            For i As Integer = 1 To words.Length - 2 Step 2
                ent.Xs.Add(Val(words(i)))
                ent.Ys.Add(Val(words(i + 1)))
            Next
            Return ent
        End Function
    End Class

    Public Class Curve
        Inherits Entity
    End Class

    Public Class Arc
        Inherits Curve
    End Class

    Public Class Leader
        Inherits Curve
    End Class

    Public Class Polyline3d
        Inherits Curve
    End Class

    Public Class BlockReference
        Inherits Entity
        Implements AcadBlockReference
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d

        Public Sub New(ByVal minPoint As Point3d, ByVal maxPoint As Point3d)
            Me.MinPoint = minPoint
            Me.MaxPoint = maxPoint
        End Sub
    End Structure

    Public Class Tolerance
        Public Shared ReadOnly [Global] As New Tolerance
        Public ReadOnly EqualPoint As Double = 0.0000000001
    End Class

End Namespace
