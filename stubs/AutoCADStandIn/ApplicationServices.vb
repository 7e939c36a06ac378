' Stand-in for the AutoCAD .NET API, namespaces Autodesk.AutoCAD.ApplicationServices(.Core) and EditorInput (AcMgd,
' AcCoreMgd): the open documents, the active one, its lock and editor, and running a command by its name.
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class DocumentLock
        Implements IDisposable
        Private ReadOnly m_Doc As Document
        Friend Sub New(doc As Document)
            m_Doc = doc
            If doc.IsLocked Then Throw New InvalidOperationException("eLockViolation")
            doc.IsLocked = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Doc.IsLocked = False
        End Sub
    End Class

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As New EditorInput.Editor()
        Friend Property IsLocked As Boolean

        Friend Sub New(name As String, db As Database)
            Me.Name = name
            Database = db
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>
        ''' Runs the command whose CommandMethod name is the text (without trailing blanks), from the loaded assemblies.
        ''' </summary>
        Public Sub SendStringToExecute(command As String, activate As Boolean, wrapUpInactiveDoc As Boolean, echoCommand As Boolean)
            Dim name = command.Trim()
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                If asm.IsDynamic Then Continue For
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t In types
                    For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance)
                        Dim cm = m.GetCustomAttribute(Of Runtime.CommandMethodAttribute)()
                        If cm IsNot Nothing AndAlso String.Equals(cm.GlobalName, name, StringComparison.OrdinalIgnoreCase) Then
                            m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(t)), Nothing)
                            Return
                        End If
                    Next
                Next
            Next
            Editor.WriteMessage(vbLf & "Unbekannter Befehl ""{0}"".", name)
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>
        ''' Opens a drawing file and makes it the active document.
        ''' </summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(True, False)
            db.ReadDwgFile(fileName, IO.FileShare.ReadWrite, True, "")
            MdiActiveDocument = New Document(fileName, db)
            Return MdiActiveDocument
        End Function
    End Class

    Namespace Core
        Public NotInheritable Class Application
            Public Shared ReadOnly Property DocumentManager As New DocumentCollection()
        End Class
    End Namespace

End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    ''' <summary>
    ''' The command line: messages are written to the console and kept in Messages.
    ''' </summary>
    Public Class Editor
        Public ReadOnly Property Messages As New List(Of String)

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            Dim text = String.Format(message, parameter)
            Messages.Add(text)
            Console.Write(text)
        End Sub
    End Class
End Namespace
