Imports Autodesk.Revit.DB

Namespace Models
''' <summary>
''' Global parameter option: the first condition whose rule holds sets the parameter's value.
''' Conditions starts empty; an option without conditions is no option (GetGlobalParameterOptions
''' skips it).
''' </summary>
Public Class GlobalParameterOpt
    Public Property Elem As Element
    Public Property Conditions As New ObservableCollection(Of GlobalParameterOptCond)

    Public Sub New(elem As Element)
        Me.Elem = elem
    End Sub
End Class

''' <summary>
''' OptValue is the value as text (internal units for numbers), as the solver parses it.
''' </summary>
Public Class GlobalParameterOptCond
    Public ReadOnly Property GlobalParameterOpt As GlobalParameterOpt
    Public Property Rule As String
    Public Property OptValue As String = ""

    Public Sub New(parent As GlobalParameterOpt, rule As String)
        GlobalParameterOpt = parent
        Me.Rule = rule
    End Sub

    ''' <summary>
    ''' OptValue for the option browser, quoted when the parameter holds text.
    ''' </summary>
    Public ReadOnly Property OptDisplayValue As String
        Get
            Dim gp = TryCast(GlobalParameterOpt.Elem, GlobalParameter)
            If gp IsNot Nothing AndAlso TypeOf gp.GetValue() Is StringParameterValue Then Return "'" & OptValue & "'"
            Return OptValue
        End Get
    End Property
End Class
End Namespace
