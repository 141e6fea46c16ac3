' Stand-in for Dynamo for Revit (Dynamo.Applications), a host program that is not rebuilt: it
' opens and "runs" no graph, it records which graph was opened and run.
Imports Autodesk.Revit.UI

Namespace Dynamo.Applications

    Public Class DynamoRevitCommandData
        Public Property Application As UIApplication
        Public Property JournalData As IDictionary(Of String, String)
    End Class

    Public Class DynamoRevit
        ''' <summary>The model of the Dynamo session started by ExecuteCommand, Nothing before.</summary>
        Public Shared Property RevitDynamoModel As Models.RevitDynamoModel

        ''' <summary>Starts Dynamo in the Revit session of commandData.</summary>
        Public Function ExecuteCommand(commandData As DynamoRevitCommandData) As Result
            If commandData Is Nothing OrElse commandData.Application Is Nothing Then Return Result.Failed
            RevitDynamoModel = New Models.RevitDynamoModel(commandData)
            Return Result.Succeeded
        End Function
    End Class

End Namespace

Namespace Dynamo.Applications.Models

    Public Class RevitDynamoModel
        Friend Sub New(commandData As DynamoRevitCommandData)
            Me.CommandData = commandData
        End Sub

        ''' <summary>Stand-in record: how Dynamo was started.</summary>
        Public ReadOnly Property CommandData As DynamoRevitCommandData
        ''' <summary>Stand-in record: the graph file open now, Nothing before OpenFileFromPath.</summary>
        Public ReadOnly Property CurrentFilePath As String
        ''' <summary>Stand-in record: the graph of every run, in order.</summary>
        Public ReadOnly Property Runs As New List(Of String)

        Public Sub OpenFileFromPath(filePath As String, Optional forceManualExecutionMode As Boolean = False)
            If Not IO.File.Exists(filePath) Then Throw New IO.FileNotFoundException("The Dynamo graph does not exist.", filePath)
            _CurrentFilePath = filePath
        End Sub

        Public Sub ForceRun()
            If CurrentFilePath Is Nothing Then Throw New InvalidOperationException("No Dynamo graph is open.")
            Runs.Add(CurrentFilePath)
        End Sub
    End Class

End Namespace
