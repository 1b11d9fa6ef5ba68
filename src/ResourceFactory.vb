Imports Microsoft.VisualBasic
Public Class ResourceFactory

    ''' <summary>
    ''' Appends two stylesheet entries to the caller's list, bootstrap first and then the module
    ''' stylesheet. Each URL is the base URL plus "/", the fixed module folder and a fixed path.
    ''' </summary>
    Public Sub New(ByVal ResourceURLS As System.Collections.Generic.List(Of ResourceURL))
        Dim ModuleName As String = "Highrise"

        ResourceURLS.Add(New ResourceURL("text/css", "stylesheet", Services.GetBaseURL() + "/" + ModuleName.Trim() + "/Resources/Style/Plugins/Header/bootstrap/bootstrap.min.css"))
        ResourceURLS.Add(New ResourceURL("text/css", "stylesheet", Services.GetBaseURL() + "/" + ModuleName.Trim() + "/Resources/Style/Stylesheet/CSS/style.css"))
    End Sub

End Class
