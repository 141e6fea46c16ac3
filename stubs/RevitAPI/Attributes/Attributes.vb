' Stand-in for the Revit API (Autodesk.Revit.Attributes): the attributes external commands carry.
Namespace Autodesk.Revit.Attributes
    Public Enum TransactionMode
        Manual = 1
        [ReadOnly] = 2
    End Enum

    Public Enum RegenerationOption
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public ReadOnly Property [Option] As RegenerationOption

        Public Sub New([option] As RegenerationOption)
            Me.[Option] = [option]
        End Sub
    End Class
End Namespace
