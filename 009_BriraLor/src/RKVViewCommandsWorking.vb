' Watches an external command store for select and deselect events aimed at the Revit view, and
' mirrors them in the active document's selection. ShowDialog turns the watch on or off and drives
' a System.Timers.Timer. Each tick is posted to the captured UI context, which pauses the timer,
' posts a fixed Revit command, and then restarts or discards the timer according to the watch
' flag. RunSelectDeSelect and RunSelectDeSelectButton fetch the events newer than the last fetch
' time, take only the newest one, and select or clear the matching rooms, doors and windows. UiApp
' must be set before any of these run.
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports TORTERIO.XMLStructure
Imports TORTERIOPlugIn

Public Class RKVViewCommandsWorking
      ''' <summary>
      ''' UI context handed in by the constructor; it is Nothing when the parameterless constructor
      ''' is used, and then timer ticks post nothing.
      ''' </summary>
      Private m_UICtx As Threading.SynchronizationContext
      Private m_CommandTimer As Timers.Timer

      Private m_CommandAdapter As CommandAdapter = Nothing
      Private m_DataSource As TORTERIODataSource = Nothing
      Private m_User As String = Environment.UserName

      Private m_UiApp As UIApplication

      ''' <summary>
      ''' Time of the previous event fetch; it is Nothing until the first fetch and is set to Now
      ''' after every fetch, whether or not events came back.
      ''' </summary>
      Private m_LastCommandUpdate As DateTime? = Nothing
      ''' <summary>
      ''' Changed only when the dialog closes with OK; it decides whether the timer restarts or is
      ''' disposed after each tick and each run.
      ''' </summary>
      Private m_WatchRKVViewCommands As Boolean = False

      Public ReadOnly Property CommandAdapter As CommandAdapter
            Get
                  If m_CommandAdapter Is Nothing Then
                        ' Created once over the lazily built DataSource, so both share one data
                        ' source object for the life of this worker.
                        m_CommandAdapter = New CommandAdapter(DataSource)
                  End If
                  Return m_CommandAdapter
            End Get
      End Property

      Public ReadOnly Property DataSource As TORTERIODataSource
            Get
                  If m_DataSource Is Nothing Then
                        ' The setting must split into at least four parts at semicolons, since
                        ' parts 2 and 3 are read. With "a;b;;" both of those parts are empty and
                        ' the two-argument constructor is used; otherwise all four parts are
                        ' passed.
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
                  ' Falls back to the login name again if the field has been emptied.
                  If m_User = "" Then
                        m_User = Environment.UserName
                  End If
                  Return m_User
            End Get
      End Property

      Public Property UiApp As UIApplication
            Get
                  Return m_UiApp
            End Get
            Set(value As UIApplication)
                  m_UiApp = value
            End Set
      End Property

      Public Sub New()

      End Sub
      Public Sub New(ctx As Threading.SynchronizationContext)
            m_UICtx = ctx
      End Sub

      Public Sub ShowDialog()
            Try
                  ' The dialog receives the current watch flag, so it opens with the present
                  ' state.
                  Dim dialog As New fDialog(m_WatchRKVViewCommands)
                  If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        m_WatchRKVViewCommands = dialog.cbWatchCommands.Checked
                        ' The interval field is in seconds and is stored in milliseconds for the
                        ' timer, so 5 becomes 5000.
                        My.Settings.WatchTimerInterval = dialog.nudIntervall.Value * 1000
                  End If
                  ' Runs after Cancel too, so the previous watch state is applied again. The
                  ' timer and its handler are created when none exists and reused afterwards.
                  If m_WatchRKVViewCommands Then
                        If m_CommandTimer Is Nothing Then
                              m_CommandTimer = New Timers.Timer
                              AddHandler m_CommandTimer.Elapsed, AddressOf OnCommandTimer
                        End If
                        m_CommandTimer.Interval = My.Settings.WatchTimerInterval
                        m_CommandTimer.Start()
                  Else
                        If m_CommandTimer IsNot Nothing Then
                              m_CommandTimer.Stop()
                        End If
                  End If

            Catch ex As Exception
                  MsgBox("Fehler!" & vbNewLine & vbNewLine & ex.ToString, vbExclamation)
            End Try

      End Sub
      ''' <summary>
      ''' Elapsed runs on a thread-pool thread, so the Revit work is posted to the UI context
      ''' instead of running here.
      ''' </summary>
      Private Sub OnCommandTimer(sender As Object, e As Timers.ElapsedEventArgs)
            If m_UICtx IsNot Nothing Then
                  m_UICtx.Post(AddressOf OnCommandTimerSync, Nothing)
            End If
      End Sub
      Private Sub OnCommandTimerSync()
            Try
                  ' Stopped first so that no further tick queues another post while this one runs.
                  m_CommandTimer.Stop()
                  Dim commandID As RevitCommandId = RevitCommandId.LookupCommandId("502fe383-2648-4e98-adf8-5e804739dc36")
                  Dim addInID As AddInId = m_UiApp.ActiveAddInId
                  ' PostCommand only queues the command for Revit to run after control returns to
                  ' it; CanPostCommand keeps a refused post from being attempted.
                  If m_UiApp.CanPostCommand(commandID) Then
                        m_UiApp.PostCommand(commandID)
                  End If
            Catch ex As Exception
                  MsgBox(ex.ToString)
            Finally
                  ' The timer keeps running only while the watch flag is set; otherwise it
                  ' is disposed and dropped, so ShowDialog makes a new one.
                  If m_WatchRKVViewCommands Then
                        m_CommandTimer.Start()
                  Else
                        m_CommandTimer.Dispose() : m_CommandTimer = Nothing
                  End If
            End Try
      End Sub

      Public Sub RunSelectDeSelectButton(ta As Transaction)
            ' Asks for Revit-view events since the previous fetch; the first call passes Nothing
            ' as the time.
            Dim commandEvents As List(Of CommandEventItem) = CommandAdapter.GetCommandEvents(Sources.RevitView, m_LastCommandUpdate, Commands.None)
            m_LastCommandUpdate = Now
            If commandEvents IsNot Nothing AndAlso commandEvents.Count > 0 Then
                  ' Only the newest event counts and earlier ones in the same batch are skipped,
                  ' so a Select followed by a DeSelect ends with a cleared selection.
                  Dim command As CommandEventItem = commandEvents(commandEvents.Count - 1)
                  Dim rkvids As List(Of String) = New List(Of String)
                  rkvids.Add(command.ElementKey)
                  ' Any other command value leaves the selection unchanged, but the view is still
                  ' refreshed and the transaction committed.
                  Select Case command.Command
                        Case Commands.DeSelect
                              SelectionFromRKVView(rkvids, False)
                        Case Commands.Select
                              SelectionFromRKVView(rkvids, True)
                  End Select
                  m_UiApp.ActiveUIDocument.RefreshActiveView()
                  ' The commit happens only when events came back; otherwise the caller gets the
                  ' transaction back still open.
                  ta.Commit()
            End If
      End Sub

      ''' <summary>
      ''' Timer-driven variant of RunSelectDeSelectButton; it stops the timer first, if there is
      ''' one. Here the commit happens before the view refresh.
      ''' </summary>
      Public Sub RunSelectDeSelect(ta As Transaction)
            Try
                  m_CommandTimer?.Stop()
                  Dim commandEvents As List(Of CommandEventItem) = CommandAdapter.GetCommandEvents(Sources.RevitView, m_LastCommandUpdate, Commands.None)
                  m_LastCommandUpdate = Now
                  If commandEvents IsNot Nothing AndAlso commandEvents.Count > 0 Then

                        Dim command As CommandEventItem = commandEvents(commandEvents.Count - 1)
                        Dim rkvids As List(Of String) = New List(Of String)
                        rkvids.Add(command.ElementKey)
                        Select Case command.Command
                              Case Commands.DeSelect
                                    SelectionFromRKVView(rkvids, False)
                              Case Commands.Select
                                    SelectionFromRKVView(rkvids, True)
                        End Select

                        ta.Commit()
                        m_UiApp.ActiveUIDocument.RefreshActiveView()
                  End If
            Catch ex As Exception
                  MsgBox(ex.ToString)
            Finally
                  ' Same restart-or-discard rule as the timer callback, applied after every run,
                  ' including one that failed.
                  If m_WatchRKVViewCommands Then
                        m_CommandTimer.Start()
                  Else
                        m_CommandTimer?.Dispose() : m_CommandTimer = Nothing
                  End If
            End Try
      End Sub

      ''' <summary>
      ''' Matches are looked up even for deselect, although deselect clears the whole selection
      ''' rather than removing only those matches.
      ''' </summary>
      Private Sub SelectionFromRKVView(rkvids As List(Of String), selectElements As Boolean)
            If rkvids IsNot Nothing AndAlso rkvids.Count > 0 Then
                  Dim doc As Document = m_UiApp.ActiveUIDocument.Document
                  Dim matchedElements = GetElementByParamValue(rkvids)

                  'Auswahl aufheben
                  'Elemente selektieren/deselektieren
                  If selectElements Then
                        SelectElement(matchedElements)
                  Else
                        DeSelectAllElements()
                  End If

            End If
      End Sub

      ''' <summary>
      ''' Replaces the selection: it is cleared first and the given elements are then added.
      ''' </summary>
      Private Sub SelectElement(elements As List(Of Element))
            DeSelectAllElements()
            SelectElementAdd(elements)
      End Sub

      Private Sub SelectElementAdd(elements As List(Of Element))
            ' Adds to the current selection, skipping ids already in it, and writes the combined
            ' set back.
            Dim ids As ICollection(Of ElementId) = m_UiApp.ActiveUIDocument.Selection.GetElementIds()
            For Each e As Element In elements
                  If Not ids.Contains(e.Id) Then ids.Add(e.Id)
            Next
            m_UiApp.ActiveUIDocument.Selection.SetElementIds(ids)
      End Sub
      Private Sub DeSelectAllElements()
            m_UiApp.ActiveUIDocument.Selection.SetElementIds(New List(Of ElementId))
      End Sub

      ''' <summary>
      ''' Removes the given elements' ids from the current selection and keeps the rest.
      ''' </summary>
      Private Sub DeSelectElement(elements As List(Of Element))
            Dim ids As ICollection(Of ElementId) = m_UiApp.ActiveUIDocument.Selection.GetElementIds()
            For Each e As Element In elements
                  ids.Remove(e.Id)
            Next
            m_UiApp.ActiveUIDocument.Selection.SetElementIds(ids)
      End Sub

      Private Function GetRoomByParamValue(value As List(Of String)) As List(Of Element)
            Dim rooms As List(Of Element) = GetElements(m_UiApp.ActiveUIDocument.Document, BuiltInCategory.OST_Rooms)
            Return GetElementsByParamValue(My.Settings.ParamNameRoom, value, rooms)
      End Function

      Private Function GetDoorByParamValue(value As List(Of String)) As List(Of Element)
            Dim doors As List(Of Element) = GetElements(m_UiApp.ActiveUIDocument.Document, BuiltInCategory.OST_Doors)
            Return GetElementsByParamValue(My.Settings.ParamNameDoor, value, doors)
      End Function

      Private Function GetWindowByParamValue(value As List(Of String)) As List(Of Element)
            Dim windows As List(Of Element) = GetElements(m_UiApp.ActiveUIDocument.Document, BuiltInCategory.OST_Windows)
            Return GetElementsByParamValue(My.Settings.ParamNameWindow, value, windows)
      End Function

      ''' <summary>
      ''' Results are concatenated as rooms, then doors, then windows, each category matched against
      ''' its own parameter name from the settings; one key can match elements in several
      ''' categories.
      ''' </summary>
      Private Function GetElementByParamValue(value As List(Of String)) As List(Of Element)
            Dim res As New List(Of Element)
            res.AddRange(GetRoomByParamValue(value))
            res.AddRange(GetDoorByParamValue(value))
            res.AddRange(GetWindowByParamValue(value))
            Return res
      End Function

      ''' <summary>
      ''' Parameter names compare case-insensitively, so a setting "RKVID" matches a parameter named
      ''' "rkvid". An element is added when that parameter's string is in the list and not empty; VB
      ''' treats Nothing as equal to "", so unset values never match. Exit For leaves the parameter
      ''' loop, so each element is added at most once.
      ''' </summary>
      Private Function GetElementsByParamValue(paramName As String, value As List(Of String), elements As List(Of Element)) As List(Of Element)
            Dim res As New List(Of Element)
            If elements IsNot Nothing Then
                  For Each e As Element In elements
                        For Each p As Parameter In e.Parameters
                              If p.Definition.Name.ToLower = paramName.ToLower Then
                                    If value.Contains(p.AsString) AndAlso Not p.AsString = "" Then
                                          res.Add(e)
                                          Exit For
                                    End If
                              End If
                        Next
                  Next
            End If
            Return res
      End Function

      ''' <summary>
      ''' Collects every element of the category with no further filter, so element types and
      ''' instances both end up in the list.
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

End Class
