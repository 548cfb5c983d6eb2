' A plain stand-in for Decal's adapter (namespace Decal.Adapter), the host that loads a plug-in
' inside the game client. Neither Decal nor the game can run here, so this holds only what
' src/Plugin.vb calls, and the host's part of loading a plug-in (PluginBase.Load), which the start
' in stubs/DecalHost and the tests share. Nothing is drawn and no game is reached.

Public Class FriendlyNameAttribute
    Inherits Attribute

    Public ReadOnly Property Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

''' <summary>Asks the host to subscribe each BaseEvent method of the class to the core's event.</summary>
Public Class WireUpBaseEventsAttribute
    Inherits Attribute
End Class

Public Class BaseEventAttribute
    Inherits Attribute

    Public ReadOnly Property EventName As String

    Public Sub New(eventName As String)
        Me.EventName = eventName
    End Sub
End Class

Public Class ControlReferenceAttribute
    Inherits Attribute

    Public ReadOnly Property Control As String
    Public Property ViewName As String = "Default"

    Public Sub New(control As String)
        Me.Control = control
    End Sub
End Class

Public Class ControlEventAttribute
    Inherits ControlReferenceAttribute

    Public ReadOnly Property EventName As String

    Public Sub New(control As String, eventName As String)
        MyBase.New(control)
        Me.EventName = eventName
    End Sub
End Class

Public MustInherit Class PluginBase

    Protected Property Host As PluginHost
    Protected Property Core As CoreManager

    ''' <summary>Finds the members a plug-in binds: instance ones, public or not.</summary>
    Protected ReadOnly Property BindingFlags As Reflection.BindingFlags =
        Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

    Protected MustOverride Sub Startup()
    Protected MustOverride Sub Shutdown()

    ''' <summary>A view the host already holds under that name, else Nothing.</summary>
    Protected Function GetView(name As String) As ViewWrapper
        Dim view As ViewWrapper = Nothing
        Host.Views.TryGetValue(name, view)
        Return view
    End Function

    ''' <summary>
    ''' The host's part of loading: creates the plug-in, hands it the host and the core, subscribes
    ''' its BaseEvent methods to the core's events when the class asks for it, and starts it.
    ''' </summary>
    Public Shared Function Load(pluginType As Type, host As PluginHost, core As CoreManager) As PluginBase
        Dim plugin = CType(Activator.CreateInstance(pluginType), PluginBase)
        plugin.Host = host
        plugin.Core = core
        If pluginType.IsDefined(GetType(WireUpBaseEventsAttribute), True) Then
            For Each method In pluginType.GetMethods(plugin.BindingFlags)
                For Each baseEvent As BaseEventAttribute In method.GetCustomAttributes(GetType(BaseEventAttribute), False)
                    Dim coreEvent = GetType(CoreManager).GetEvent(baseEvent.EventName)
                    coreEvent.AddEventHandler(core, [Delegate].CreateDelegate(coreEvent.EventHandlerType, plugin, method))
                Next
            Next
        End If
        plugin.Startup()
        Return plugin
    End Function

    Public Sub Unload()
        Shutdown()
    End Sub
End Class

''' <summary>The game's messages, the chat command line, the 3D region and window messages.</summary>
Public Class CoreManager

    Public ReadOnly Property CharacterFilter As New CharacterFilter

    Public Event ServerDispatch As EventHandler(Of NetworkMessageEventArgs)
    Public Event ClientDispatch As EventHandler(Of NetworkMessageEventArgs)
    Public Event CommandLineText As EventHandler(Of ChatParserInterceptEventArgs)
    Public Event RegionChange3D As EventHandler(Of RegionChange3DEventArgs)
    Public Event WindowMessage As EventHandler(Of WindowMessageEventArgs)

    ' The host side raises each event through these.
    Public Sub RaiseServerDispatch(e As NetworkMessageEventArgs)
        RaiseEvent ServerDispatch(Me, e)
    End Sub

    Public Sub RaiseClientDispatch(e As NetworkMessageEventArgs)
        RaiseEvent ClientDispatch(Me, e)
    End Sub

    Public Sub RaiseCommandLineText(e As ChatParserInterceptEventArgs)
        RaiseEvent CommandLineText(Me, e)
    End Sub

    Public Sub RaiseRegionChange3D(e As RegionChange3DEventArgs)
        RaiseEvent RegionChange3D(Me, e)
    End Sub

    Public Sub RaiseWindowMessage(e As WindowMessageEventArgs)
        RaiseEvent WindowMessage(Me, e)
    End Sub
End Class

''' <summary>The fields of a game message or of a struct inside one, by name.</summary>
Public Class MessageStruct
    Private ReadOnly mFields As IDictionary(Of String, Object)

    Public Sub New(fields As IDictionary(Of String, Object))
        mFields = fields
    End Sub

    ''' <summary>A number, or a MessageStruct for a nested struct.</summary>
    Default Public ReadOnly Property Item(name As String) As Object
        Get
            Return mFields(name)
        End Get
    End Property
End Class

Public Class Message
    Inherits MessageStruct

    Public ReadOnly Property Type As Integer

    Public Sub New(type As Integer, fields As IDictionary(Of String, Object))
        MyBase.New(fields)
        Me.Type = type
    End Sub
End Class

Public Class NetworkMessageEventArgs
    Inherits EventArgs

    Public ReadOnly Property Message As Message

    Public Sub New(message As Message)
        Me.Message = message
    End Sub
End Class

Public Class ChatParserInterceptEventArgs
    Inherits EventArgs

    Public ReadOnly Property Text As String

    Public Sub New(text As String)
        Me.Text = text
    End Sub
End Class

Public Class RegionChange3DEventArgs
    Inherits EventArgs

    Public ReadOnly Property Left As Integer
    Public ReadOnly Property Top As Integer
    Public ReadOnly Property Right As Integer
    Public ReadOnly Property Bottom As Integer

    Public Sub New(region As Rectangle)
        Left = region.Left
        Top = region.Top
        Right = region.Right
        Bottom = region.Bottom
    End Sub
End Class

Public Class WindowMessageEventArgs
    Inherits EventArgs

    Public ReadOnly Property Msg As Integer
    ''' <summary>For mouse messages, x in the low 16 bits and y in the high 16.</summary>
    Public ReadOnly Property LParam As Integer
    ''' <summary>Set by a handler to keep the message from the game.</summary>
    Public Property Eat As Boolean

    Public Sub New(msg As Integer, lParam As Integer)
        Me.Msg = msg
        Me.LParam = lParam
    End Sub
End Class

Public Class ControlEventArgs
    Inherits EventArgs
End Class

Public Class IndexChangeEventArgs
    Inherits ControlEventArgs

    Public ReadOnly Property Index As Integer

    Public Sub New(index As Integer)
        Me.Index = index
    End Sub
End Class

Public Class TextBoxChangeEventArgs
    Inherits ControlEventArgs
End Class

Public Class CheckBoxChangeEventArgs
    Inherits ControlEventArgs

    Public ReadOnly Property Checked As Boolean

    Public Sub New(checked As Boolean)
        Me.Checked = checked
    End Sub
End Class
