Imports System.Windows.Forms

Namespace DragDrop
''' <summary>
''' Wrapper for IDataObject from WinForms and IWin32DataObject from WPF.
''' </summary>
Public Class IDataObjectWrapper

    ''' <summary>
    ''' Only one of these two fields is assigned, by whichever constructor ran, and every member
    ''' tests the WinForms field first and otherwise forwards the call to the WPF one.
    ''' </summary>
    Private m_WinformsData As Windows.Forms.IDataObject
    Private m_WpfData As System.Windows.IDataObject

    ''' <summary>
    ''' Wraps a WinForms data object and leaves the WPF field Nothing; if data itself is Nothing,
    ''' both fields stay Nothing and any later forwarding call throws NullReferenceException on the
    ''' WPF field.
    ''' </summary>
    Public Sub New(ByVal data As Windows.Forms.IDataObject)
        m_WinformsData = data
    End Sub


    ''' <summary>
    ''' Wraps a WPF data object, leaving the WinForms field Nothing so each member takes its Else
    ''' branch.
    ''' </summary>
    Public Sub New(ByVal data As System.Windows.IDataObject)
        m_WpfData = data
    End Sub

    ''' <summary>
    ''' Returns the wrapped object typed as Object, so callers must cast it back to the interface of
    ''' whichever framework supplied it.
    ''' </summary>
    Public ReadOnly Property DataObject As Object
        Get
            If Not (m_WinformsData Is Nothing) Then
                Return m_WinformsData
            Else
                Return m_WpfData
            End If
        End Get
    End Property


    ''' <summary>
    ''' autoConvert is passed through unchanged, so the underlying framework decides whether stored
    ''' data may be converted to the requested format.
    ''' </summary>
    Public Function GetData(ByVal format As String, ByVal autoConvert As Boolean) As Object
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetData(format, autoConvert)
        Else
            Return m_WpfData.GetData(format, autoConvert)
        End If
    End Function

    Public Function GetData(ByVal format As String) As Object
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetData(format)
        Else
            Return m_WpfData.GetData(format)
        End If
    End Function

    ''' <summary>
    ''' Checking by Type lets callers ask about a data class without knowing its format string.
    ''' </summary>
    Public Function GetDataPresent(ByVal format As Type) As Boolean
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetDataPresent(format)
        Else
            Return m_WpfData.GetDataPresent(format)
        End If
    End Function

    Public Function GetDataPresent(ByVal format As String) As Boolean
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetDataPresent(format)
        Else
            Return m_WpfData.GetDataPresent(format)
        End If
    End Function

    Public Function GetDataPresent(ByVal format As String, ByVal autoConvert As Boolean) As Object
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetDataPresent(format, autoConvert)
        Else
            Return m_WpfData.GetDataPresent(format, autoConvert)
        End If
    End Function

    Public Function GetFormats() As String()
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetFormats()
        Else
            Return m_WpfData.GetFormats()
        End If
    End Function

    ''' <summary>
    ''' Unlike the parameterless overload, this lets the caller choose whether formats reachable
    ''' only by conversion are listed.
    ''' </summary>
    Public Function GetFormats(ByVal autoConvert As Boolean) As String()
        If Not (m_WinformsData Is Nothing) Then
            Return m_WinformsData.GetFormats(autoConvert)
        Else
            Return m_WpfData.GetFormats(autoConvert)
        End If
    End Function

    ''' <summary>
    ''' With no format given, the underlying framework picks the format from the data object's own
    ''' type.
    ''' </summary>
    Public Sub SetData(ByVal data As Object)
        If Not (m_WinformsData Is Nothing) Then
            m_WinformsData.SetData(data)
        Else
            m_WpfData.SetData(data)
        End If
    End Sub

    Public Sub SetData(ByVal format As Type, ByVal data As Object)
        If Not (m_WinformsData Is Nothing) Then
            m_WinformsData.SetData(format, data)
        Else
            m_WpfData.SetData(format, data)
        End If
    End Sub

    Public Sub SetData(ByVal format As String, ByVal data As Object)
        If Not (m_WinformsData Is Nothing) Then
            m_WinformsData.SetData(format, data)
        Else
            m_WpfData.SetData(format, data)
        End If
    End Sub

    ''' <summary>
    ''' The two frameworks order these parameters differently, WinForms as format, autoConvert, data
    ''' and WPF as format, data, autoConvert, so the WPF branch swaps the last two arguments.
    ''' </summary>
    Public Sub SetData(ByVal format As String, ByVal autoConvert As Boolean, ByVal data As Object)
        If Not (m_WinformsData Is Nothing) Then
            m_WinformsData.SetData(format, autoConvert, data)
        Else
            m_WpfData.SetData(format, data, autoConvert)
        End If
    End Sub

End Class
End Namespace
