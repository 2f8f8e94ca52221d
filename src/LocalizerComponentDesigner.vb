' Runs when the localizer component is sited in a designer. It rejects a second instance of
' exactly this type in the same container, turns on the root form or user control's Localizable
' property, and reorders the container's private component list to put the component near the
' front.
Imports System.Collections
Imports System.ComponentModel.Design
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows.Forms.Design
Imports System.CodeDom

Public Class LocalizerComponentDesigner
    Inherits ComponentDesigner

    Public Overrides Sub Initialize(ByVal component As IComponent)
        MyBase.Initialize(component)

        ' disallow having multiple LocalizerComponents in a single form or user control, force it to be 1st in list

        Dim host As IDesignerHost = GetService(GetType(IDesignerHost))
        If host Is Nothing Then
            ' can't be
        Else
            For Each existing As Component In host.Container.Components
                ' The match is on the exact type and skips the component being initialized. The
                ' exception aborts adding the new one.
                If existing IsNot component AndAlso existing.GetType Is GetType(LocalizerComponent) Then
                    Throw New InvalidOperationException("You may not add the LocalizerComponent to the user control/form more then once!")
                End If
            Next

            ' enable Localizable: True
            Dim provider As TypeDescriptionProvider = TypeDescriptor.GetProvider(host.RootComponent)
            ' Localizable is read through the root component's extended descriptor. If that
            ' property is absent, nothing is changed.
            Dim descriptor As ICustomTypeDescriptor = provider.GetExtendedTypeDescriptor(host.RootComponent)

            Dim localizable As PropertyDescriptor = descriptor.GetProperties.Item("Localizable")
            If localizable IsNot Nothing AndAlso CBool(localizable.GetValue(host.RootComponent)) = False Then
                localizable.SetValue(host.RootComponent, True)
            End If

            ' force LocalizerComponent variable to be 1st declared

            Dim innerListProperty As PropertyInfo = host.Container.Components.GetType.GetProperty("InnerList", BindingFlags.FlattenHierarchy Or BindingFlags.NonPublic Or BindingFlags.Instance)
            ' InnerList is reached by reflection. If it is not an ArrayList, the component order
            ' is left alone.
            Dim innerList As ArrayList = TryCast(innerListProperty.GetValue(host.Container.Components, Nothing), ArrayList)
            If innerList IsNot Nothing Then
                If innerList.IndexOf(component) > 1 Then
                    innerList.Remove(component)
                    innerList.Insert(0, component)
                End If
            End If
        End If
    End Sub

End Class
