' Holds one named value together with the metadata a property list needs to show it: display name,
' category, description, type name, color, hatch style, converter and enabled and visible flags.
' The type is kept as a name string, and DataType turns it into a Type lazily, caching the result
' in a field that binary serialization skips. ToJson writes the object with Newtonsoft.Json and
' leaves out the JsonIgnore-marked members.
Imports System.Windows.Forms.Design

<Serializable()> _
Public Class PropertyValue

#Region "构造函数"
    ''' <summary>
    ''' Parameterless form for serializers; the field initializers still apply, so the type name is
    ''' "System.String".
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal Name As String, _
                   ByVal Value As Object, _
                   ByVal DisplayName As String, _
                   ByVal Category As String, _
                   ByVal Description As String, _
                   ByVal DataType As String)

        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType

    End Sub

    ''' <summary>
    ''' Chosen by overload resolution when the value is statically a String; it stores the value
    ''' exactly as the Object form does.
    ''' </summary>
    Public Sub New(ByVal Name As String, _
                   ByVal Value As String, _
                   ByVal DisplayName As String, _
                   ByVal Category As String, _
                   ByVal Description As String, _
                   ByVal DataType As String)

        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType

    End Sub

    ''' <summary>
    ''' The only constructor that sets the converter; the others leave it Nothing.
    ''' </summary>
    Public Sub New(ByVal Name As String, _
                   ByVal Value As Object, _
                   ByVal DisplayName As String, _
                   ByVal Category As String, _
                   ByVal Description As String, _
                   ByVal DataType As String, _
                   ByVal converter As Object)

        m_Name = Name
        m_Value = Value
        m_DisplayName = DisplayName
        m_Category = Category
        m_Description = Description
        m_DataType = DataType
        m_Converter = converter

    End Sub
#End Region

    Private m_Name As String
    Private m_Value As Object
    Private m_Category As String
    Private m_CategoryDisplayName As String
    Private m_DisplayName As String
    Private m_Description As String
    ''' <summary>
    ''' Color and Color_Int both read and write this one packed ARGB field.
    ''' </summary>
    Private m_Color As Int32  '颜色存储的是Int32
    Private m_HatchStyle As Int32  '画刷样式
    ''' <summary>
    ''' Reads a Shared field, which is set when the type initializes before any instance exists, so
    ''' new objects default to "System.String" even though that declaration appears below.
    ''' </summary>
    Private m_DataType As String = CType(m_DataTypeString, String)

    ''' <summary>默认的数据类型, 不要删除, m_Value存储的时候需要根据m_DataType方法存储</summary>
    Private Shared m_DataTypeString As Object = GetType(String).FullName  '通过反射获取String类型的名称
    ''' <summary>
    ''' DataType compares m_DataType against these exact strings, and a match maps to the Type
    ''' objects below without calling Type.GetType.
    ''' </summary>
    Private Const TYP_STRING_NAME As String = "System.String"
    Private Const TYP_DOUBLE_NAME As String = "System.Double"
    Private Const TYP_BOOLEAN_NAME As String = "System.Boolean"
    Private Const TYP_INTEGER_NAME As String = "System.Integer"
    Private Const TYP_DATE_NAME As String = "System.Date"

    Private Shared ReadOnly TYP_STRING As Object = GetType(String)
    Private Shared ReadOnly TYP_DOUBLE As Object = GetType(Double)
    Private Shared ReadOnly TYP_BOOLEAN As Object = GetType(Boolean)
    Private Shared ReadOnly TYP_INTEGER As Object = GetType(Integer)
    Private Shared ReadOnly TYP_DATE As Object = GetType(DateTime)

    <NonSerialized()> _
    Private m_DataTypeCurrent As Type

    Private m_Converter As Object
    Private m_Publisher As String = String.Empty

    Private m_Enabled As Boolean = True
    Private m_Visible As Boolean = True

