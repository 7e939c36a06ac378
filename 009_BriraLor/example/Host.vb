Imports System.Threading
Imports System.Windows.Forms
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI

''' <summary>
''' Does Revit's part for an add-in: reads its .addin manifest, and runs its commands on one UI thread as Revit does,
''' from the ribbon (Execute) or, once no command runs, when a command posted them (PostCommand).
''' </summary>
Public Class RevitHost
    Public ReadOnly UiApp As UIApplication
    ''' <summary>AddInId (lower case) → assembly path and class of each command in the manifest.</summary>
    Public ReadOnly Commands As New Dictionary(Of String, String())
    ''' <summary>The class of each command run, in order.</summary>
    Public ReadOnly Ran As New List(Of String)
    Private m_Ui As Control
    Private m_Busy As Boolean

    Public Sub New(manifest As String, doc As Document)
        Dim dir = IO.Path.GetDirectoryName(IO.Path.GetFullPath(manifest))
        For Each a In XDocument.Load(manifest).Root.Elements("AddIn").Where(Function(x) x.@Type = "Command")
            Commands(a.Element("AddInId").Value.ToLowerInvariant()) = {IO.Path.Combine(dir, a.Element("Assembly").Value), a.Element("FullClassName").Value}
        Next
        UiApp = New UIApplication(New Autodesk.Revit.ApplicationServices.Application With {.SharedParametersFilename = IO.Path.ChangeExtension(doc.PathName, ".txt")}) With {
            .ActiveUIDocument = New UIDocument(doc)}
        Dim ready As New ManualResetEvent(False)
        Dim t As New Thread(Sub()
                                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                m_Ui = New Control()
                                m_Ui.CreateControl()
                                Dim idle As New Windows.Forms.Timer With {.Interval = 100}
                                AddHandler idle.Tick, AddressOf RunPosted
                                idle.Start()
                                ready.Set()
                                Application.Run()
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>Runs the command of that class, as a click on its button does.</summary>
    Public Function Execute(className As String) As Result
        Return CType(m_Ui.Invoke(New Func(Of Result)(Function() Run(Commands.First(Function(c) c.Value(1) = className).Key))), Result)
    End Function

    ''' <summary>Runs the action on the UI thread.</summary>
    Public Sub Invoke(action As Action)
        m_Ui.Invoke(action)
    End Sub

    Private Function Run(addInId As String) As Result
        Dim c = Commands(addInId)
        Dim cmd = CType(Reflection.Assembly.LoadFrom(c(0)).CreateInstance(c(1), False), IExternalCommand)
        UiApp.ActiveAddInId = New AddInId(New Guid(addInId))
        m_Busy = True
        Try
            Ran.Add(c(1))
            Dim message As String = ""
            Return cmd.Execute(New ExternalCommandData(UiApp), message, New ElementSet())
        Finally
            m_Busy = False
        End Try
    End Function

    Private Sub RunPosted(sender As Object, e As EventArgs)
        If m_Busy Then Return
        Dim id As RevitCommandId
        SyncLock UiApp.PostedCommands
            If UiApp.PostedCommands.Count = 0 Then Return
            id = UiApp.PostedCommands.Dequeue()
        End SyncLock
        If Commands.ContainsKey(id.Name.ToLowerInvariant()) Then Run(id.Name.ToLowerInvariant())
    End Sub

    ''' <summary>
    ''' A model at the path: level EG with its plan view; two fire extinguishers of family Feuerloescher_002 (the
    ''' first with a position id); room R1, door T1 and window F1 with their RKV ids in parameter RKVID.
    ''' </summary>
    Public Shared Function SampleModel(path As String) As Document
        Dim doc As New Document(path)
        Using t As New Transaction(doc, "Modell")
            t.Start()
            Dim eg As New Level(doc, "EG")
            doc.ActiveView = New Autodesk.Revit.DB.View(doc, "EG Grundriss", eg)
            Dim fl As New Family(doc, "Feuerloescher_002", BuiltInCategory.INVALID, "ELDATIA_ID", "ELDATIA_POSUID", "ELDATIA_NAME", "ELDATIA_DESCRIPTION", "ELDATIA_SERIAL", "Letzte_Pruefung", "Naechste_Pruefung")
            Dim sym = CType(doc.GetElement(fl.GetFamilySymbolIds().First()), FamilySymbol)
            Dim f1 = doc.Create.NewFamilyInstance(New XYZ(33.3, 16.65, 3.33), sym, eg, StructuralType.NonStructural)
            f1.GetParameters("ELDATIA_ID")(0).Set("G1.EG.FL01")
            f1.GetParameters("ELDATIA_POSUID")(0).Set("P1")
            doc.Create.NewFamilyInstance(New XYZ(6.66, 9.99, 0), sym, eg, StructuralType.NonStructural).GetParameters("ELDATIA_ID")(0).Set("G1.EG.FL02")
            Call New Room(doc, eg, "Büro", "RKVID").GetParameters("RKVID")(0).Set("R1")
            Dim door = New Family(doc, "Tuer", BuiltInCategory.OST_Doors, "RKVID").GetFamilySymbolIds().First()
            doc.Create.NewFamilyInstance(New XYZ(4, 1, 0), doc.GetElement(door), eg, StructuralType.NonStructural).GetParameters("RKVID")(0).Set("T1")
            Dim window = New Family(doc, "Fenster", BuiltInCategory.OST_Windows, "RKVID").GetFamilySymbolIds().First()
            doc.Create.NewFamilyInstance(New XYZ(0, 1, 1), doc.GetElement(window), eg, StructuralType.NonStructural).GetParameters("RKVID")(0).Set("F1")
            t.Commit()
        End Using
        Return doc
    End Function

    ''' <summary>
    ''' Runs a command (default BriraLor.BriraLorExport) on the sample model, then lists each element with its
    ''' location and filled parameters, and the selection.
    ''' </summary>
    Public Shared Function Main(args As String()) As Integer
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "BriraLor_" & Guid.NewGuid().ToString("N"), "Plan.rvt")
        Dim host As New RevitHost(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BriraLor.addin"), SampleModel(path))
        Console.WriteLine(host.Execute(If(args.Length > 0, args(0), "BriraLor.BriraLorExport")).ToString())
        For Each e In New FilteredElementCollector(host.UiApp.ActiveUIDocument.Document).WhereElementIsNotElementType()
            Dim lp = TryCast(e.Location, LocationPoint)
            Console.WriteLine("{0} {1}{2} {3}", e.Id.IntegerValue, e.Name, If(lp Is Nothing, "", String.Format(Globalization.CultureInfo.InvariantCulture, " at {0:0.##} {1:0.##} {2:0.##}", lp.Point.X, lp.Point.Y, lp.Point.Z)),
                              String.Join("; ", e.Parameters.Where(Function(p) p.AsString() <> "").Select(Function(p) p.Definition.Name & "=" & p.AsString())))
        Next
        Console.WriteLine("Selected: " & String.Join(", ", host.UiApp.ActiveUIDocument.Selection.GetElementIds().Select(Function(i) i.IntegerValue)))
        Return 0
    End Function
End Class
