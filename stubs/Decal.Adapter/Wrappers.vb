' A plain stand-in for Decal's wrappers (namespace Decal.Adapter.Wrappers): the host's actions,
' its render service and HUDs, the views it loads and their controls, and the character filter,
' written from what src/Plugin.vb calls. What the plug-in asks the host to show is kept here for
' the start to print and the tests to read: the chat lines, and each HUD's state, font and texts.
' Nothing is drawn.
Namespace Wrappers

    Public Class PluginHost

        Public ReadOnly Property Actions As New HooksWrapper
        Public ReadOnly Property Render As New RenderServiceWrapper
        ''' <summary>The views the host holds, under the resource name each was loaded from.</summary>
        Public ReadOnly Property Views As New Dictionary(Of String, ViewWrapper)

        ''' <summary>Loads a view in Decal's view XML from an embedded resource of the assembly.</summary>
        Public Function LoadViewResource(resourceName As String, resourceAssembly As Reflection.Assembly) As ViewWrapper
            Using stream = resourceAssembly.GetManifestResourceStream(resourceName)
                Dim view As New ViewWrapper(XDocument.Load(stream))
                Views(resourceName) = view
                Return view
            End Using
        End Function
    End Class

    Public Class HooksWrapper

        ''' <summary>Set by the host side; 4 is missile combat.</summary>
        Public Property CombatMode As Integer
        Public Property Region3D As Rectangle
        ''' <summary>Each line the plug-in added to the chat, with its colour, oldest first.</summary>
        Public ReadOnly Property ChatLines As New List(Of (Text As String, Color As Integer))

        ''' <summary>The target names a chat window; this host keeps one list for all.</summary>
        Public Sub AddChatText(text As String, color As Integer, target As Integer)
            ChatLines.Add((text, color))
        End Sub
    End Class

    Public Class RenderServiceWrapper

        ''' <summary>Every HUD created, the newest last.</summary>
        Public ReadOnly Property Huds As New List(Of Hud)

        Public Function CreateHud(region As Rectangle) As Hud
            Dim hud As New Hud With {.Region = region}
            Huds.Add(hud)
            Return hud
        End Function
    End Class

    Public Class Hud

        Public Property Region As Rectangle
        Public Property Enabled As Boolean
        Public Property Alpha As Integer
        ''' <summary>Set by the host side when the render device resets.</summary>
        Public Property Lost As Boolean
        ''' <summary>The font of the last BeginText.</summary>
        Public Property Font As (Name As String, Size As Integer, Weight As FontWeight, Italic As Boolean)
        ''' <summary>Each text written since the last Clear.</summary>
        Public ReadOnly Property Texts As New List(Of (Text As String, Color As Color, Rectangle As Rectangle))

        Public Sub Clear()
            Texts.Clear()
        End Sub

        ' Nothing is drawn, so the render and text passes need no work of their own.
        Public Sub BeginRender()
        End Sub

        Public Sub EndRender()
        End Sub

        Public Sub BeginText(fontName As String, size As Integer, weight As FontWeight, italic As Boolean)
            Font = (fontName, size, weight, italic)
        End Sub

        Public Sub EndText()
        End Sub

        Public Sub WriteText(text As String, color As Color, format As WriteTextFormats, rectangle As Rectangle)
            Texts.Add((text, color, rectangle))
        End Sub
    End Class

    Public Class ViewWrapper
        Private ReadOnly mControls As New Dictionary(Of String, Object)

        ''' <summary>Makes one wrapper for each named control that the view XML holds.</summary>
        Public Sub New(xml As XDocument)
            For Each element In xml.Descendants("control")
                Dim name = CStr(element.Attribute("name"))
                Select Case CStr(element.Attribute("progid"))
                    Case "DecalControls.Choice"
                        Dim choice As New ChoiceWrapper
                        For Each entry In element.Elements("option")
                            choice.Add(CStr(entry.Attribute("text")), CStr(entry.Attribute("data")))
                        Next
                        mControls(name) = choice
                    Case "DecalControls.Edit"
                        mControls(name) = New TextBoxWrapper
                    Case "DecalControls.Checkbox"
                        mControls(name) = New CheckBoxWrapper
                    Case "DecalControls.PushButton"
                        mControls(name) = New PushButtonWrapper
                End Select
            Next
        End Sub

        ''' <summary>The wrapper of the named control, or Nothing.</summary>
        Public ReadOnly Property Controls(name As String) As Object
            Get
                Dim control As Object = Nothing
                mControls.TryGetValue(name, control)
                Return control
            End Get
        End Property

        ''' <summary>A closed view has no controls left.</summary>
        Public Sub Dispose()
            mControls.Clear()
        End Sub
    End Class

    ' Setting a control's state in code raises no event; the player's use of it (Choose, Enter,
    ' Check, Press) takes the new state and raises the event, as the real control does.
    Public Class ChoiceWrapper
        Private ReadOnly mTexts As New List(Of String)

        ''' <summary>Each entry's data, as the view gives it.</summary>
        Public ReadOnly Property Data As New List(Of Object)
        Public Property Selected As Integer = -1
        Public Event Change As EventHandler(Of IndexChangeEventArgs)

        Public ReadOnly Property Count As Integer
            Get
                Return mTexts.Count
            End Get
        End Property

        Public ReadOnly Property Text(index As Integer) As String
            Get
                Return mTexts(index)
            End Get
        End Property

        Public Sub Add(text As String, entryData As Object)
            mTexts.Add(text)
            Data.Add(entryData)
        End Sub

        Public Sub Choose(index As Integer)
            If index < 0 OrElse index >= Count Then
                Throw New ArgumentException("the choice has " & Count & " entries")
            End If
            Selected = index
            RaiseEvent Change(Me, New IndexChangeEventArgs(index))
        End Sub
    End Class

    Public Class TextBoxWrapper
        Public Property Text As String = ""
        Public Event Change As EventHandler(Of TextBoxChangeEventArgs)

        Public Sub Enter(newText As String)
            Text = newText
            RaiseEvent Change(Me, New TextBoxChangeEventArgs)
        End Sub
    End Class

    Public Class CheckBoxWrapper
        Public Property Checked As Boolean
        Public Event Change As EventHandler(Of CheckBoxChangeEventArgs)

        Public Sub Check(newChecked As Boolean)
            Checked = newChecked
            RaiseEvent Change(Me, New CheckBoxChangeEventArgs(newChecked))
        End Sub
    End Class

    Public Class PushButtonWrapper
        Public Event Click As EventHandler(Of ControlEventArgs)

        Public Sub Press()
            RaiseEvent Click(Me, New ControlEventArgs)
        End Sub
    End Class

    Public Class CharacterFilter
        Private ReadOnly mSkills As New Dictionary(Of CharFilterSkillType, SkillInfoWrapper)

        ''' <summary>What the filter reports for a skill; the host side sets its Training.</summary>
        Public ReadOnly Property Skills(skill As CharFilterSkillType) As SkillInfoWrapper
            Get
                If Not mSkills.ContainsKey(skill) Then
                    mSkills(skill) = New SkillInfoWrapper
                End If
                Return mSkills(skill)
            End Get
        End Property
    End Class

    Public Class SkillInfoWrapper
        Public Property Training As TrainingType
    End Class

    Public Enum CharFilterSkillType
        Bow
        Crossbow
    End Enum

    Public Enum TrainingType
        Unusable
        Untrained
        Trained
        Specialized
    End Enum

    ''' <summary>Font weights; the view's weight choice holds them as hex, e.g. 190 for Normal.</summary>
    Public Enum FontWeight
        DoNotCare = 0
        Light = 300
        Normal = 400
        Bold = 700
    End Enum

    Public Enum WriteTextFormats
        None = 0
    End Enum
End Namespace
