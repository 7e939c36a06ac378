''' <summary>The templates of a round in a window (drag them onto the element tree).</summary>
Public Class TemplateTreeWindow
    Public Sub New(rgId As Guid)
        InitializeComponent()
        ucTemplateTree.LoadRGTemplates(DBLayer.DataSource, rgId)
    End Sub
End Class
