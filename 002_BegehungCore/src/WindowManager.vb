' Shows a Window modally, either as a topmost dialog or, once Initialize has found a grid named
' "gridWindow" in a host element, by moving the window's content into that grid and making the
' host visible. The shared fields track one embedded window at a time, so Initialize must run
' before ShowModal. Closing the window or clicking "cmdClose" runs Closed, which undoes the
' embedding.
Imports System.Windows
Imports System.Windows.Controls
Imports RKVView.BLL

Public Class WindowManager

    Private Shared WithEvents m_WindowContainer As FrameworkElement
    Private Shared m_WindowGrid As Grid
    Private Shared m_CloseButton As Button
    Private Shared m_Content As FrameworkElement

    Public Shared Sub Initialize(windowContainer As FrameworkElement)

        m_WindowContainer = windowContainer
        m_WindowGrid = m_WindowContainer.FindName("gridWindow")
        m_CloseButton = m_WindowContainer.FindName("cmdClose")

    End Sub

    Public Shared Sub ShowModal(window As Window, width As Double, height As Double)

        If TypeOf window.Content Is FrameworkElement Then
            ' Without the grid, ShowDialog blocks until the window closes.
            If m_WindowGrid Is Nothing Then
                window.Topmost = True
                window.ShowDialog()
            Else
                window.Show()
                window.Hide()
                m_Content = window.Content
                window.Content = Nothing

                ' A NaN argument falls back to the window's own size; for example, a NaN width
                ' with Width 400 gives 400.
                m_WindowGrid.Width = If(Double.IsNaN(width), window.Width, width)
                m_WindowGrid.Height = If(Double.IsNaN(height), window.Height, height)
                m_WindowGrid.Children.Add(m_Content)
                m_WindowContainer.Visibility = Visibility.Visible

                AddHandler window.Closed, AddressOf Closed
                If m_CloseButton IsNot Nothing Then
                    ' The Tag lets Closed find and close this window.
                    m_CloseButton.Tag = window
                    AddHandler m_CloseButton.Click, AddressOf Closed
                End If
            End If
        End If

    End Sub

    Private Shared Sub Closed(sender As Object, e As EventArgs)

        m_WindowGrid.Children.Remove(m_Content)
        m_WindowContainer.Visibility = Visibility.Collapsed

        If m_CloseButton IsNot Nothing Then
            RemoveHandler m_CloseButton.Click, AddressOf Closed

            If TypeOf m_CloseButton.Tag Is Window Then
                ' Unhooking first keeps Close from raising Closed into this method again.
                RemoveHandler DirectCast(m_CloseButton.Tag, Window).Closed, AddressOf Closed
                DirectCast(m_CloseButton.Tag, Window).Close()
            End If
        End If

    End Sub

    Private Shared Sub m_WindowContainer_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles m_WindowContainer.SizeChanged

        If m_WindowGrid Is Nothing Then Return

        ' Keeps a 200-pixel margin: a host 900 high gives MaxHeight 700, and a host under 200
        ' gives 0.
        m_WindowGrid.MaxHeight = System.Math.Max(0, m_WindowContainer.ActualHeight - 200)
        m_WindowGrid.MaxWidth = System.Math.Max(0, m_WindowContainer.ActualWidth - 200)

    End Sub

End Class
