' A form exposing its console control and, on load, handing every assembly already loaded in the
' application domain to the runtime behind that console's scope.
Imports System.Windows.Forms

Namespace UIIronTextBox
Public Class FIpyIW
    Public Sub New()
        ' 此调用是 Windows 窗体设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
    End Sub

    Public ReadOnly Property IpyConsole As IronTextBoxControl
        Get
            Return IronTextBoxControl1
        End Get
    End Property

    Private Sub FIpyIW_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            Dim assemblies As System.Reflection.Assembly() = System.AppDomain.CurrentDomain.GetAssemblies()
            For Each asm As System.Reflection.Assembly In assemblies
                ' Each assembly has its own Try, so one that fails to load does not stop the
                ' remaining ones.
                Try
                    Me.IpyConsole.Scope.Engine.Runtime.LoadAssembly(asm)
                Catch asmEx As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
