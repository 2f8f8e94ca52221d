' A base form that, at run time, adds a separator and an "&NLS&" command to the window's system
' menu and opens the translation manager when that command is chosen. At design time it instead
' makes sure the designed form holds a LocalizerComponent. OnHandleCreated builds the menu,
' WndProc watches for the matching WM_SYSCOMMAND, and OnLoad waits for the designer's LoadComplete
' before adding the component. The shared DisableNlsTranslationMenu switch and the per-form
' EnableNlsTranslationMenu property can each turn the run-time menu off.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design

Public Class FormTranslatable
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared, so it switches the menu off for every form of this type, and it is hidden from the
    ''' designer. It is read when each handle is created and on every message.
    ''' </summary>
    <Browsable(False), System.ComponentModel.DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Shared Property DisableNlsTranslationMenu As Boolean = False

    <Description("Enables NLS system menu item to invoke NLS translation dialog"), DefaultValue(True)>
    Public Overridable Property EnableNlsTranslationMenu As Boolean = True
    ' Constants used in interop calls

    Private Const WM_SYSCOMMAND As Integer = &H112

    Private Const MF_STRING As Integer = &H0

    Private Const MF_SEPARATOR As Integer = &H800
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetSystemMenu(hWnd As IntPtr, bRevert As Boolean) As IntPtr

    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function AppendMenu(hMenu As IntPtr, uFlags As Integer, uIDNewItem As IntPtr, lpNewItem As String) As Boolean

    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function InsertMenu(hMenu As IntPtr, uPosition As Integer, uFlags As Integer, uIDNewItem As Integer, lpNewItem As String) As Boolean
    End Function

    ''' <summary>
    ''' The same value is passed to AppendMenu and compared against the WParam of WM_SYSCOMMAND, so
    ''' the two must stay identical.
    ''' </summary>
    Private SYSMENU_NLS_ID As Integer = 1

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        ' A form hosted in the designer gets no menu item.
        If Not Me.Site Is Nothing AndAlso Me.Site.DesignMode Then
            Return
        End If

        If DisableNlsTranslationMenu OrElse EnableNlsTranslationMenu = False Then
            Return
        End If
        ' Passing False returns the window's own modifiable copy of the system menu rather than
        ' resetting it.
        Dim hSysMenu = GetSystemMenu(Me.Handle, False)
        AppendMenu(hSysMenu, MF_SEPARATOR, IntPtr.Zero, String.Empty)
        AppendMenu(hSysMenu, MF_STRING, New IntPtr(SYSMENU_NLS_ID), "&NLS&")

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base class handles the message first, so the standard system commands keep working.
        MyBase.WndProc(m)
        If Not Me.Site Is Nothing AndAlso Me.Site.DesignMode Then
            Return
        End If

        ' If the flags turn off after the handle exists, the menu item stays but choosing it does
        ' nothing.
        If DisableNlsTranslationMenu OrElse EnableNlsTranslationMenu = False Then
            Return
        End If
        If m.Msg = WM_SYSCOMMAND AndAlso CInt(m.WParam) = SYSMENU_NLS_ID Then

            LocalizerComponent.ShowTranslationManagerWindow(Me, True)
        End If
    End Sub

    Protected Overrides Sub OnLoad(e As System.EventArgs)
        MyBase.OnLoad(e)
        AddNlsComponentIfNotPreset()
    End Sub

    Private Sub AddNlsComponentIfNotPreset()
        ' This is the reverse of the run-time guard, so this path runs only inside the designer.
        If Me.Site Is Nothing OrElse Not Me.Site.DesignMode Then
            Return
        End If
        If EnableNlsTranslationMenu = False Then
            Return
        End If
        Dim designerHost As IDesignerHost = Me.GetService(GetType(IDesignerHost))
        If designerHost Is Nothing Then
            Return
        End If
        ' The handler waits until loading finishes so that components already serialized with the
        ' form are in the container before the check.
        AddHandler designerHost.LoadComplete, AddressOf DesignerLoaded
    End Sub

    Private Sub DesignerLoaded(s As Object, e As System.EventArgs)
        Dim designerHost As IDesignerHost = s
        ' Unsubscribing makes the check run once per designer load.
        RemoveHandler designerHost.LoadComplete, AddressOf DesignerLoaded


        For Each obj As Component In designerHost.Container.Components
            ' This is an exact type match, so a subclass of LocalizerComponent would not count and
            ' another one would be added.
            If obj.GetType() Is GetType(LocalizerComponent) Then Return
        Next
        designerHost.Container.Add(New LocalizerComponent(), "_NlsComponent")
    End Sub
End Class
