''' <summary>
''' Exposes a fixed catalog name string, typed as Object, through a shared read-only property.
''' </summary>
Public Class Catalog
    Public Shared ReadOnly Property HighriseReports As Object
        Get
            Return "HighriseReports"
        End Get
    End Property
End Class
