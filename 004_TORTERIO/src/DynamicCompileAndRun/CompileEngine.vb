' Compiles C# or VB method text supplied at run time and invokes one method from the result.
' PrepareRealSourceCode wraps the source in a class named by m_DefaultClassName and adds one
' System.Object property per UserObjects key; for VB it also adds a set of Imports lines.
' CreateAssembly compiles that text in memory against a fixed reference list plus References.
' RunStatic and RunInstance share one cached assembly in m_Assembly, which is compiled on first
' use and kept until SourceCode changes or ResetAssembly runs, and RunInstance also keeps one
' class instance across calls. Each run first clears errMsg, gathers compile and call messages in
' it, and then shows or throws them through DisplayErrorMsg.
Imports System
Imports System.IO
Imports System.CodeDom.Compiler
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Text
Imports System.CodeDom
Imports Microsoft.CSharp
Imports Microsoft.VisualBasic

Namespace DynamicCompileAndRun
Public Class CompileEngine

    ''' <summary>
    ''' Writing this Friend field directly skips the ResetAssembly call made by the SourceCode
    ''' setter, so a cached assembly stays in use.
    ''' </summary>
    Friend m_SourceCode As String = String.Empty
    ''' <summary>
    ''' The Run overloads that take a name overwrite this, so the new name persists for later calls
    ''' that pass no name.
    ''' </summary>
    Friend EntryPoint As String = "Main"
    Friend WaitForUserAction As Boolean = True
    ''' <summary>
    ''' Selects both the wrapper syntax and the CodeDom provider; changing it after a compile has no
    ''' effect until the cached assembly is cleared.
    ''' </summary>
    Friend Language As LanguageType = LanguageType.CSharp

    ''' <summary>
    ''' Compiled result reused by every run; it stays Nothing after a failed compile, so the next
    ''' run compiles again.
    ''' </summary>
    Private m_Assembly As Reflection.Assembly


    Private m_UserObjects As New Collections.Hashtable
    ''' <summary>自定义的属性,（可自定义属性，代码插入类中），用 RunInstance 执行。</summary>
    ''' <remarks>key 内建参数名称，Value参数的值。称为 GlobalMember</remarks>
    Public Property UserObjects() As Collections.Hashtable
        Get
            Return m_UserObjects
        End Get
        Set(ByVal Value As Collections.Hashtable)
            ' Replacing the table does not clear the cached assembly, so new keys get no generated
            ' property until ResetAssembly or a SourceCode change forces a rebuild.
            m_UserObjects = Value
        End Set
    End Property

    ''' <summary>只读，用代码执行时，自动产生的真实代码</summary>
    Public ReadOnly Property RealSourceCode() As String
        Get
            ' Built fresh from the current settings on each read, so it can differ from the text
            ' the cached assembly came from.
            Return PrepareRealSourceCode()
        End Get
    End Property


    ''' <summary>用来保 Invoke 的时候的保存对象</summary>
    Private m_ScriptClassInstance As Object = Nothing
    ''' <summary>
    ''' CallEntry looks this name up directly; the generated class has no namespace, so the bare
    ''' name is its full name.
    ''' </summary>
    Private m_DefaultClassName As String = "ScriptClass"

    ''' <summary>控制是否在编译的时候弹出信息窗口，包括编译出的错误 或者抛出的异常 </summary>
    Private m_ShowErrMsgs As Boolean = True
    ''' <summary>是否抛出异常，默认情况下不抛出</summary>
    Private m_ThrowErrMsgs As Boolean = False

    Private m_References As New List(Of String)
    Friend errMsg As New Text.StringBuilder

    ''' <summary>用来执行静态函数语句的源代码</summary>
    Public Property SourceCode() As String
        Get
            Return m_SourceCode
        End Get
        Set(ByVal NewSourceCode As String)

            ' Only a real change drops the cached assembly and instance; assigning identical text
            ' keeps both, including any state held in the instance.
            If NewSourceCode <> m_SourceCode Then
                ResetAssembly()       '重新编译
            End If
            m_SourceCode = NewSourceCode
        End Set
    End Property

    ''' <summary>用来封装自定义类或者类型的引用（自定义类/类型的类库或者 dll 的引用）</summary>
    Public ReadOnly Property References() As List(Of String)
        Get
            Return m_References
        End Get
    End Property


    ''' <summary>设置是否需要弹出错误信息，编译或者抛出异常时的错误，默认弹出错误框（不抛出）</summary>
    Public Property ShowErrMsgs() As Boolean
        Get
            Return m_ShowErrMsgs
        End Get
        Set(ByVal value As Boolean)
            m_ShowErrMsgs = value
        End Set
    End Property

    ''' <summary>设置是否抛出异常，默认情况下方法体内部报出的异常出函数以外是不可见的</summary>
    Public Property ThrowErrMsgs() As Boolean
        Get
            Return m_ThrowErrMsgs
        End Get
        Set(ByVal value As Boolean)
            m_ThrowErrMsgs = value
        End Set
    End Property


    ''' <summary>创建动态编译器对象</summary>
    Public Sub New(ByVal code As String)
        m_SourceCode = code
    End Sub

    ''' <summary>创建动态编译器对象</summary>
    Public Sub New(ByVal code As String, ByVal language As LanguageType, ByVal entry As String)
        m_SourceCode = code
        Me.Language = language
        Me.EntryPoint = entry
    End Sub

    ''' <summary>创建动态编译器对象</summary>
    ''' <param name="code">用于执行的方法体代码</param>
    ''' <param name="language">源代码语言 C# 或者 VB.NET，JAVA 还不支持</param>
    ''' <param name="entry">入口函数的名字 </param>
    Public Sub New(ByVal code As String, ByVal language As LanguageType, ByVal entry As String, _
                   ByVal ShowErrMsgs As Boolean, ByVal ThrowErrMsgs As Boolean)
        m_SourceCode = code
        Me.Language = language
        Me.EntryPoint = entry
        Me.m_ShowErrMsgs = ShowErrMsgs
        Me.m_ThrowErrMsgs = ThrowErrMsgs
    End Sub


    ''' <summary>重新加载源代码，清除原来的状态 </summary>
    Public Sub ResetAssembly()
        ' Both are rebuilt lazily by the next run; dropping the instance also discards values left
        ' in its fields.
        m_Assembly = Nothing
        m_ScriptClassInstance = Nothing
    End Sub


    ''' <summary>执行程序集中的方法（不能用于存在成员映射关系的）, 如果函数不是 Static ，则找不到</summary>
    ''' <param name="Entry">函数名</param>
    Public Function RunStatic(ByVal Entry As String, ByVal Params() As Object) As Object
        Me.EntryPoint = Entry
        Return RunStatic(Params)
    End Function

    ''' <summary>执行程序集中的静态方法，如果函数不是 Static ，则找不到</summary>
    ''' <param name="Params">该方法需要的参数, 数组类型 , 在 VB中使用是 New Object(){p1,p2,p3}</param>
    ''' <remarks>VB 中调用时，可能需要使用 New Object() {} 强制加入会报出重载函数对象识别错误 </remarks>
    Public Function RunStatic(ByVal Params() As Object) As Object
        ' Cleared first so the messages reported at the end belong to this call only.
        ClearErrMsgs()
        Dim code As String = PrepareRealSourceCode()                    '真实的源代码，经过封装

        If m_Assembly Is Nothing Then
            m_Assembly = CreateAssembly(code)
        End If

        Dim res As Object
        ' After a failed compile m_Assembly is Nothing, so CallStaticEntry fails inside its Try
        ' and logs; the caller gets Nothing plus the gathered messages.
        res = CallStaticEntry(m_Assembly, EntryPoint, Params)

        ' With ThrowErrMsgs set this throws, and res is never returned.
        DisplayErrorMsg()

        Return res
    End Function

    ''' <summary>执行程序集中的方法（类为 ScriptClass，可进行扩展）</summary>
    ''' <param name="Entry">函数名</param>
    Public Function RunInstance(ByVal Entry As String, ByVal Params() As Object) As Object
        Me.EntryPoint = Entry
        Return RunInstance(Params)
    End Function

    ''' <summary>执行程序集中的方法（类为 ScriptClass，可进行扩展）</summary>
    ''' <param name="Params">函数的参数，可以为空。VB中使用 New Object(){p1, p2, p3}</param>
    ''' <returns></returns>
    Public Function RunInstance(ByVal Params() As Object) As Object
        ClearErrMsgs()
        Dim code As String = PrepareRealSourceCode()                      'Real Code

        If m_Assembly Is Nothing Then
            m_Assembly = CreateAssembly(code)
        End If

        Dim res As Object
        res = CallEntry(m_Assembly, EntryPoint, Params)

        DisplayErrorMsg()
        Return res
    End Function

    ''' <summary>将 Me.SourceCode 封装到 Class中, Class的类名用 ScriptClass 而 Namespace 为空</summary>
    Private Function PrepareRealSourceCode() As String

        Dim strSnippet As String = ""
        Dim [nameSpace] As String = ""


        'You must define your own class here and variable
        If Me.Language = LanguageType.VB Then       '加入引用, 需要加入引用命名空间的时候, 这些不是什么语言特定的, 而是全局的
            ' Placed ahead of the class header because VB requires Imports at the top of the file;
            ' C# text gets no using lines here.
            Dim strNameSpace() As String = {"Imports Microsoft.VisualBasic", "Imports System", "Imports System.Windows.Forms", _
               "Imports System.Drawing", "Imports System.Data", "Imports System.Threading", "Imports System.Xml", "Imports System.Collections", _
               "Imports System.Diagnostics", "Imports System.Drawing.Printing", "Imports System.Collections.Generic", "Imports System.Linq"}

            For Each strTmp As String In strNameSpace
                ' The test is a substring search over the whole source, so text containing
                ' "Imports System.Drawing" also counts as already holding "Imports System".
                If m_SourceCode.IndexOf(strTmp) < 0 Then  '定义类的时候, 如果已经引用了, 则不需要这里再加入
                    [nameSpace] = [nameSpace] & strTmp & vbNewLine
                End If
            Next
        End If

        '加入命名空间的引用
        strSnippet = [nameSpace]
        ' Everything appended after this header, the user properties and then the source, lands
        ' inside the class, so the source must consist of member declarations.
        strSnippet += vbNewLine & If(Me.Language = LanguageType.CSharp, "public class " & Me.m_DefaultClassName & " {", "Public Class " & Me.m_DefaultClassName)

        '定义属性成员
        For Each PUserObjectName_de As String In m_UserObjects.Keys
            ' The key text becomes the property identifier verbatim, and the System.Object type
            ' lets CallEntry assign values of any type.
            Dim strUserProperty As String = GetPropertyCode(PUserObjectName_de, "System.Object", True) '加入自定义的属性,（可自定义属性，代码插入类中）
            strSnippet += vbNewLine & strUserProperty & vbNewLine
        Next

        '定义方法体
        strSnippet &= vbNewLine & m_SourceCode

        '定义类的结束
        strSnippet += vbNewLine & If(Me.Language = LanguageType.CSharp, "}", "End Class")

        Return strSnippet
    End Function

    '编译程序代码并创建动态程序集
    Private Function CreateAssembly(ByVal strRealSourceCode As String) As Reflection.Assembly
        If strRealSourceCode.Length = 0 Then
            LogErrMsgs("Error:  There was no CS script code to compile")
            Return Nothing
        End If

        Dim MyCodeCompiler As CodeDom.Compiler.CodeDomProvider = Nothing      '编译器
        If Language = LanguageType.CSharp Then
            MyCodeCompiler = New CSharpCodeProvider()
        ElseIf Language = LanguageType.VB Then
            MyCodeCompiler = New VBCodeProvider()
        End If

        Dim outputAssembly As Reflection.Assembly

        'Grab the assemblies the application is using and simply add them as reference to the C# script
        ' on compile. 会有一个BUG, 如果外部程序会在编译结果中断的，是不能正确设置参数的，会导致编译出错，即下个语句只编译出一句源码，其他的源码都编译不出来
        Dim cp As New CodeDom.Compiler.CompilerParameters()
        ' Produces a library loaded straight into the process, so CompiledAssembly can be read
        ' without an output file.
        cp.CompilerOptions = "/target:library"
        cp.GenerateExecutable = False
        cp.GenerateInMemory = True

        cp.IncludeDebugInformation = False

        ' These cover the namespaces in the VB import list, such as System.Linq, which lives in
        ' System.Core.dll.
        cp.ReferencedAssemblies.Add("mscorlib.dll")
        cp.ReferencedAssemblies.Add("System.dll")
        cp.ReferencedAssemblies.Add("System.Data.dll")
        cp.ReferencedAssemblies.Add("System.Drawing.dll")
        cp.ReferencedAssemblies.Add("System.Xml.dll")
        cp.ReferencedAssemblies.Add("System.Windows.Forms.dll")
        cp.ReferencedAssemblies.Add("System.Data.DataSetExtensions.dll")
        cp.ReferencedAssemblies.Add("System.Core.dll")

        If Language = LanguageType.VB Then
            cp.ReferencedAssemblies.Add("Microsoft.VisualBasic.dll")
        End If

        '加入引用的程序集和外部加入的程序集
        For Each strAssembName As String In Me.References
            ' A failure while adding one entry is swallowed so the remaining entries are still
            ' added.
            Try
                cp.ReferencedAssemblies.Add(strAssembName)
            Catch
            End Try
        Next

        Dim res As CompilerResults = MyCodeCompiler.CompileAssemblyFromSource(cp, strRealSourceCode)      '用代码和参数进行编译
        ' Errors also holds warnings; only a real error drops the assembly. The saved file name
        ' has one-second resolution, so two failures in the same second write the same file.
        If res.Errors.HasErrors Then
            Dim strTmpPath As String = IO.Path.Combine(TORTERIO.Utilites.Info.TempFolder, Format(Now, "yyyyMMddHHmmss") & ".vb")

            IO.File.WriteAllText(strTmpPath, strRealSourceCode)  '保存临时代码
            ' Each entry is formatted by ErrToString as a multi-line block.
            For Each er As CompilerError In res.Errors
                LogErrMsgs("Compile Error:  " & ErrToString(er))
            Next
            ' The Run methods store this Nothing in m_Assembly, so the next run recompiles.
            outputAssembly = Nothing
        Else
            outputAssembly = res.CompiledAssembly
        End If

        Return outputAssembly
    End Function

    ''' <summary>
    ''' Formats one compiler message as six labelled lines, each ending in CRLF, for example "Line:
    ''' 3".
    ''' </summary>
    Private Function ErrToString(ByVal err As CompilerError) As String
        Dim sb As String = ""
        sb &= "Column: " & err.Column & vbCrLf
        sb &= "ErrorNumber: " & err.ErrorNumber & vbCrLf
        sb &= "ErrorText: " & err.ErrorText & vbCrLf
        sb &= "FileName: " & err.FileName & vbCrLf
        sb &= "IsWarning: " & err.IsWarning & vbCrLf
        sb &= "Line: " & err.Line & vbCrLf
        Return sb
    End Function


    Private Function CallStaticEntry(ByVal DynAsm As Reflection.Assembly, ByVal entryPoint As String, ByVal Params() As Object) As Object
        Try
            ' Only the types of the first module are searched.
            Dim myType As Type() = DynAsm.GetModules(False)(0).GetTypes() 'Now find the entry points on the types provided

            For j As Integer = 0 To myType.Length - 1
                ' Matches a static method, public or not; the first type that has one wins, and an
                ' overloaded name raises AmbiguousMatchException, which the catch logs.
                Dim MyMethodInfo As Reflection.MethodInfo = myType(j).GetMethod(entryPoint, BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)

                If MyMethodInfo IsNot Nothing Then

                    ' Surplus arguments are dropped. A 2-parameter method called with 3 values
                    ' gets the first 2. Called with 1 value, Take keeps 1, so Invoke throws on the
                    ' count and the catch logs it. A Nothing array fails on .Length and is logged
                    ' the same way.
                    If (MyMethodInfo.GetParameters.Length <> Params.Length) Then
                        Params = Params.Take(MyMethodInfo.GetParameters.Length).ToArray
                    End If

                    ' Exceptions thrown inside the method arrive wrapped in
                    ' TargetInvocationException, and LogErrMsgs also records the inner message.
                    Return MyMethodInfo.Invoke(Nothing, Params)
                End If
            Next j


            LogErrMsgs("Engine could not find the public static " & entryPoint)
        Catch ex As Exception
            ' Also catches the failure on a Nothing assembly left by a failed compile.
            LogErrMsgs("Error:  An exception occurred", ex)
        End Try

        Return Nothing
    End Function

    ''' <summary>创建实例，调用函数</summary>
    Private Function CallEntry(ByVal DynAsm As Reflection.Assembly, ByVal entryPoint As String, ByVal Params() As Object) As Object
        Try
            ' Created once per cached assembly with a case-insensitive name lookup, so fields set
            ' by earlier calls are still visible to later ones.
            If m_ScriptClassInstance Is Nothing Then
                m_ScriptClassInstance = DynAsm.CreateInstance(Me.m_DefaultClassName, True)
            End If

            Dim t As Type = m_ScriptClassInstance.GetType
            For Each PUserObjectName As String In m_UserObjects.Keys                'set values to the property
                ' Runs on every call so the latest UserObjects values reach the instance; a key
                ' with no generated property makes GetProperty return Nothing, and SetValue then
                ' throws into the catch.
                t.GetProperty(PUserObjectName).SetValue(m_ScriptClassInstance, m_UserObjects.Item(PUserObjectName), Nothing)
            Next
            ' The default lookup finds public methods only; when none matches, nothing is logged,
            ' unlike the static path.
            Dim eqmethod As Reflection.MethodInfo = t.GetMethod(entryPoint)

            If eqmethod IsNot Nothing Then
                Return eqmethod.Invoke(m_ScriptClassInstance, Params)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            LogErrMsgs("Error:  An exception occurred", ex)
        End Try
        Return Nothing
    End Function

#Region "错误处理"

    Friend Sub LogErrMsgs(ByVal customMsg As String)
        LogErrMsgs(customMsg, Nothing)
    End Sub

    ''' <summary>
    ''' Writes the message, then one tab-indented line per exception down the inner chain. A
    ''' TargetInvocationException wrapping a DivideByZeroException gives two indented lines.
    ''' </summary>
    Friend Sub LogErrMsgs(ByVal customMsg As String, ByVal ex As Exception)
        errMsg.Append(vbNewLine).Append(customMsg).Append(vbNewLine)
        Do While Not (ex Is Nothing)
            errMsg.Append(vbTab).Append(ex.Message).Append(vbNewLine)
            ex = ex.InnerException
        Loop
    End Sub

    Friend Sub ClearErrMsgs()
        errMsg.Remove(0, errMsg.Length)
    End Sub

    Friend Sub DisplayErrorMsg()
        If errMsg.Length > 0 Then  '显示错误信息
            ' With both flags set, the box is shown first and the exception is thrown after it;
            ' with neither set, the messages stay only in errMsg.
            If m_ShowErrMsgs Then
                MessageBox.Show(errMsg.ToString)
            End If

            If m_ThrowErrMsgs Then  '抛出异常
                Throw New Exception(errMsg.ToString)
            End If
        End If
    End Sub

#End Region

#Region "内部使用函数"
    ''' <summary>获取属性定义（C#,VB）</summary>
    ''' <param name="Name">属性名</param>
    ''' <param name="Type">类型,（Integer,String,Boolean,....）</param>
    ''' <param name="RW">可读可写属性</param>
    Private Function GetPropertyCode(ByVal Name As String, ByVal Type As String, ByVal RW As Boolean) As String

        ' C# gets an auto-property. VB: for Name "Foo", Type "System.Object" and RW True it yields a field m_Foo
        ' and a Property Foo() with Get and Set.
        If Me.Language = LanguageType.CSharp Then Return "public " & Type & " " & Name & " { get; " & IIf(RW, "set; ", "private set; ") & "}"
        ' VB form: a private backing field named m_ plus the property name, followed by the
        ' property block.
        Dim code As String = "Private m_" & Name & " As " & Type & vbNewLine

        ' With RW False, ReadOnly is added and the Set block is skipped; PrepareRealSourceCode
        ' always passes True.
        code &= "Public " & IIf(RW, "", "ReadOnly ") & "Property " & Name & "() As " & Type & vbCrLf
        code &= "Get" & vbNewLine

        '代码结构

        code &= "  Return m_" & Name & vbNewLine
        code &= "End Get" & vbNewLine
        If RW Then '可写属性
            code &= "Set(Byval value as " & Type & ")" & vbNewLine
            code &= "  m_" & Name & " = value" & vbNewLine
            code &= "End Set" & vbNewLine
        End If
        code &= "End Property"
        Return code
    End Function
#End Region


End Class

End Namespace
