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

    ''' <summary>Answers the next message box with the button of that text (Mono's boxes say Yes, No, OK).</summary>
    Friend Sub Answer(button As String)
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(x) x.Text.Replace("&", "") = button)
                                   If b IsNot Nothing Then t.Dispose() : b.PerformClick() : Return
                               Next
                           End Sub
        t.Start()
    End Sub

    ''' <summary>Hands the next window of type T to check, then closes it (for modal dialogs).</summary>
    Friend Sub OnOpen(Of T As Form)(check As Action(Of T))
        Dim tm As New Timer With {.Interval = 200}
        AddHandler tm.Tick, Sub()
                                Dim f = Application.OpenForms.OfType(Of T).FirstOrDefault()
                                If f Is Nothing Then Return
                                tm.Dispose()
                                check(f)
                                f.Close()
                            End Sub
        tm.Start()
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
