Namespace HTML
''' <summary>
''' Specifies the toolbar style of HTML editor.
''' </summary>

Public Enum ToolbarStyles

    ''' <summary>
    ''' Editor will use toolbars from toolbar control (HTMLEditor.EditorToolbars property).
    ''' </summary>
    External
    ''' <summary>
    ''' Editor toolbars will be shown on toolbar field.
    ''' </summary>
    Internal
    ''' <summary>
    ''' Editor will always use internal toolbars.
    ''' </summary>
    AlwaysInternal
    ''' <summary>
    ''' No toolbars will be shown.
    ''' </summary>
    Hide
End Enum

End Namespace