#Region "属性"
    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public Property Value() As Object
        Get
            Return m_Value
        End Get
        Set(ByVal NewValue As Object)
            m_Value = NewValue
        End Set
    End Property

    Public Property Category() As String
        Get
            Return m_Category
        End Get
        Set(ByVal NewCategory As String)
            m_Category = NewCategory
        End Set
    End Property

    Public Property CategoryDisplayName() As String
        Get
            ' In VB, Nothing compares equal to String.Empty, so an unset display name also falls
            ' back to the category.
            If m_CategoryDisplayName <> String.Empty Then
                Return m_CategoryDisplayName
            End If
            Return m_Category
        End Get
        Set(ByVal NewDisplayName As String)
            m_CategoryDisplayName = NewDisplayName
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal NewDisplayName As String)
            m_DisplayName = NewDisplayName
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return m_Description
        End Get
    End Property

    '获得数据的类型
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property DataType() As Type
        Get
            Try
                ' When resolution yields Nothing, the cache stays empty and the lookup repeats on
                ' every read.
                If (m_DataTypeCurrent Is Nothing) Then
                    Select Case m_DataType
                        Case TYP_STRING_NAME
                            m_DataTypeCurrent = CType(TYP_STRING, Type)
                        Case TYP_DOUBLE_NAME
                            m_DataTypeCurrent = CType(TYP_DOUBLE, Type)
                        Case TYP_BOOLEAN_NAME
                            m_DataTypeCurrent = CType(TYP_BOOLEAN, Type)
                        Case TYP_INTEGER_NAME
                            m_DataTypeCurrent = CType(TYP_INTEGER, Type)
                        Case TYP_DATE_NAME
                            m_DataTypeCurrent = CType(TYP_DATE, Type)
                        Case Else
                            ' Type.GetType returns Nothing when the name cannot be resolved, for
                            ' example a type in another assembly given without its
                            ' assembly-qualified name.
                            m_DataTypeCurrent = Type.GetType(m_DataType)
                    End Select
                End If
                Return m_DataTypeCurrent
            Catch ex As Exception
                ' Any failure during resolution also yields Nothing, so callers must handle a
                ' missing type.
                Return Nothing
            End Try
        End Get
    End Property


    ''' <summary>仅仅获取数据类型名称</summary>
    <Newtonsoft.Json.JsonIgnore()> _
    Public ReadOnly Property DataTypeName() As String
        Get
            Return m_DataType
        End Get
    End Property

    <Newtonsoft.Json.JsonIgnore()> _
    Public Property Color() As Drawing.Color
        Get
            ' A stored -65536 gives opaque red (A=255, R=255, G=0, B=0); the default 0 gives fully
            ' transparent black.
            Return Drawing.Color.FromArgb(m_Color)
        End Get
        Set(ByVal NewColor As Drawing.Color)
            m_Color = NewColor.ToArgb
        End Set
    End Property

    ''' <summary>
    ''' Carries the color into JSON, because Color itself is JsonIgnore.
    ''' </summary>
    Public Property Color_Int() As Int32
        Get
            Return m_Color
        End Get
        Set(ByVal NewColor_Int As Int32)
            m_Color = NewColor_Int
        End Set
    End Property

    Public Property HatchStyle() As Int32
        Get
            Return m_HatchStyle
        End Get
        Set(ByVal NewHatchStyle As Int32)
            m_HatchStyle = NewHatchStyle
        End Set
    End Property

    Public Property Publisher() As String
        Get
            Return m_Publisher
        End Get
        Set(ByVal NewValue As String)
            m_Publisher = NewValue
        End Set
    End Property

    <Newtonsoft.Json.JsonIgnore()> _
    Public Property Converter() As Object
        Get
            Return m_Converter
        End Get
        Set(ByVal value As Object)
            m_Converter = value
        End Set
    End Property

    ''' <summary>若为False, 则在属性列表中不是灰色,无法使用, 默认为True</summary>
    Public Property Enabled() As Boolean  '激活与否
        Get
            Return m_Enabled
        End Get
        Set(ByVal value As Boolean)
            m_Enabled = value
        End Set
    End Property

    ''' <summary>不显示</summary>
    Public Property Visible() As Boolean
        Get
            Return m_Visible
        End Get
        Set(ByVal value As Boolean)
            m_Visible = value
        End Set
    End Property

#End Region

    Public Function ToJson() As String
        Dim setting As New Newtonsoft.Json.JsonSerializerSettings '序列化的时候处理循环引用
        ' Properties that would point back to an object already being written are skipped instead
        ' of raising a self-reference error.
        setting.ReferenceLoopHandling = Newtonsoft.Json.ReferenceLoopHandling.Ignore
        Dim strJson As String = Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.None, setting) '不要格式化

        If (strJson = String.Empty) Then
            Return strJson
        End If

        ' Removes any double-quote characters at the very start and end; an empty result has
        ' already returned above.
        strJson = strJson.TrimStart(""""c)

        strJson = strJson.TrimEnd(""""c)

        Return strJson
    End Function

End Class
