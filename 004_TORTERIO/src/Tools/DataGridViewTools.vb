' Turns a DataGridView's non-public DoubleBuffered property on or off through reflection, to
' reduce flicker while the grid redraws.
Imports System
Imports System.Windows.Forms
Imports System.Reflection

Namespace Tools
Public Module DataGridViewTools
    Public Sub DoubleBuffered(dgv As DataGridView, s As Boolean)
        'Workaround für DataGridView's bescheuerten Flicker
        dgv.[GetType]().GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(dgv, s, Nothing)
    End Sub
End Module
End Namespace
