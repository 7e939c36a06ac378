''' <summary>
''' Form that hosts the extended file copy control and exposes it to callers. When the control
''' reports that the copy has finished, the form sets DialogResult to Cancel if the copy was
''' cancelled, otherwise to OK, and then closes itself.
''' </summary>
Public Class FExtendedFileCopy
    Public ReadOnly Property ExtendedFileCopy As ucExtendedFileCopy
        Get
            Return Me.ucExtendedFileCopy
        End Get
    End Property

    Private Sub ucExtendedFileCopy_StukturCopyFinished(canceld As Boolean) Handles ucExtendedFileCopy.StukturCopyFinished
        Try
            If canceld Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Else
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class
