''' <summary>
''' Überwacht die Zwischenablage und meldet Änderungen.
''' </summary>
Public Class ClipboardWatcher
    Inherits NativeWindow
    Implements IDisposable

#Region "WinAPI Stuff"
    Private Declare Function SetClipboardViewer Lib "user32" (ByVal hWnd As IntPtr) As IntPtr
#End Region

#Region "Fields"
    ''' <summary>
    ''' Created when the type initializes. The constructor is private, so only this instance
    ''' registers with the clipboard.
    ''' </summary>
    Public Shared Singleton As New ClipboardWatcher
    Private _RaiseChangeEvent As Boolean = True
    Private _hview As IntPtr
#End Region

#Region "Events"
    Public Event Changed As EventHandler
    Public Event TextChanged(ByVal sender As Object, ByVal text As String)
#End Region

#Region "Properties"
    Public Property RaiseChangeEvent() As Boolean
        Get
            Return _RaiseChangeEvent
        End Get
        Set(ByVal value As Boolean)
            _RaiseChangeEvent = value
        End Set
    End Property
#End Region

#Region "New"

    Private Sub New()
        MyBase.New()
        ' A window handle must exist before it can be registered as a clipboard viewer.
        ' (With an empty caption: Mono's X11 driver refuses a window without one.)
        Me.CreateHandle(New CreateParams With {.Caption = ""})
        ' SetClipboardViewer returns the previously registered viewer. It is kept so Dispose can
        ' restore it.
        Me._hview = SetClipboardViewer(Me.Handle)
    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        Select Case m.Msg
            ' Only this message raises Changed, and only while RaiseChangeEvent is True. Every
            ' message still goes to the base WndProc below.
            Case &H308 : If Me.RaiseChangeEvent Then RaiseEvent Changed(Me, EventArgs.Empty)
        End Select
        MyBase.WndProc(m)
    End Sub

#End Region

#Region "Destructors"

    Private disposedValue As Boolean = False        ' Ermittelt, ob Dispose bereits aufgerufen wurde.

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Me.DestroyHandle()
            ' The own handle is destroyed first, then the earlier viewer is put back as the
            ' registered viewer.
            SetClipboardViewer(Me._hview)
        End If
        ' The flag is set outside the If, so repeated Dispose calls do nothing.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(ByVal disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    Private Sub ClipboardWatcher_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Changed
        Try
            ' Clipboard.GetText gives "" when the clipboard holds no text. Exceptions, such as a
            ' clipboard held by another process or a non-STA thread, are swallowed, and
            ' TextChanged is then not raised.
            RaiseEvent TextChanged(Me, Clipboard.GetText())
        Catch ex As Exception

        End Try
    End Sub
End Class
