' Stand-in for Add-in Express for Microsoft Office (AddinExpress.MSO), which is not to be had here: the add-in
' module, the ribbon controls, the Project application events and the keyboard shortcut that the add-in's
' AddinModule uses. A host (or a test) makes the module, hands it HostApplication, and raises the ribbon
' clicks and application events through the Raise* methods below.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Namespace AddinExpress.MSO

    Public Enum ADXOfficeHostApp
        ohaProject = 32
    End Enum

    Public Enum ADXRibbons As Long
        Project = 8589934592
    End Enum

    Public Enum ADXRibbonXControlSize
        Regular = 0
        Large = 1
    End Enum

    ''' <summary>The ribbon control a click handler is told about.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Class ADXAddinModule
        Inherits Component

        Private Const AddinsKey As String = "Software\Microsoft\Office\MS Project\Addins\"
        Private Shared _currentInstance As ADXAddinModule

        ''' <summary>The module the host loaded last: every module sets it when it is made.</summary>
        Public Shared ReadOnly Property CurrentInstance As ADXAddinModule
            Get
                Return _currentInstance
            End Get
        End Property

        ''' <summary>The host's application object, handed in by the host after it makes the module.</summary>
        Public Property HostApplication As Object
        Public Property AddinName As String
        Public Property HandleShortcuts As Boolean
        Public Property [Namespace] As String
        Public Property RegisterForAllUsers As Boolean
        Public Property SupportedApps As ADXOfficeHostApp

        Public Sub New()
            _currentInstance = Me
        End Sub

        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        ''' <summary>Takes the module's controls off the host: disposes the components of its container.</summary>
        Public Overridable Sub UninstallControls()
            Dim container As IContainer = GetContainer()
            If container Is Nothing Then Return
            For Each component As IComponent In New ArrayList(container.Components)
                component.Dispose()
            Next
        End Sub

        ''' <summary>Registers the add-in with the host under its ProgId (current user's Project add-ins key).</summary>
        Public Shared Sub ADXRegister(t As Type)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(AddinsKey & ProgIdOf(t))
                key.SetValue("FriendlyName", t.Name)
                key.SetValue("LoadBehavior", 3)
            End Using
        End Sub

        Public Shared Sub ADXUnregister(t As Type)
            Registry.CurrentUser.DeleteSubKeyTree(AddinsKey & ProgIdOf(t), False)
        End Sub

        Private Shared Function ProgIdOf(t As Type) As String
            Dim attr = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            Return If(attr Is Nothing, t.FullName, attr.Value)
        End Function
    End Class

    ''' <summary>What every ribbon control shares: it joins the container it is made with.</summary>
    Public MustInherit Class ADXRibbonComponent
        Inherits Component
        Implements IRibbonControl

        Public Property Id As String Implements IRibbonControl.Id
        Public Property Ribbons As ADXRibbons

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonComponent

        Public Property Caption As String
        Public ReadOnly Property Controls As New List(Of Object)
        Public Property InsertAfterIdMso As String
        Public Property [Shared] As Boolean

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonComponent

        Public Property Caption As String
        Public ReadOnly Property Controls As New List(Of Object)
        Public Property ImageTransparentColor As Color

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXRibbonButton
        Inherits ADXRibbonComponent

        Public Property Caption As String
        Public Property Description As String
        Public Property ImageMso As String
        Public Property ImageTransparentColor As Color
        Public Property Size As ADXRibbonXControlSize
        Public Property Enabled As Boolean = True

        Public Event OnClick(sender As Object, control As IRibbonControl, pressed As Boolean)

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub

        ''' <summary>What the host does when the user clicks the button: raises OnClick with this button as the control.</summary>
        Public Sub RaiseOnClick(Optional pressed As Boolean = False)
            RaiseEvent OnClick(Me, Me, pressed)
        End Sub
    End Class

    Public Class ADXRibbonSeparator
        Inherits ADXRibbonComponent

        Public Sub New(container As IContainer)
            MyBase.New(container)
        End Sub
    End Class

    Public Class ADXProjectAppEvents
        Inherits Component

        Public Event WindowActivate(sender As Object, hostObj As Object)
        Public Event ApplicationBeforeClose(sender As Object, info As Object)

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        ''' <summary>Raised by the host when one of its windows is activated.</summary>
        Public Sub RaiseWindowActivate(hostObj As Object)
            RaiseEvent WindowActivate(Me, hostObj)
        End Sub
    End Class

    Public Class ADXKeyboardShortcut
        Inherits Component

        Public Property ShortcutText As String
        Public Property SupportedApps As ADXOfficeHostApp

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub
    End Class

End Namespace
