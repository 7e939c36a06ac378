' Revit command that copies property values from an external store onto rooms, doors and windows
' within one transaction. Execute first caches all elements of the three categories, because the
' id gathering and the first-element lookup both read those cached lists. The id parameter value
' of each element is sent to the property adapter, which returns values keyed by id and then by
' property name. Property names that the first element of a category lacks are bound as text
' instance parameters in the data group. WriteData then sets each data-group parameter whose name
' appears under the element's id.
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI
Imports TORTERIO
Imports TORTERIO.XMLStructure
Imports TORTERIOPlugIn

<TransactionAttribute(TransactionMode.Manual)>
<RegenerationAttribute(RegenerationOption.Manual)>
Public Class RKVViewProperties
      Implements IExternalCommand

      Private m_PropertyVAdapter As PropertyValueAdapter = Nothing
      Private m_DataSource As TORTERIODataSource = Nothing
      Private m_User As String = Environment.UserName

      ''' <summary>
      ''' Keyed by the id value read from an element, then by property name; filled in Execute and
      ''' read by WriteData.
      ''' </summary>
      Private m_CurrentRkvViewData As New Dictionary(Of String, Dictionary(Of String, PropertyValue))
      Private m_Rooms As New List(Of Element)
      Private m_Doors As New List(Of Element)
      Private m_Windows As New List(Of Element)

      Private m_UiApp As UIApplication

      ''' <summary>
      ''' Built once over DataSource on first use.
      ''' </summary>
      Public ReadOnly Property PropertyVAdapter As PropertyValueAdapter
            Get
                  If m_PropertyVAdapter Is Nothing Then
                        m_PropertyVAdapter = New PropertyValueAdapter(DataSource)
                  End If
                  Return m_PropertyVAdapter
            End Get
      End Property

      Public ReadOnly Property DataSource As TORTERIODataSource
            Get
                  If m_DataSource Is Nothing Then
                        ' Same format rule as the worker's data source: at least four semicolon
                        ' parts, where parts 2 and 3 both being empty selects the two-argument
                        ' constructor.
                        Dim connstring As String() = My.Settings.DBConnectionString.Split(";")
                        If connstring(2) = String.Empty AndAlso connstring(3) = String.Empty Then
                              m_DataSource = New TORTERIOSqlServerDS(connstring(0), connstring(1))
                        Else
                              m_DataSource = New TORTERIOSqlServerDS(connstring(0), connstring(1), connstring(2), connstring(3))
                        End If

                  End If
                  Return m_DataSource
            End Get
      End Property

      Public ReadOnly Property User As String
            Get
                  If m_User = "" Then
                        m_User = Environment.UserName
                  End If
                  Return m_User
            End Get
      End Property

      Public Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result Implements IExternalCommand.Execute
            ' Kept in the field because CreateParameter reads the active document's parameter
            ' bindings through it.
            m_UiApp = commandData.Application
            Dim doc As Document = m_UiApp.ActiveUIDocument.Document

            ' Any exception reaches the Catch before Commit, so the transaction is then disposed
            ' without being committed.
            Dim ta As Transaction = New Transaction(doc, "RKVVIEWPARAM")
            Try
                  ta.Start()
                  m_Rooms = GetElements(doc, BuiltInCategory.OST_Rooms)
                  m_Doors = GetElements(doc, BuiltInCategory.OST_Doors)
                  m_Windows = GetElements(doc, BuiltInCategory.OST_Windows)

                  ' Must follow the three GetElements calls, because the ids are read from those
                  ' cached lists.
                  Dim rkvids As List(Of String) = GetAllRKVIds(doc)
                  m_CurrentRkvViewData = PropertyVAdapter.GetPropertyValues(rkvids)
                  'Einlesen aller RKVIDs aus Doc
                  'RkvViewData lesen

                  'Fehlende Parameter anlegen
                  CreateParametersFromRkvViewData(m_UiApp.Application, doc, m_CurrentRkvViewData, BuiltInCategory.OST_Rooms)
                  CreateParametersFromRkvViewData(m_UiApp.Application, doc, m_CurrentRkvViewData, BuiltInCategory.OST_Doors)
                  CreateParametersFromRkvViewData(m_UiApp.Application, doc, m_CurrentRkvViewData, BuiltInCategory.OST_Windows)

                  ' Writing comes after binding, so newly bound parameters can already be found on
                  ' the elements.
                  WriteData(m_Rooms, My.Settings.ParamNameRoom)
                  WriteData(m_Doors, My.Settings.ParamNameDoor)
                  WriteData(m_Windows, My.Settings.ParamNameWindow)

                  ta.Commit()
                  ta.Dispose()
                  Return Result.Succeeded
            Catch ex As Exception
                  If ta IsNot Nothing Then
                        ta.Dispose()
                  End If
                  MsgBox("Fehler beim lesen/schreiben der RKVViewdaten!" & vbNewLine & vbNewLine & ex.ToString, vbExclamation)
                  Return Result.Failed
            End Try
      End Function

      ''' <summary>
      ''' Skips elements that lack the compare parameter, have an unset value, or carry an id the
      ''' store returned nothing for. Only data-group parameters are set, looked up by exact
      ''' dictionary key; for example, an entry "Area" under id "R1" sets the data-group parameter
      ''' "Area" on the element whose id parameter holds "R1".
      ''' </summary>
      Private Sub WriteData(elements As List(Of Element), param As String)
            For Each e In elements
                  Dim p = GetParameterToCompare(e, param)
                  If p IsNot Nothing AndAlso p.AsString IsNot Nothing AndAlso m_CurrentRkvViewData.ContainsKey(p.AsString) Then
                        For Each pa As Parameter In e.Parameters
                              If pa.Definition.ParameterGroup = BuiltInParameterGroup.PG_DATA And m_CurrentRkvViewData(p.AsString).ContainsKey(pa.Definition.Name) Then
                                    pa.Set(m_CurrentRkvViewData(p.AsString).Item(pa.Definition.Name).Value)
                              End If
                        Next
                  End If
            Next
      End Sub


      ''' <summary>
      ''' Binds each name, as a text parameter of the temporary shared parameter group, to the
      ''' categories as instance (or type) parameter in the group; categories it is bound to
      ''' already stay bound. Does nothing without a shared parameter file.
      ''' </summary>
      Private Sub CreateParameter(app As Autodesk.Revit.ApplicationServices.Application, names As List(Of String), cats As CategorySet, group As BuiltInParameterGroup, inst As Boolean)
            Dim defGroup As DefinitionGroup = GetTemporaryDefintionGroup(app)
            If defGroup Is Nothing Then Return
            Dim bindings As BindingMap = m_UiApp.ActiveUIDocument.Document.ParameterBindings
            For Each name As String In names
                  ' An existing definition of that name in the group is reused; otherwise a text
                  ' definition is created in the shared parameter file.
                  Dim def As Definition = defGroup.Definitions.Item(name)
                  If def Is Nothing Then def = defGroup.Definitions.Create(New ExternalDefinitionCreationOptions(name, ParameterType.Text))
                  ' An existing binding keeps its categories; a new one starts with an empty set
                  ' and receives the categories below.
                  Dim binding As ElementBinding = bindings.Item(def)
                  If binding Is Nothing Then binding = If(inst, CType(app.Create.NewInstanceBinding(New CategorySet), ElementBinding), app.Create.NewTypeBinding(New CategorySet))
                  For Each c As Category In cats
                        binding.Categories.Insert(c)
                  Next
                  ' ReInsert adds the binding, or replaces the one already stored for the
                  ' definition, and places it in the given group.
                  bindings.ReInsert(def, binding, group)
            Next
      End Sub

      ''' <summary>
      ''' Example: data {R1: {A, B}, D1: {B, C}} gives the names A, B and C; if the first cached
      ''' room already has B, only A and C are bound to rooms. Every category receives the union of
      ''' names from all ids, not just the names of its own elements.
      ''' </summary>
      Private Sub CreateParametersFromRkvViewData(app As Autodesk.Revit.ApplicationServices.Application, doc As Document, rkvViewData As Dictionary(Of String, Dictionary(Of String, PropertyValue)), category As BuiltInCategory)
            Dim cats As New CategorySet
            Dim revCat As Category = doc.Settings.Categories.Item(category)
            cats.Insert(revCat)

            If rkvViewData IsNot Nothing AndAlso app IsNot Nothing AndAlso cats IsNot Nothing Then
                  Dim names As New List(Of String)
                  'Liste aller Properties aller RKVIDS im RKV aufbauen
                  For Each rkvp In rkvViewData.Values
                        For Each n In rkvp.Keys
                              If Not names.Contains(n) Then
                                    names.Add(n)
                              End If
                        Next
                  Next

                  'Eintraege auseinandernehmen, die auf die uebergebene Kategorie passen
                  names = GetAdditableParamNames(names, doc, category)
                  ' Sorting only sets the order in which definitions are created and bound.
                  names.Sort()

                  CreateParameter(app, names, cats, BuiltInParameterGroup.PG_DATA, True)
            End If
      End Sub

      ''' <summary>
      ''' Finds the group by exact name in the open shared parameter file, or creates it there;
      ''' returns Nothing when no file is open.
      ''' </summary>
      Private Function GetTemporaryDefintionGroup(app As Autodesk.Revit.ApplicationServices.Application) As DefinitionGroup
            Dim temporaryDefGroup As DefinitionGroup = Nothing
            Dim additionOfGroup As Boolean = True

            Dim nameOfTemporayDefintionGroup As String = "TemporaryDefintionGroup"

            If app IsNot Nothing AndAlso app.OpenSharedParameterFile IsNot Nothing Then

                  For Each defgroup In app.OpenSharedParameterFile.Groups
                        If defgroup.Name = nameOfTemporayDefintionGroup Then
                              additionOfGroup = False
                              temporaryDefGroup = defgroup
                              Exit For
                        End If
                  Next

                  If additionOfGroup Then
                        temporaryDefGroup = app.OpenSharedParameterFile.Groups.Create(nameOfTemporayDefintionGroup)
                  End If

            End If

            Return temporaryDefGroup
      End Function

      ''' <summary>
      ''' Returns the first parameter whose name matches case-insensitively, or Nothing for a null
      ''' element or no match.
      ''' </summary>
      Private Function GetParameterToCompare(element As Element, param As String) As Parameter
            If element IsNot Nothing Then

                  For Each p As Parameter In element.Parameters
                        If p.Definition.Name.ToLower = param.ToLower Then
                              Return p
                        End If
                  Next

            End If
            Return Nothing
      End Function


      ''' <summary>
      ''' Reads from the cached lists, so it finds nothing unless Execute has filled them first.
      ''' Values are added as read, so duplicates and unset values pass to the adapter unchanged.
      ''' </summary>
      Private Function GetAllRKVIds(doc As Document) As List(Of String)
            Dim ids As New List(Of String)

            'Schauen ob kategorie Room, Doors oder Windows in doc vorhanden ist 
            'RKVIds anlegen und liste zurueck geben

            For Each e As Architecture.Room In m_Rooms
                  Dim rkvp As Parameter = GetParameterToCompare(e, My.Settings.ParamNameRoom)
                  If rkvp IsNot Nothing Then
                        ids.Add(rkvp.AsString)
                  End If
            Next

            For Each e In m_Doors
                  Dim rkvp As Parameter = GetParameterToCompare(e, My.Settings.ParamNameDoor)
                  If rkvp IsNot Nothing Then
                        ids.Add(rkvp.AsString)
                  End If
            Next

            For Each e In m_Windows
                  Dim rkvp As Parameter = GetParameterToCompare(e, My.Settings.ParamNameWindow)
                  If rkvp IsNot Nothing Then
                        ids.Add(rkvp.AsString)
                  End If
            Next

            Return ids
      End Function

      ''' <summary>
      ''' Every element of the category is collected, with no filter between element types and
      ''' instances.
      ''' </summary>
      Private Function GetElements(doc As Document, category As BuiltInCategory) As List(Of Element)
            Dim res As New List(Of Element)

            Dim flt As New FilteredElementCollector(doc)
            flt.OfCategory(category)

            For Each elem As Element In flt
                  res.Add(elem)
            Next

            Return res
      End Function

      ''' <summary>
      ''' Only the first cached element of the category is checked. Names it already carries are
      ''' removed from the given list, which is changed in place and returned.
      ''' </summary>
      Private Function GetAdditableParamNames(names As List(Of String), doc As Document, category As BuiltInCategory) As List(Of String)
            If names Is Nothing Then
                  names = New List(Of String)
            End If
            Dim first As Element = GetFirstElement(category)
            If first IsNot Nothing Then
                  For Each p As Parameter In first.Parameters
                        If names.Contains(p.Definition.Name) Then
                              names.Remove(p.Definition.Name)
                        End If
                  Next
            End If
            Return names
      End Function


      ''' <summary>
      ''' Any category other than rooms, doors or windows, or an empty cache, gives Nothing, and
      ''' then no names are filtered out.
      ''' </summary>
      Private Function GetFirstElement(category As BuiltInCategory) As Element
            Dim first As Element = Nothing
            Dim liste As List(Of Element) = Nothing
            Select Case category
                  Case BuiltInCategory.OST_Rooms : liste = m_Rooms
                  Case BuiltInCategory.OST_Doors : liste = m_Doors
                  Case BuiltInCategory.OST_Windows : liste = m_Windows
            End Select
            If liste IsNot Nothing AndAlso liste.Count > 0 Then first = liste.Item(0)

            Return first
      End Function

End Class
