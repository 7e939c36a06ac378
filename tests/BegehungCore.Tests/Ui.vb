Imports System.Reflection

''' <summary>Reaches the designer's Friend controls and private handlers of a control under test.</summary>
Friend Module Ui
    Friend Function Ctl(Of T)(owner As Object, name As String) As T
        Dim p = owner.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If p IsNot Nothing Then Return CType(p.GetValue(owner), T)
        Return CType(owner.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(owner), T)
    End Function

    Friend Sub Invoke(owner As Object, name As String, ParamArray args As Object())
        owner.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(owner, args)
    End Sub

    Friend Function Shown(c As Control) As Form
        Dim f As New Form With {.Width = 1200, .Height = 800}
        c.Dock = DockStyle.Fill
        f.Controls.Add(c)
        f.Show()
        Application.DoEvents()
        Return f
    End Function
End Module
