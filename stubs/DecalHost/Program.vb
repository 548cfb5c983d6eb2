' The start: a short stand-in for the host's part in running the plug-in, since neither Decal nor
' the game runs here. It loads ArcheryMode.Plugin through the Decal stand-in's loading step, reads
' host events from standard input, one a line (README.md lists them), prints each chat line the
' plug-in adds and, on "hud", the HUD, and unloads the plug-in at "quit" or the end of input.
' Run it with mono under xvfb-run -a, with MONO_IOMAP=all.

Module Program
    Sub Main()
        Dim session As New HostSession(Console.Out)
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing OrElse Not session.Execute(line) Then
                Exit Do
            End If
        Loop
        session.Unload()
    End Sub
End Module

''' <summary>One run of the plug-in: the host, the core and the loaded plug-in.</summary>
Public Class HostSession

    ''' <summary>The key under HKCU that the plug-in's installer creates and loadsettings opens.</summary>
    Public Const SettingsKey As String = "software\Decal Plugins\Archery Mode"

    Public ReadOnly Host As New PluginHost
    Public ReadOnly Core As New CoreManager
    Private ReadOnly mPlugin As PluginBase
    Private ReadOnly mOut As IO.TextWriter
    Private mChatShown As Integer

    Public Sub New(output As IO.TextWriter)
        mOut = output
        mPlugin = PluginBase.Load(GetType(ArcheryMode.Plugin), Host, Core)
        Dim name = CType(Attribute.GetCustomAttribute(GetType(ArcheryMode.Plugin), GetType(FriendlyNameAttribute)), FriendlyNameAttribute)
        mOut.WriteLine("loaded " & name.Name)
    End Sub

    ''' <summary>Carries out one line of input; False once it is "quit".</summary>
    Public Function Execute(line As String) As Boolean
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then
            Return True
        End If
        Try
            Select Case words(0)
                Case "quit"
                    Return False
                Case "install"
                    Registry.CurrentUser.CreateSubKey(SettingsKey).Close()
                Case "skill"
                    Core.CharacterFilter.Skills([Enum].Parse(GetType(CharFilterSkillType), words(1), True)).Training =
                        [Enum].Parse(GetType(TrainingType), words(2), True)
                Case "login"
                    Core.RaiseServerDispatch(New NetworkMessageEventArgs(New Message(&HF7B0, Fields("event", &H13, "options", Options(words)))))
                Case "materialize"
                    ClientAction("action", &HA1)
                Case "option"
                    ClientAction("action", &H5, "key", Number(words(1)))
                Case "options"
                    ClientAction("action", &H1A1, "options", Options(words))
                Case "say"
                    Core.RaiseCommandLineText(New ChatParserInterceptEventArgs(RestOf(words, 1)))
                Case "region"
                    Host.Actions.Region3D = Rectangle.FromLTRB(Number(words(1)), Number(words(2)), Number(words(3)), Number(words(4)))
                    Core.RaiseRegionChange3D(New RegionChange3DEventArgs(Host.Actions.Region3D))
                Case "combat"
                    Host.Actions.CombatMode = Number(words(1))
                Case "mouse"
                    Dim message As New WindowMessageEventArgs(Number(words(1)), (Number(words(3)) << 16) Or (Number(words(2)) And &HFFFF))
                    Core.RaiseWindowMessage(message)
                    If message.Eat Then
                        mOut.WriteLine("the plug-in ate the mouse message")
                    End If
                Case "choose"
                    CType(Control(words(1)), ChoiceWrapper).Choose(Number(words(2)))
                Case "type"
                    CType(Control(words(1)), TextBoxWrapper).Enter(RestOf(words, 2))
                Case "check"
                    CType(Control(words(1)), CheckBoxWrapper).Check(Number(words(2)) <> 0)
                Case "click"
                    CType(Control(words(1)), PushButtonWrapper).Press()
                Case "lose"
                    Host.Render.Huds.Last.Lost = True
                Case "wait"
                    Pump(Number(words(1)))
                Case "hud"
                    PrintHud()
                Case Else
                    mOut.WriteLine("unknown line: " & line)
            End Select
        Catch ex As Exception
            mOut.WriteLine("bad line: " & line & " (" & ex.Message & ")")
        End Try
        PrintNewChat()
        Return True
    End Function

    Public Sub Unload()
        mPlugin.Unload()
        PrintNewChat()
    End Sub

    Private Sub ClientAction(ParamArray namesAndValues As Object())
        Core.RaiseClientDispatch(New NetworkMessageEventArgs(New Message(&HF7B1, Fields(namesAndValues))))
    End Sub

    Private Shared Function Options(words As String()) As MessageStruct
        Return New MessageStruct(Fields("flags", Number(words(1)), "optionFlags", Number(words(2))))
    End Function

    Private Shared Function Fields(ParamArray namesAndValues As Object()) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        For i = 0 To namesAndValues.Length - 1 Step 2
            result(CStr(namesAndValues(i))) = namesAndValues(i + 1)
        Next
        Return result
    End Function

    ''' <summary>A decimal number, or a hex one after 0x.</summary>
    Private Shared Function Number(word As String) As Integer
        If word.StartsWith("0x") Then
            Return Convert.ToInt32(word.Substring(2), 16)
        End If
        Return Integer.Parse(word)
    End Function

    Private Shared Function RestOf(words As String(), first As Integer) As String
        Return String.Join(" ", words.Skip(first))
    End Function

    ''' <summary>The named control of a view the host holds.</summary>
    Public Function Control(name As String) As Object
        For Each view In Host.Views.Values
            Dim found = view.Controls(name)
            If found IsNot Nothing Then
                Return found
            End If
        Next
        Throw New ArgumentException("no loaded view has a control " & name)
    End Function

    ''' <summary>Runs the Windows Forms message loop for a while, so that timers tick.</summary>
    Private Shared Sub Pump(milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        Do
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < until
    End Sub

    Private Sub PrintNewChat()
        Dim lines = Host.Actions.ChatLines
        While mChatShown < lines.Count
            mOut.WriteLine("chat (colour " & lines(mChatShown).Color & "): " & lines(mChatShown).Text)
            mChatShown += 1
        End While
    End Sub

    Private Sub PrintHud()
        If Host.Render.Huds.Count = 0 Then
            mOut.WriteLine("hud: none yet")
            Return
        End If
        Dim hud = Host.Render.Huds.Last
        mOut.WriteLine("hud: region " & hud.Region.ToString & ", enabled " & hud.Enabled & ", lost " & hud.Lost &
                       ", font " & hud.Font.Name & " " & hud.Font.Size & " weight " & hud.Font.Weight.ToString)
        For Each written In hud.Texts
            mOut.WriteLine("  """ & written.Text & """ colour " & written.Color.Name & " at " & written.Rectangle.ToString)
        Next
    End Sub
End Class
