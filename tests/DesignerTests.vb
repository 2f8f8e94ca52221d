Imports System.CodeDom
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.Reflection

''' <summary>
''' Mono's System.Design stands in for the Windows Forms designer; each test plays the designer's
''' part in as few lines as it takes.
''' </summary>
Public Class DesignerTests

    ''' <summary>Loads a FormTranslatable root and calls its OnLoad, as the designer's view does.</summary>
    Private Class RootLoader
        Inherits BasicDesignerLoader

        Private ReadOnly _prepare As Action(Of IDesignerLoaderHost, FormTranslatable)

        Public Sub New(prepare As Action(Of IDesignerLoaderHost, FormTranslatable))
            _prepare = prepare
        End Sub

        Protected Overrides Sub PerformLoad(serializationManager As IDesignerSerializationManager)
            Dim root = CType(LoaderHost.CreateComponent(GetType(FormTranslatable), "Root"), FormTranslatable)
            _prepare(LoaderHost, root)
            GetType(Form).GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(root, {EventArgs.Empty})
        End Sub

        Protected Overrides Sub PerformFlush(serializationManager As IDesignerSerializationManager)
        End Sub
    End Class

    Private Shared Function LoadedComponents(prepare As Action(Of IDesignerLoaderHost, FormTranslatable)) As String()
        Using surface As New DesignSurface
            surface.BeginLoad(New RootLoader(prepare))
            Dim host = CType(surface.GetService(GetType(IDesignerHost)), IDesignerHost)
            Return host.Container.Components.OfType(Of LocalizerComponent)().Select(Function(c) c.Site.Name).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub LoadingAddsTheComponentOnce()
        Assert.Equal({"_NlsComponent"}, LoadedComponents(Sub(host, root) Return))
        Assert.Equal({"existing"}, LoadedComponents(Sub(host, root) host.CreateComponent(GetType(LocalizerComponent), "existing")))
        Assert.Empty(LoadedComponents(Sub(host, root) root.EnableNlsTranslationMenu = False))
    End Sub

    <Fact>
    Public Sub SecondComponentIsRefused()
        Using surface As New DesignSurface(GetType(FormTranslatable))
            Dim host = CType(surface.GetService(GetType(IDesignerHost)), IDesignerHost)
            host.CreateComponent(GetType(LocalizerComponent), "first")
            Assert.Throws(Of InvalidOperationException)(Function() host.CreateComponent(GetType(LocalizerComponent), "second"))
        End Using
    End Sub

    <Fact>
    Public Sub SerializerWiresTheResourceManager()
        Using surface As New DesignSurface(GetType(FormTranslatable))
            Dim host = CType(surface.GetService(GetType(IDesignerHost)), IDesignerHost)
            Dim component = host.CreateComponent(GetType(LocalizerComponent), "_NlsComponent")
            Dim applyResources As New CodeMethodInvokeExpression(New CodeVariableReferenceExpression("resources"), "ApplyResources",
                                                                 New CodeFieldReferenceExpression(New CodeThisReferenceExpression, "label1"), New CodePrimitiveExpression("label1"))
            Dim initializeComponent As New CodeMemberMethod With {.Name = "InitializeComponent"}
            initializeComponent.Statements.Add(applyResources)
            initializeComponent.Statements.Add(New CodeMethodInvokeExpression(Nothing, "OverrideResourceManager"))
            initializeComponent.Statements.Add(New CodeMethodInvokeExpression(Nothing, "ApplyResources"))
            Dim declaration As New CodeTypeDeclaration("Form1")
            declaration.Members.Add(initializeComponent)
            CType(host, IServiceContainer).AddService(GetType(CodeTypeDeclaration), declaration)

            Dim manager As New DesignerSerializationManager(surface)
            CType(manager, IDesignerSerializationManager).AddSerializationProvider(CType(Activator.CreateInstance(GetType(CodeDomSerializer).Assembly.GetType("System.ComponentModel.Design.Serialization.CodeDomSerializationProvider"), True), IDesignerSerializationProvider))
            Using manager.CreateSession()
                Dim serializer = CType(manager.GetSerializer(GetType(LocalizerComponent), GetType(CodeDomSerializer)), CodeDomSerializer)
                Dim statements = CType(serializer.Serialize(manager, component), CodeStatementCollection)
                Dim calls = statements.OfType(Of CodeExpressionStatement)().Select(Function(s) s.Expression).OfType(Of CodeMethodInvokeExpression)().ToList()

                Assert.Equal({"OverrideResourceManager", "ApplyResources"}, calls.Select(Function(c) c.Method.MethodName))
                Dim override = calls.First()
                Assert.Same(override, CType(statements(0), CodeExpressionStatement).Expression)
                Assert.Equal("Form1", CType(override.Parameters(0), CodeTypeOfExpression).Type.BaseType)
                Assert.IsType(Of CodeThisReferenceExpression)(override.Parameters(1))
                Assert.Equal("resources", CType(CType(override.Parameters(2), CodeDirectionExpression).Expression, CodeVariableReferenceExpression).VariableName)
                Dim repeated = calls.Last()
                Assert.NotSame(applyResources, repeated)
                Assert.Equal("label1", CType(repeated.Parameters(1), CodePrimitiveExpression).Value)

                serializer.Deserialize(manager, statements)
                Assert.Empty(statements.OfType(Of CodeExpressionStatement)().Select(Function(s) s.Expression).OfType(Of CodeMethodInvokeExpression)())
                Assert.NotEmpty(statements)
            End Using
        End Using
    End Sub

End Class
