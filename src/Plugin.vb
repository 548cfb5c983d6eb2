' Draws a small on-screen HUD for a Decal game-client plugin that shows whether missile attacks
' are set to fast or arcing and leading or non-leading. The network handlers keep two flags in
' step with the character options: the server login message sets them, and the client's option
' changes flip them. The first materialize action after login runs a one-time setup. It checks for
' a trained bow or crossbow skill, then loads the settings view, binds its controls and starts a
' one-second timer. Without either skill the plugin marks itself deactivated and every handler
' returns early. Font, colour, spacing and HUD position come from the registry at construction and
' are written back at shutdown.
Imports System.Drawing
Imports Microsoft.Win32
Imports Decal.Adapter
Imports Decal.Adapter.Wrappers

<FriendlyName("Archery Mode")> _
<WireUpBaseEvents()> _
Public Class Plugin
    Inherits Decal.Adapter.PluginBase

    ''' <summary>
    ''' Assembly version as "Major.Minor.Build.Revision", printed by the chat command and the
    ''' first-run message.
    ''' </summary>
    Private mdllversion As String
    ''' <summary>
    ''' Folder holding the plugin assembly; Errors.txt is written here.
    ''' </summary>
    Private mAppPath As String

    ''' <summary>
    ''' Control fields are filled by reflection in loadviewManual, so they are Nothing until login
    ''' setup has run.
    ''' </summary>
    <ControlReference("cboFontColor")> Private cboFontColor As ChoiceWrapper

    <ControlReference("txtFontSize")> Private txtFontSize As TextBoxWrapper

    <ControlReference("cboFontWeight")> Private cboFontWeight As ChoiceWrapper

    <ControlReference("chkDoubleOutline")> Private chkDoubleOutline As CheckBoxWrapper

    <ControlReference("chkAlwaysVisible")> Private chkAlwaysVisible As CheckBoxWrapper

    <ControlReference("cboFontName")> Private cboFontName As ChoiceWrapper

    <ControlReference("txtSpacing")> Private txtSpacing As TextBoxWrapper

    ''' <summary>
    ''' Compared with Host.Actions.CombatMode to decide whether the HUD should show.
    ''' </summary>
    Const COMBAT_STATE_MISSLE As Integer = 4

    Const AC_GAME_EVENT As Integer = &HF7B0
    Const GE_LOGIN_CHARACTER As Integer = &H13
    Const AC_GAME_ACTION As Integer = &HF7B1
    Const GA_MATERIALIZE As Integer = &HA1
    Const GA_SET_SINGLE_CHARACTEROPTION As Integer = &H5
    Const GA_SET_MULTIPLE_CHARACTEROPTIONS As Integer = &H1A1

    Private mMainTimer As System.Windows.Forms.Timer
    Private mRenderService As RenderServiceWrapper
    Private mDefaultView As ViewWrapper
    Private mHud As Hud

    ''' <summary>
    ''' True only on the first load after the registry value RunOnce was 1; it triggers the install
    ''' messages in OnLoginCompleted.
    ''' </summary>
    Private mRunOnce As Boolean

    ''' <summary>
    ''' Saved HUD position. Y is stored relative to the sum of the 3D region's Top and Bottom, so
    ''' the HUD follows the region when it changes.
    ''' </summary>
    Private mOffsetY As Integer
    Private mOffsetX As Integer

    ''' <summary>
    ''' Current top-left corner of the HUD on screen, used by Region and by dragging.
    ''' </summary>
    Private mHudPos As System.Drawing.Point
    ''' <summary>
    ''' True while a right-button drag of the HUD is in progress.
    ''' </summary>
    Private mMouseOnHud As Boolean
    ''' <summary>
    ''' Where the mouse grabbed the HUD, measured from its top-left corner, so the HUD does not jump
    ''' to the cursor while dragged.
    ''' </summary>
    Private mMouseHudOffset As System.Drawing.Point
    Private mMousePos As System.Drawing.Point
    ''' <summary>
    ''' Whether the cursor was last over the HUD; it is updated only on mouse moves that are not
    ''' part of a drag.
    ''' </summary>
    Private mMouseHovering As Boolean

    ''' <summary>
    ''' HUD width in pixels; it includes the column spacing mNextColumnX, so changing the spacing
    ''' also changes this.
    ''' </summary>
    Private mWidth As Integer
    Private mHeight As Integer

    ''' <summary>
    ''' Local copies of the two missile options, flipped by client option messages and set outright
    ''' from the server's option block.
    ''' </summary>
    Private mLeadMissles As Boolean
    Private mFastMissles As Boolean
    ''' <summary>
    ''' Colour as a 24-bit RGB integer as stored in the registry and in the colour combo data;
    ''' setFontColor adds the alpha byte.
    ''' </summary>
    Private mArgbFontColor As Integer
    Private mBaseFontColor As Color
    Private mBaseFontName As String
    Private mBaseFontSize As Integer
    Private mBaseFontweight As FontWeight

    ''' <summary>
    ''' Horizontal offset of the second text column from the first.
    ''' </summary>
    Private mNextColumnX As Integer

    ''' <summary>
    ''' When True, WriteText draws an eight-pass black outline behind each string.
    ''' </summary>
    Private mDoubleFont As Boolean
    Private mAlwaysVisible As Boolean
    Private mTextOutlineSolid As Color = Color.Black
    Private mTextOutlineLight As Color = Color.FromArgb(128, Color.Black)
    ''' <summary>
    ''' Set by the first materialize action after login and cleared by the server's login-character
    ''' event; RenderHud does nothing while it is False.
    ''' </summary>
    Private mLoginCompleted As Boolean
    ''' <summary>
    ''' When True, each missile option toggle is also echoed to chat.
    ''' </summary>
    Private mtextout As Boolean
    ''' <summary>
    ''' Set when the character has neither skill; every event handler and Shutdown then return at
    ''' once.
    ''' </summary>
    Private mDeactivated As Boolean

    <ControlEvent("cboFontColor", "Change")> _
  Private Sub cboFontColor_Change(ByVal sender As System.Object, ByVal e As Decal.Adapter.IndexChangeEventArgs)
        Try
            If e.Index >= 0 Then
                ' Each combo entry's data holds a hexadecimal string, parsed base 16 into the
                ' colour integer.
                mArgbFontColor = Convert.ToInt32(cboFontColor.Data.Item(e.Index).ToString, 16)
                setFontColor(mArgbFontColor)
            End If
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <ControlEvent("txtFontSize", "Change")> _
      Private Sub txtFontSizeChange(ByVal sender As Object, ByVal e As Decal.Adapter.TextBoxChangeEventArgs)
        ' IsNumeric guards CInt, so partial or non-numeric input while typing is ignored rather
        ' than raising.
        If IsNumeric(txtFontSize.Text) Then
            setFontsize(CInt(txtFontSize.Text))
        End If
    End Sub


    <ControlEvent("btnFontSizeUp", "Click")> _
      Private Sub btnFontSizeUp_Click(ByVal sender As Object, ByVal e As Decal.Adapter.ControlEventArgs)
        ' The buttons work only after login setup, because setFontsize writes to txtFontSize,
        ' which is bound during that setup.
        If mLoginCompleted Then
            setFontsize(mBaseFontSize + 1)
        End If
    End Sub

    <ControlEvent("btnFontSizeDown", "Click")> _
      Private Sub btnFontSizeDown_Click(ByVal sender As Object, ByVal e As Decal.Adapter.ControlEventArgs)
        If mLoginCompleted Then
            setFontsize(mBaseFontSize - 1)
        End If
    End Sub

    <ControlEvent("cboFontWeight", "Change")> _
 Private Sub cboFontWeight_Change(ByVal sender As System.Object, ByVal e As Decal.Adapter.IndexChangeEventArgs)
        Try
            If e.Index >= 0 Then
                ' The weight combo data is also hexadecimal text, cast to the FontWeight enum in
                ' SetFontWeight.
                Dim fw As Integer = Convert.ToInt32(cboFontWeight.Data.Item(e.Index).ToString, 16)
                SetFontWeight(fw)
            End If
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <ControlEvent("chkDoubleOutline", "Change")> _
    Private Sub chkDoubleOutline_Changed(ByVal sender As System.Object, ByVal e As Decal.Adapter.CheckBoxChangeEventArgs)
        mDoubleFont = e.Checked
        RenderHud()
    End Sub

    <ControlEvent("chkAlwaysVisible", "Change")> _
    Private Sub chkAlwaysVisible_Changed(ByVal sender As System.Object, ByVal e As Decal.Adapter.CheckBoxChangeEventArgs)
        ' No redraw here; the next timer tick or RenderHud call picks up the new value.
        mAlwaysVisible = e.Checked
    End Sub

    <ControlEvent("cboFontName", "Change")> _
Private Sub cboFontName_Change(ByVal sender As System.Object, ByVal e As Decal.Adapter.IndexChangeEventArgs)
        Try
            If e.Index >= 0 Then
                ' The entry's display text is used directly as the font name.
                SetFontName(cboFontName.Text(e.Index))
            End If
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <ControlEvent("txtSpacing", "Change")> _
      Private Sub txtSpacingChange(ByVal sender As Object, ByVal e As Decal.Adapter.TextBoxChangeEventArgs)
        If IsNumeric(txtSpacing.Text) Then
            setColumnSpacing(CInt(txtSpacing.Text))
        End If
    End Sub

    <ControlEvent("btnSpacingUp", "Click")> _
      Private Sub btnSpacingUp_Click(ByVal sender As Object, ByVal e As Decal.Adapter.ControlEventArgs)
        If mLoginCompleted Then
            setColumnSpacing(mNextColumnX + 1)
        End If
    End Sub

    <ControlEvent("btnSpacingDown", "Click")> _
      Private Sub btnSpacingDown_Click(ByVal sender As Object, ByVal e As Decal.Adapter.ControlEventArgs)
        If mLoginCompleted Then
            setColumnSpacing(mNextColumnX - 1)
        End If
    End Sub


    Public Sub New()
        ' Path of the loaded plugin assembly, so the error log sits beside the DLL.
        mAppPath = System.IO.Path.GetDirectoryName(Me.GetType.Module.Assembly.Location)
        Dim version As System.Version
        Dim objAsm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        version = objAsm.GetName.Version()
        mdllversion = version.Major.ToString & "." & version.Minor.ToString & "." & version.Build.ToString & "." & version.Revision.ToString

        ' The log is removed at each load, so Errors.txt holds only the current session; a failure
        ' to delete is ignored.
        If System.IO.File.Exists(mAppPath & "\Errors.txt") Then
            Try
                System.IO.File.Delete(mAppPath & "\Errors.txt")
            Catch ex As Exception
            End Try
        End If

        ' Settings are read at construction; the RenderHud call reached through setFontColor
        ' returns at once because no render service exists yet.
        loadsettings()
    End Sub
    Protected Overrides Sub Shutdown()

        Try
            ' A deactivated plugin never created the view or timer, so it has nothing to tear
            ' down.
            If mDeactivated Then
                Exit Sub
            End If

            If mDefaultView IsNot Nothing Then
                mDefaultView.Dispose()
                mDefaultView = Nothing
            End If

            ' The handler is removed and the timer stopped before settings are saved, so no tick
            ' runs against a half-disposed plugin.
            RemoveHandler mMainTimer.Tick, AddressOf MainTimer_Tick
            mMainTimer.Enabled = False
            mMainTimer = Nothing
            mRenderService = Nothing
            ' Settings are saved only on this path, so they persist only when the plugin was
            ' active this session.
            savesettings()
        Catch ex As Exception
            ErrorLogger(ex)
        End Try

    End Sub

    Protected Overrides Sub Startup()
        Try

        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <BaseEvent("ClientDispatch")> Private Sub Plugin_ClientDispatch(ByVal sender As Object, ByVal e As Decal.Adapter.NetworkMessageEventArgs)
        If mDeactivated Then
            Exit Sub
        End If

        Try
            Select Case e.Message.Type
                Case AC_GAME_ACTION
                    ' The client's outgoing actions are watched, so the plugin sees option changes
                    ' the player makes without asking the server.
                    Dim gameAction As Integer = CInt(e.Message("action"))
                    Select Case gameAction
                        Case GA_MATERIALIZE
                            ' The first materialize action after a login runs the setup once;
                            ' later ones pass through until the server's login event clears the
                            ' flag again.
                            If Not mLoginCompleted Then
                                mLoginCompleted = True
                                OnLoginCompleted()
                            End If
                        Case GA_SET_SINGLE_CHARACTEROPTION
                            Dim optionKey As Integer = CInt(e.Message("key"))
                            If optionKey = 42 Then
                                ' The option is flipped rather than read from the message, so the
                                ' local flags stay correct only if they started in step, which the
                                ' server option block at login provides.
                                mLeadMissles = Not mLeadMissles
                                If mtextout = True Then
                                    If mLeadMissles = True Then
                                        wtcw("Leading Missiles")
                                    Else
                                        wtcw("Non Leading Missiles")
                                    End If
                                End If
                                RenderHud()
                            ElseIf optionKey = 43 Then
                                mFastMissles = Not mFastMissles
                                If mtextout = True Then
                                    If mFastMissles = True Then
                                        wtcw("Fast Missiles")
                                    Else
                                        wtcw("Arcing Missiles")
                                    End If

                                End If
                                RenderHud()
                            End If
                        Case GA_SET_MULTIPLE_CHARACTEROPTIONS
                            ' A bulk options update carries the same options block the server
                            ' sends at login, so the same parser handles both.
                            OnSetCharacterOptions(e.Message)
                    End Select
            End Select
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <BaseEvent("ServerDispatch")> Private Sub Plugin_ServerDispatch(ByVal sender As Object, ByVal e As Decal.Adapter.NetworkMessageEventArgs)

        Try

            If mDeactivated Then
                Exit Sub
            End If

            Select Case (e.Message.Type)
                Case AC_GAME_EVENT
                    Try
                        Select Case (CInt(e.Message("event")))
                            Case GE_LOGIN_CHARACTER
                                ' Clearing the flag makes the next materialize action run
                                ' OnLoginCompleted again for the newly logged-in character.
                                mLoginCompleted = False

                                OnSetCharacterOptions(e.Message)
                        End Select
                    Catch ex As Exception
                    End Try
            End Select
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub
    <BaseEvent("CommandLineText")> Private Sub Plugin_CommandLineText(ByVal sender As Object, ByVal e As Decal.Adapter.ChatParserInterceptEventArgs)
        Try
            Dim text As String
            If mDeactivated Then
                Exit Sub
            End If

            text = e.Text

            ' Accepts "/archery" or "@archery" in any letter case and prints the version; e.Eat is
            ' not set, so the text still reaches the game.
            If text.StartsWith("/") Or text.StartsWith("@") Then
                text = text.Substring(1)
                If text.ToLower.StartsWith("archery") Then
                    wtcw("Archery Mode version " & mdllversion, 12)
                End If
            End If

        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    <BaseEvent("RegionChange3D")> Private Sub Plugin_RegionChange3D(ByVal sender As Object, ByVal e As Decal.Adapter.RegionChange3DEventArgs)
        If mDeactivated Then
            Exit Sub
        End If

        If Not mRenderService Is Nothing Then
            'calculate new topleft corner pos
            mHudPos.Y = e.Bottom + e.Top + mOffsetY
            mHudPos.X = mOffsetX
            If Not mHud Is Nothing Then
                mHud.Region = New Rectangle(mHudPos.X, mHudPos.Y, mWidth, mHeight)
            End If

            RenderHud()

        End If
    End Sub

    <BaseEvent("WindowMessage")> Private Sub Plugin_WindowMessage(ByVal sender As Object, ByVal e As Decal.Adapter.WindowMessageEventArgs)
        If mDeactivated Then
            Exit Sub
        End If

        Try
            ' Mouse messages are looked at only while the HUD is shown, so clicks pass untouched
            ' when it is hidden.
            If Not mHud Is Nothing Then
                If mHud.Enabled Then
                    ' LParam packs the cursor as two signed 16-bit values, X in the low word and Y
                    ' in the high word.
                    Dim bytes() As Byte = BitConverter.GetBytes(e.LParam)
                    mMousePos.X = BitConverter.ToInt16(bytes, 0)
                    mMousePos.Y = BitConverter.ToInt16(bytes, 2)
                    Select Case e.Msg
                        Case &H200 'WM_MOUSEMOVE
                            If mMouseOnHud Then
                                ' While dragging, the HUD corner follows the cursor minus the grab
                                ' offset; with the corner at (100,650) grabbed at (130,660),
                                ' moving the mouse to (200,700) puts the corner at (170,690).
                                mHudPos.X = mMousePos.X - mMouseHudOffset.X
                                mHudPos.Y = mMousePos.Y - mMouseHudOffset.Y
                                mHud.Region = New Rectangle(mHudPos.X, mHudPos.Y, mWidth, mHeight)
                            Else
                                mMouseHovering = Me.Region.Contains(mMousePos.X, mMousePos.Y)
                            End If
                        Case &H204 'WM_RBUTTONDOWN        
                            If mMouseHovering Then
                                mMouseOnHud = True
                                mMouseHudOffset.X = mMousePos.X - mHudPos.X
                                mMouseHudOffset.Y = mMousePos.Y - mHudPos.Y
                                ' Eating the click keeps the right-button press from reaching the
                                ' game while it starts a drag.
                                e.Eat = True
                            End If
                        Case &H202, &H205 'WM_LBUTTONUP, WM_RBUTTONUP
                            If mMouseOnHud Then
                                ' On release, the new position is turned back into offsets
                                ' relative to the 3D region so RegionChange3D and savesettings use
                                ' it.
                                mOffsetX = mHudPos.X
                                mOffsetY = mHudPos.Y - (Host.Actions.Region3D.Bottom + Host.Actions.Region3D.Top)
                            End If
                            mMouseOnHud = False
                    End Select
                End If
            End If
        Catch ex As Exception
            ErrorLogger(ex)
        End Try

    End Sub


    ''' <summary>
    ''' The HUD's screen rectangle from its current corner and size, used for hit-testing the mouse.
    ''' </summary>
    Private ReadOnly Property Region() As Rectangle
        Get
            Return New Rectangle(mHudPos.X, mHudPos.Y, mWidth, mHeight)
        End Get
    End Property


    Private Sub AddText(ByVal fs As System.IO.FileStream, ByVal value As String)
        ' Writes the string as UTF-8 bytes to the given stream.
        Dim info As Byte() = New System.Text.UTF8Encoding(True).GetBytes(value)
        fs.Write(info, 0, info.Length)
    End Sub
    Private Sub ErrorLogger(ByVal ex As Exception)
        Try
            Dim fs As New System.IO.FileStream(mAppPath & "\Errors.txt", IO.FileMode.Append, IO.FileAccess.Write)
            ' Each entry is a timestamp, the message and the stack trace; one level of inner
            ' exception is logged the same way.
            Dim Errortxt As Byte() = New System.Text.UTF8Encoding(True).GetBytes(Format(Now, "MM-dd-yy HH:mm:ss ") & ex.Message & Environment.NewLine & ex.StackTrace & Environment.NewLine)
            fs.Write(Errortxt, 0, Errortxt.Length)
            If ex.InnerException IsNot Nothing Then
                Errortxt = New System.Text.UTF8Encoding(True).GetBytes(Format(Now, "MM-dd-yy HH:mm:ss ") & ex.InnerException.Message & Environment.NewLine & ex.InnerException.StackTrace & Environment.NewLine)
                fs.Write(Errortxt, 0, Errortxt.Length)
            End If
            fs.Close()
        Catch exx As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Adds text to the game chat; the colour number is passed to AddChatText unchanged.
    ''' </summary>
    Private Sub wtcw(ByVal s As String, Optional ByVal color As Integer = 12)
        Host.Actions.AddChatText(s, color, 1)
    End Sub


    Private Sub OnSetCharacterOptions(ByVal pMsg As Decal.Adapter.Message)
        ' The options block may be absent, in which case the flags keep their current values.
        Dim opts As MessageStruct = CType(pMsg("options"), MessageStruct)
        If opts IsNot Nothing Then
            Dim flags As Integer = CInt(opts("flags"))
            ' optionFlags is read only when bit 64 of flags is set. Bit 32768 sets leading and bit
            ' 65536 sets fast; for example, optionFlags 98304 sets both to True.
            If (flags And 64) = 64 Then
                Dim optionFlags As Integer = CInt(opts("optionFlags"))
                mLeadMissles = (optionFlags And 32768) = 32768
                mFastMissles = (optionFlags And 65536) = 65536

            End If
        End If
    End Sub

    Private Sub RenderHud()

        ' Without a render service or before login setup there is nothing to draw on, so any
        ' settings change before then only updates fields.
        If mRenderService Is Nothing Then
            Exit Sub
        End If
        If Not mLoginCompleted Then
            Exit Sub
        End If

        ' A HUD is created on first use and recreated when its surface reports Lost, for example
        ' after the display is reset.
        If (mHud Is Nothing) Or ((Not mHud Is Nothing) AndAlso mHud.Lost) Then
            mHud = mRenderService.CreateHud(New Rectangle(mHudPos.X, mHudPos.Y, mWidth, mHeight))
            mHud.Alpha = 255
        End If
        If Not mHud Is Nothing Then
            Dim r As Rectangle
            mHud.Clear()
            ' Outside missile combat mode, unless always-visible is on, the HUD is hidden and
            ' nothing is drawn; the timer brings it back when the mode returns.
            If Host.Actions.CombatMode = COMBAT_STATE_MISSLE Or mAlwaysVisible Then
                mHud.Enabled = True

            Else
                If mHud.Enabled Then
                    mHud.Enabled = False
                    Exit Sub
                Else
                    Exit Sub
                End If

            End If
            ' A 2-pixel margin on all sides; with width 340 and height 40 the first column is
            ' (2,2,336,36).
            r = New Rectangle(2, 2, mWidth - 4, mHeight - 4)
            Dim missles As String
            Try
                mHud.BeginRender()
                mHud.BeginText(mBaseFontName, mBaseFontSize, mBaseFontweight, False)
                If mFastMissles Then
                    missles = "Fast Missiles"
                Else
                    missles = "Arcing Missiles"
                End If
                WriteText(missles, mBaseFontColor, WriteTextFormats.None, r)

                If mLeadMissles Then
                    missles = "Leading Missiles"
                Else
                    missles = "Non Leading Missiles"
                End If
                ' The second column starts mNextColumnX to the right of the first; with spacing 80
                ' it becomes X 82, width 256.
                r.X = r.X + mNextColumnX
                r.Width = r.Width - mNextColumnX
                WriteText(missles, mBaseFontColor, WriteTextFormats.None, r)

            Catch ex As Exception

                ErrorLogger(ex)

            Finally
                ' EndText and EndRender run even when drawing fails, so the HUD is never left
                ' mid-render.
                mHud.EndText()
                mHud.EndRender()
            End Try

            mHud.Enabled = True

        End If
    End Sub

    ''' <summary>
    ''' Draws the text eight times, shifted one pixel around the target, before the main colour, so
    ''' the final pass sits on top of the outline. Diagonal shifts use the half-transparent black
    ''' and straight shifts the solid black, which gives a softer outer edge.
    ''' </summary>
    Public Sub WriteText(ByVal text As String, ByVal color As System.Drawing.Color, ByVal format As Decal.Adapter.Wrappers.WriteTextFormats, ByVal r As System.Drawing.Rectangle)
        If mDoubleFont Then
            mHud.WriteText(text, mTextOutlineLight, format, New Rectangle(r.X + 1, r.Y + 1, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineLight, format, New Rectangle(r.X - 1, r.Y + 1, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineLight, format, New Rectangle(r.X + 1, r.Y - 1, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineLight, format, New Rectangle(r.X - 1, r.Y - 1, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineSolid, format, New Rectangle(r.X + 1, r.Y, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineSolid, format, New Rectangle(r.X - 1, r.Y, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineSolid, format, New Rectangle(r.X, r.Y + 1, r.Width, r.Height))
            mHud.WriteText(text, mTextOutlineSolid, format, New Rectangle(r.X, r.Y - 1, r.Width, r.Height))
        End If
        mHud.WriteText(text, color, format, r)
    End Sub

    Private Sub loadsettings()
        Try
            ' Defaults apply first, so a missing registry key or value still gives usable
            ' settings.
            mBaseFontName = "Times New Roman"
            mBaseFontSize = 14
            mOffsetY = 0
            mOffsetX = 100
            mWidth = 260
            mHeight = 40
            mNextColumnX = 80
            mDoubleFont = True
            mArgbFontColor = &HFFFFFF
            mRunOnce = False
            mBaseFontweight = FontWeight.DoNotCare
            mtextout = False
            ' The key is opened for writing because RunOnce is cleared here; it is not created, so
            ' without it RunOnce, TextOut and AlwaysVisible stay False.
            Dim soft As RegistryKey = Registry.CurrentUser.OpenSubKey("software\Decal Plugins\Archery Mode", True)
            If soft IsNot Nothing Then
                mArgbFontColor = CInt(soft.GetValue("Fontcolor", mArgbFontColor))
                mBaseFontName = CStr(soft.GetValue("Fontname", mBaseFontName))
                mBaseFontSize = CInt(soft.GetValue("Fontsize", mBaseFontSize))
                mOffsetY = CInt(soft.GetValue("OffsetY", mOffsetY))
                mOffsetX = CInt(soft.GetValue("OffsetX", mOffsetX))
                mNextColumnX = CInt(soft.GetValue("NextColumnX", mNextColumnX))
                mWidth = CInt(soft.GetValue("Width", mWidth))
                ' The saved Width excludes the column spacing, so it is added here, and only when
                ' the key exists. With defaults, 260 + 80 gives 340. Width is never saved, and
                ' later spacing changes move mWidth with them.
                mWidth = mWidth + mNextColumnX
                mHeight = CInt(soft.GetValue("Height", mHeight))
                mDoubleFont = (1 = CInt(soft.GetValue("DoubleFont", 1)))

                ' The flag is read as 1 when absent and is then set to 0, so the install messages
                ' show on one load only.
                mRunOnce = (1 = CInt(soft.GetValue("RunOnce", 1)))
                If mRunOnce Then
                    soft.SetValue("RunOnce", 0)
                End If
                mtextout = (1 = CInt(soft.GetValue("TextOut", 1)))
                mBaseFontweight = CType(CInt(soft.GetValue("Fontweight", 0)), FontWeight)
                mAlwaysVisible = (1 = CInt(soft.GetValue("AlwaysVisible", 1)))

                soft.Close()
            End If
            ' Turns the loaded RGB value into the opaque colour used for drawing.
            setFontColor(mArgbFontColor)
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    Private Sub savesettings()
        Try
            ' Only an existing key is written. Width, Height, RunOnce and TextOut are not saved
            ' here, so they keep their registry values.
            Dim soft As RegistryKey = Registry.CurrentUser.OpenSubKey("software\Decal Plugins\Archery Mode", True)
            If soft IsNot Nothing Then
                soft.SetValue("OffsetY", mOffsetY)
                soft.SetValue("OffsetX", mOffsetX)
                soft.SetValue("Fontweight", CInt(mBaseFontweight))
                soft.SetValue("Fontcolor", mArgbFontColor)
                soft.SetValue("Fontname", mBaseFontName)
                soft.SetValue("Fontsize", mBaseFontSize)
                ' Booleans are stored as 1 or 0 to match the 1 = value checks in loadsettings.
                soft.SetValue("DoubleFont", IIf(mDoubleFont, 1, 0))
                soft.SetValue("AlwaysVisible", IIf(mAlwaysVisible, 1, 0))
                soft.SetValue("NextColumnX", mNextColumnX)
                soft.Close()
            End If

        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub


    Private Sub MainTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            ' Ticks do nothing until RenderHud has created a HUD, which first happens on a
            ' settings change or region change after login.
            If Not mHud Is Nothing Then
                If Host.Actions.CombatMode = COMBAT_STATE_MISSLE Or mAlwaysVisible Then
                    ' Redraws only when the HUD should be visible but is hidden or has lost its
                    ' surface, so a steady display costs nothing per tick.
                    If Not mHud.Enabled Or mHud.Lost Then
                        RenderHud()
                    End If
                End If
            End If


        Catch ex As Exception
            ErrorLogger(ex)
        End Try
    End Sub

    Private Sub setcontrols()

        txtFontSize.Text = CStr(mBaseFontSize)
        ' Each combo selects the first entry matching the loaded setting; when none matches the
        ' selection is left as it was.
        For i As Integer = 0 To cboFontName.Count - 1
            If mBaseFontName = cboFontName.Text(i) Then
                cboFontName.Selected = i
                Exit For
            End If
        Next
        For i As Integer = 0 To cboFontColor.Count - 1
            Dim acolor As Integer = Convert.ToInt32(cboFontColor.Data.Item(i).ToString, 16)
            If mArgbFontColor = acolor Then
                cboFontColor.Selected = i
                Exit For
            End If
        Next
        For i As Integer = 0 To cboFontWeight.Count - 1
            Dim chrwght As Integer = Convert.ToInt32(cboFontWeight.Data.Item(i).ToString, 16)
            ' The enum is compared with the parsed integer, so the combo data must hold the same
            ' values as FontWeight.
            If mBaseFontweight = chrwght Then
                cboFontWeight.Selected = i
                Exit For
            End If
        Next
        chkDoubleOutline.Checked = mDoubleFont
        chkAlwaysVisible.Checked = mAlwaysVisible
        txtSpacing.Text = CStr(mNextColumnX)
    End Sub

    Private Sub setFontColor(ByVal argb As Integer)

        ' Forces the alpha byte to FF so colours stored as plain RGB draw fully opaque; &HFFFFFF
        ' becomes &HFFFFFFFF, opaque white.
        argb = argb Or &HFF000000
        mBaseFontColor = Color.FromArgb(argb)
        RenderHud()
    End Sub
    Private Sub setColumnSpacing(ByVal nsize As Integer)
        ' Values outside 80 to 400 are reset to 80, not clamped; 401 becomes 80.
        If nsize < 80 Or nsize > 400 Then
            nsize = 80
        End If
        If mNextColumnX <> nsize Then
            txtSpacing.Text = CStr(nsize)
            ' The width moves by the same amount as the spacing; with width 340, going from 80 to
            ' 100 gives 360.
            mWidth = mWidth + nsize - mNextColumnX
            mNextColumnX = nsize
            If Not mHud Is Nothing Then
                mHud.Region = Me.Region
            End If
            RenderHud()
        End If
    End Sub

    Private Sub setFontsize(ByVal nsize As Integer)
        ' Sizes outside 10 to 24 are reset to 14, not clamped.
        If nsize < 10 Or nsize > 24 Then
            nsize = 14
        End If
        ' Equal values do nothing, so writing the text box with the same size does not cause a
        ' second redraw.
        If mBaseFontSize <> nsize Then
            txtFontSize.Text = CStr(nsize)
            mBaseFontSize = nsize
            RenderHud()
        End If
    End Sub

    Private Sub SetFontWeight(ByVal fw As Integer)
        mBaseFontweight = CType(fw, FontWeight)
        RenderHud()
    End Sub

    Private Sub SetFontName(ByVal name As String)
        mBaseFontName = name
        RenderHud()
    End Sub



    ''' <summary>
    ''' Reuses a view already known by that name or loads it from the embedded resource, then binds
    ''' this class's attributed fields and handlers to that view's controls by reflection.
    ''' </summary>
    Private Function loadviewManual(ByVal resString As String, ByVal viewname As String) As ViewWrapper
        Dim view As ViewWrapper = Nothing
        Try
            view = GetView(viewname)
            If view Is Nothing Then
                view = Me.Host.LoadViewResource(resString, System.Reflection.Assembly.GetExecutingAssembly())
            End If
            If Not view Is Nothing Then

                'INJECT CONTROLREFERENCES
                Dim controlReferenceType As Type = GetType(ControlReferenceAttribute)
                Dim fieldReferences As System.Reflection.FieldInfo
                For Each fieldReferences In Me.GetType.GetFields(BindingFlags)
                    Dim fieldReferenceValue As Object = Nothing
                    If Attribute.IsDefined(fieldReferences, controlReferenceType) Then
                        Dim referenceAttribute As ControlReferenceAttribute = CType(System.Attribute.GetCustomAttribute(fieldReferences, controlReferenceType), ControlReferenceAttribute)
                        If (referenceAttribute.ViewName = viewname) Then
                            fieldReferenceValue = view.Controls(referenceAttribute.Control)

                            ' A field is set only when the control's runtime type is exactly the
                            ' field's type; otherwise the field stays Nothing.
                            If fieldReferenceValue.GetType Is fieldReferences.FieldType Then
                                fieldReferences.SetValue(Me, fieldReferenceValue)
                            End If
                        End If
                    End If
                Next

                'INJECT CONTROLEVENTS
                Dim method As System.Reflection.MethodInfo
                For Each method In Me.GetType.GetMethods(BindingFlags)
                    Dim atts As Object() = method.GetCustomAttributes(GetType(Decal.Adapter.ControlEventAttribute), False)
                    Dim att As Object
                    For Each att In atts
                        Try
                            Dim CEA As Decal.Adapter.ControlEventAttribute = CType(att, Decal.Adapter.ControlEventAttribute)
                            If (CEA.ViewName = viewname) Then
                                Dim CW As Object = view.Controls(CEA.Control)
                                Dim ei As System.Reflection.EventInfo = CW.GetType.GetEvent(CEA.EventName)
                                ' The handler is bound by method name, so its signature must match
                                ' the control event's delegate type.
                                ei.AddEventHandler(CW, System.Delegate.CreateDelegate(ei.EventHandlerType, Me, method.Name))
                            End If

                        Catch ex As Exception
                            ' Each binding has its own Try, so one bad control or event name is
                            ' logged without stopping the others.
                            ErrorLogger(ex)
                        End Try
                    Next
                Next

            End If
        Catch ex As Exception
            ErrorLogger(ex)
        End Try
        Return view
    End Function

    Private Sub OnLoginCompleted()
        If mRunOnce Then
            wtcw("Archery Mode version " & mdllversion & " detected a new install ")
            wtcw(" This plugin will only be activated when you have Bow or Crossbow skills")
            wtcw(" The hud will be shown only in Missile mode ")
            wtcw(" To reposition the hud Rightclick with the mouse and drag the hud.")
        End If
        ' Trained or Specialized in either bow skill activates the plugin; otherwise it
        ' deactivates itself for the session.
        If hasSkill(CharFilterSkillType.Bow) Or hasSkill(CharFilterSkillType.Crossbow) Then


            ' The view must be loaded before setcontrols, because loading fills the control fields
            ' that setcontrols writes to.
            mDefaultView = loadviewManual("ArcheryMode.mainview.xml", "Default")
            mMainTimer = New System.Windows.Forms.Timer
            mMainTimer.Enabled = False
            AddHandler mMainTimer.Tick, AddressOf MainTimer_Tick
            ' The render service is set before setcontrols, so change events raised while filling
            ' the controls can already draw the HUD.
            mRenderService = Host.Render
            setcontrols()


            mMainTimer.Interval = 1000
            mMainTimer.Start()
        Else
            mDeactivated = True
        End If
    End Sub

    ''' <summary>
    ''' Reports True for a Trained or Specialized skill; other training levels reach End Function
    ''' and return the Boolean default False.
    ''' </summary>
    Private Function hasSkill(ByVal eSkill As CharFilterSkillType) As Boolean
        Dim ski As SkillInfoWrapper = Core.CharacterFilter.Skills(eSkill)
        If ski.Training = TrainingType.Specialized Or ski.Training = TrainingType.Trained Then
            Return True
        End If
    End Function


End Class
