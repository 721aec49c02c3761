' Stand-in for AutoCAD's COM API (see Host.vb). A stand-in drawing is a text file, one item a
' line: "TextStyle NAME [BIGFONT]", or an entity's type and its points as x y pairs.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Interop.Common

Namespace Autodesk.AutoCAD.Interop

    Public Class AcadApplication
        Public ActiveDocument As AcadDocument
        Public ReadOnly Preferences As New AcadPreferences

        ' A stand-in has no view to zoom.
        Public Sub ZoomExtents()
        End Sub
    End Class

    Public Class AcadPreferences
        Public ReadOnly Files As New AcadPreferencesFiles
    End Class

    Public Class AcadPreferencesFiles
        Public AltFontFile As String

        ' The ACAD environment variable, as AutoCAD reads it.
        Public ReadOnly Property SupportPath As String
            Get
                Return If(Environment.GetEnvironmentVariable("ACAD"), "")
            End Get
        End Property
    End Class

    Public Class AcadDocument
        Public ReadOnly Name As String
        Public ReadOnly Path As String
        Public ReadOnly Application As AcadApplication = ApplicationServices.Application.AcadApplication
        Public ReadOnly TextStyles As New List(Of AcadTextStyle)
        Public ReadOnly SelectionSets As New AcadSelectionSets With {.Document = Me}
        Friend ReadOnly Database As New Database

        Friend Sub New(ByVal fileName As String)
            Name = IO.Path.GetFileName(fileName)
            Path = IO.Path.GetDirectoryName(fileName)
            For Each line As String In IO.File.ReadAllLines(fileName)
                Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then Continue For
                If words(0) = "TextStyle" Then
                    TextStyles.Add(New AcadTextStyle With {.Name = words(1), .BigFontFile = If(words.Length > 2, words(2), "")})
                Else
                    Database.ModelSpace.Add(New ObjectId(Entity.Read(words)))
                End If
            Next
        End Sub

        ' A stand-in has no view to regenerate.
        Public Sub Regen(ByVal whichViewports As AcRegenType)
        End Sub

        ' Writes the text styles with their current big fonts, then the set's entities.
        Public Sub Wblock(ByVal fileName As String, ByVal selectionSet As AcadSelectionSet)
            ' Wblock writes text lines here, whereas AutoCAD's Wblock writes a real DWG file.
            Dim lines As List(Of String) = TextStyles.Select(Function(s) ("TextStyle " & s.Name & " " & s.BigFontFile).TrimEnd()).ToList()
            For Each ent As Entity In selectionSet
                lines.Add(ent.Line)
            Next
            IO.File.WriteAllLines(fileName, lines)
        End Sub

        ''' <summary>
        ''' saveChanges is ignored here, and nothing is ever written back to the file. AutoCAD saves
        ''' the document when it is true.
        ''' </summary>
        Public Sub Close(ByVal saveChanges As Boolean)
            If Application.ActiveDocument Is Me Then
                Application.ActiveDocument = Nothing
                HostApplicationServices.WorkingDatabase = Nothing
            End If
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    Public Enum AcSelect
        acSelectionSetCrossing
    End Enum

    Public Enum AcRegenType
        acAllViewports
    End Enum

    Public Interface AcadEntity
    End Interface

    Public Interface AcadBlockReference
        Inherits AcadEntity
    End Interface

    Public Class AcadTextStyle
        Public Name As String
        Public BigFontFile As String
    End Class

    Public Class AcadSelectionSets
        Inherits List(Of AcadSelectionSet)

        Friend Document As AcadDocument

        ''' <summary>
        ''' A name already in the collection gives a second set here, whereas AutoCAD raises an
        ''' error for a duplicate name.
        ''' </summary>
        Public Overloads Function Add(ByVal name As String) As AcadSelectionSet
            Dim selectionSet As New AcadSelectionSet With {.Name = name, .Owner = Me}
            Add(selectionSet)
            Return selectionSet
        End Function
    End Class

    Public Class AcadSelectionSet
        Inherits List(Of AcadEntity)

        Public Name As String
        Friend Owner As AcadSelectionSets

        ' Crossing: the entities whose extents meet the window, touching counts. An entity with no
        ' points has no extents.
        Public Sub [Select](ByVal mode As AcSelect, ByVal point1 As Double(), ByVal point2 As Double())
            For Each id As ObjectId In Owner.Document.Database.ModelSpace
                Dim ent As Entity = id.Target
                If Not ent.HasPoints Then Continue For
                Dim ext As Extents3d = ent.GeometricExtents
                If ext.MinPoint.X <= point2(0) And ext.MaxPoint.X >= point1(0) And ext.MinPoint.Y <= point2(1) And ext.MaxPoint.Y >= point1(1) Then Add(ent)
            Next
        End Sub

        Public Sub Delete()
            Owner.Remove(Me)
        End Sub
    End Class

End Namespace
