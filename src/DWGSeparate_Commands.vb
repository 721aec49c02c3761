' Splits each chosen drawing into separate DWG files, one for each group of model-space curves
' that forms an outer box. The command reads a role flag and shows a dialog for the source files
' and output folder. For each drawing it swaps missing big fonts and fills the shared
' topLevelExtents list through SeparateDrawing and AddBoxInList. It then writes out the crossing
' selection of every qualifying box with Wblock, under a numbered name. SeparateDrawing must run
' before the export loop for each document, because the loop reads the list it rebuilds.
Imports GisSharpBlog.NetTopologySuite.Geometries
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common
Imports GeoAPI.Geometries

Public Class DWGSeparate_Commands


#Region "CommandFunction"
    <CommandMethod("DWGSeparate", CommandFlags.Session)> _
    Public Sub DWGSeparateCommand()


        ' GetRightFlag yields -1, 0 or 1; any negative value ends the command before a dialog is
        ' shown.
        RightNumber = GetRightFlag()

        If RightNumber < 0 Then
            Exit Sub
        End If




        ' Values 0 and 1 run the same steps and differ only in which form class is shown.
        If RightNumber = 0 Then

            Dim FRMDWGSeparate As New BRAVETIX_FrmAds
            FRMDWGSeparate._RightFlag = RightNumber


            ' The dialog supplies the drawing paths in ListBox1 and the output folder in TextBox1;
            ' CanGo false ends the command with nothing opened.
            Application.ShowModalDialog(FRMDWGSeparate)
            If FRMDWGSeparate.CanGo = False Then

                Exit Sub
            End If

            Dim FileCounter As Integer
            Dim ExportCounter As Integer
            Dim FileNumber As Integer
            Dim WorkingDoc As Document
            Dim ThisDrawing As AcadDocument
            Dim selSet As AcadSelectionSet
            Dim extent As IEnvelope
            Dim FileName As String
            FileCounter = 0

            For i As Integer = 0 To FRMDWGSeparate.ListBox1.Items.Count - 1

                ' The second argument opens the drawing read-only; output goes through Wblock, and
                ' the source is closed unsaved at the end of each pass.
                WorkingDoc = Application.DocumentManager.Open(FRMDWGSeparate.ListBox1.Items(i), True)
                ThisDrawing = WorkingDoc.AcadDocument

                ' Crossing selection only finds objects visible in the current view, so zooming to
                ' extents first lets each box pick up all its entities.
                ThisDrawing.Application.ZoomExtents()
                ReplaceNotExistsStyleFile(ThisDrawing)
                SeparateDrawing(WorkingDoc)

                ' GetDesFileName advances FileNumber by reference, so the sheets of one drawing
                ' get _001, _002 and so on; numbering restarts for each drawing.
                FileNumber = 1
                ExportCounter = 0

                For Each extent In topLevelExtents
                    If isExportDWG(extent, selSet) Then

                        FileName = GetDesFileName(ThisDrawing, extent, FileNumber)

                        If ExportDWG(ThisDrawing, selSet, FRMDWGSeparate.TextBox1.Text & "\" & FileName & ".dwg") Then ExportCounter += 1
                        ' Deleting the selection set frees the "RectEntity" name for the next box
                        ' and leaves the selected entities in the drawing.
                        selSet.Delete()

                    End If
                Next

                ' Only exports whose Wblock call did not throw are counted in the total shown by
                ' the final alert.
                FileCounter += ExportCounter
                ThisDrawing.Close(False)


            Next

            Application.ShowAlertDialog("成功拆分" & FileCounter.ToString() & "张图纸，感谢关注鹏宇成软件")

        End If

        If RightNumber = 1 Then
            Dim FRMDWGSeparate As New BRAVETIX_FrmNoAds
            FRMDWGSeparate._RightFlag = RightNumber
            Application.ShowModalDialog(FRMDWGSeparate)
            If FRMDWGSeparate.CanGo = False Then


                Exit Sub
            End If

            Dim FileCounter As Integer
            Dim ExportCounter As Integer
            Dim FileNumber As Integer
            Dim WorkingDoc As Document
            Dim ThisDrawing As AcadDocument
            Dim selSet As AcadSelectionSet
            Dim extent As IEnvelope
            Dim FileName As String
            FileCounter = 0

            For i As Integer = 0 To FRMDWGSeparate.ListBox1.Items.Count - 1

                WorkingDoc = Application.DocumentManager.Open(FRMDWGSeparate.ListBox1.Items(i), True)
                ThisDrawing = WorkingDoc.AcadDocument


                ThisDrawing.Application.ZoomExtents()
                ReplaceNotExistsStyleFile(ThisDrawing)
                SeparateDrawing(WorkingDoc)

                FileNumber = 1
                ExportCounter = 0

                For Each extent In topLevelExtents
                    If isExportDWG(extent, selSet) Then

                        FileName = GetDesFileName(ThisDrawing, extent, FileNumber)

                        If ExportDWG(ThisDrawing, selSet, FRMDWGSeparate.TextBox1.Text & "\" & FileName & ".dwg") Then ExportCounter += 1
                        selSet.Delete()

                    End If
                Next

                FileCounter += ExportCounter
                ThisDrawing.Close(False)


            Next

            Application.ShowAlertDialog("成功拆分" & FileCounter.ToString() & "张图纸，感谢关注鹏宇成软件")

        End If





    End Sub

    ''' <summary>
    ''' Holds 2D envelopes shared by SeparateDrawing, AddBoxInList and the command loop; it is
    ''' cleared and rebuilt for each drawing.
    ''' </summary>
    Dim topLevelExtents As New List(Of IEnvelope)

    Dim RightNumber As Integer = -1

    ''' <summary>
    ''' 右标志
    ''' 0 试用版
    ''' 1 完善版
    ''' </summary>


    Dim CallCount As Integer = 0
    ''' <summary>
    ''' Runs the update check only on the first call for this instance. It then finds the first
    ''' loaded assembly whose name starts with "APPROLE" in any case and hashes its file. Only a
    ''' matching hash sets the role id and name before asking RoleConfig. A true CheckRole gives 1;
    ''' otherwise a Start value of "1" gives 0 and "2" gives 1, and anything else keeps -1.
    ''' </summary>
    Private Function GetRightFlag() As Integer

        If CallCount = 0 Then

            CheckForUpdate()

            CallCount = CallCount + 1
        End If
        '新增系统角色
        Dim iRole As Integer = -1
        Try
            Dim fileName As String = ""
            Dim currDom As AppDomain = AppDomain.CurrentDomain
            Dim allAsss() As System.Reflection.Assembly = currDom.GetAssemblies()
            For Each asss As System.Reflection.Assembly In allAsss
                ' The length guard keeps Substring(0, 7) from throwing on short assembly names.
                If asss.FullName.Length >= 7 Then
                    If asss.FullName.Substring(0, 7).ToUpper = "APPROLE" Then
                        fileName = asss.Location
                        Exit For
                    End If
                End If
            Next
            If fileName.Length > 0 Then
                Dim md5 As String = AppRole.RoleConfig.GetMd5Hash(fileName)
                If md5.ToLower = "e06c78aefb74957788410fbf495da73e" Then
                    AppRole.RoleConfig.Pid = 6
                    AppRole.RoleConfig.Pname = "dwgfentu"
                    Dim Role As New AppRole.RoleConfig
                    If Role.CheckRole() = True Then
                        iRole = 1
                    Else
                        Dim str As String = Role.Start
                        If str = "1" Then iRole = 0
                        If str = "2" Then iRole = 1

                    End If
                Else
                    iRole = -1
                End If
            Else
                iRole = -1
            End If
            Return iRole
        Catch ex As System.Exception
            Return iRole
        End Try


    End Function

    ''' <summary>
    ''' Selects, by crossing, everything touching the box at z = 0. It returns True with the set
    ''' left in ents when the selection has more than 20 entities or contains a block reference.
    ''' Otherwise it deletes the set and returns False. Any COM error also gives False.
    ''' </summary>
    Private Function isExportDWG(ByVal rect As IEnvelope, ByRef ents As AcadSelectionSet) As Boolean


        On Error GoTo ErrHandler

        Dim lowerleft(0 To 2) As Double
        Dim upperright(0 To 2) As Double
        lowerleft(0) = rect.MinX
        lowerleft(1) = rect.MinY
        lowerleft(2) = 0

        upperright(0) = rect.MaxX
        upperright(1) = rect.MaxY
        upperright(2) = 0

        Dim AcadAPP As AcadApplication = Application.AcadApplication

        Dim checkSST As AcadSelectionSet
        Dim st As AcadSelectionSet


        ' Add throws if a set with the same name exists, so a leftover "RectEntity" set is removed
        ' first; the name is compared in lower case.
        For Each st In AcadAPP.ActiveDocument.SelectionSets
            If st.Name.ToLower = "rectentity" Then
                st.Delete()
                Exit For
            End If
        Next



        checkSST = AcadAPP.ActiveDocument.SelectionSets.Add("RectEntity")
        checkSST.Select(AcSelect.acSelectionSetCrossing, lowerleft, upperright)


        ' For example, a box crossing 25 plain lines qualifies on count alone, while a box
        ' crossing 3 lines qualifies only if one of them is a block reference.
        If checkSST.Count > 20 Then
            ents = checkSST
            Return True
        End If

        Dim ent As AcadEntity
        For Each ent In checkSST
            If TypeOf ent Is AcadBlockReference Then
                ents = checkSST
                Return True
            End If
        Next
        checkSST.Delete()

        Return False

ErrHandler:


        Return False

    End Function

    ''' <summary>
    ''' When the target exists, it inserts "(n)" before the last four characters, so "Plan_001.dwg"
    ''' becomes "Plan_001(1).dwg", then "Plan_001(2).dwg". Each try starts from the unaltered name,
    ''' so the suffixes never stack. A Wblock exception gives False.
    ''' </summary>
    Private Function ExportDWG(ByVal ThisDrawing As AcadDocument, _
                               ByVal ents As AcadSelectionSet, _
                               ByVal FileName As String) As Boolean

        Try

            Dim CopyNumber As Integer = 1
            Dim TestFileName As String = FileName

            '''如果文件名重复
            '''执行下面的代码
            Do While System.IO.File.Exists(TestFileName) = True

                TestFileName = FileName.Insert(FileName.Length - 4, "(" & CopyNumber.ToString & ")")


                CopyNumber += 1

            Loop


            ThisDrawing.Wblock(TestFileName, ents)

            Return True
        Catch ex As System.Exception


            Return False
        End Try

    End Function

    ''''替换没有的字体文件
    Private Sub ReplaceNotExistsStyleFile(ByVal ThisDrawing As AcadDocument)

        Try

            ' Sets the substitute font AutoCAD uses for any SHX font it cannot find.
            ThisDrawing.Application.Preferences.Files.AltFontFile = "txt.shx"

            ' Here we just update all the bigfonts in our drawing
            For Each MyText As AcadTextStyle In ThisDrawing.TextStyles
                ' Only styles naming a big font absent from both the support paths and the
                ' drawing's folder get gbcbig.shx; a failure on one style is ignored so the rest
                ' are still processed.
                If MyText.BigFontFile <> "" AndAlso Not SHXIsExists(MyText.BigFontFile, ThisDrawing) Then
                    Try
                        MyText.BigFontFile = "gbcbig.shx"
                    Catch ex As System.Exception
                    End Try
                End If
            Next
            ' Regenerates all viewports so text is redrawn with the replaced fonts before boxes
            ' are measured and exported.
            ThisDrawing.Regen(AcRegenType.acAllViewports)
        Catch ex As System.Exception

        End Try

    End Sub
    ''''判断SHX文件是否存在
    Private Function SHXIsExists(ByVal filename As String, ByVal ThisDrawing As AcadDocument) As Boolean

        Try

            Dim fSearchPath() As String
            ' Splitting on ";" gives one entry per support folder; the array is then grown by one
            ' slot so the drawing's own folder is searched last.
            fSearchPath = ThisDrawing.Application.Preferences.Files.SupportPath.Split(";"c)
            '' Attach the current working path to the list of accessible places 
            ReDim Preserve fSearchPath(fSearchPath.Length)
            fSearchPath(fSearchPath.Length - 1) = ThisDrawing.Path

            Dim folder As String
            For Each folder In fSearchPath
                If System.IO.File.Exists(folder + "\" + filename) Then Return True
            Next folder

            Return False
        Catch ex As System.Exception
            Return False
        End Try

    End Function

    ''''取得文件名
    Private Function GetDesFileName(ByVal ThisDrawing As AcadDocument, _
                                    ByVal rect As IEnvelope, _
                                    ByRef FileNumber As Integer) As String


        ' For a drawing named "Plan.dwg", FileNumber 7 gives "Plan_007", 42 gives "Plan_042" and
        ' 123 gives "Plan_123", after which FileNumber is increased for the caller.
        Dim RootName As String = System.IO.Path.GetFileNameWithoutExtension(ThisDrawing.Name)

        If FileNumber < 10 Then
            RootName = RootName & "_00" & FileNumber.ToString
        ElseIf FileNumber < 100 Then
            RootName = RootName & "_0" & FileNumber.ToString
        Else
            RootName = RootName & "_" & FileNumber.ToString
        End If

        FileNumber += 1

        Return RootName

    End Function
#End Region


#Region "SeparateFunction"


    ''''图纸分解
    Private Function SeparateDrawing(ByVal doc As Document) As Boolean


        ''''  Open the Block table for read
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim ed As Editor = doc.Editor

        Dim tr As Transaction
        Dim bt As BlockTable
        Dim ms As BlockTableRecord
        Dim msObjId As ObjectId



        '''提取所有的根实体

        tr = db.TransactionManager.StartTransaction
        Using tr

            bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            msObjId = bt(BlockTableRecord.ModelSpace)
            ms = tr.GetObject(msObjId, OpenMode.ForRead)


            ' Cleared before scanning so boxes from a previously processed drawing are not mixed
            ' in.
            topLevelExtents.Clear()
            For Each objId As ObjectId In ms
                Dim ent As Entity = tr.GetObject(objId, OpenMode.ForRead)

                AddBoxInList(ent)
            Next


            Dim temp As List(Of IEnvelope)
            ' Drops boxes with zero width or height, such as a lone horizontal line, which could
            ' not bound a sheet.
            temp = (From x In topLevelExtents Where (x.MinX <> x.MaxX And x.MinY <> x.MaxY)).ToList

            topLevelExtents.Clear()

            Dim IsContained As Boolean

            ' Merging one entity at a time can leave a grown box overlapping or enclosing earlier
            ' ones. This pass keeps a box only if no other box contains it. Contains is inclusive,
            ' so two identical boxes each contain the other and both are dropped.
            For i As Integer = 0 To temp.Count - 1
                IsContained = False
                For j As Integer = 0 To temp.Count - 1
                    If i <> j Then
                        If temp.Item(j).Contains(temp.Item(i)) Then ''''如果已经包含的话
                            IsContained = True
                            Exit For
                        End If
                    End If
                Next
                If IsContained = False Then topLevelExtents.Add(temp.Item(i))

            Next

            '''结束Transaction
            tr.Commit()
        End Using

        Return True


    End Function
    ''' <summary>
    ''' Later type tests override earlier ones: curves are kept, except leaders, 3D polylines and
    ''' arcs; block references and other non-curves are skipped. The new box absorbs every listed
    ''' box it intersects; for example, [0,10]x[0,10] and a new [5,15]x[5,15] become one
    ''' [0,15]x[0,15]. If GeometricExtents throws, it returns False and the list is unchanged.
    ''' </summary>
    Private Function AddBoxInList(ByVal ent As Entity) As Boolean

        If ent Is Nothing Then Return True

        Dim CanAddBox As Boolean = False

        If TypeOf ent Is Autodesk.AutoCAD.DatabaseServices.BlockReference Then CanAddBox = False
        If TypeOf ent Is Curve Then CanAddBox = True
        If TypeOf ent Is Autodesk.AutoCAD.DatabaseServices.Leader Then CanAddBox = False
        If TypeOf ent Is Autodesk.AutoCAD.DatabaseServices.Polyline3d Then CanAddBox = False
        If TypeOf ent Is Arc Then CanAddBox = False


        If CanAddBox = True Then

            Try

                Dim ext As Extents3d
                ext = ent.GeometricExtents

                Dim env1 As IEnvelope = ToEnvelope(ext)

                Dim temp As List(Of IEnvelope)
                temp = (From x In topLevelExtents Where (x.Intersects(env1))).ToList

                For Each adjacentBox As IEnvelope In temp

                    env1 = env1.Union(adjacentBox)
                    topLevelExtents.Remove(adjacentBox)

                Next

                topLevelExtents.Add(env1)
            Catch ex As System.Exception
                Return False
            End Try

        End If
        Return True
    End Function

    ''' <summary>
    ''' Boxes count as disjoint only when the gap between them exceeds AutoCAD's global
    ''' point-equality tolerance.
    ''' </summary>
    Private Function IsDisjoint(ByVal env1 As Envelope, ByVal env2 As Envelope) As Boolean
        Return env1.Distance(env2) > Tolerance.Global.EqualPoint
    End Function

    Private Function IsDisjoint(ByVal ext1 As Extents3d, ByVal ext2 As Extents3d) As Boolean
        Return IsDisjoint(ToEnvelope(ext1), ToEnvelope(ext2))
    End Function

    Private Function ToCoordinate(ByVal pt As Point3d) As Coordinate
        Return New Coordinate(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Keeps only X and Y, so the envelope ignores elevation.
    ''' </summary>
    Private Function ToEnvelope(ByVal ext1 As Extents3d) As Envelope
        Return New Envelope(ToCoordinate(ext1.MinPoint), ToCoordinate(ext1.MaxPoint))
    End Function

    ''' <summary>
    ''' True when either box has an area above 10 square drawing units.
    ''' </summary>
    Private Function AnyLikeMapBorder(ByVal env1 As IEnvelope, ByVal env2 As IEnvelope) As Boolean
        Return env1.Area > 10 Or env2.Area > 10
    End Function

    ''' <summary>
    ''' Returns False when either box contains the other's centre, and True otherwise.
    ''' </summary>
    Private Function OuterTouches(ByVal env1 As IEnvelope, ByVal env2 As IEnvelope) As Boolean

        If env1.Contains(env2.Centre) Or env2.Contains(env1.Centre) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares two values within the same global point tolerance used by IsDisjoint.
    ''' </summary>
    Private Function AlmostEqual(ByVal d1 As Double, ByVal d2 As Double) As Boolean
        Return Math.Abs(d1 - d2) < Tolerance.Global.EqualPoint
    End Function

#End Region


#Region "CheckForUpdate"

    ''' <summary>
    ''' Passes this assembly's folder, the version file name and the updater path to
    ''' CheckVersionForUpdate, along with the button caption and prompt text. The updater path has a
    ''' leading backslash so it can be joined to that folder.
    ''' </summary>
    Private Sub CheckForUpdate()

        Dim paths As String
        paths = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim VersionXML As String = "BRAVETIXVersion.xml"
        Dim UpdateEXE As String = "\BRAVETIXAutoUpdate.exe"
        Dim updateButtonName As String = "更新"
        Dim updateMSG As String = "当前程序已经有新版本，更新前请将当前窗口中的文件进行保存。点击确定进行更新？"

        CheckVersionFunc.CheckVersionForUpdate(paths, VersionXML, UpdateEXE, updateButtonName, updateMSG)

    End Sub

#End Region


End Class
