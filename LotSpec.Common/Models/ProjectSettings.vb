Namespace Models
    ''' <summary>
    ''' Project settings kept in lotspec.xml. LotSpecXml.GetProjectSettings returns a new object on
    ''' every call, so a caller can keep one as a snapshot of the saved values.
    ''' </summary>
    Public Class ProjectSettings
        Public Property IsRotatedPlan As Boolean
        ''' <summary>Labels are centred on elements whose bounding-box diagonal is below this (feet).</summary>
        Public Property CenterLabelMaxObjectExtents As Double = 10.0
        ''' <summary>Elements closer than this (feet) share one label.</summary>
        Public Property GroupLabelsMaxObjectDistance As Double = 5.0
        Public Property IgnoreWarningsWithoutResolutions As Boolean
        ''' <summary>Custom X-RAY database file; "" uses X-RAY's own.</summary>
        Public Property XrayDatabase As String = ""
    End Class
End Namespace
