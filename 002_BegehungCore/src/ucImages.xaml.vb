' Ties an ImagesViewModel's polling to this control's lifetime. When the data context changes,
' polling stops on the old view model and starts on the new one only while the shared
' CameraProcess is running. Unloading stops polling again. StartCamera runs the view model's
' start-camera command only when the control was built with startCamera True. Exceptions in these
' handlers are logged through LogHandler instead of propagating.
Imports System.ComponentModel
Imports System.Windows
Imports TORTERIO

Public Class ucImages
    ''' <summary>
    ''' Defaults to False, so the parameterless constructor used by XAML never lets StartCamera act.
    ''' </summary>
    Dim m_StartCamera As Boolean = False

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Public Sub New(ByVal startCamera As Boolean)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        m_StartCamera = startCamera
    End Sub

    Private Sub ucImages_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Try
            If (e.OldValue IsNot Nothing) Then
                If TypeOf (e.OldValue) Is ImagesViewModel Then
                    Dim oldViewModel As ImagesViewModel = CType(e.OldValue, ImagesViewModel)
                    oldViewModel.StopPolling()
                End If
            End If

            If TypeOf (e.NewValue) Is ImagesViewModel Then
                Dim newViewModel As ImagesViewModel = CType(e.NewValue, ImagesViewModel)

                ' CameraProcess is read from the ImagesViewModel type, not the instance, so one
                ' process is checked for every view; polling is not started when it is missing or
                ' has exited.
                If (ImagesViewModel.CameraProcess IsNot Nothing AndAlso Not ImagesViewModel.CameraProcess.HasExited) Then
                    newViewModel.StartPolling()
                End If
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ucImages), ex.ToString, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Passes Nothing as the command parameter, and does nothing when m_StartCamera is False or
    ''' DataContext is not an ImagesViewModel.
    ''' </summary>
    Public Sub StartCamera()
        If m_StartCamera Then
            Try
                If TypeOf (Me.DataContext) Is ImagesViewModel Then
                    Dim myVM As ImagesViewModel = CType(Me.DataContext, ImagesViewModel)
                    myVM.CommandStartCamera.Execute(Nothing)
                End If
            Catch ex As Exception
                LogHandler.LogError(GetType(ucImages), ex.ToString, ex)
            End Try
        End If
    End Sub

    Private Sub ucImages_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        Try
            If TypeOf (Me.DataContext) Is ImagesViewModel Then
                Dim myVM As ImagesViewModel = CType(Me.DataContext, ImagesViewModel)

                ' Unloaded does not clear DataContext, so without this the view model would keep
                ' polling for a control that is gone.
                myVM.StopPolling()
            End If

        Catch ex As Exception
            LogHandler.LogError(GetType(ucImages), ex.ToString, ex)
        End Try

    End Sub
End Class
