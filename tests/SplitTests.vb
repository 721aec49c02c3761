Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports DWGSeparate.DWGSeparate
Imports GeoAPI.Geometries
Imports GisSharpBlog.NetTopologySuite.Geometries

' The split lies behind the licence gate: these tests call the command's own members in its order.
Public Class SplitTests

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets a fresh command and its
    ''' own temporary folder.
    ''' </summary>
    Private ReadOnly Command As New DWGSeparate_Commands
    Private ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Private Function CallCommand(ByVal name As String, ByVal ParamArray args As Object()) As Object
        ' The command's non-public instance methods are reached by name. ByRef parameters come
        ' back through the args array, which is why callers keep the array and read it afterwards.
        Return Command.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Command, args)
    End Function

    Private Function TopLevelExtents() As List(Of IEnvelope)
        ' This is the private list that SeparateDrawing fills with the boxes found as sheets.
        Return Command.GetType().GetField("topLevelExtents", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Command)
    End Function

    Private Function OpenDrawing(ByVal lines As IEnumerable(Of String)) As Document
        ' Every drawing is saved as plan.dwg, so every sheet name begins with plan.
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "plan.dwg"), lines)
        Return Application.DocumentManager.Open(IO.Path.Combine(Folder, "plan.dwg"), True)
    End Function

    ' A closed 25 by 25 frame at x, with count texts inside.
    Private Function Frame(ByVal x As Integer, ByVal count As Integer, ByVal ParamArray inside As String()) As String()
        Dim texts As IEnumerable(Of String) = Enumerable.Range(1, count).Select(Function(i) "Text " & x + 5 & " " & i)
        ' Example: Frame(0, 2) gives "Curve 0 0 25 0 25 25 0 25 0 0", then the inside lines, then
        ' "Text 5 1" and "Text 5 2". That is 1 + inside + count entities.
        Return {"Curve " & x & " 0 " & x + 25 & " 0 " & x + 25 & " 25 " & x & " 25 " & x & " 0"}.Concat(inside).Concat(texts).ToArray()
    End Function

    <Fact>
    Public Sub EachSheetIsWrittenToANewFileWithItsBigFontsFound()
        Dim fonts As String = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "fonts")).FullName
        IO.File.WriteAllText(IO.Path.Combine(fonts, "hztxt.shx"), "")
        ' The first ACAD folder does not exist, and the second holds hztxt.shx, so missing.shx is
        ' found in neither.
        Environment.SetEnvironmentVariable("ACAD", Folder & "\none;" & fonts)
        Dim output As String = IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "out")).FullName
        ' first has 21 entities. second has 3, one of them a block reference. Frame(200, 1) has
        ' only 2 entities and no block reference, so it yields no file. The open curve has no
        ' area, and arcs are never sheets.
        Dim first As String() = Frame(0, 20), second As String() = Frame(100, 1, "BlockReference 105 5")
        Dim drawing As String() = {"TextStyle Standard hztxt.shx", "TextStyle Title missing.shx"}
        drawing = drawing.Concat(first).Concat(second).Concat(Frame(200, 1)).Concat({"Curve 300 0 310 0", "Arc 400 0 410 10"}).ToArray()

        ' The second run writes into the same output folder, so its names already exist and get
        ' the (1) suffix.
        For run As Integer = 1 To 2
            Dim doc As Document = OpenDrawing(drawing)
            Dim ThisDrawing As AcadDocument = doc.AcadDocument
            ThisDrawing.Application.ZoomExtents()
            CallCommand("ReplaceNotExistsStyleFile", ThisDrawing)
            CallCommand("SeparateDrawing", doc)
            ' FileNumber is an Object because it travels ByRef through the reflection array and is
            ' read back from nameArgs(2).
            Dim FileNumber As Object = 1
            For Each extent As IEnvelope In TopLevelExtents()
                Dim exportArgs As Object() = {extent, Nothing}
                ' isExportDWG returns the sheet's selection set through its ByRef second argument,
                ' which is read from exportArgs(1).
                If CallCommand("isExportDWG", exportArgs) Then
                    Dim nameArgs As Object() = {ThisDrawing, extent, FileNumber}
                    Dim FileName As String = CallCommand("GetDesFileName", nameArgs)
                    FileNumber = nameArgs(2)
                    CallCommand("ExportDWG", ThisDrawing, exportArgs(1), output & "\" & FileName & ".dwg")
                    ' Each exported set is removed from the document's collection before the next
                    ' extent is handled.
                    CType(exportArgs(1), AcadSelectionSet).Delete()
                End If
            Next
            ' Closing clears the active document, so the second run opens the drawing afresh.
            ThisDrawing.Close(False)
        Next

        ' Standard keeps hztxt.shx, which was found on the path. Title's missing.shx, found
        ' nowhere, is written as gbcbig.shx.
        Dim styles As String() = {"TextStyle Standard hztxt.shx", "TextStyle Title gbcbig.shx"}
        ' Ordinal order puts "(" (0x28) before "." (0x2E), so plan_001(1).dwg sorts ahead of
        ' plan_001.dwg.
        Assert.Equal({"plan_001(1).dwg", "plan_001.dwg", "plan_002(1).dwg", "plan_002.dwg"}, IO.Directory.GetFiles(output).Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Assert.Equal(styles.Concat(first), IO.File.ReadAllLines(IO.Path.Combine(output, "plan_001.dwg")))
        Assert.Equal(styles.Concat(second), IO.File.ReadAllLines(IO.Path.Combine(output, "plan_002(1).dwg")))
    End Sub

    <Fact>
    Public Sub OnlyOuterBoxesOfCurvesWithAreaAreSheets()
        ' The third curve joins the first, and the box of both then holds the second.
        CallCommand("SeparateDrawing", OpenDrawing({"Curve 0 0 1 10", "Curve 5 5 6 6", "Curve 0.5 9 10 10", "Curve 20 0 20 5", "Curve 30 0 35 0",
                                                    "Curve 40 0 41 1", "Curve 41 0 42 1", "Arc 50 0 51 1", "Leader 60 0 61 1", "Polyline3d 70 0 71 1", "BlockReference 80 0 81 1"}))
        ' The boxes (0,0)-(1,10) and (0.5,9)-(10,10) meet, and together they give 0 0 10 10. The
        ' curves at 20 and 30 have zero width or height. The boxes 40-41 and 41-42 touch at x=41
        ' and join. The Arc, Leader, Polyline3d and BlockReference give no boxes.
        Assert.Equal({"0 0 10 10", "40 0 42 1"}, TopLevelExtents().Select(Function(e) e.MinX & " " & e.MinY & " " & e.MaxX & " " & e.MaxY))
    End Sub

    <Fact>
    Public Sub ABoxIsASheetWithMoreThan20EntitiesOrABlockReference()
        OpenDrawing(Frame(0, 20).Concat(Frame(100, 19)).Concat(Frame(200, 0, "BlockReference 205 5")))
        Dim sheets As New List(Of Integer)
        For Each x As Integer In {0, 100, 200}
            Dim args As Object() = {New Envelope(New Coordinate(x, 0), New Coordinate(x + 25, 25)), Nothing}
            If CallCommand("isExportDWG", args) Then sheets.Add(CType(args(1), AcadSelectionSet).Count)
        Next
        ' Frame(0, 20) has 21 entities and is a sheet. Frame(100, 19) has only 20, so it is not.
        ' Frame(200, 0) has just 2 entities, but one is a block reference, so it is a sheet.
        Assert.Equal({21, 2}, sheets)
    End Sub

    <Fact>
    Public Sub SheetNumbersHaveThreeDigits()
        Dim ThisDrawing As AcadDocument = OpenDrawing({"Text 0 0"}).AcadDocument
        For Each number As Integer In {7, 42, 123}
            Dim args As Object() = {ThisDrawing, Nothing, number}
            ' Example: 7 gives plan_007, 42 gives plan_042 and 123 gives plan_123. The number
            ' comes back incremented through args(2).
            Assert.Equal("plan_" & number.ToString("000"), CallCommand("GetDesFileName", args))
            Assert.Equal(number + 1, args(2))
        Next
    End Sub

End Class
