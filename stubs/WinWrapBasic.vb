' Stand-in for the WinWrap Basic script engine (WinWrap.Basic.BasicNoUIObj), which no registry serves.
' The script is Visual Basic: Code is compiled with the VB compiler package
' (Microsoft.CodeAnalysis.VisualBasic) into a module of its own, loaded into a collectible load
' context and evaluated there. An object given by AddExtension("-Name.", obj) is reachable in the
' script as Name; as through COM dispatch, Name!Field and Name("Field") reach the default member that
' the object's class or one of its interfaces declares. It makes and checks no key: Secret is kept only.
Imports System.Dynamic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Loader
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic

Namespace WinWrap.Basic
    Public Class BasicNoUIObj
        Public Property Secret As Guid
        Public Property EventMode As Boolean

        Private mCode As String = ""
        Private ReadOnly mObjects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private mImage As Byte()
        Private mContext As AssemblyLoadContext
        Private mProgram As Assembly
        Private mRun As Boolean
        Private mEvaluationCount As Integer

        Private Shared ReadOnly References As New Lazy(Of List(Of MetadataReference))(
            Function() CStr(AppContext.GetData("TRUSTED_PLATFORM_ASSEMBLIES")).Split(Path.PathSeparator).
                Where(Function(f) f.EndsWith(".dll", StringComparison.OrdinalIgnoreCase)).
                Select(Function(f) CType(MetadataReference.CreateFromFile(f), MetadataReference)).ToList())

        Private mErrors As String = ""

        Public Property Code As String
            Get
                Return mCode
            End Get
            Set(ByVal value As String)
                Shutdown()
                mCode = If(value, "")
            End Set
        End Property

        Public Sub Initialize()
            Shutdown()
            mObjects.Clear()
        End Sub

        ''' <summary>"-Name." makes target reachable in the script as Name; other extensions ("$Feature ...") switch features of the original engine that compiled VB does not have.</summary>
        Public Sub AddExtension(ByVal extension As String, Optional ByVal target As Object = Nothing)
            If extension.StartsWith("-") Then Shutdown() : mObjects(extension.Trim("-"c, "."c, " "c)) = target
        End Sub

        ''' <summary>Compiles Code; True when it has no errors.</summary>
        Public Function SyntaxCheck() As Boolean
            If mImage Is Nothing Then mImage = Compile(ProgramSource(), "WWScript" & Guid.NewGuid().ToString("N"), Nothing)
            Return mImage IsNot Nothing
        End Function

        ''' <summary>Setting True starts the script: the module is loaded, the extensions set and Sub Main, if any, run.</summary>
        Public Property Run As Boolean
            Get
                Return mRun
            End Get
            Set(ByVal value As Boolean)
                If Not value Then
                    Shutdown()
                    Return
                End If
                Load()
                Dim main = ScriptModule().GetMethod("Main", BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase)
                mRun = True
                If main IsNot Nothing Then Invoke(main)
            End Set
        End Property

        ''' <summary>Evaluates an expression (e.g. a function name) in the context of the script's module.</summary>
        Public Function Evaluate(ByVal expression As String) As Object
            Load()
            mEvaluationCount += 1
            Dim source = "Option Strict Off" & vbCrLf & "Imports System" & vbCrLf & "Imports Microsoft.VisualBasic" & vbCrLf &
                "Public Module WWEvaluation" & vbCrLf & "Public Function Evaluate() As Object" & vbCrLf &
                "Return (" & expression & ")" & vbCrLf & "End Function" & vbCrLf & "End Module" & vbCrLf
            Dim image = Compile(source, mProgram.GetName().Name & "_" & mEvaluationCount, MetadataReference.CreateFromImage(mImage))
            If image Is Nothing Then Throw New InvalidOperationException(mErrors)
            Dim asm = mContext.LoadFromStream(New MemoryStream(image))
            Dim result = Invoke(asm.GetType("WWEvaluation").GetMethod("Evaluate"))
            Return If(TypeOf result Is ScriptObject, CType(result, ScriptObject).Target, result)
        End Function

        ''' <summary>Stops the script and unloads its module.</summary>
        Public Sub Shutdown()
            mRun = False
            mProgram = Nothing
            mImage = Nothing
            If mContext IsNot Nothing Then mContext.Unload()
            mContext = Nothing
        End Sub

        ''' <summary>Lets go of the objects given to the script.</summary>
        Public Sub Disconnect()
            mObjects.Clear()
        End Sub

        ''' <summary>The Code as one module: its Option lines go first, each extension becomes a module variable.</summary>
        Private Function ProgramSource() As String
            Dim lines = mCode.Replace(vbCrLf, vbLf).Split(ChrW(10))
            Dim isOption = Function(l As String) l.TrimStart().StartsWith("Option ", StringComparison.OrdinalIgnoreCase)
            Return String.Join(vbCrLf, lines.Where(isOption)) & vbCrLf &
                "Imports System" & vbCrLf & "Imports Microsoft.VisualBasic" & vbCrLf &
                "Public Module WWScript" & vbCrLf &
                String.Concat(mObjects.Keys.Select(Function(k) "Public " & k & " As Object" & vbCrLf)) &
                String.Join(vbCrLf, lines.Where(Function(l) Not isOption(l))) & vbCrLf & "End Module" & vbCrLf
        End Function

        Private Function Compile(ByVal source As String, ByVal name As String, ByVal extra As MetadataReference) As Byte()
            Dim refs = New List(Of MetadataReference)(References.Value)
            If extra IsNot Nothing Then refs.Add(extra)
            Dim compilation = VisualBasicCompilation.Create(name, {VisualBasicSyntaxTree.ParseText(source)}, refs,
                New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary, optionStrict:=OptionStrict.Off))
            Using ms As New MemoryStream()
                Dim result = compilation.Emit(ms)
                mErrors = String.Join(vbCrLf, result.Diagnostics.Where(Function(d) d.Severity = DiagnosticSeverity.Error).Select(Function(d) d.ToString()))
                If Not result.Success Then Return Nothing
                Return ms.ToArray()
            End Using
        End Function

        Private Sub Load()
            If mProgram IsNot Nothing Then Return
            If Not SyntaxCheck() Then Throw New InvalidOperationException(mErrors)
            mContext = New ScriptContext()
            mProgram = mContext.LoadFromStream(New MemoryStream(mImage))
            For Each kv In mObjects
                ScriptModule().GetField(kv.Key, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.IgnoreCase).SetValue(Nothing, If(kv.Value Is Nothing, Nothing, New ScriptObject(kv.Value)))
            Next
        End Sub

        Private Function ScriptModule() As Type
            Return mProgram.GetType("WWScript")
        End Function

        Private Shared Function Invoke(ByVal method As MethodInfo) As Object
            Try
                Return method.Invoke(Nothing, Nothing)
            Catch ex As TargetInvocationException When ex.InnerException IsNot Nothing
                Throw ex.InnerException
            End Try
        End Function

        ''' <summary>Loads a script and its evaluations together (they refer to the script by name) and lets them go together.</summary>
        Private Class ScriptContext
            Inherits AssemblyLoadContext
            Public Sub New()
                MyBase.New(isCollectible:=True)
            End Sub
            Protected Overrides Function Load(ByVal name As AssemblyName) As Assembly
                Return Assemblies.FirstOrDefault(Function(a) a.GetName().Name = name.Name)
            End Function
        End Class
    End Class

    ''' <summary>An object as the script sees it: late-bound members by name, and Name!Field / Name(i) through the
    ''' default member of the object's class or interfaces; objects it hands back are seen the same way.</summary>
    Friend Class ScriptObject
        Inherits DynamicObject
        Friend ReadOnly Target As Object

        Public Sub New(ByVal target As Object)
            Me.Target = target
        End Sub

        Private Shared Function Wrap(ByVal v As Object) As Object
            If v Is Nothing OrElse TypeOf v Is String OrElse TypeOf v Is DBNull OrElse v.GetType().IsValueType OrElse TypeOf v Is ScriptObject Then Return v
            Return New ScriptObject(v)
        End Function

        Private Shared Function Unwrap(ByVal args() As Object) As Object()
            Return args.Select(Function(a) If(TypeOf a Is ScriptObject, CType(a, ScriptObject).Target, a)).ToArray()
        End Function

        ''' <summary>The members of that name on the class, then on its interfaces (which an object may implement privately).</summary>
        Private Function Members(ByVal name As String) As IEnumerable(Of MemberInfo)
            Dim t = Target.GetType()
            Return t.GetMember(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).
                Concat(t.GetInterfaces().SelectMany(Function(i) i.GetMember(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)))
        End Function

        Private Function DefaultProperty() As PropertyInfo
            Dim t = Target.GetType()
            For Each c In {t}.Concat(t.GetInterfaces())
                Dim a = c.GetCustomAttribute(Of DefaultMemberAttribute)()
                If a IsNot Nothing Then
                    Dim p = c.GetProperty(a.MemberName)
                    If p IsNot Nothing Then Return p
                End If
            Next
            Throw New MissingMemberException(t.Name & " has no default member")
        End Function

        Private Function GetValue(ByVal p As PropertyInfo, ByVal index() As Object) As Object
            Dim ps = p.GetIndexParameters()
            Dim args = Unwrap(index).Select(Function(a, i) If(i < ps.Length, Microsoft.VisualBasic.CompilerServices.Conversions.ChangeType(a, ps(i).ParameterType), a)).ToArray()
            Return Wrap(p.GetValue(Target, args))
        End Function

        Public Overrides Function TryGetIndex(ByVal binder As GetIndexBinder, ByVal indexes() As Object, ByRef result As Object) As Boolean
            result = GetValue(DefaultProperty(), indexes)
            Return True
        End Function

        Public Overrides Function TrySetIndex(ByVal binder As SetIndexBinder, ByVal indexes() As Object, ByVal value As Object) As Boolean
            DefaultProperty().SetValue(Target, Unwrap({value})(0), Unwrap(indexes))
            Return True
        End Function

        Public Overrides Function TryGetMember(ByVal binder As GetMemberBinder, ByRef result As Object) As Boolean
            Dim p = Members(binder.Name).OfType(Of PropertyInfo)().FirstOrDefault(Function(x) x.GetIndexParameters().Length = 0)
            If p IsNot Nothing Then
                result = Wrap(p.GetValue(Target))
                Return True
            End If
            Dim m = Members(binder.Name).OfType(Of MethodInfo)().FirstOrDefault(Function(x) x.GetParameters().All(Function(a) a.IsOptional))
            If m Is Nothing Then Return False
            result = Wrap(m.Invoke(Target, m.GetParameters().Select(Function(a) a.DefaultValue).ToArray()))
            Return True
        End Function

        Public Overrides Function TrySetMember(ByVal binder As SetMemberBinder, ByVal value As Object) As Boolean
            Dim p = Members(binder.Name).OfType(Of PropertyInfo)().FirstOrDefault(Function(x) x.CanWrite)
            If p Is Nothing Then Return False
            p.SetValue(Target, Unwrap({value})(0))
            Return True
        End Function

        Public Overrides Function TryInvokeMember(ByVal binder As InvokeMemberBinder, ByVal args() As Object, ByRef result As Object) As Boolean
            Dim p = Members(binder.Name).OfType(Of PropertyInfo)().FirstOrDefault(Function(x) x.GetIndexParameters().Length = args.Length)
            If p IsNot Nothing Then
                result = GetValue(p, args)
                Return True
            End If
            Dim m = Members(binder.Name).OfType(Of MethodInfo)().FirstOrDefault(Function(x) x.GetParameters().Length >= args.Length)
            If m Is Nothing Then Return False
            Dim ps = m.GetParameters()
            Dim all = Unwrap(args).Concat(ps.Skip(args.Length).Select(Function(a) a.DefaultValue)).ToArray()
            result = Wrap(m.Invoke(Target, all))
            Return True
        End Function
    End Class
End Namespace
