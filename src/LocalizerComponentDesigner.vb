Imports System.Collections
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms.Design
Imports System.CodeDom

''' <summary>
''' Designer for LocalizerComponent. When the component is sited it rejects a second instance on the
''' same root and turns on Localizable for the root.
''' </summary>
Public Class LocalizerComponentDesigner
    Inherits ComponentDesigner

    Public Overrides Sub Initialize(ByVal c As IComponent)
        MyBase.Initialize(c)

        ' disallow having multiple LocalizerComponents in a single form or user control, force it to be 1st in list

        Dim h As IDesignerHost = GetService(GetType(IDesignerHost))
        If h Is Nothing Then
            ' can't be
        Else
            For Each oc As Object In h.Container.Components
                Dim t As Component = oc
                ' The check is on the exact type, so a subclass of LocalizerComponent is not
                ' counted. Throwing here stops the second component from being added.
                If t IsNot c AndAlso t.GetType Is GetType(LocalizerComponent) Then
                    Throw New InvalidOperationException("You may not add the LocalizerComponent to the user control/form more then once!")
                End If
            Next

            ' enable Localizable: True
            Dim o As TypeDescriptionProvider = TypeDescriptor.GetProvider(h.RootComponent)
            Dim x As ICustomTypeDescriptor = o.GetExtendedTypeDescriptor(h.RootComponent)

            Dim k As PropertyDescriptor = x.GetProperties.Item("Localizable")
            ' The property is written only when it is False, so a root that is already localizable
            ' is left alone.
            If k IsNot Nothing AndAlso CBool(k.GetValue(h.RootComponent)) = False Then
                k.SetValue(h.RootComponent, True)
            End If

            ' force LocalizerComponent variable to be 1st declared

            Dim p As PropertyInfo = h.Container.Components.GetType.GetProperty("InnerList", BindingFlags.FlattenHierarchy Or BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim w As ArrayList = TryCast(p.GetValue(h.Container.Components, Nothing), ArrayList)
            ' If InnerList is not an ArrayList, the component order is left unchanged.
            If w IsNot Nothing Then
                If w.IndexOf(c) > 1 Then
                    w.Remove(c)
                    w.Insert(0, c)
                End If
            End If
        End If
    End Sub

End Class
