' Stand-in for AutoCAD, the host program, which is not rebuilt. "mono acad.exe PLUGIN.dll" loads
' the plug-in, reads command names from standard input and runs the method whose CommandMethod
' bears the name. Only the members that the plug-in calls are here; its drawings are plain text
' (see the README).
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime

Module Program

    <STAThread>
    Sub Main(ByVal args As String())
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each type As Type In Assembly.LoadFrom(args(0)).GetTypes()
            For Each method As MethodInfo In type.GetMethods()
                For Each command As CommandMethodAttribute In method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    commands(command.GlobalName) = method
                Next
            Next
        Next

        ' One instance of each command class serves the whole run.
        Dim instances As New Dictionary(Of Type, Object)
        Console.Write("Command: ")
        Dim name As String = Console.ReadLine()
        Do Until name Is Nothing
            Dim method As MethodInfo = Nothing
            If commands.TryGetValue(name.Trim(), method) Then
                If Not instances.ContainsKey(method.DeclaringType) Then instances(method.DeclaringType) = Activator.CreateInstance(method.DeclaringType)
                method.Invoke(instances(method.DeclaringType), Nothing)
            ElseIf name.Trim() <> "" Then
                Console.WriteLine("Unknown command """ & name.Trim().ToUpper() & """.")
            End If
            Console.Write("Command: ")
            name = Console.ReadLine()
        Loop
    End Sub

End Module

Namespace Autodesk.AutoCAD.Runtime

    Public Enum CommandFlags
        Session
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly GlobalName As String

        Public Sub New(ByVal globalName As String, ByVal flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices

    Public NotInheritable Class Application
        Public Shared ReadOnly AcadApplication As New Interop.AcadApplication
        Public Shared ReadOnly DocumentManager As New DocumentCollection

        Public Shared Function ShowModalDialog(ByVal formToShow As System.Windows.Forms.Form) As System.Windows.Forms.DialogResult
            Return formToShow.ShowDialog()
        End Function

        Public Shared Sub ShowAlertDialog(ByVal message As String)
            System.Windows.Forms.MessageBox.Show(message)
        End Sub
    End Class

    Public Class DocumentCollection
        ' Reads a stand-in drawing and makes it the active document and the working database.
        Public Function Open(ByVal fileName As String, ByVal forReadOnly As Boolean) As Document
            Dim doc As New Document(New Interop.AcadDocument(fileName))
            Application.AcadApplication.ActiveDocument = doc.AcadDocument
            DatabaseServices.HostApplicationServices.WorkingDatabase = doc.AcadDocument.Database
            Return doc
        End Function
    End Class

    Public Class Document
        Public ReadOnly AcadDocument As Interop.AcadDocument
        Public ReadOnly Editor As New EditorInput.Editor

        Friend Sub New(ByVal acadDocument As Interop.AcadDocument)
            Me.AcadDocument = acadDocument
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    Public Class Editor
    End Class

End Namespace
