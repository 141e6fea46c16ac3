' Stand-in for the X-RAY scanning add-in API (CGVisions.Revit.XRAY.API), outside code that is not
' rebuilt: a small replacement that writes the collected elements as XML to the given stream.
Imports System.IO
Imports System.Xml.Linq
Imports Autodesk.Revit.DB

Namespace CGVisions.Revit.XRAY.API

    Public Class Utils
        Private Shared _databasePath As String = ""

        Public Shared Function getDatabasePath() As String
            Return _databasePath
        End Function

        Public Shared Sub setDatabasePath(path As String)
            _databasePath = path
        End Sub

        ''' <summary>The project information's "Pipeline House Code" text, "" when not set.</summary>
        Public Shared Function getHouseCodeFromProject(doc As Document) As String
            Return ProjectText(doc, "Pipeline House Code")
        End Function

        ''' <summary>The project information's "Pipeline House Name" text, "" when not set.</summary>
        Public Shared Function getHouseNameFromProject(doc As Document) As String
            Return ProjectText(doc, "Pipeline House Name")
        End Function

        Private Shared Function ProjectText(doc As Document, name As String) As String
            Dim p As Parameter = doc.ProjectInformation?.LookupParameter(name)
            Return If(p?.AsString(), "")
        End Function
    End Class

End Namespace

Namespace CGVisions.Revit.XRAY.API.Models

    ''' <summary>The option set an as-built export is for.</summary>
    Public Class Configuration
        Public name As String
        Public options As List(Of OptionInformation)
    End Class

    Public Class OptionInformation
        Public code As String
        Public description As String
    End Class

End Namespace

Namespace CGVisions.Revit.XRAY.API.ScanningEngine

    ''' <summary>Writes the document's elements, types left out (id, unique id, category, name and
    ''' parameter values), as XML, then closes the stream.</summary>
    Public Class ElementCollector

        Public Enum OptionSupport
            None = 0
        End Enum

        ''' <summary>The add-in always asks for parameters and no types, so the two flags change nothing.</summary>
        Public Sub Collect_AsBIMPipelineXML(doc As Document, stream As Stream, support As OptionSupport, includeParameters As Boolean, includeTypes As Boolean)
            Write(stream, New XElement("BIMPipeline", Header(doc, support), Collect(doc)))
        End Sub

        Public Sub Collect_AsBuilt_AsXML(doc As Document, stream As Stream, support As OptionSupport, config As Models.Configuration)
            Dim options = If(config.options, New List(Of Models.OptionInformation)).
                Select(Function(o) New XElement("Option", New XAttribute("code", If(o.code, "")), New XAttribute("description", If(o.description, ""))))
            Write(stream, New XElement("AsBuilt", Header(doc, support),
                                       New XElement("Configuration", New XAttribute("name", If(config.name, "")), options),
                                       Collect(doc)))
        End Sub

        Private Shared Function Header(doc As Document, support As OptionSupport) As XAttribute()
            Return {New XAttribute("houseCode", Utils.getHouseCodeFromProject(doc)), New XAttribute("houseName", Utils.getHouseNameFromProject(doc)),
                    New XAttribute("database", Utils.getDatabasePath()), New XAttribute("optionSupport", support.ToString())}
        End Function

        Private Shared Function Collect(doc As Document) As XElement
            Return New XElement("Elements", New FilteredElementCollector(doc).WhereElementIsNotElementType().Select(
                Function(e) New XElement("Element",
                    New XAttribute("id", e.Id.IntegerValue), New XAttribute("uniqueId", e.UniqueId),
                    New XAttribute("category", If(e.Category?.Name, "")), New XAttribute("name", If(e.Name, "")),
                    e.Parameters.Cast(Of Parameter)().Select(Function(p) New XElement("Parameter", New XAttribute("name", p.Definition.Name), ValueText(p))))))
        End Function

        Private Shared Function ValueText(p As Parameter) As String
            Select Case p.StorageType
                Case StorageType.String : Return If(p.AsString(), "")
                Case StorageType.Integer : Return p.AsInteger().ToString()
                Case StorageType.Double : Return p.AsDouble().ToString(Globalization.CultureInfo.InvariantCulture)
                Case StorageType.ElementId : Return p.AsElementId().IntegerValue.ToString()
                Case Else : Return ""
            End Select
        End Function

        Private Shared Sub Write(stream As Stream, root As XElement)
            Using stream
                root.Save(stream)
            End Using
        End Sub
    End Class

End Namespace
