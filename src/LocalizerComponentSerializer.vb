' Customizes CodeDOM serialization of the localizer component, and both directions delegate to the
' serializer the manager returns for plain Component. Deserialize first strips calls to
' OverrideResourceManager, AssignAdditionalLocalizerVariable and ApplyResources from the incoming
' statements. Serialize puts an OverrideResourceManager call ahead of the component's default
' statements. It then appends copies of the ApplyResources calls that InitializeComponent makes
' before any existing OverrideResourceManager call, rebuilding each expression tree with Clone.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.CodeDom

Public Class LocalizerComponentSerializer
    Inherits CodeDomSerializer

    Public Overrides Function Deserialize(ByVal manager As IDesignerSerializationManager, ByVal codeObject As Object) As Object
        ' hack to remove our old statements that were invalidly serialized to form's resource, we now add it elsewhere

        Dim statements As CodeStatementCollection = TryCast(codeObject, CodeStatementCollection)
        If statements IsNot Nothing Then
            ' The matches are materialized with ToList before any removal, because removing from
            ' the collection while the query still enumerates it would break the enumeration.
            For Each generated In (From expr In statements.OfType(Of CodeExpressionStatement)() Select expr, invoke = TryCast(expr.Expression, CodeMethodInvokeExpression) Where invoke IsNot Nothing AndAlso (invoke.Method.MethodName = "OverrideResourceManager" OrElse invoke.Method.MethodName = "AssignAdditionalLocalizerVariable" OrElse invoke.Method.MethodName = "ApplyResources") Select expr).ToList
                statements.Remove(generated)
            Next
        End If

        Dim serializer As CodeDomSerializer
        serializer = manager.GetSerializer(GetType(Component), GetType(CodeDomSerializer))
        Return serializer.Deserialize(manager, codeObject)
    End Function

    Public Overrides Function Serialize(ByVal manager As IDesignerSerializationManager, ByVal value As Object) As Object
        ' We want to wire up this method:
        '    Me.localizer1.OverrideResourceManager(GetType(UserControl1), Me, resources)
        ' after the default component serializer has produced its statements

        Dim serializer As CodeDomSerializer
        serializer = manager.GetSerializer(GetType(Component), GetType(CodeDomSerializer))

        Dim codeObject As Object = serializer.Serialize(manager, value)

        ' Only a statement collection is extended; any other result is returned exactly as the
        ' default serializer produced it.
        If Not (TypeOf codeObject Is CodeStatementCollection) Then Return codeObject

        Dim component As LocalizerComponent = value
        Dim statements As CodeStatementCollection = codeObject
        Dim componentField As CodeFieldReferenceExpression = New CodeFieldReferenceExpression(New CodeThisReferenceExpression, component.Site.Name)
        Dim declaration As CodeTypeDeclaration = manager.GetService(GetType(CodeTypeDeclaration))
        ' The typeof target is the type being designed, named by the CodeTypeDeclaration the
        ' manager supplies. The resources variable is passed with out direction.
        Dim targetTypeExpression As CodeTypeOfExpression = New CodeTypeOfExpression(declaration.Name)
        Dim out As New CodeDirectionExpression(FieldDirection.Out, New CodeVariableReferenceExpression("resources"))
        Dim overrideCall As CodeMethodInvokeExpression = New CodeMethodInvokeExpression(componentField, "OverrideResourceManager", New CodeExpression() {targetTypeExpression, New CodeThisReferenceExpression, out})
        ' Inserted at index 0 so the override call comes before every statement the default
        ' serializer produced for this component.
        statements.Insert(0, New CodeExpressionStatement(overrideCall))

        ' copy the ApplyResources calls that precede OverrideResourceManager in InitializeComponent
        Dim initializeComponent As CodeMemberMethod = (From member In declaration.Members.OfType(Of CodeMemberMethod)() Where member.Name = "InitializeComponent").FirstOrDefault
        Dim i As Integer
        ' The scan stops at the first OverrideResourceManager call already in InitializeComponent,
        ' so only ApplyResources calls made before it are copied. If there is no such call, every
        ' ApplyResources call in the method is copied. Copies are appended after the component's
        ' statements.
        For i = 0 To initializeComponent.Statements.Count - 1
            Dim statement As CodeExpressionStatement = TryCast(initializeComponent.Statements(i), CodeExpressionStatement)
            If statement IsNot Nothing Then
                Dim invoke As CodeMethodInvokeExpression = TryCast(statement.Expression, CodeMethodInvokeExpression)
                If invoke IsNot Nothing AndAlso invoke.Method.MethodName = "OverrideResourceManager" Then
                    Exit For
                End If
                If invoke IsNot Nothing AndAlso invoke.Method.MethodName = "ApplyResources" Then
                    Dim copy As New CodeExpressionStatement
                    ' Clone builds new nodes instead of reusing the ones that belong to
                    ' InitializeComponent's statement list.
                    copy.Expression = Clone(statement.Expression)
                    statements.Add(copy)
                End If
            End If
        Next

        Return codeObject
    End Function

    ''' <summary>
    ''' Recursively rebuilds an expression from seven node kinds, matched by exact type, so
    ''' subclasses are rejected. Nothing maps to Nothing, as for an absent target object, and any
    ''' other kind throws NotSupportedException. Example: resources.ApplyResources(Me.label1,
    ''' "label1") becomes a new invoke whose method reference targets a new variable reference
    ''' resources. Its arguments are a field reference label1 on a new Me and a new primitive
    ''' "label1".
    ''' </summary>
    Private Function Clone(ByVal code As CodeExpression) As CodeExpression
        If code Is Nothing Then
            Return Nothing
        End If
        If code.GetType Is GetType(CodeMethodInvokeExpression) Then
            Dim invoke As CodeMethodInvokeExpression = CType(code, CodeMethodInvokeExpression)
            Dim parameters As IEnumerable(Of CodeExpression) = From parameter In invoke.Parameters.OfType(Of CodeExpression)() Select Clone(parameter)
            Return New CodeMethodInvokeExpression(CType(Clone(invoke.Method), CodeMethodReferenceExpression), parameters.ToArray)
        ElseIf code.GetType Is GetType(CodeThisReferenceExpression) Then
            Return New CodeThisReferenceExpression
        ElseIf code.GetType Is GetType(CodeFieldReferenceExpression) Then
            Dim field As CodeFieldReferenceExpression = CType(code, CodeFieldReferenceExpression)
            Return New CodeFieldReferenceExpression(Clone(field.TargetObject), field.FieldName)
        ElseIf code.GetType Is GetType(CodeVariableReferenceExpression) Then
            Dim variable As CodeVariableReferenceExpression = CType(code, CodeVariableReferenceExpression)
            Return New CodeVariableReferenceExpression(variable.VariableName)
        ElseIf code.GetType Is GetType(CodeMethodReferenceExpression) Then
            Dim method As CodeMethodReferenceExpression = CType(code, CodeMethodReferenceExpression)
            Return New CodeMethodReferenceExpression(Clone(method.TargetObject), method.MethodName)
        ElseIf code.GetType Is GetType(CodePrimitiveExpression) Then
            Dim primitive As CodePrimitiveExpression = CType(code, CodePrimitiveExpression)
            Return New CodePrimitiveExpression(primitive.Value)
        ElseIf code.GetType Is GetType(CodePropertyReferenceExpression) Then
            Dim [property] As CodePropertyReferenceExpression = CType(code, CodePropertyReferenceExpression)
            Return New CodePropertyReferenceExpression(Clone([property].TargetObject), [property].PropertyName)
        End If
        Throw New NotSupportedException("Code expression " & code.GetType.Name & " is not supported")
    End Function

End Class
