' Hosts a native simulation scene inside a WinForms panel and wraps it in a toolbar of transport,
' speed, view, fit and display controls. The engine DLL is loaded once per process by full path;
' the scene is created when the viewport's window handle appears and destroyed when that handle
' goes away. The `_created` flag is set only after a successful create, and every toolbar action
' and public call checks it before calling into the engine. Native log and event callbacks are
' re-posted to the UI thread, where they update the status and current-tool labels. `LoadCl` must
' succeed before `SimulateAndExport`'s later steps or `GetCollisions` can produce results.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Host for the embedded CutSim simulation scene (CutSimHost.dll).
''' The toolbar offers process control, speed, camera presets, fit, and
''' display toggles.
''' </summary>
Partial Public Class CutSimPaletteControl

    ''' <summary>
    ''' Both the `DllImport` declarations and the full-path load use this name; once `LoadLibraryEx`
    ''' has loaded the module, the imports bind to that already-loaded copy by name instead of
    ''' searching the default paths.
    ''' </summary>
    Private Const DllName As String = "CutSimHost.dll"

    ' ----- native imports -------------------------------------------------

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function LoadLibraryEx(lpFileName As String, hFile As IntPtr, dwFlags As UInteger) As IntPtr
    End Function
    ''' <summary>
    ''' With this flag and a full path, Windows resolves the engine's own dependent DLLs from the
    ''' engine's folder rather than from the host executable's folder.
    ''' </summary>
    Private Const LOAD_WITH_ALTERED_SEARCH_PATH As UInteger = &H8UI

    ' ----- native engine lifetime ----------------------------------------
    Private Shared _engineHandle As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Loads the engine once per process, from the override folder or else the install folder.
    ''' Returns False with one sentence for the viewport in loadError when it can't.
    ''' </summary>
    Private Shared Function EnsureEngineLoaded(ByRef loadError As String) As Boolean
        ' The handle is shared and never freed, so after the first success every later control
        ' instance skips the search and load entirely.
        If _engineHandle <> IntPtr.Zero Then Return True
        ' The override folder takes precedence; the install folder is consulted only when no
        ' override is returned.
        Dim dir = CutSimLocator.GetEngineDirOverride()
        If dir Is Nothing Then dir = CutSimLocator.GetInstallFolder()
        If dir Is Nothing Then
            loadError = "The CutSim engine folder was not found. Install CutSim or set CUTSIM_ENGINE_DIR."
            Return False
        End If
        ' The file is checked first so a missing DLL gets its own message, separate from a load
        ' failure reported with an error code.
        Dim path = System.IO.Path.Combine(dir, DllName)
        If Not System.IO.File.Exists(path) Then
            loadError = "The CutSim engine " & path & " is missing."
            Return False
        End If
        _engineHandle = LoadLibraryEx(path, IntPtr.Zero, LOAD_WITH_ALTERED_SEARCH_PATH)
        If _engineHandle = IntPtr.Zero Then
            ' `GetLastWin32Error` is meaningful here because the import declares
            ' `SetLastError:=True`; on failure `_engineHandle` stays zero, so the next call
            ' retries the load.
            loadError = "The CutSim engine " & path & " could not be loaded (error " & Marshal.GetLastWin32Error() & ")."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Cdecl with Unicode strings must match how the engine invokes the pointer; the instance
    ''' fields `_logDelegate` and `_eventDelegate` keep these delegates alive while native code
    ''' holds them.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
    Public Delegate Sub CutSimLogCallback(level As Integer, <MarshalAs(UnmanagedType.LPWStr)> message As String)

    <UnmanagedFunctionPointer(CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
    Public Delegate Sub CutSimEventCallback(eventId As Integer, intData As Integer, <MarshalAs(UnmanagedType.LPWStr)> textData As String)

    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetEventCallback(cb As CutSimEventCallback)
    End Sub
    ''' <summary>
    ''' Returns nonzero when a tool is reported; the description is written into the caller's
    ''' buffer, whose capacity is passed as `descLen`.
    ''' </summary>
    <DllImport(DllName, CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_GetCurrentTool(desc As StringBuilder, descLen As Integer,
                                                  ByRef toolNumber As Integer, ByRef diameter As Double) As Integer
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetLogCallback(cb As CutSimLogCallback)
    End Sub
    ''' <summary>
    ''' Creates the scene as a child of the given window handle; a zero return means creation
    ''' failed.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_Create(parent As IntPtr, x As Integer, y As Integer,
                                          w As Integer, h As Integer) As IntPtr
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Destroy()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_IsInitialized() As Integer
    End Function
    ''' <summary>
    ''' Takes four file paths; `LoadCl` derives the last three from the first.
    ''' </summary>
    <DllImport(DllName, CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_LoadCL(cl As String, stl As String,
                                          stlSk As String, tl As String) As Integer
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Play()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Pause()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Stop()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Reset()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetSpeed(speed As Integer)
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetView(viewId As Integer)
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_FitToScreen()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_Resize(w As Integer, h As Integer)
    End Sub
    ''' <summary>
    ''' Runs the whole program in one call; zero means failure.
    ''' </summary>
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_SimulateAll() As Integer
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_GetCollisionCount() As Integer
    End Function
    ''' <summary>
    ''' The description is written into the caller-supplied buffer of `descLen` characters; zero
    ''' means no entry was returned for that index.
    ''' </summary>
    <DllImport(DllName, CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_GetCollision(index As Integer, ByRef x As Double, ByRef y As Double,
                                                ByRef z As Double,
                                                <MarshalAs(UnmanagedType.LPWStr)> desc As StringBuilder,
                                                descLen As Integer) As Integer
    End Function
    ''' <summary>
    ''' Returns the number of facets written, or a negative value on failure, and
    ''' `SimulateAndExport` passes that value straight back to its caller.
    ''' </summary>
    <DllImport(DllName, CharSet:=CharSet.Unicode, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_ExportStockStl(filePath As String, tolerance As Single) As Integer
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_StepForward()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_StepBackward()
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function CutSim_GetSpeed() As Integer
    End Function
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetToolpathVisible(visible As Integer)
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetToolVisible(visible As Integer)
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetStockGhostVisible(visible As Integer)
    End Sub
    <DllImport(DllName, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub CutSim_SetStockEdgesVisible(visible As Integer)
    End Sub

    ''' <summary>
    ''' A single collision reported by `GetCollisions`: its position and the engine's text for it.
    ''' </summary>
    Public Structure CollisionHit
        Public X As Double
        Public Y As Double
        Public Z As Double
        Public Description As String
    End Structure

    ''' <summary>
    ''' Only builds controls; no engine call happens here, because the scene is created later when
    ''' the viewport handle exists.
    ''' </summary>
    Public Sub New()
        ' Toolbar docked top; the scene fills the remainder.
        _toolbar = New ToolStrip() With {
            .Dock = DockStyle.Top,
            .GripStyle = ToolStripGripStyle.Hidden,
            .LayoutStyle = ToolStripLayoutStyle.HorizontalStackWithOverflow,
            .CanOverflow = True
        }
        ' Transport buttons use Segoe MDL2 Assets glyphs;
        ' fall back to plain text if the font is not installed.
        _toolbar.Items.Add(MakeIcon(ChrW(&HE768), "Play", "Run the simulation",
                                    Sub() If _created Then CutSim_Play()))
        _toolbar.Items.Add(MakeIcon(ChrW(&HE769), "Pause", "Pause the simulation",
                                    Sub() If _created Then CutSim_Pause()))
        _toolbar.Items.Add(MakeIcon(ChrW(&HE71A), "Stop", "Stop the simulation",
                                    Sub() If _created Then CutSim_Stop()))
        _toolbar.Items.Add(MakeIcon(ChrW(&HE892), "Back", "Step back one move",
                                    Sub() If _created Then CutSim_StepBackward()))
        _toolbar.Items.Add(MakeIcon(ChrW(&HE893), "Fwd", "Step forward one move",
                                    Sub() If _created Then CutSim_StepForward()))
        _toolbar.Items.Add(MakeIcon(ChrW(&HE72C), "Reset", "Restart from the beginning",
                                    Sub() If _created Then CutSim_Reset()))
        _toolbar.Items.Add(New ToolStripSeparator())
        ' Speed slider + live value readout (TrackBar is its own control;
        ' host it in a ToolStripControlHost).
        _speed = New TrackBar() With {
            .Minimum = -10, .Maximum = 10, .Value = 0,
            .TickStyle = TickStyle.None, .AutoSize = False,
            .Width = 100, .Height = 24
        }
        ' The engine gets the new value only while a scene exists, but the readout label updates
        ' regardless.
        AddHandler _speed.Scroll, Sub(s, e)
                                      If _created Then CutSim_SetSpeed(_speed.Value)
                                      ' Format sections give a signed readout: 3 shows "+3", -4
                                      ' shows "-4", 0 shows "0".
                                      _speedValue.Text = _speed.Value.ToString("+0;-0;0")
                                  End Sub
        ' A `TrackBar` is not a `ToolStripItem`, so it needs this host to sit inside the toolbar;
        ' the fixed width matches the slider's own width.
        Dim hostItem = New ToolStripControlHost(_speed) With {
            .AutoSize = False, .Width = 100,
            .ToolTipText = "Simulation speed (-10 slowest, 0 normal, +10 fastest)"
        }
        _toolbar.Items.Add(hostItem)
        ' The fixed width keeps the toolbar from shifting as the readout changes between values
        ' like "0" and "+10".
        _speedValue = New ToolStripLabel("0") With {.AutoSize = False, .Width = 26,
            .TextAlign = ContentAlignment.MiddleCenter}
        _toolbar.Items.Add(_speedValue)
        _toolbar.Items.Add(New ToolStripSeparator())
        ' Views: radio-style buttons with an active highlight.
        _toolbar.Items.Add(MakeViewButton("Iso", "Isometric view", VIEW_ISO))
        _toolbar.Items.Add(MakeViewButton("Top", "Top view", VIEW_TOP))
        _toolbar.Items.Add(MakeViewButton("Front", "Front view", VIEW_FRONT))
        _toolbar.Items.Add(MakeViewButton("Right", "Right view", VIEW_RIGHT))
        _toolbar.Items.Add(MakeButton("Fit", "Fit the model to the window",
                                      Sub() If _created Then CutSim_FitToScreen()))
        _toolbar.Items.Add(New ToolStripSeparator())
        ' Display toggles.
        Dim display = New ToolStripDropDownButton("Display") With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = "Show/hide toolpath, tool, ghost stock and edges"
        }
        ' Each toggle starts checked, and its handler forwards 1 or 0 to the engine only when a
        ' scene exists.
        AddDisplayItem(display, "Toolpath", "Show the toolpath graphic",
                       Sub(v) If _created Then CutSim_SetToolpathVisible(v))
        AddDisplayItem(display, "Tool", "Show the cutting tool",
                       Sub(v) If _created Then CutSim_SetToolVisible(v))
        AddDisplayItem(display, "Ghost", "Show the original stock as a ghost",
                       Sub(v) If _created Then CutSim_SetStockGhostVisible(v))
        AddDisplayItem(display, "Edges", "Show stock edges",
                       Sub(v) If _created Then CutSim_SetStockEdgesVisible(v))
        _toolbar.Items.Add(display)
        ' Current-tool readout, then status, both pushed right.
        _toolLabel = New ToolStripLabel(NoToolText) With {
            .Alignment = ToolStripItemAlignment.Right,
            .ToolTipText = "The tool the simulation is currently using",
            .Font = New Font(_toolbar.Font, FontStyle.Bold)
        }
        _toolbar.Items.Add(_toolLabel)
        _status = New ToolStripLabel("Ready") With {.Alignment = ToolStripItemAlignment.Right}
        _toolbar.Items.Add(_status)
        ' The panel is not docked; `LayOutViewport` places it below the toolbar by hand, based on
        ' the toolbar's current bottom edge.
        _viewport = New Panel() With {
            .Dock = DockStyle.None,
            .BackColor = System.Drawing.Color.FromArgb(&H3C, &H3C, &H3C)
        }
        ' The scene's lifetime follows the panel's window handle, so a handle that is recreated
        ' also recreates the scene.
        AddHandler _viewport.HandleCreated, AddressOf OnViewportHandleCreated
        AddHandler _viewport.HandleDestroyed, AddressOf OnViewportHandleDestroyed
        AddHandler _viewport.SizeChanged, AddressOf OnViewportSizeChanged
        AddHandler _viewport.Paint, AddressOf OnViewportPaint
        ' The viewport is added before the toolbar; the toolbar docks to the top and the viewport
        ' bounds are computed from `_toolbar.Bottom`.
        Controls.Add(_viewport)
        Controls.Add(_toolbar)
        ' Gives the viewport initial bounds before any layout event has run.
        LayOutViewport()
    End Sub

    ''' <summary>
    ''' The engine identifies views by these ids; the view buttons pass them to `CutSim_SetView` and
    ''' use them to decide which button is highlighted.
    ''' </summary>
    Private Const VIEW_ISO As Integer = 0
    Private Const VIEW_TOP As Integer = 1
    Private Const VIEW_FRONT As Integer = 5
    Private Const VIEW_RIGHT As Integer = 4

    ' ----- toolbar construction -------------------------------------------

    Private Function MakeButton(caption As String, tip As String, onClick As Action) As ToolStripButton
        ' A text-only button whose click simply runs the given action; callers place the
        ' `_created` check inside that action.
        Dim b = New ToolStripButton(caption) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = tip
        }
        AddHandler b.Click, Sub(s, e) onClick()
        Return b
    End Function

    ''' <summary>
    ''' Evaluated once per process; `IconFontName` is a `Const`, so it is already available here
    ''' even though it is declared below.
    ''' </summary>
    Private Shared ReadOnly IconsAvailable As Boolean = IsFontInstalled(IconFontName)
    Private Const IconFontName As String = "Segoe MDL2 Assets"

    ''' <summary>
    ''' The `FontFamily` constructor throws when no family has that name, so a successful
    ''' construction means the font is installed.
    ''' </summary>
    Private Shared Function IsFontInstalled(name As String) As Boolean
        Try
            Using ff = New FontFamily(name)
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Function MakeIcon(glyph As String, fallback As String, tip As String,
                              onClick As Action) As ToolStripButton
        ' With the icon font the glyph is shown; without it the caption falls back to the plain
        ' word, such as "Play".
        Dim b = New ToolStripButton(If(IconsAvailable, glyph, fallback)) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = tip
        }
        ' The icon font is applied only when it exists, so fallback captions keep the toolbar's
        ' normal font.
        If IconsAvailable Then
            b.Font = New Font(IconFontName, 10.5!, FontStyle.Regular, GraphicsUnit.Point)
        End If
        AddHandler b.Click, Sub(s, e) onClick()
        Return b
    End Function

    ''' <summary>
    ''' Every view button with its id, so one click can update the highlight on all of them.
    ''' </summary>
    Private ReadOnly _viewButtons As New List(Of Tuple(Of ToolStripButton, Integer))
    Private _activeView As Integer = 0

    Private Function MakeViewButton(caption As String, tip As String, id As Integer) As ToolStripButton
        Dim b = New ToolStripButton(caption) With {
            .DisplayStyle = ToolStripItemDisplayStyle.Text,
            .ToolTipText = tip
        }
        ' When no scene exists a click does nothing, so neither the view nor the highlight
        ' changes.
        AddHandler b.Click, Sub(s, e)
                                If _created Then
                                    CutSim_SetView(id)
                                    _activeView = id
                                    ' Radio-style highlight: clicking Front (id 5) checks Front
                                    ' and unchecks Iso, Top and Right.
                                    For Each vb In _viewButtons
                                        vb.Item1.Checked = (vb.Item2 = _activeView)
                                    Next
                                End If
                            End Sub
        ' Registered at construction time so the click handler above can see all four buttons.
        _viewButtons.Add(Tuple.Create(b, id))
        Return b
    End Function

    Private Sub AddDisplayItem(owner As ToolStripDropDownButton, caption As String, tip As String,
                               onToggle As Action(Of Integer))
        ' `CheckOnClick` lets the item flip its own check state; `CheckedChanged` then reports the
        ' new state.
        Dim m = New ToolStripMenuItem(caption) With {.CheckOnClick = True, .Checked = True,
                                                     .ToolTipText = tip}
        ' Maps the check state to the integer the engine expects: checked gives 1, unchecked gives
        ' 0.
        AddHandler m.CheckedChanged, Sub(s, e) onToggle(If(m.Checked, 1, 0))
        owner.DropDownItems.Add(m)
    End Sub

    ' ----- viewport lifecycle ---------------------------------------------

    Private Sub OnViewportHandleCreated(sender As Object, e As EventArgs)
        ' Guards against creating a second scene when a scene already exists.
        If _created Then Return
        Dim loadError As String = Nothing
        ' On failure the one-sentence reason is stored for `OnViewportPaint` to draw in the empty
        ' panel.
        If Not EnsureEngineLoaded(loadError) Then
            _message = loadError
            _viewport.Invalidate()
            Return
        End If
        ' Any exception from the native calls is turned into a viewport message instead of
        ' escaping the handle-creation event.
        Try
            ' Stored in fields, not locals, so the garbage collector cannot reclaim a delegate
            ' whose function pointer the engine still holds; both are registered before the scene
            ' is created.
            _logDelegate = AddressOf OnNativeLog
            CutSim_SetLogCallback(_logDelegate)
            _eventDelegate = AddressOf OnNativeEvent
            CutSim_SetEventCallback(_eventDelegate)
            ' Widths and heights are clamped to at least 1, so a collapsed 0×0 panel is created as
            ' a 1×1 scene.
            Dim hwnd = CutSim_Create(_viewport.Handle, 0, 0,
                                     Math.Max(1, _viewport.ClientSize.Width),
                                     Math.Max(1, _viewport.ClientSize.Height))
            ' A zero handle leaves `_created` False, so every toolbar action and public call stays
            ' a no-op and the message is painted.
            If hwnd = IntPtr.Zero Then
                _message = "The simulation engine could not start. The CutSim installation may be incomplete."
            Else
                _created = True
                _message = Nothing
                ' Re-assert the client size in case the handle was created
                ' inside a not-yet-settled layout pass.
                CutSim_Resize(Math.Max(1, _viewport.ClientSize.Width),
                              Math.Max(1, _viewport.ClientSize.Height))
                ' After a handle is recreated, the last successfully loaded program is reloaded,
                ' provided the file still exists.
                If Not String.IsNullOrEmpty(_loadedCl) AndAlso
                   System.IO.File.Exists(_loadedCl) Then
                    LoadCl(_loadedCl)
                End If
            End If
        Catch ex As Exception
            _message = "Simulation engine failed to start: " & ex.Message
        End Try
        ' Repaints in every case: to show the message, or to clear an old one after a successful
        ' create.
        _viewport.Invalidate()
    End Sub

    Private Sub OnViewportHandleDestroyed(sender As Object, e As EventArgs)
        ' Nothing is destroyed unless a scene was created.
        If _created Then
            Try
                CutSim_Destroy()
            Catch
                ' Teardown - the scene is going away regardless.
            Finally
                ' Cleared in `Finally` so later calls stay gated even if `CutSim_Destroy` throws.
                _created = False
            End Try
        End If
    End Sub

    Private Sub OnViewportSizeChanged(sender As Object, e As EventArgs)
        SyncSceneSize()
    End Sub

    ''' <summary>
    ''' Shared by the resize, layout, visibility and post-load paths; sizes below 1 are clamped, as
    ''' at creation.
    ''' </summary>
    Private Sub SyncSceneSize()
        If _created Then
            Dim w = Math.Max(1, _viewport.ClientSize.Width)
            Dim h = Math.Max(1, _viewport.ClientSize.Height)
            CutSim_Resize(w, h)
        End If
    End Sub

    ''' <summary>
    ''' Deferring the call lets a show-time layout pass settle the panel's size before the scene
    ''' reads it.
    ''' </summary>
    Protected Overrides Sub OnVisibleChanged(e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            ' Resync the scene size once pending layout has run.
            BeginInvoke(New Action(AddressOf SyncSceneSize))
        End If
    End Sub

    ''' <summary>
    ''' Keeps the viewport directly under the toolbar. Example: an 800×600 client area with the
    ''' toolbar ending at 25 gives bounds (0, 25, 800, 575).
    ''' </summary>
    Private Sub LayOutViewport()
        ' Layout or size events can arrive before the constructor has created both controls.
        If _viewport Is Nothing OrElse _toolbar Is Nothing Then Return
        Dim toolbarBottom = _toolbar.Bottom
        ' Clamped to 1 so a control no taller than its toolbar still gives the panel a valid size.
        Dim h = Math.Max(1, Me.ClientSize.Height - toolbarBottom)
        Dim w = Math.Max(1, Me.ClientSize.Width)
        Dim target = New Rectangle(0, toolbarBottom, w, h)
        ' Bounds are assigned only on change, because each assignment raises size and layout
        ' events on the panel.
        If _viewport.Bounds <> target Then _viewport.Bounds = target
    End Sub

    ''' <summary>
    ''' Both `OnLayout` and `OnSizeChanged` reposition the panel and then resize the scene, so the
    ''' scene follows either path.
    ''' </summary>
    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        LayOutViewport()
        SyncSceneSize()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        LayOutViewport()
        SyncSceneSize()
    End Sub

    Private Sub OnViewportPaint(sender As Object, e As PaintEventArgs)
        ' The panel draws text itself only when no scene exists and a message is waiting.
        If _created OrElse String.IsNullOrEmpty(_message) Then Return
        e.Graphics.Clear(_viewport.BackColor)
        Using fmt = New StringFormat() With {
                .Alignment = StringAlignment.Center,
                .LineAlignment = StringAlignment.Center
            }, brush = New SolidBrush(Color.Gainsboro)
            ' The text is centred in a rectangle inset 10 pixels on each side, which lets long
            ' error sentences wrap.
            e.Graphics.DrawString(_message, Font, brush,
                                  New RectangleF(10, 10,
                                                 Math.Max(1, _viewport.ClientSize.Width - 20),
                                                 Math.Max(1, _viewport.ClientSize.Height - 20)),
                                  fmt)
        End Using
    End Sub

    ' ----- current-tool readout ------------------------------------------

    ' The engine reports tool changes through the event callback. The
    ' callback can arrive on a worker thread, so marshal to the UI thread
    ' before touching a control.
    Private Sub OnNativeEvent(eventId As Integer, intData As Integer, textData As String)
        ' Re-posts the same call to the UI thread; on that second pass `InvokeRequired` is False
        ' and the event is handled.
        If IsHandleCreated AndAlso InvokeRequired Then
            BeginInvoke(New CutSimEventCallback(AddressOf OnNativeEvent),
                        eventId, intData, textData)
            Return
        End If
        ' Only tool-change events are acted on; the event text becomes the label text directly.
        If eventId = EvtToolChanged Then ShowCurrentTool(textData)
    End Sub

    Private Const EvtToolChanged As Integer = 4
    Private Const NoToolText As String = "Tool: -"

    ''' <summary>
    ''' Three cases: a non-empty description is shown as is; Nothing asks the engine for the current
    ''' tool; an empty string shows `NoToolText` without querying.
    ''' </summary>
    Private Sub ShowCurrentTool(Optional description As String = Nothing)
        If _toolLabel Is Nothing Then Return
        Dim toolText = description
        ' The engine is queried only while a scene exists; otherwise the label falls back to
        ' `NoToolText`.
        If toolText Is Nothing AndAlso _created Then
            ' No description given: ask the engine for the current tool.
            Dim sb = New StringBuilder(256)
            Dim toolNo As Integer
            Dim diameter As Double
            ' A 256-character buffer is passed with its capacity as the limit; a zero return
            ' leaves `toolText` Nothing.
            If CutSim_GetCurrentTool(sb, sb.Capacity, toolNo, diameter) <> 0 Then
                toolText = sb.ToString()
            End If
        End If
        ' Example: a description of "T3 10mm" shows "Tool: T3 10mm", while Nothing or "" shows
        ' "Tool: -".
        _toolLabel.Text = If(String.IsNullOrEmpty(toolText), NoToolText, "Tool: " & toolText)
    End Sub

    ' ----- log callback ---------------------------------------------------

    ' Only error-class messages (level >= 2) make it to the status label;
    ' lower levels are filtered out to keep the palette quiet.
    Private Sub OnNativeLog(level As Integer, message As String)
        ' Same UI-thread re-post as `OnNativeEvent`, because the status label is a control.
        If IsHandleCreated AndAlso InvokeRequired Then
            BeginInvoke(New CutSimLogCallback(AddressOf OnNativeLog), level, message)
            Return
        End If
        ' Example: a level-1 message is dropped, and a level-2 message replaces the status text in
        ' red.
        If level >= 2 AndAlso Not String.IsNullOrEmpty(message) Then
            _status.Text = message
            _status.ForeColor = Color.Firebrick
        End If
    End Sub

    ' ----- public API ----------------------------------------------------

    ''' <summary>
    ''' Load a .cl file.  The engine wants four sibling paths (.cl/.stl/_sk.stl/.tl);
    ''' they're synthesised here from the .cl path.  Returns true on success.
    ''' </summary>
    Public Function LoadCl(clFile As String) As Boolean
        ' Returns False without touching the status label when no scene exists.
        If Not _created Then Return False
        Dim stem = clFile
        ' The extension check ignores case: "part.CL" gives the stem "part" and the siblings
        ' "part.stl", "part_sk.stl" and "part.tl"; a name without ".cl", such as "part.nc", gives
        ' "part.nc.stl" and so on.
        If stem.ToLowerInvariant().EndsWith(".cl") Then stem = stem.Substring(0, stem.Length - 3)
        ' Detailed failures reach the status label through the native log
        ' callback (see OnNativeLog); a plain failure shows a generic message.
        Dim ok = CutSim_LoadCL(clFile, stem & ".stl", stem & "_sk.stl", stem & ".tl") <> 0
        ' Only a successful load is remembered, so after a failure a recreated handle still
        ' reloads the earlier file.
        If ok Then
            _loadedCl = clFile
            ' Re-apply our size so the scene matches the viewport after the load.
            SyncSceneSize()
        End If
        ' Success shows the file name in the normal colour; failure shows "Load failed" in red,
        ' which a later error log message can overwrite.
        _status.Text = If(ok, System.IO.Path.GetFileName(clFile), "Load failed")
        _status.ForeColor = If(ok, SystemColors.ControlText, Color.Firebrick)
        ' A failed load leaves no workpiece - and therefore no tool.
        ShowCurrentTool(If(ok, Nothing, String.Empty))
        ' True only when the engine reported success for the load.
        Return ok
    End Function

    ''' <summary>
    ''' Load the part, run the simulation to completion, and export the
    ''' resulting stock as STL.  Returns the number of facets written, or -1
    ''' on failure.
    ''' </summary>
    Public Function SimulateAndExport(clFile As String, stlOut As String, tolerance As Single) As Integer
        ' Each early failure returns -1 and leaves the status text set by the step that failed.
        If Not _created Then Return -1
        ' The load must succeed first; `CutSim_SimulateAll` works on whatever is currently loaded.
        If Not LoadCl(clFile) Then Return -1
        _status.Text = "Simulating..."
        ' Pumps pending messages so "Simulating..." is painted before the blocking simulation
        ' call.
        Application.DoEvents()
        ' A zero return means the simulation failed, and no export is attempted.
        If CutSim_SimulateAll() = 0 Then
            _status.Text = "Simulation failed"
            Return -1
        End If
        ' The facet count is returned unchanged, so a negative value from the engine reaches the
        ' caller as is.
        Dim n = CutSim_ExportStockStl(stlOut, tolerance)
        ' Any non-negative facet count, including 0, is reported as simulated.
        _status.Text = If(n >= 0, System.IO.Path.GetFileName(clFile) & " - simulated", "Simulation failed")
        ' The result is the facet count or a negative failure value.
        Return n
    End Function

    ''' <summary>
    ''' Returns the collisions detected by the last simulation run, capped at
    ''' maxCount.  Call SimulateAndExport before calling this.
    ''' </summary>
    Public Function GetCollisions(Optional maxCount As Integer = 200) As List(Of CollisionHit)
        ' Always returns a list, which is empty when no scene exists.
        Dim hits As New List(Of CollisionHit)
        If Not _created Then Return hits
        ' Capped at `maxCount`: 350 reported collisions with the default of 200 read indices 0 to
        ' 199; a count of zero or less runs no iterations.
        Dim total = Math.Min(CutSim_GetCollisionCount(), maxCount)
        Dim sb = New StringBuilder(260)
        ' An index whose fetch returns zero is skipped, so the list can hold fewer than `total`
        ' entries.
        For i = 0 To total - 1
            Dim x, y, z As Double
            ' One 260-character buffer is reused, so it is cleared before each fetch.
            sb.Clear()
            If CutSim_GetCollision(i, x, y, z, sb, sb.Capacity) <> 0 Then
                hits.Add(New CollisionHit With {.X = x, .Y = y, .Z = z, .Description = sb.ToString()})
            End If
        Next
        Return hits
    End Function

    ''' <summary>Number of collision segments from the last simulation run.</summary>
    Public Function GetCollisionCount() As Integer
        ' Returns 0 when no scene exists; unlike `GetCollisions`, the engine count is not capped.
        If Not _created Then Return 0
        Return CutSim_GetCollisionCount()
    End Function

    ''' <summary>
    ''' True only between a successful `CutSim_Create` and the viewport handle's destruction; every
    ''' toolbar action and public call checks it.
    ''' </summary>
    Private _created As Boolean
    ''' <summary>
    ''' The reason the scene is absent, painted by `OnViewportPaint`; Nothing once a scene starts.
    ''' </summary>
    Private _message As String
    ''' <summary>
    ''' Holds the registered log delegate so the engine's function pointer stays valid for as long
    ''' as this control exists.
    ''' </summary>
    Private _logDelegate As CutSimLogCallback
    Private _eventDelegate As CutSimEventCallback
    ''' <summary>
    ''' The last `.cl` path that loaded successfully, reloaded when the viewport handle is
    ''' recreated.
    ''' </summary>
    Private _loadedCl As String

End Class
