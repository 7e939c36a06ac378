' TORTERIO is 004's root namespace (TORTERIO.PropertyValue, TORTERIO.XMLStructure); an alias of that name clashes with it.
Imports System.Xml
Imports System.IO
Imports Timer = System.Timers.Timer


''' <summary>
''' Keeps property values grouped by element key in table T_FM_PROPERTYDATA. Save writes them after
''' a one-second quiet period, and the GetPropertyValues overloads read them back scoped to User and
''' Plan.
''' </summary>
Public Class PropertyValueAdapter
    ''' <summary>
    ''' Holds the most recent dictionary handed to Save until the timer fires. The outer key is the
    ''' element key and the inner dictionaries hold that element's values. It is read on the timer's
    ''' thread.
    ''' </summary>
    Private m_SaveData As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))
    ''' <summary>
    ''' Acts as a one-shot debounce timer: 1000 ms, no auto reset, and disabled until Save starts
    ''' it.
    ''' </summary>
    Private m_SaveTimer As Timer = New Timer()
    Public Property DataSource As TORTERIO.XMLStructure.TORTERIODataSource
    Public Property User As String
    Public Property Plan As String

    Public Sub New()
        User = System.Environment.UserName
        m_SaveTimer.Interval = 1000
        m_SaveTimer.Enabled = False
        m_SaveTimer.AutoReset = False

        ' With no SynchronizingObject set, Elapsed runs on a thread pool thread, so SaveData runs
        ' off the caller's thread.
        AddHandler m_SaveTimer.Elapsed, AddressOf Me.OnSaveTimer
    End Sub

    Public Sub New(user As String)
        Me.New()
        Me.User = user
    End Sub

    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource)
        Me.New()
        DataSource = ds
    End Sub

    Public Sub New(ds As TORTERIO.XMLStructure.TORTERIODataSource, plan As String)
        Me.New(ds)
        Me.Plan = plan
    End Sub

    Public Sub New(user As String, ds As TORTERIO.XMLStructure.TORTERIODataSource)

        Me.New(user)
        DataSource = ds

    End Sub

    ''' <summary>
    ''' Stopping and restarting the timer pushes the write back on every call. Saves at t=0 s and
    ''' t=0.5 s produce a single write at about t=1.5 s, using the data from the second call.
    ''' </summary>
    Public Sub Save(data As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue)))

        m_SaveData = data
        m_SaveTimer.Stop()
        m_SaveTimer.Start()


    End Sub

    ''' <summary>
    ''' Builds one row per element key, with the items serialized as XML. It then replaces every
    ''' stored row for this user and plan, so each write is a full snapshot rather than an update.
    ''' </summary>
    Private Sub SaveData()

        If m_SaveData Is Nothing Then Exit Sub
        Dim saveTable As DataTable = GetEmptySaveTable()

        ' Only the outer dictionary is copied before enumerating. The inner dictionaries are still
        ' the caller's instances.
        For Each data As KeyValuePair(Of String, Dictionary(Of String, TORTERIO.PropertyValue)) In New Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))(m_SaveData)
            Dim r As DataRow = saveTable.NewRow()
            Dim sw As StringWriter = New StringWriter()
            Dim xmlWriter As XmlTextWriter = New XmlTextWriter(sw)

            ' The row key defaults to the dictionary key, unless an item named rkvid overrides it
            ' below.
            Dim rkvid As String = data.Key
            xmlWriter.WriteStartElement("Items")

            For Each item As KeyValuePair(Of String, TORTERIO.PropertyValue) In data.Value

                Dim pv As TORTERIO.PropertyValue = item.Value

                xmlWriter.WriteStartElement("Item")
                    xmlWriter.WriteAttributeString("Name", pv.Name)
                xmlWriter.WriteAttributeString("Value", If(pv.Value Is Nothing, "", pv.Value.ToString()))
                xmlWriter.WriteAttributeString("Category", If(pv.CategoryDisplayName <> "", pv.Category, pv.CategoryDisplayName))
                xmlWriter.WriteAttributeString("DataType", pv.DataTypeName)
                xmlWriter.WriteAttributeString("DisplayName", pv.DisplayName)

                xmlWriter.WriteEndElement() 'Item
                ' The name match ignores case. An rkvid item with a Nothing value keeps the
                ' dictionary key.
                If pv.Name.ToLower() = "rkvid" Then
                    rkvid = If(pv.Value Is Nothing, data.Key, pv.Value.ToString())
                End If
            Next

            ' Written with its closing tag even without items, so a later entry of the same key can
            ' be spliced in before it.
            xmlWriter.WriteFullEndElement()
            Dim itemsXml As String = sw.ToString()

            ' A Nothing or empty rkvid value falls back to the dictionary key, so no row is
            ' written with an empty ElementKey.
            If rkvid Is Nothing Or rkvid = "" Or rkvid Is String.Empty Then
                rkvid = data.Key
            End If

            r("Benutzer") = Me.User
            r("PlanPath") = Me.Plan
            r("TimeStamp") = DBLayer.ToX14Date(Now)
            r("ElementKey") = rkvid
            r("Value") = itemsXml
            ' Single quotes are stripped so the key cannot break the filter expression. Two
            ' dictionary keys that resolve to the same rkvid end up in one row.
            Dim lstExisting = saveTable.Select("ElementKey = '" & rkvid.Replace("'", "") & "'").ToList()
            If (lstExisting IsNot Nothing AndAlso lstExisting.Count > 0) Then

                Dim existing As String = lstExisting(0)("Value")
                ' The outer tags are removed from the new block, so only its Item elements are
                ' spliced in. A block with no items contributes nothing.
                Dim insert = itemsXml.Replace("<Items>", "").Replace("</Items>", "")
                ' Inserts before the existing row's last closing tag. For example, "<Items><Item
                ' A/></Items>" merged with "<Items><Item B/></Items>" gives "<Items><Item A/><Item
                ' B/></Items>".
                Dim v As Object = existing.Substring(0, existing.LastIndexOf(New String("</Items>".ToCharArray()))) + insert +
                                  existing.Substring(existing.LastIndexOf(New String("</Items>".ToCharArray())), existing.Length - existing.LastIndexOf(New String("</Items>".ToCharArray())))

                lstExisting(0)("Value") = v
            Else
                saveTable.Rows.Add(r)
            End If

        Next

        ' The delete must come before the insert. The other way round, the delete would also
        ' remove the rows just written.
        DBLayer.DeletePropertyData(DataSource, User, Me.Plan)
        DBLayer.BulkInsert(DataSource, "T_FM_PROPERTYDATA", saveTable)

    End Sub


    Private Sub OnSaveTimer(sender As Object, e As System.Timers.ElapsedEventArgs)
        SaveData()
    End Sub

    ''' <summary>
    ''' Column names must match those SaveData fills and the target table's columns, since
    ''' BulkInsert receives this table.
    ''' </summary>
    Private Function GetEmptySaveTable() As DataTable
        Dim table As DataTable = New DataTable("T_FM_PROPERTYDATA")

        table.Columns.Add("PlanPath", GetType(String))
        table.Columns.Add("Benutzer", GetType(String))
        table.Columns.Add("ElementKey", GetType(String))
        table.Columns.Add("Value", GetType(String))
        table.Columns.Add("TimeStamp", GetType(String))

        Return table
    End Function

    ''' <summary>
    ''' Overloads without a plan or user fall back to the Plan and User properties.
    ''' </summary>
    Public Function GetPropertyValuesTable() As DataTable

        Return GetPropertyValuesTable(Plan, User)

    End Function

    Public Function GetPropertyValuesTable(plan As String) As DataTable

        Return GetPropertyValuesTable(plan, User)

    End Function

    ''' <summary>
    ''' Passing Nothing for rkvIds leaves the element selection to DBLayer.SelectPropertyData.
    ''' </summary>
    Public Function GetPropertyValuesTable(plan As String, user As String, Optional ByVal rkvIds As List(Of String) = Nothing) As DataTable

        Return DBLayer.SelectPropertyData(Me.DataSource, user, plan, rkvIds)

    End Function


    Public Function GetPropertyValues() As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))

        Return GetPropertyValues(Plan, User)

    End Function

    Public Function GetPropertyValues(plan As String) As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))

        Return GetPropertyValues(plan, User)

    End Function

    Public Function GetPropertyValues(rkvIds As List(Of String)) As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))

        Return GetPropertyValues(Plan, User, rkvIds)

    End Function

    ''' <summary>
    ''' Groups each row's parsed items under its ElementKey. Rows sharing a key are merged into one
    ''' inner dictionary.
    ''' </summary>
    Public Function GetPropertyValues(plan As String, user As String, Optional rkvIDs As List(Of String) = Nothing) As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))

        Dim result As Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue)) = New Dictionary(Of String, Dictionary(Of String, TORTERIO.PropertyValue))
        Dim table As DataTable = GetPropertyValuesTable(plan, user, rkvIDs)

        If table Is Nothing Then Return result

        For Each r As DataRow In table.Rows

            ' A row with an empty key gets a fresh Guid. Its values therefore land under a key
            ' that differs on every load.
            If r("ElementKey") = "" Then r("ElementKey") = Guid.NewGuid()

            If Not result.ContainsKey(r("ElementKey")) Then
                result.Add(r("ElementKey"), New Dictionary(Of String, TORTERIO.PropertyValue))

            End If

            Using xmlReader As XmlTextReader = New XmlTextReader(New StringReader(r("Value")))
                ' Clearing the resolver stops the reader from fetching external entities or DTDs
                ' named in the stored XML.
                xmlReader.XmlResolver = Nothing

                While xmlReader.Read()
                    ' Each node other than the Items wrapper is read as one item. Absent
                    ' attributes come back as Nothing.
                    If xmlReader.Name <> "Items" Then
                        Dim pvName As String = xmlReader.GetAttribute("Name")
                        Dim pvValue As String = xmlReader.GetAttribute("Value")
                        Dim pvCategory As String = xmlReader.GetAttribute("Category")
                        ' Prefers the DataType attribute and falls back to DataTypeName for rows
                        ' that used that name.
                        Dim pvDataTypeName As String = If(xmlReader.GetAttribute("DataType"), xmlReader.GetAttribute("DataTypeName"))
                        Dim pvDisplayName As String = xmlReader.GetAttribute("DisplayName")

                        ' SaveData writes none of Color_Int, Enabled, HatchStyle or Visible, so
                        ' rows it produced load with 0 and False here. Attributes that are present
                        ' are converted from their string by implicit VB conversion.
                        Dim pvColorInt As Integer = If(xmlReader.GetAttribute("Color_Int") = Nothing, 0, xmlReader.GetAttribute("Color_Int"))
                        Dim pvDescription As String = xmlReader.GetAttribute("Description")
                        Dim pvEnabled As Boolean = If(xmlReader.GetAttribute("Enabled") = Nothing, False, xmlReader.GetAttribute("Enabled"))
                        Dim pvHatchStyle As Integer = If(xmlReader.GetAttribute("HatchStyle") = Nothing, 0, xmlReader.GetAttribute("HatchStyle"))
                        Dim pvPublisher As String = xmlReader.GetAttribute("Publisher")
                        Dim pvVisible As Boolean = If(xmlReader.GetAttribute("Visible") = Nothing, False, xmlReader.GetAttribute("Visible"))

                        Dim pv As TORTERIO.PropertyValue = New TORTERIO.PropertyValue(pvName,
                                                                    pvValue,
                                                                    pvDisplayName,
                                                                    pvCategory,
                                                                    pvDescription,
                                                                    pvDataTypeName)
                        pv.Color_Int = pvColorInt
                        pv.Enabled = pvEnabled
                        pv.HatchStyle = pvHatchStyle
                        pv.Publisher = pvPublisher
                        pv.Visible = pvVisible

                        ' The inner key combines category and name, for example "Raum - Fläche". A
                        ' second item with the same pair in one element makes Add throw.
                        result(r("ElementKey")).Add(pv.Category & " - " & pv.Name, pv)
                    End If

                End While
            End Using

        Next

        Return result

    End Function

End Class
