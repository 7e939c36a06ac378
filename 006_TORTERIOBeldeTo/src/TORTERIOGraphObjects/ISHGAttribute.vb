' Defines a text object whose type is Attribute. On top of ISHGSingleText it carries a tag, a
' description, a prompt, a default value and an invisible flag. The five editable attribute
' setters call SetAEInfo only when the value changes. Drawing runs in two steps: the Graphics
' overload checks the document's text switch and visibility, then wraps the Graphics in a
' NativeTextRenderer and calls the renderer overload, which also requires a plottable layer before
' the base class draws. Serialization goes through inherited internal helpers, and every
' constructor forces the text type to Attribute.
Imports System.ComponentModel
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.BeldeTo.Math
Imports TORTERIO.BeldeTo.TORTERIODocuments
Imports TORTERIO.BeldeTo.TORTERIOGraphObjects
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic.CompilerServices
Imports TORTERIO.UIEditors


Namespace TORTERIOGraphObjects
<Serializable()> _
Public Class ISHGAttribute
    Inherits ISHGSingleText
    Implements ISerializable

#Region "Properties"

    ''' <summary>
    ''' While True, both Draw overloads produce no output. SetAEInfo is called only on a real
    ''' change, and it runs before the field takes the new value.
    ''' </summary>
    <DisplayName("Unsichtbar"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property Invisible() As Boolean
        Get
            Return pInvisible
        End Get
        Set(ByVal value As Boolean)
            If value <> pInvisible Then
                SetAEInfo()
            End If
            pInvisible = value
        End Set
    End Property
    ''' <summary>
    ''' Uses the same change check as Invisible. VB string comparison treats Nothing and an empty
    ''' string as equal, so swapping one for the other does not call SetAEInfo.
    ''' </summary>
    <DisplayName("ACAD Tag"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property AcadTag() As String
        Get
            Return pAcadTag
        End Get
        Set(ByVal value As String)
            If value <> pAcadTag Then
                SetAEInfo()
            End If
            pAcadTag = value
        End Set
    End Property
    <DisplayName("ACAD Bezeichnung"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property AcadBezeichnung() As String
        Get
            Return pAcadBezeichnung
        End Get
        Set(ByVal value As String)
            If value <> pAcadBezeichnung Then
                SetAEInfo()
            End If
            pAcadBezeichnung = value
        End Set
    End Property
    <DisplayName("ACAD Eingabeaufforderung"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property AcadEingAufforderung() As String
        Get
            Return pAcadEingAufforderung
        End Get
        Set(ByVal value As String)
            If value <> pAcadEingAufforderung Then
                SetAEInfo()
            End If
            pAcadEingAufforderung = value
        End Set
    End Property
    <DisplayName("ACAD Vorgabe"), Category("Textinfo"), Editor(GetType(LongTextEditorClass), GetType(System.Drawing.Design.UITypeEditor))> Public Property AcadVorgabe() As String
        Get
            Return pAcadVorgabe
        End Get
        Set(ByVal value As String)
            If value <> pAcadVorgabe Then
                SetAEInfo()
            End If
            pAcadVorgabe = value
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid and stored without any SetAEInfo call.
    ''' </summary>
    <Browsable(False)> Public Property IsDefinition() As Boolean
        Get
            Return pIsDefinition
        End Get
        Set(ByVal value As Boolean)
            pIsDefinition = value
        End Set
    End Property

    <Browsable(False)> Public Property ParentElementName() As String
        Get
            Return pParentElementName
        End Get
        Set(ByVal value As String)
            pParentElementName = value
        End Set
    End Property

    <Browsable(False)> Overrides ReadOnly Property GraphObjectType() As GraphObjectType
        Get
            Return GraphObjectType.Attribute
        End Get
    End Property

#End Region
#Region "private Class-Members"

    Private pInvisible As Boolean
    Private pAcadTag As String
    Private pAcadBezeichnung As String
    Private pAcadEingAufforderung As String
    Private pAcadVorgabe As String
    Private pIsDefinition As Boolean
    Private pParentElementName As String

#End Region
#Region "Constructors"

    ''' <summary>
    ''' Every constructor sets pTextType after the base call, so the base constructor cannot leave a
    ''' different text type behind.
    ''' </summary>
    Public Sub New()
        MyBase.New("", "ATTRIBUTE")
        pTextType = ISHGSingleText.TextTypes.Attribute
    End Sub

    ''' <summary>
    ''' Writes pText directly rather than through a property, and takes X and Y from the given
    ''' point.
    ''' </summary>
    Public Sub New(ByVal Point As TORTERIOPoint, ByVal Text As String)
        MyBase.new("", "ATTRIBUTE")
        Me.pText = Text
        Me.X = Point.X
        Me.Y = Point.Y
        pTextType = ISHGSingleText.TextTypes.Attribute
    End Sub

    Public Sub New(ByVal Name As String, ByVal Point As TORTERIOPoint, ByVal Text As String)
        MyBase.New(Name, "ATTRIBUTE")
        Me.pText = Text
        Me.X = Point.X
        Me.Y = Point.Y
        pTextType = ISHGSingleText.TextTypes.Attribute
    End Sub

#End Region
#Region "Public Methods"

    ''' <summary>
    ''' Returns early when the document has text drawing switched off, but text is still drawn when
    ''' there is no document. The Graphics transform is saved before the renderer is created and
    ''' restored after it is disposed, so no change the renderer makes to the transform carries into
    ''' later drawing.
    ''' </summary>
    Public Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
        'no Drawing if Text should be not drawn.
        If Not document Is Nothing Then
            If Not document.DrawText Then
                Return
            End If
        End If
        If Not g Is Nothing And Not Invisible Then
            Dim TrOld As System.Drawing.Drawing2D.Matrix = g.Transform
            ' The printing flag is True only when a document exists and reports that it is
            ' printing.
            Using ntr As New NativeTextRenderer(g, Document IsNot Nothing AndAlso Document.IsPrinting)
                Me.Draw(ntr)
            End Using
            g.ResetTransform()
            g.Transform = TrOld
            TrOld.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Repeats the visibility check so that a call to this overload alone still honours Invisible,
    ''' and adds the layer plot check before the base drawing.
    ''' </summary>
    Public Overrides Sub Draw(ByVal ntr As NativeTextRenderer)
        If Not ntr Is Nothing And Not Invisible And LayerPlotable Then
            MyBase.Draw(ntr)
        End If
    End Sub


#End Region
#Region "ISerializable and Deserialize"

    ''' <summary>
    ''' Restores field values through SetObjectDataInternal and then resyncs LayerName from the
    ''' restored layer object. The text type is forced back to Attribute last, so a stored value
    ''' cannot override it.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New()
        Me.SetObjectDataInternal(info, context)
        If pLayer IsNot Nothing Then
            LayerName = pLayer.Name
        End If
        pTextType = ISHGSingleText.TextTypes.Attribute
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Me.GetObjectDataInternal(info, context)
    End Sub

    ''' <summary>
    ''' Sets inherited data through public properties and then assigns the five attribute fields
    ''' directly, which skips the SetAEInfo calls their setters would make.
    ''' </summary>
    Public Overrides Function Copy() As Object
        Dim NewObj As ISHGAttribute
        NewObj = New ISHGAttribute
        NewObj.LayerName = LayerName
        NewObj.Document = Document
        NewObj.Name = Name
        NewObj.Text = Text
        NewObj.X = X
        NewObj.Y = Y
        NewObj.Z = Z
        NewObj.Font = Font
        NewObj.CadHeight = CadHeight
        NewObj.Rotation = Rotation
        NewObj.TextHeight = TextHeight
        NewObj.WidthFactor = WidthFactor
        NewObj.UpsideDown = UpsideDown
        NewObj.Backwards = Backwards
        NewObj.Alignment = Alignment
        NewObj.AlignmentPoint = AlignmentPoint
        NewObj.AcadBound = AcadBound
        NewObj.pInvisible = pInvisible
        NewObj.pAcadTag = pAcadTag
        NewObj.pAcadBezeichnung = pAcadBezeichnung
        NewObj.pAcadEingAufforderung = pAcadEingAufforderung
        NewObj.pAcadVorgabe = pAcadVorgabe
        Return NewObj
    End Function

#End Region
End Class
End Namespace
