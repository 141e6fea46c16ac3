' Stand-in for the Revit API (Autodesk.Revit.DB.Macros): the application's and each document's
' macro modules. Tests register modules and macros (AddModule, AddMacro); Execute runs the macro.
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.DB.Macros
    Public Class MacroManager
        Implements IEnumerable(Of MacroModule)

        Private ReadOnly modules As New List(Of MacroModule)

        Public Shared Function GetMacroManager(app As Application) As MacroManager
            If app.AppMacros Is Nothing Then app.AppMacros = New MacroManager()
            Return app.AppMacros
        End Function

        Public Shared Function GetMacroManager(doc As Document) As MacroManager
            If doc.DocMacros Is Nothing Then doc.DocMacros = New MacroManager()
            Return doc.DocMacros
        End Function

        ''' <summary>Stand-in: adds an empty module.</summary>
        Public Function AddModule(name As String) As MacroModule
            Dim m As New MacroModule(name)
            modules.Add(m)
            Return m
        End Function

        Public Function GetEnumerator() As IEnumerator(Of MacroModule) Implements IEnumerable(Of MacroModule).GetEnumerator
            Return modules.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class MacroModule
        Private ReadOnly macros As New List(Of Macro)
        Public ReadOnly Property Name As String

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ''' <summary>Stand-in: adds a macro whose Execute runs body.</summary>
        Public Function AddMacro(name As String, body As Action) As Macro
            Dim m As New Macro(name, body)
            macros.Add(m)
            Return m
        End Function

        ''' <summary>The macro with this name, or Nothing.</summary>
        Public Function GetMacro(name As String) As Macro
            Return macros.FirstOrDefault(Function(m) m.Name = name)
        End Function
    End Class

    Public Class Macro
        Private ReadOnly body As Action
        Public ReadOnly Property Name As String

        Friend Sub New(name As String, body As Action)
            Me.Name = name
            Me.body = body
        End Sub

        ''' <summary>
        ''' This stub only calls the delegate passed to AddMacro, unlike Revit, which runs the
        ''' macro's code from its module.
        ''' </summary>
        Public Sub Execute()
            body()
        End Sub
    End Class
End Namespace
