' Pieces of the host framework that Begehung.Core's xaml names (DOX framework, TORTERIO.Wpf,
' ELDATIAView.BLL, CommonUIControls.Wpf): missing from the code base, written from their callers.
Imports System.Windows
Imports System.Windows.Controls

Namespace Global.DOX.Framework.Core
    Public Class DialogUIPart
        Inherits UserControl
        Implements IDialogUIPart
        Public Event CloseDialog As EventHandler Implements IDialogUIPart.CloseDialog
        Public Property CloseOnOK As Boolean = True Implements IDialogUIPart.CloseOnOK
        Public Property DialogResult As Boolean? Implements IDialogUIPart.DialogResult
        Public Overridable Sub DialogClosing(sender As Object, e As ComponentModel.CancelEventArgs) Implements IDialogUIPart.DialogClosing
        End Sub
        Public Property ViewModel As Object Implements IDialogUIPart.ViewModel
            Get
                Return DataContext
            End Get
            Set(value As Object)
                DataContext = value
            End Set
        End Property
        ''' <summary>Closes the dialog with OK.</summary>
        Public Overridable Sub OnOK(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
            DialogResult = True
            RaiseEvent CloseDialog(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A person picker: a text box holding the chosen person numbers.</summary>
    Public Class PersonSelector
        Inherits TextBox
    End Class
End Namespace

Namespace Global.DOX.Framework.Core.UI
    ''' <summary>The DOX object tree: a TreeView bound to its ObjectTreeViewModel.</summary>
    Public Class ObjectTree
        Inherits TreeView
        Public Property ViewModel As Object
            Get
                Return DataContext
            End Get
            Set(value As Object)
                DataContext = value
            End Set
        End Property
    End Class
End Namespace

Namespace Global.TORTERIO.Wpf.Controls
    Public Class DataGrid
        Inherits System.Windows.Controls.DataGrid
    End Class

    ''' <summary>A search box that filters the DataView it is given: the typed text in any
    ''' column, and the ManualFilter row filter besides.</summary>
    Public Class DataViewFilter
        Inherits TextBox
        Private m_DataSource As DataView
        Private m_ManualFilter As String

        Public Property ManualFilter As String
            Get
                Return m_ManualFilter
            End Get
            Set(value As String)
                m_ManualFilter = value
                ApplyFilter()
            End Set
        End Property

        Public Property DataSource As DataView
            Get
                Return m_DataSource
            End Get
            Set(value As DataView)
                m_DataSource = value
                ApplyFilter()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            ApplyFilter()
        End Sub

        Private Sub ApplyFilter()
            If m_DataSource Is Nothing Then Return
            Dim parts As New List(Of String)
            If Not String.IsNullOrEmpty(m_ManualFilter) Then parts.Add("(" & m_ManualFilter & ")")
            If Not String.IsNullOrEmpty(Text) Then
                Dim t = Text.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
                parts.Add("(" & String.Join(" OR ", m_DataSource.Table.Columns.Cast(Of DataColumn).Select(Function(c) "CONVERT([" & c.ColumnName & "], 'System.String') LIKE '%" & t & "%'")) & ")")
            End If
            m_DataSource.RowFilter = String.Join(" AND ", parts)
        End Sub
    End Class

    Public Class DynamicToolbar
        Public Shared ReadOnly ToolbarIconSmallWidthKey As New ComponentResourceKey(GetType(DynamicToolbar), "ToolbarIconSmallWidth")
        Public Shared ReadOnly ToolbarIconSmallHeightKey As New ComponentResourceKey(GetType(DynamicToolbar), "ToolbarIconSmallHeight")
        Public Shared ReadOnly ToolbarIconNewKey As New ComponentResourceKey(GetType(DynamicToolbar), "ToolbarIconNew")
        Public Shared ReadOnly ToolbarIconSearchKey As New ComponentResourceKey(GetType(DynamicToolbar), "ToolbarIconSearch")
    End Class
End Namespace

Namespace Global.TORTERIO.Wpf.Converter
    Public Class GringerProfileViewModeConverter
        Implements System.Windows.Data.IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
            Return value
        End Function
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
            Return value
        End Function
    End Class
End Namespace

Namespace Global.TORTERIO.Localization.Helper
    Public Class ResourceHandle
        Public Shared ReadOnly ResourcePathProperty As DependencyProperty = DependencyProperty.RegisterAttached("ResourcePath", GetType(String), GetType(ResourceHandle), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))
        Public Shared Function GetResourcePath(d As DependencyObject) As String
            Return CStr(d.GetValue(ResourcePathProperty))
        End Function
        Public Shared Sub SetResourcePath(d As DependencyObject, value As String)
            d.SetValue(ResourcePathProperty, value)
        End Sub
    End Class
End Namespace

Namespace Global.CommonUIControls.Wpf.Controls
    Public Class ControlScrollViewer
        Inherits ScrollViewer
    End Class
End Namespace
