' Stand-in for the Autodesk Revit API (RevitAPI.dll), namespaces Autodesk.Revit.DB (with .Structure, .Architecture),
' Autodesk.Revit.Creation, Autodesk.Revit.ApplicationServices and Autodesk.Revit.Attributes: an in-memory model of
' elements (levels, views, families with their types, family instances, rooms) with their parameters, categories,
' parameter bindings and transactions that undo their changes unless committed. Revit loads a model from a .rvt; here
' the host builds it with the constructors marked "host side".
Imports Autodesk.Revit.DB.Structure

Namespace Autodesk.Revit.Attributes
    Public Enum TransactionMode
        Manual = 1
    End Enum

    Public Enum RegenerationOption
        Manual = 1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode
        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class RegenerationAttribute
        Inherits Attribute
        Public ReadOnly Property [Option] As RegenerationOption
        Public Sub New([option] As RegenerationOption)
            Me.[Option] = [option]
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.DB.Structure
    Public Enum StructuralType
        NonStructural = 0
    End Enum
End Namespace

Namespace Autodesk.Revit.DB

    Public Enum BuiltInCategory
        INVALID = -1
        OST_Rooms = -2000160
        OST_Doors = -2000023
        OST_Windows = -2000014
    End Enum

    Public Enum BuiltInParameterGroup
        INVALID = -1
        PG_DATA = -5000244
    End Enum

    Public Enum ParameterType
        Text = 1
    End Enum

    Public Enum TransactionStatus
        Uninitialized = 0
        Started = 1
        RolledBack = 2
        Committed = 3
    End Enum

    Public Class AddInId
        Private ReadOnly m_Guid As Guid
        Public Sub New(val As Guid)
            m_Guid = val
        End Sub
        Public Function GetGUID() As Guid
            Return m_Guid
        End Function
    End Class

    Public Class ElementId
        Public ReadOnly Property IntegerValue As Integer
        Public Sub New(id As Integer)
            IntegerValue = id
        End Sub
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ElementId AndAlso CType(obj, ElementId).IntegerValue = IntegerValue
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return IntegerValue
        End Function
    End Class

    Public Class ElementSet
    End Class

    Public Class XYZ
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Class

    Public Class Location
    End Class

    Public Class LocationPoint
        Inherits Location
        Public ReadOnly Property Point As XYZ
        Friend Sub New(p As XYZ)
            Point = p
        End Sub
    End Class

    Public Class Category
        Public ReadOnly Property Name As String
        Friend ReadOnly BuiltIn As BuiltInCategory
        Friend Sub New(bic As BuiltInCategory)
            BuiltIn = bic : Name = bic.ToString().Substring(4)
        End Sub
    End Class

    Public Class Categories
        Private ReadOnly m_Items As New Dictionary(Of BuiltInCategory, Category)
        Default Public ReadOnly Property Item(bic As BuiltInCategory) As Category
            Get
                If Not m_Items.ContainsKey(bic) Then m_Items(bic) = New Category(bic)
                Return m_Items(bic)
            End Get
        End Property
    End Class

    Public Class Settings
        Public ReadOnly Property Categories As New Categories
    End Class

    Public Class CategorySet
        Implements IEnumerable(Of Category)
        Private ReadOnly m_Items As New List(Of Category)
        Public Function Insert(item As Category) As Boolean
            If item Is Nothing OrElse m_Items.Contains(item) Then Return False
            m_Items.Add(item)
            Return True
        End Function
        Public Function Contains(item As Category) As Boolean
            Return m_Items.Contains(item)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of Category) Implements IEnumerable(Of Category).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    Public Class Definition
        Public ReadOnly Property Name As String
        Public ReadOnly Property ParameterGroup As BuiltInParameterGroup
        Friend Sub New(name As String, group As BuiltInParameterGroup)
            Me.Name = name : ParameterGroup = group
        End Sub
    End Class

    Public Class Parameter
        Public ReadOnly Property Definition As Definition
        Public ReadOnly Property Element As Element
        Private m_Value As String

        Friend Sub New(e As Element, d As Definition, value As String)
            Element = e : Definition = d : m_Value = value
        End Sub

        Public Function AsString() As String
            Return m_Value
        End Function

        ''' <summary>Changes the model, so it needs an open transaction.</summary>
        Public Function [Set](value As String) As Boolean
            Dim old = m_Value
            Element.Document.Modify(Sub() m_Value = old)
            m_Value = value
            Return True
        End Function
    End Class

    Public Class ParameterSet
        Inherits ObjectModel.ReadOnlyCollection(Of Parameter)
        Friend Sub New(items As IList(Of Parameter))
            MyBase.New(items)
        End Sub
    End Class

    Public Class Element
        Public ReadOnly Property Document As Document
        Public ReadOnly Property Id As ElementId
        Public ReadOnly Property Name As String
        Public ReadOnly Property Category As Category
        Public Property LevelId As ElementId
        Public Property Location As Location
        Friend ReadOnly ParameterList As New List(Of Parameter)

        ''' <summary>Host side: adds the element to the document, with empty text parameters of the names given.</summary>
        Protected Sub New(doc As Document, name As String, bic As BuiltInCategory, parameterNames As IEnumerable(Of String))
            Document = doc : Me.Name = name
            If bic <> BuiltInCategory.INVALID Then Category = doc.Settings.Categories(bic)
            For Each n In parameterNames
                AddParameter(New Definition(n, BuiltInParameterGroup.INVALID))
            Next
            Id = doc.AddElement(Me)
        End Sub

        Friend Sub AddParameter(d As Definition)
            ParameterList.Add(New Parameter(Me, d, Nothing))
        End Sub

        Public ReadOnly Property Parameters As ParameterSet
            Get
                Return New ParameterSet(ParameterList.ToList())
            End Get
        End Property

        Public Function GetParameters(name As String) As IList(Of Parameter)
            Return ParameterList.Where(Function(p) p.Definition.Name = name).ToList()
        End Function
    End Class

    Public Class ElementType
        Inherits Element
        Protected Sub New(doc As Document, name As String, bic As BuiltInCategory, parameterNames As IEnumerable(Of String))
            MyBase.New(doc, name, bic, parameterNames)
        End Sub
    End Class

    Public Class Level
        Inherits Element
        ''' <summary>Host side.</summary>
        Public Sub New(doc As Document, name As String)
            MyBase.New(doc, name, BuiltInCategory.INVALID, {})
        End Sub
    End Class

    Public Class View
        Inherits Element
        ''' <summary>Host side: a plan view of the level.</summary>
        Public Sub New(doc As Document, name As String, level As Level)
            MyBase.New(doc, name, BuiltInCategory.INVALID, {})
            LevelId = level.Id
        End Sub
    End Class

    Public Class Family
        Inherits Element
        Public ReadOnly Property FamilyCategory As Category
        Private ReadOnly m_Symbols As New List(Of ElementId)
        Friend ReadOnly InstanceParameters As String()

        ''' <summary>Host side (Revit loads it from a .rfa): a family of the category with one type of the same name,
        ''' whose instances get empty text parameters of the names given.</summary>
        Public Sub New(doc As Document, name As String, category As BuiltInCategory, ParamArray parameterNames As String())
            MyBase.New(doc, name, BuiltInCategory.INVALID, {})
            If category <> BuiltInCategory.INVALID Then FamilyCategory = doc.Settings.Categories(category)
            InstanceParameters = parameterNames
            m_Symbols.Add(New FamilySymbol(Me, name).Id)
        End Sub

        Public Function GetFamilySymbolIds() As ISet(Of ElementId)
            Return New HashSet(Of ElementId)(m_Symbols)
        End Function
    End Class

    Public Class FamilySymbol
        Inherits ElementType
        Public ReadOnly Property Family As Family
        Friend Sub New(fam As Family, name As String)
            MyBase.New(fam.Document, name, If(fam.FamilyCategory Is Nothing, BuiltInCategory.INVALID, fam.FamilyCategory.BuiltIn), {})
            Family = fam
        End Sub
    End Class

    Public Class FamilyInstance
        Inherits Element
        Public ReadOnly Property Symbol As FamilySymbol
        Friend Sub New(symbol As FamilySymbol, location As XYZ, level As Level)
            MyBase.New(symbol.Document, symbol.Name, If(symbol.Category Is Nothing, BuiltInCategory.INVALID, symbol.Category.BuiltIn), symbol.Family.InstanceParameters)
            Me.Symbol = symbol
            Me.Location = New LocationPoint(location)
            If level IsNot Nothing Then LevelId = level.Id
        End Sub
    End Class

    Public Class Binding
    End Class

    Public Class ElementBinding
        Inherits Binding
        Public ReadOnly Property Categories As CategorySet
        Friend Sub New(cats As CategorySet)
            Categories = cats
        End Sub
    End Class

    Public Class InstanceBinding
        Inherits ElementBinding
        Friend Sub New(cats As CategorySet)
            MyBase.New(cats)
        End Sub
    End Class

    Public Class TypeBinding
        Inherits ElementBinding
        Friend Sub New(cats As CategorySet)
            MyBase.New(cats)
        End Sub
    End Class

    ''' <summary>
    ''' The project parameters: a definition bound to categories gives each instance (or each type) of them a
    ''' parameter of that name in the group.
    ''' </summary>
    Public Class BindingMap
        Private ReadOnly m_Doc As Document
        Private ReadOnly m_Items As New Dictionary(Of Definition, ElementBinding)
        Friend Sub New(doc As Document)
            m_Doc = doc
        End Sub

        Public Function Contains(key As Definition) As Boolean
            Return m_Items.ContainsKey(key)
        End Function

        Default Public ReadOnly Property Item(key As Definition) As Binding
            Get
                Return If(m_Items.ContainsKey(key), m_Items(key), Nothing)
            End Get
        End Property

        ''' <summary>False when the definition is bound already.</summary>
        Public Function Insert(key As Definition, binding As Binding, group As BuiltInParameterGroup) As Boolean
            If m_Items.ContainsKey(key) Then Return False
            Return ReInsert(key, binding, group)
        End Function

        Public Function ReInsert(key As Definition, binding As Binding, group As BuiltInParameterGroup) As Boolean
            Dim b = CType(binding, ElementBinding)
            Dim old = If(m_Items.ContainsKey(key), m_Items(key), Nothing)
            m_Doc.Modify(Sub() If old Is Nothing Then m_Items.Remove(key) Else m_Items(key) = old)
            m_Items(key) = b
            Dim def As New Definition(key.Name, group)
            For Each e In m_Doc.Elements.ToList()
                If e.Category IsNot Nothing AndAlso b.Categories.Contains(e.Category) AndAlso (TypeOf e Is ElementType) = (TypeOf b Is TypeBinding) AndAlso e.GetParameters(key.Name).Count = 0 Then
                    e.AddParameter(def)
                    Dim added = e.ParameterList.Last()
                    m_Doc.Modify(Sub() e.ParameterList.Remove(added))
                End If
            Next
            Return True
        End Function
    End Class

    Public Class ExternalDefinitionCreationOptions
        Public Property Name As String
        Public Property Type As ParameterType
        Public Sub New(name As String, type As ParameterType)
            Me.Name = name : Me.Type = type
        End Sub
    End Class

    Public Class Definitions
        Private ReadOnly m_Items As New List(Of Definition)
        ''' <summary>Nothing when there is none of that name.</summary>
        Default Public ReadOnly Property Item(name As String) As Definition
            Get
                Return m_Items.FirstOrDefault(Function(d) d.Name = name)
            End Get
        End Property

        Public Function Create(options As ExternalDefinitionCreationOptions) As Definition
            If Item(options.Name) IsNot Nothing Then Throw New ArgumentException("A definition named " & options.Name & " exists already.")
            Dim d As New Definition(options.Name, BuiltInParameterGroup.INVALID)
            m_Items.Add(d)
            Return d
        End Function
    End Class

    Public Class DefinitionGroup
        Public ReadOnly Property Name As String
        Public ReadOnly Property Definitions As New Definitions
        Friend Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class DefinitionGroups
        Inherits ObjectModel.Collection(Of DefinitionGroup)
        Public Function Create(name As String) As DefinitionGroup
            If Me.Any(Function(x) x.Name = name) Then Throw New ArgumentException("A group named " & name & " exists already.")
            Dim g As New DefinitionGroup(name)
            Add(g)
            Return g
        End Function
    End Class

    ''' <summary>The shared parameter file, kept in memory.</summary>
    Public Class DefinitionFile
        Public ReadOnly Property Groups As New DefinitionGroups
    End Class

    Public Class Document
        Public ReadOnly Property PathName As String
        Public ReadOnly Property Settings As New Settings
        Public ReadOnly Property Create As Creation.Document
        Public ReadOnly Property ParameterBindings As BindingMap
        ''' <summary>Host side: the view shown.</summary>
        Public Property ActiveView As View
        Friend ReadOnly Elements As New List(Of Element)
        Friend OpenTransaction As Transaction
        Private m_NextId As Integer = 1

        ''' <summary>Host side (Revit opens a .rvt): an empty model saved at the path.</summary>
        Public Sub New(pathName As String)
            Me.PathName = pathName
            Create = New Creation.Document(Me)
            ParameterBindings = New BindingMap(Me)
        End Sub

        Friend Function AddElement(e As Element) As ElementId
            Dim id As New ElementId(m_NextId)
            m_NextId += 1
            Modify(Sub() Elements.Remove(e))
            Elements.Add(e)
            Return id
        End Function

        ''' <summary>Throws outside a transaction; else the transaction keeps the undo step.</summary>
        Friend Sub Modify(undo As Action)
            If OpenTransaction Is Nothing Then Throw New InvalidOperationException("Attempt to modify the model outside of transaction.")
            OpenTransaction.Undo.Add(undo)
        End Sub

        Public Function GetElement(id As ElementId) As Element
            Return Elements.FirstOrDefault(Function(e) e.Id.Equals(id))
        End Function

        ''' <summary>The ids deleted.</summary>
        Public Function Delete(elementId As ElementId) As ICollection(Of ElementId)
            Dim e = GetElement(elementId)
            If e Is Nothing Then Throw New ArgumentException("The element does not exist.")
            Dim i = Elements.IndexOf(e)
            Modify(Sub() Elements.Insert(i, e))
            Elements.RemoveAt(i)
            Return New List(Of ElementId) From {elementId}
        End Function
    End Class

    Public Class Transaction
        Implements IDisposable
        Private ReadOnly m_Doc As Document
        Private m_Status As TransactionStatus = TransactionStatus.Uninitialized
        Friend ReadOnly Undo As New List(Of Action)

        Public Sub New(document As Document, name As String)
            m_Doc = document
        End Sub

        Public Function Start() As TransactionStatus
            If m_Doc.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction is already open.")
            m_Doc.OpenTransaction = Me
            m_Status = TransactionStatus.Started
            Return m_Status
        End Function

        Public Function Commit() As TransactionStatus
            Return Finish(TransactionStatus.Committed)
        End Function

        Public Function RollBack() As TransactionStatus
            For i = Undo.Count - 1 To 0 Step -1
                Undo(i)()
            Next
            Return Finish(TransactionStatus.RolledBack)
        End Function

        Private Function Finish(status As TransactionStatus) As TransactionStatus
            If m_Status <> TransactionStatus.Started Then Throw New InvalidOperationException("The transaction has not been started.")
            m_Doc.OpenTransaction = Nothing
            Undo.Clear()
            m_Status = status
            Return status
        End Function

        ''' <summary>A started transaction is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If m_Status = TransactionStatus.Started Then RollBack()
        End Sub
    End Class

    ''' <summary>
    ''' The document's elements, narrowed in place by each filter method.
    ''' </summary>
    Public Class FilteredElementCollector
        Implements IEnumerable(Of Element)
        Private m_Items As IEnumerable(Of Element)

        Public Sub New(document As Document)
            m_Items = document.Elements.ToList()
        End Sub

        Public Function WhereElementIsNotElementType() As FilteredElementCollector
            m_Items = m_Items.Where(Function(e) Not TypeOf e Is ElementType).ToList()
            Return Me
        End Function

        Public Function OfClass(type As Type) As FilteredElementCollector
            m_Items = m_Items.Where(Function(e) type.IsInstanceOfType(e)).ToList()
            Return Me
        End Function

        Public Function OfCategory(category As BuiltInCategory) As FilteredElementCollector
            m_Items = m_Items.Where(Function(e) e.Category IsNot Nothing AndAlso e.Category.BuiltIn = category).ToList()
            Return Me
        End Function

        Public Function ToElements() As IList(Of Element)
            Return m_Items.ToList()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of Element) Implements IEnumerable(Of Element).GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    Namespace Architecture
        Public Class Room
            Inherits Element
            ''' <summary>Host side (Revit: Document.Create.NewRoom): a room on the level with empty text parameters of
            ''' the names given.</summary>
            Public Sub New(doc As Document, level As Level, name As String, ParamArray parameterNames As String())
                MyBase.New(doc, name, BuiltInCategory.OST_Rooms, parameterNames)
                LevelId = level.Id
            End Sub
        End Class
    End Namespace
End Namespace

Namespace Autodesk.Revit.Creation
    Public Class Document
        Private ReadOnly m_Doc As DB.Document
        Friend Sub New(doc As DB.Document)
            m_Doc = doc
        End Sub

        Public Function NewFamilyInstance(location As DB.XYZ, symbol As DB.FamilySymbol, level As DB.Level, structuralType As StructuralType) As DB.FamilyInstance
            If symbol Is Nothing Then Throw New ArgumentNullException("symbol")
            Return New DB.FamilyInstance(symbol, location, level)
        End Function
    End Class

    Public Class Application
        Public Function NewInstanceBinding(categorySet As DB.CategorySet) As DB.InstanceBinding
            Return New DB.InstanceBinding(categorySet)
        End Function

        Public Function NewTypeBinding(categorySet As DB.CategorySet) As DB.TypeBinding
            Return New DB.TypeBinding(categorySet)
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.ApplicationServices
    Public Class Application
        Public ReadOnly Property Create As New Creation.Application
        Private ReadOnly m_Files As New Dictionary(Of String, DB.DefinitionFile)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>The shared parameter file's path; empty when none is set.</summary>
        Public Property SharedParametersFilename As String = ""

        ''' <summary>Nothing when no shared parameter file is set.</summary>
        Public Function OpenSharedParameterFile() As DB.DefinitionFile
            If String.IsNullOrEmpty(SharedParametersFilename) Then Return Nothing
            If Not m_Files.ContainsKey(SharedParametersFilename) Then m_Files(SharedParametersFilename) = New DB.DefinitionFile
            Return m_Files(SharedParametersFilename)
        End Function
    End Class
End Namespace
