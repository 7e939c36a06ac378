' Hosts an IronPython engine with one shared scope, so callers can run code strings, files or
' single expressions against variables that persist between calls. The constructor creates the
' engine, its scope and a StringOutputStream. It routes the runtime's standard and error output
' into that stream and adds the application base directory and its PlugIns subfolder to the module
' search paths. Each run method builds a ScriptSource and executes it in the shared scope, except
' the RunScript overload that takes variables, which may use a fresh scope. Text written by
' scripts builds up in OutputStream, whose OnWrite event fires on each write.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports IronPython.Hosting
Imports Microsoft.Scripting
Imports Microsoft.Scripting.Hosting


Namespace Scripting.Irony

    Public Class ScriptAPIBase

    End Class

    Public Class ScriptHost

        Public Enum ScriptLanguage
            IronPython
        End Enum

        ''' <summary>
        ''' Each member takes its value from the matching SourceCodeKind member, which is what lets
        ''' FromInternalKind convert by a plain cast; any new member must also take its value from
        ''' SourceCodeKind.
        ''' </summary>
        Public Enum SourceKind
            Expression = SourceCodeKind.Expression
            Statements = SourceCodeKind.Statements
            SingleStatement = SourceCodeKind.SingleStatement
            File = SourceCodeKind.File
            InteractiveCode = SourceCodeKind.InteractiveCode
        End Enum

        Public Sub New(ByVal Language As ScriptLanguage)
            m_Language = Language
            Select Case Language
                Case ScriptLanguage.IronPython
                    m_Engine = IronPython.Hosting.Python.CreateEngine()
                Case Else
                    ' Only IronPython gets an engine; any other value throws before a scope or
                    ' stream is created.
                    Throw New NotImplementedException("Scriptsprache wird nicht unterstüzt!")
            End Select

            m_Scope = m_Engine.CreateScope()
            m_Stream = New StringOutputStream()
            ' Error and standard output share one stream, so error text and normal output
            ' interleave in OutputText in the order they are written.
            m_Engine.Runtime.IO.SetErrorOutput(m_Stream, Encoding.[UTF8])
            m_Engine.Runtime.IO.SetOutput(m_Stream, Encoding.UTF8)

            ' The extended collection is handed back through SetSearchPaths so imports inside
            ' scripts also find modules in the application folder and in PlugIns.
            Dim sp = m_Engine.GetSearchPaths()
            sp.Add(AppDomain.CurrentDomain.BaseDirectory) 'BaseDir der Anwendung
            sp.Add(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PlugIns")) 'BaseDir/PlugInPath
            m_Engine.SetSearchPaths(sp)
        End Sub

        Public ReadOnly Property Language() As ScriptLanguage
            Get
                Return m_Language
            End Get
        End Property

        Public ReadOnly Property Scope() As ScriptScope
            Get
                Return m_Scope
            End Get
        End Property

        Public ReadOnly Property Engine() As ScriptEngine
            Get
                Return m_Engine
            End Get
        End Property

        Public ReadOnly Property OutputStream() As StringOutputStream
            Get
                Return m_Stream
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes go to the shared scope only, never to a temporary scope built by the
        ''' RunScript overload that takes variables.
        ''' </summary>
        Default Public Property Variable(ByVal Name As String) As Object
            Get
                If m_Scope IsNot Nothing Then
                    Return m_Scope.GetVariable(Name)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Object)
                m_Scope.SetVariable(Name, value)
            End Set
        End Property

        Public Function RunScript(ByVal Code As String, ByVal Kind As SourceKind) As Object
            ' The code is trimmed first, so leading blank lines or indentation around a snippet
            ' don't trip Python's indentation rules.
            Dim Source As ScriptSource = m_Engine.CreateScriptSourceFromString(Code.Trim(), FromInternalKind(Kind))
            Return Source.Execute(m_Scope)
        End Function

        Public Function RunScript(ByVal Code As String, ByVal Kind As SourceKind, ByVal Compile As Boolean,
            ByVal ParamArray Variables As KeyValuePair(Of String, Object)()) As Object
            Dim Source As ScriptSource = m_Engine.CreateScriptSourceFromString(Code.Trim(), FromInternalKind(Kind))
            Dim Scope As ScriptScope = m_Scope

            ' With no variables passed, the script runs in the shared scope; with one or more, it
            ' runs in a new scope holding only those, so shared names are not visible and names
            ' the script sets are dropped afterwards.
            If Variables IsNot Nothing AndAlso Variables.Length > 0 Then
                Scope = m_Engine.CreateScope()
                For Each Item As KeyValuePair(Of String, Object) In Variables
                    Scope.SetVariable(Item.Key, Item.Value)
                Next
            End If
            ' Compiling ahead of Execute makes syntax errors surface at this point.
            If Compile Then
                Source.Compile()
            End If
            Return Source.Execute(Scope)
        End Function

        ''' <summary>
        ''' Takes the hosting library's SourceCodeKind directly instead of SourceKind, and always
        ''' runs in the shared scope.
        ''' </summary>
        Public Function RunScriptFromFile(ByVal File As String, ByVal encoding As Encoding, ByVal Kind As SourceCodeKind) As Object
            Dim Source As ScriptSource = m_Engine.CreateScriptSourceFromFile(File, encoding, Kind)
            Return Source.Execute(m_Scope)
        End Function

        Public Function EvalExpression(ByVal Expr As String) As Object
            ' Always parsed as an expression, so the returned object is the expression's value;
            ' statements are rejected by the parser.
            Dim Source As ScriptSource = m_Engine.CreateScriptSourceFromString(Expr.Trim(), SourceCodeKind.Expression)
            Return Source.Execute(m_Scope)
        End Function

        Private Shared Function FromInternalKind(ByVal Kind As SourceKind) As SourceCodeKind
            Return Kind
        End Function

        Private m_Engine As ScriptEngine
        Private m_Scope As ScriptScope
        Private m_Language As ScriptLanguage
        Private m_Stream As StringOutputStream

        ''' <summary>
        ''' Only Write is overridden and it never calls the base, so the MemoryStream buffer stays
        ''' empty and the text lives in OutputText.
        ''' </summary>
        Public Class StringOutputStream
            Inherits MemoryStream

            Public Sub New()
            End Sub

            Public Event OnWrite As OnWriteEventHandler

            Public Delegate Sub OnWriteEventHandler(ByVal sender As Object, ByVal e As EventArgs)

            Public Property OutputText() As String
                Get
                    Return m_Text
                End Get
                Set(value As String)
                    m_Text = value
                End Set
            End Property
            Private m_Text As String = ""

            Public Overrides Sub Write(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer)
                ' Text is only appended here and never cleared; callers reset it by assigning
                ' OutputText. OnWrite is raised after the append, so handlers already see the new
                ' text.
                m_Text &= Encoding.UTF8.GetString(buffer, offset, count)
                RaiseEvent OnWrite(Me, EventArgs.Empty)
            End Sub
        End Class

    End Class

End Namespace
