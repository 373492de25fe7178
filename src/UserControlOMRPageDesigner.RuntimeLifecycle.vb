' Runs the designer's runtime side: it keeps design-time hosts away from WebView2 and builds the
' WebView2 host, zoom bar and resize timer once the host form is shown. It also keeps a
' JSON-snapshot undo/redo history of the current layout. History entries are committed by
' comparing each new serialization with the last committed one. Snapshots are applied by copying
' properties onto the live layout object, so the layout reference the history is tied to stays the
' same. The page is refreshed either by a full navigation or by splicing freshly generated page
' markup into the live DOM through script, keeping tool and selection state. Ctrl+wheel in the
' page is relayed back to the control as a zoom message.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class UserControlOMRPageDesigner
    Inherits UserControl

    ''' <summary>
    ''' Writes a public instance property by name through reflection and quietly does nothing when
    ''' the model is null or the property is missing or read-only; a value of another type is
    ''' converted with invariant culture, so the string "12" becomes Integer 12 for an Integer
    ''' property, and a failed conversion throws to the caller.
    ''' </summary>
    Private Shared Sub SetPersistentObjectProperty(objectModel As Object, propertyName As String, propertyValue As Object)
        If objectModel Is Nothing Then
            Return
        End If

        Dim propertyInfo = objectModel.GetType().GetProperty(propertyName, Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)

        If propertyInfo Is Nothing OrElse Not propertyInfo.CanWrite Then
            Return
        End If

        Dim valueToAssign As Object = propertyValue

        ' Values already assignable, including subclasses, are passed through unchanged; Nothing
        ' skips conversion and is assigned as is.
        If propertyValue IsNot Nothing AndAlso Not propertyInfo.PropertyType.IsInstanceOfType(propertyValue) Then
            valueToAssign = Convert.ChangeType(propertyValue, propertyInfo.PropertyType, CultureInfo.InvariantCulture)
        End If

        propertyInfo.SetValue(objectModel, valueToAssign)
    End Sub

    ''' <summary>
    ''' Linear scan that returns the first index whose "Id" property matches by
    ''' RuntimeDesignerObjectIdsMatch; a null collection, a blank id or no match all give -1.
    ''' </summary>
    Private Shared Function FindPersistentObjectIndexById(objectCollection As Collections.IList, objectId As String) As Integer
        If objectCollection Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return -1
        End If

        For index As Integer = 0 To objectCollection.Count - 1

            If RuntimeDesignerObjectIdsMatch(GetPersistentObjectStringProperty(objectCollection(index), "Id"), objectId) Then
                Return index
            End If

        Next

        Return -1
    End Function

    ''' <summary>
    ''' Removes only the first match found, checking the collections in enumeration order; after one
    ''' removal it returns, so a duplicate id later in the same or another collection stays.
    ''' </summary>
    Private Shared Sub RemovePersistentObjectByIdFromCollections(objectCollections As IEnumerable(Of Collections.IList), objectId As String)
        If objectCollections Is Nothing OrElse String.IsNullOrWhiteSpace(objectId) Then
            Return
        End If

        For Each objectCollection In objectCollections
            Dim objectIndex As Integer = FindPersistentObjectIndexById(objectCollection, objectId)

            If objectIndex >= 0 Then
                objectCollection.RemoveAt(objectIndex)
                Return
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns an empty string both when there is no layout and when serialization is unsupported,
    ''' and callers treat empty as "no snapshot".
    ''' </summary>
    Private Function SerializeCurrentLayoutForHistory() As String
        If _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return String.Empty
        End If

        Try
            ' The bubble hierarchy is rebuilt first so the snapshot reflects the current
            ' parent/child structure, not a stale one.
            _pageSurface.RebuildPersistentBubbleObjectHierarchy()
            Return System.Text.Json.JsonSerializer.Serialize(_pageSurface.CurrentLayout)
        Catch ex As NotSupportedException
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Commits one undo step when the serialized layout differs from _lastCommittedLayoutJson,
    ''' storing before and after JSON plus before and after selection ids; the baseline then moves
    ''' to the new state.
    ''' </summary>
    Private Sub RecordUndoRedoHistory(historyDescription As String)
        ' Snapshot application changes the layout and triggers refreshes, and this guard keeps
        ' undo or redo from recording itself as a new edit.
        If _isApplyingUndoRedoSnapshot Then
            Return
        End If

        ' If CurrentLayout is no longer the instance the history was built for, the old entries
        ' describe a different layout, so history is reset instead of recorded.
        If _pageSurface IsNot Nothing AndAlso Not Object.ReferenceEquals(_pageSurface.CurrentLayout, _historyLayoutInstance) Then
            ResetUndoRedoHistory()
            Return
        End If

        ' Raised before serialization so listeners can push pending edits into the layout;
        ' exceptions from listeners are swallowed so they cannot block the commit.
        Try
            RaiseEvent RuntimeDesignerHistoryCommitting(Me, EventArgs.Empty)
        Catch ex As Exception
        End Try

        SynchronizePageInheritanceBeforeHistoryCommit()

        Dim currentLayoutJson As String = SerializeCurrentLayoutForHistory()

        If String.IsNullOrWhiteSpace(currentLayoutJson) Then
            Return
        End If

        ' The first successful commit only seeds the baseline, because there is no earlier state
        ' to undo to.
        If String.IsNullOrWhiteSpace(_lastCommittedLayoutJson) Then
            _lastCommittedLayoutJson = currentLayoutJson
            _lastCommittedSelectedObjectId = If(_selectedRuntimeDesignerObjectId, String.Empty)
            Return
        End If

        ' An unchanged layout adds no entry but refreshes the selection baseline, so the next
        ' entry's BeforeSelectedObjectId is the latest selection.
        If String.Equals(currentLayoutJson, _lastCommittedLayoutJson, StringComparison.Ordinal) Then
            _lastCommittedSelectedObjectId = If(_selectedRuntimeDesignerObjectId, String.Empty)
            Return
        End If

        Dim historyEntryText As String = If(String.IsNullOrWhiteSpace(historyDescription), "Edit design", historyDescription.Trim())
        _undoHistory.Add(New OMRDesignerHistoryEntry() With {
            .Description = historyEntryText,
            .BeforeLayoutJson = _lastCommittedLayoutJson,
            .AfterLayoutJson = currentLayoutJson,
            .BeforeSelectedObjectId = _lastCommittedSelectedObjectId,
            .AfterSelectedObjectId = If(_selectedRuntimeDesignerObjectId, String.Empty)
        })

        ' Only the oldest entry is dropped, one per commit; if the limit were 50, adding a 51st
        ' entry removes index 0 and leaves 50.
        If _undoHistory.Count > MaximumUndoRedoHistorySteps Then
            _undoHistory.RemoveAt(0)
        End If

        ' A new edit starts a new branch, so any redo steps are discarded.
        _redoHistory.Clear()
        _lastCommittedLayoutJson = currentLayoutJson
        _lastCommittedSelectedObjectId = If(_selectedRuntimeDesignerObjectId, String.Empty)
        RaiseEvent UndoRedoHistoryChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Deserializes the snapshot into a new object and copies every readable, writable, non-indexed
    ''' public property onto the existing layout instance, so the surface keeps the same reference
    ''' and the history is not reset. Returns False for blank JSON, no layout, a null result,
    ''' invalid JSON or a throwing setter.
    ''' </summary>
    Private Function ApplyUndoRedoLayoutSnapshot(layoutJson As String, selectedObjectId As String) As Boolean
        If String.IsNullOrWhiteSpace(layoutJson) OrElse _pageSurface Is Nothing OrElse _pageSurface.CurrentLayout Is Nothing Then
            Return False
        End If

        Try
            Dim serializedLayout As OMRTemplateLayoutDefinition = System.Text.Json.JsonSerializer.Deserialize(Of OMRTemplateLayoutDefinition)(layoutJson)

            If serializedLayout Is Nothing Then
                Return False
            End If

            Dim targetLayout As OMRTemplateLayoutDefinition = _pageSurface.CurrentLayout
            ' Set before any mutation so that history recording triggered by the refresh or
            ' selection event below returns early; the Finally clears it even when a step throws.
            _isApplyingUndoRedoSnapshot = True

            Try

                For Each propertyInfo As Reflection.PropertyInfo In GetType(OMRTemplateLayoutDefinition).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                    If Not propertyInfo.CanRead OrElse Not propertyInfo.CanWrite OrElse propertyInfo.GetIndexParameters().Length > 0 Then
                        Continue For
                    End If

                    ' Values are assigned from the deserialized object, so collection properties
                    ' on the live layout become the deserialized instances.
                    propertyInfo.SetValue(targetLayout, propertyInfo.GetValue(serializedLayout))
                Next

                _selectedRuntimeDesignerObjectId = If(selectedObjectId, String.Empty).Trim()

                If _isPageInheritanceEnabled Then
                    CaptureCurrentUpperPageInheritanceBaseline()
                End If

                ' Updates the surface without a reload and then splices the page into the existing
                ' document instead of navigating.
                _pageSurface.NotifyLayoutChangedWithoutReload()
                RefreshCurrentSvgPageInPlace()

                If Not String.IsNullOrWhiteSpace(_selectedRuntimeDesignerObjectId) Then
                    RaiseEvent RuntimeDesignerObjectSelected(Me, New OMRDesignerObjectSelectionChangedEventArgs(_selectedRuntimeDesignerObjectId, GetRuntimeDesignerObjectTypeName(_selectedRuntimeDesignerObjectId)))
                End If
            Finally
                _isApplyingUndoRedoSnapshot = False
            End Try

            Return True
        Catch ex As System.Text.Json.JsonException
            ' TargetInvocationException is how reflection wraps an exception thrown inside a
            ' property setter.
            Return False
        Catch ex As Reflection.TargetInvocationException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves an id to a display type name, checking bubbles first, then tables, then the kind of
    ''' a clipboard payload built from the id; three kinds get spaced names, others are returned as
    ''' is, and an unknown id gives an empty string.
    ''' </summary>
    Private Function GetRuntimeDesignerObjectTypeName(objectId As String) As String
        If _pageSurface IsNot Nothing AndAlso _pageSurface.CurrentLayout IsNot Nothing AndAlso FindPersistentBubbleObjectById(_pageSurface.CurrentLayout, objectId) IsNot Nothing Then
            Return "Bubble"
        End If

        If _pageSurface IsNot Nothing AndAlso _pageSurface.CurrentLayout IsNot Nothing AndAlso FindPersistentTableById(_pageSurface.CurrentLayout, objectId) IsNot Nothing Then
            Return "Table"
        End If

        Dim runtimeTextPayload As RuntimeDesignerClipboardPayload = Nothing

        If Not TryCreateRuntimeDesignerClipboardPayload(objectId, runtimeTextPayload) OrElse runtimeTextPayload Is Nothing Then
            Return String.Empty
        End If

        Select Case runtimeTextPayload.ObjectKind

            Case "MachineCode"
                Return "Machine Code"

            Case "RegistrationMark"
                Return "Registration Mark"

            Case "BubbleGrid"
                Return "Bubble Grid"

            Case Else
                Return runtimeTextPayload.ObjectKind

        End Select
    End Function

    ''' <summary>
    ''' Hidden from the property grid and from designer serialization, and
    ''' ShouldSerializeZoomPercent returning False also keeps it out of generated code; before the
    ''' slider exists the getter returns the saved value.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ZoomPercent As Integer
        Get
            If _zoomSlider Is Nothing Then
                Return _savedZoomPercent
            End If

            Return _zoomSlider.Value
        End Get
        Set(value As Integer)
            ' Clamped into the slider's range; if the range were 25 to 400, an assignment of 1000
            ' would store and show 400.
            Dim newZoomPercent As Integer = Math.Max(MinimumZoomPercent, Math.Min(MaximumZoomPercent, value))
            _savedZoomPercent = newZoomPercent

            ' Assignments made before the handle exists or inside a design-time host are not
            ' counted as a user's zoom choice.
            If IsHandleCreated AndAlso Not IsRunningInsideVisualStudioDesigner() Then
                _hasUserSelectedZoom = True
            End If

            If _zoomSlider Is Nothing Then
                Return
            End If

            ' When the slider already holds the value, ApplyCurrentZoom is called directly so the
            ' setter still re-applies zoom; otherwise the new slider value goes through the
            ' ValueChanged handler attached in InitializeRuntimeControls.
            If _zoomSlider.Value <> newZoomPercent Then
                _zoomSlider.Value = newZoomPercent
            Else
                ApplyCurrentZoom()
            End If
        End Set
    End Property

    Private Function ShouldSerializeZoomPercent() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Three checks in order: the license manager's design-time mode, a site in design mode, and
    ''' the current process being the Visual Studio shell or its designer server; a failed process
    ''' lookup falls through to False.
    ''' </summary>
    Private Function IsRunningInsideVisualStudioDesigner() As Boolean
        If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then
            Return True
        End If

        If Site IsNot Nothing AndAlso Site.DesignMode Then
            Return True
        End If

        Try
            Dim processName As String = Process.GetCurrentProcess().ProcessName

            If String.Equals(processName, "devenv", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(processName, "DesignToolsServer", StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Built only once; a second call returns while the placeholder exists, and the viewport's
    ''' existing children are cleared so only the label shows.
    ''' </summary>
    Private Sub ShowDesignTimePlaceholder()
        If PanelPageViewport Is Nothing OrElse _designTimePlaceholder IsNot Nothing Then
            Return
        End If

        _designTimePlaceholder = New Label() With {
            .Name = "LabelDesignTimePlaceholder",
            .Dock = DockStyle.Fill,
            .BackColor = Color.White,
            .ForeColor = Color.FromArgb(70, 70, 70),
            .Font = New Font("Segoe UI", 11.0F, FontStyle.Regular),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = "Microsoft WebView2 OMR Designer" & Environment.NewLine & Environment.NewLine & "The SVG page is created only when the program runs."
        }

        PanelPageViewport.Controls.Clear()
        PanelPageViewport.Controls.Add(_designTimePlaceholder)
    End Sub

    Private Sub ConfigurePageViewport()
        BackColor = ViewportBackgroundColor

        If PanelPageViewport Is Nothing Then
            Return
        End If

        PanelPageViewport.BackColor = ViewportBackgroundColor
        PanelPageViewport.Dock = DockStyle.Fill
        PanelPageViewport.AutoScroll = False
        PanelPageViewport.Padding = New Padding(0)
        PanelPageViewport.Margin = New Padding(0)
        PanelPageViewport.BorderStyle = BorderStyle.None
    End Sub

    ''' <summary>
    ''' At design time nothing runtime-related is created; at runtime the host form is hooked and
    ''' initialization is queued.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)

        If IsRunningInsideVisualStudioDesigner() Then
            Return
        End If

        EnsureRuntimeLifecycleHooks()
        ScheduleRuntimeInitialization()
    End Sub

    ''' <summary>
    ''' FindForm can return Nothing before the control is parented, in which case hooking waits for
    ''' a later call; if the control moves to a different form, the old form's handlers are detached
    ''' first so handlers never pile up.
    ''' </summary>
    Private Sub EnsureRuntimeLifecycleHooks()
        Dim hostForm As Form = FindForm()

        If hostForm Is Nothing OrElse hostForm.IsDisposed Then
            Return
        End If

        If _runtimeLifecycleHooksInstalled AndAlso Object.ReferenceEquals(_runtimeLifecycleHostForm, hostForm) Then
            Return
        End If

        RemoveRuntimeLifecycleHooks()
        _runtimeLifecycleHostForm = hostForm
        AddHandler hostForm.Shown, AddressOf RuntimeHostForm_Shown
        AddHandler hostForm.FormClosed, AddressOf RuntimeHostForm_FormClosed
        _runtimeLifecycleHooksInstalled = True
    End Sub

    Private Sub RuntimeHostForm_Shown(sender As Object, e As EventArgs)
        If _isControlDisposing OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        ScheduleRuntimeInitialization()
    End Sub

    ''' <summary>
    ''' Marks the control as disposing so any queued initialization and later Shown callbacks bail
    ''' out, and stops the resize timer before the hooks are removed.
    ''' </summary>
    Private Sub RuntimeHostForm_FormClosed(sender As Object, e As FormClosedEventArgs)
        _isControlDisposing = True
        _isWebViewReady = False
        _fitPageResizeTimer?.Stop()
        RemoveRuntimeLifecycleHooks()
    End Sub

    Private Sub RemoveRuntimeLifecycleHooks()
        If _runtimeLifecycleHostForm IsNot Nothing Then
            Try
                ' A form that is already disposed throws here; the exception is ignored and the
                ' fields are still cleared below.
                RemoveHandler _runtimeLifecycleHostForm.Shown, AddressOf RuntimeHostForm_Shown
                RemoveHandler _runtimeLifecycleHostForm.FormClosed, AddressOf RuntimeHostForm_FormClosed
            Catch ex As ObjectDisposedException
            End Try
        End If

        _runtimeLifecycleHostForm = Nothing
        _runtimeLifecycleHooksInstalled = False
    End Sub

    ''' <summary>
    ''' Defers initialization through BeginInvoke so it runs after the current message. When the
    ''' host form is not yet visible it waits, because the form's Shown handler calls back here.
    ''' </summary>
    Private Sub ScheduleRuntimeInitialization()
        If Not IsHandleCreated OrElse IsDisposed OrElse Disposing OrElse _isControlDisposing Then
            Return
        End If

        EnsureRuntimeLifecycleHooks()

        If _runtimeLifecycleHostForm IsNot Nothing AndAlso Not _runtimeLifecycleHostForm.Visible Then
            Return
        End If

        ' OnHandleCreated and Shown can both call this, and the flag keeps more than one callback
        ' from being queued at a time.
        If _runtimeInitializationQueued Then
            Return
        End If

        _runtimeInitializationQueued = True

        Try
            BeginInvoke(New MethodInvoker(
                Sub()
                    ' Cleared first so that, if this run bails out, a later Shown can queue
                    ' another attempt.
                    _runtimeInitializationQueued = False

                    If IsDisposed OrElse Disposing OrElse _isControlDisposing Then
                        Return
                    End If

                    EnsureRuntimeLifecycleHooks()

                    ' Rechecked because the form may have been hidden, closed or disposed between
                    ' posting and running.
                    If _runtimeLifecycleHostForm IsNot Nothing AndAlso (_runtimeLifecycleHostForm.Visible = False OrElse _runtimeLifecycleHostForm.IsDisposed OrElse _runtimeLifecycleHostForm.Disposing) Then
                        Return
                    End If

                    ' Both steps guard against repeats, through the initialized flag and the
                    ' stored task, so an extra run does nothing.
                    InitializeRuntimeControls()
                    StartWebViewInitialization()
                End Sub))
        Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
            _runtimeInitializationQueued = False
        End Try
    End Sub

    ''' <summary>
    ''' Creates the WebView host inside the viewport, a bottom-docked zoom bar on the control itself
    ''' with the slider started at the saved zoom, a tooltip and the resize timer; the flag is set
    ''' only at the end, so a throw before that leaves it False.
    ''' </summary>
    Private Sub InitializeRuntimeControls()
        If _areRuntimeControlsInitialized OrElse PanelPageViewport Is Nothing Then
            Return
        End If

        ' Layout is suspended so clearing and adding children settle in one pass, and the Finally
        ' resumes it even if creation throws.
        PanelPageViewport.SuspendLayout()

        Try
            PanelPageViewport.Controls.Clear()

            _webView = New OMRDesignerWebView2() With {
                .Name = "WebView2PageDesigner",
                .Dock = DockStyle.None,
                .DefaultBackgroundColor = ViewportBackgroundColor,
                .AllowExternalDrop = False,
                .TabStop = False
            }
            _webView.BackColor = ViewportBackgroundColor
            _webView.Location = Point.Empty
            ' Sized to the viewport before docking so the control starts with real bounds instead
            ' of a default size.
            _webView.Size = PanelPageViewport.ClientSize
            _webView.Visible = False
            AddHandler _webView.NavigationCompleted, AddressOf WebView_NavigationCompleted
            AddHandler _webView.DesignerShortcutPressed, AddressOf WebView_DesignerShortcutPressed

            PanelPageViewport.Controls.Add(_webView)
            _webView.Bounds = PanelPageViewport.ClientRectangle
            _webView.Dock = DockStyle.Fill
            _webView.BringToFront()
        Finally
            PanelPageViewport.ResumeLayout(True)
        End Try

        _zoomBarPanel = New Panel() With {
            .Name = "PanelZoomBar",
            .Dock = DockStyle.Bottom,
            .Height = ZoomBarHeight,
            .BackColor = ZoomBarBackgroundColor,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .TabStop = False
        }

        ' The value comes from _savedZoomPercent, so a ZoomPercent set before this point carries
        ' over.
        _zoomSlider = New OMRZoomSlider() With {
            .Name = "OMRZoomSlider",
            .Minimum = MinimumZoomPercent,
            .Maximum = MaximumZoomPercent,
            .SmallChange = 5,
            .Value = _savedZoomPercent,
            .Size = ZoomSliderSize,
            .Location = New Point(8, 3),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top,
            .BackColor = ZoomBarBackgroundColor,
            .TrackColor = ZoomTrackColor,
            .HandleColor = ZoomHandleColor,
            .HandleBorderColor = ZoomHandleBorderColor,
            .PercentageTextColor = ZoomTextColor,
            .AccessibleName = "Answer sheet zoom slider"
        }
        AddHandler _zoomSlider.ValueChanged, AddressOf OMRZoomSlider_ValueChanged
        ' The wheel over the slider and over the bar both route to the same zoom handler.
        AddHandler _zoomSlider.MouseWheel, AddressOf OMRZoomControl_MouseWheel
        AddHandler _zoomBarPanel.MouseWheel, AddressOf OMRZoomControl_MouseWheel
        _zoomBarPanel.Controls.Add(_zoomSlider)
        Controls.Add(_zoomBarPanel)
        _zoomBarPanel.BringToFront()
        _zoomToolTip = New ToolTip()
        ApplyLocalizedLanguage()

        _fitPageResizeTimer = New System.Windows.Forms.Timer() With {
            .Interval = FitPageResizeDelayMilliseconds
        }
        AddHandler _fitPageResizeTimer.Tick, AddressOf FitPageResizeTimer_Tick

        _areRuntimeControlsInitialized = True
        PerformLayout()
    End Sub

    ''' <summary>
    ''' The stored task means only one initialization is ever started; once it is set, this method
    ''' returns without starting another.
    ''' </summary>
    Private Sub StartWebViewInitialization()
        If _webViewInitializationTask IsNot Nothing OrElse IsDisposed OrElse Disposing OrElse _isControlDisposing Then
            Return
        End If

        _webViewInitializationTask = InitializeWebViewAsync()
    End Sub

    ''' <summary>
    ''' Replaces the viewport contents with a label showing the exception message, unless the
    ''' control is closing or disposed.
    ''' </summary>
    Private Sub ShowWebViewInitializationError(exceptionValue As Exception)
        If PanelPageViewport Is Nothing OrElse _isControlDisposing OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        Dim errorLabel As New Label() With {
                    .Dock = DockStyle.Fill,
                    .BackColor = Color.White,
                    .ForeColor = Color.DarkRed,
                    .Font = New Font("Segoe UI", 10.0F, FontStyle.Regular),
                    .TextAlign = ContentAlignment.MiddleCenter,
                    .Text = "WebView2 initialization failed." & Environment.NewLine & Environment.NewLine & exceptionValue.Message
                }
        PanelPageViewport.Controls.Clear()
        PanelPageViewport.Controls.Add(errorLabel)
    End Sub

    ''' <summary>
    ''' The pending flag keeps the request alive until the WebView is ready; when it is already
    ''' ready, LoadCurrentSvgDocument navigates now and clears the flag.
    ''' </summary>
    Friend Sub RequestDocumentReload()
        _pendingDocumentReload = True

        If Not IsWebViewReady Then
            Return
        End If

        LoadCurrentSvgDocument()
    End Sub

    Public Sub PreserveZoomForNextDocumentReload()
        _preserveZoomOnNextNavigation = True
    End Sub

    ''' <summary>
    ''' Regenerates the full HTML and splices only the page block into the live document, which
    ''' keeps the loaded scripts. It falls back to a full reload when the WebView is not ready or
    ''' any marker is missing.
    ''' </summary>
    Public Sub RefreshCurrentSvgPageInPlace()
        If Not IsWebViewReady OrElse _pageSurface Is Nothing Then
            RequestDocumentReload()
            Return
        End If

        Dim htmlDocument As String = _pageSurface.BuildHtmlDocument()
        Const pageStartMarker As String = "<div class=""omr-page"">"
        Dim pageStartIndex As Integer = htmlDocument.IndexOf(pageStartMarker, StringComparison.OrdinalIgnoreCase)

        If pageStartIndex < 0 Then
            RequestDocumentReload()
            Return
        End If

        ' The page block runs from the omr-page div start to the first closing div after the first
        ' closing svg, and that closing tag is included by the length added below.
        Dim svgEndIndex As Integer = htmlDocument.IndexOf("</svg>", pageStartIndex, StringComparison.OrdinalIgnoreCase)

        If svgEndIndex < 0 Then
            RequestDocumentReload()
            Return
        End If

        Dim pageEndIndex As Integer = htmlDocument.IndexOf("</div>", svgEndIndex, StringComparison.OrdinalIgnoreCase)

        If pageEndIndex < 0 Then
            RequestDocumentReload()
            Return
        End If

        pageEndIndex += "</div>".Length

        ' JSON-serializing the markup turns it into a valid JavaScript string literal, with quotes
        ' and newlines escaped.
        Dim pageHtmlJson As String = System.Text.Json.JsonSerializer.Serialize(htmlDocument.Substring(pageStartIndex, pageEndIndex - pageStartIndex))
        Dim selectedObjectIdJson As String = System.Text.Json.JsonSerializer.Serialize(If(_selectedRuntimeDesignerObjectId, String.Empty))
        Dim selectedIdsJson As String = System.Text.Json.JsonSerializer.Serialize(GetRuntimeDesignerSelectionIdsForDocument())
        ' The script saves the active tool and the move and resize toggles before the swap and
        ' clears any in-progress pointer drag. It then restores the tools and reselects: the
        ' multi-selection setter when more than one id is selected, the single-object selector
        ' otherwise.
        ExecuteScriptSafely("(() => {" &
                            "const current=document.querySelector('.omr-page');" &
                            "if(!current){return false;}" &
                            "const holder=document.createElement('div');" &
                            "holder.innerHTML=" & pageHtmlJson & ";" &
                            "const replacement=holder.firstElementChild;" &
                            "if(!replacement){return false;}" &
                            "const savedTool=window.__omrRuntimeDesignerTool||'Select';" &
                            "const savedMoveTool=!!window.__omrRuntimeMoveToolEnabled;" &
                            "const savedResizeTool=!!window.__omrRuntimeResizeToolEnabled;" &
                            "current.replaceWith(replacement);" &
                            "if(typeof window.__omrRestoreRuntimeMeasurementRuler==='function'){window.__omrRestoreRuntimeMeasurementRuler();}" &
                            "window.__omrRuntimeDesignerMode='none';" &
                            "window.__omrRuntimeDesignerPointerId=null;" &
                            "window.__omrRuntimeDesignerActiveObject=null;" &
                            "window.__omrRuntimeDesignerLastPointer=null;" &
                            "if(window.setOmrRuntimeDesignerTool){window.setOmrRuntimeDesignerTool(savedTool);}" &
                            "if(window.__omrSetRuntimeMoveToolEnabled){window.__omrSetRuntimeMoveToolEnabled(savedMoveTool);}" &
                            "if(window.__omrSetRuntimeResizeToolEnabled){window.__omrSetRuntimeResizeToolEnabled(savedResizeTool);}" &
                            "const selectedId=" & selectedObjectIdJson & ";" &
                            "const selectedIds=" & selectedIdsJson & ";" &
                            "if(selectedId && selectedIds.length>1 && window.setOmrRuntimeDesignerObjectSelectionSet){window.setOmrRuntimeDesignerObjectSelectionSet(selectedId,selectedIds);}" &
                            "else if(selectedId && window.selectOmrRuntimeDesignerObject){window.selectOmrRuntimeDesignerObject(selectedId);}" &
                            "return true;" &
                            "})()")
    End Sub

    ''' <summary>
    ''' Replaces just one text object's visual, hit target and gradient in the live page; a blank id
    ''' does nothing, and missing markers fall back to a full in-place page refresh, which can
    ''' itself fall back to a reload.
    ''' </summary>
    Public Sub RefreshRuntimeDesignerTextObjectInPlace(objectId As String)
        Dim targetObjectId As String = If(objectId, String.Empty).Trim()

        If targetObjectId.Length = 0 Then
            Return
        End If

        If Not IsWebViewReady OrElse _pageSurface Is Nothing Then
            RequestDocumentReload()
            Return
        End If

        Dim htmlDocument As String = _pageSurface.BuildHtmlDocument()
        Const pageStartMarker As String = "<div class=""omr-page"">"
        Dim pageStartIndex As Integer = htmlDocument.IndexOf(pageStartMarker, StringComparison.OrdinalIgnoreCase)

        If pageStartIndex < 0 Then
            RefreshCurrentSvgPageInPlace()
            Return
        End If

        Dim svgEndIndex As Integer = htmlDocument.IndexOf("</svg>", pageStartIndex, StringComparison.OrdinalIgnoreCase)

        If svgEndIndex < 0 Then
            RefreshCurrentSvgPageInPlace()
            Return
        End If

        Dim pageEndIndex As Integer = htmlDocument.IndexOf("</div>", svgEndIndex, StringComparison.OrdinalIgnoreCase)

        If pageEndIndex < 0 Then
            RefreshCurrentSvgPageInPlace()
            Return
        End If

        pageEndIndex += "</div>".Length

        Dim pageHtmlJson As String = System.Text.Json.JsonSerializer.Serialize(htmlDocument.Substring(pageStartIndex, pageEndIndex - pageStartIndex))
        Dim targetObjectIdJson As String = System.Text.Json.JsonSerializer.Serialize(targetObjectId)
        ' Matches elements by exact attribute equality instead of building CSS selectors, so ids
        ' need no escaping. The script returns without changes when either the old or new visual
        ' is missing.
        ExecuteScriptSafely("(() => {" &
                            "const objectId=" & targetObjectIdJson & ";" &
                            "const currentPage=document.querySelector('.omr-page');" &
                            "if(!currentPage||!objectId){return false;}" &
                            "const holder=document.createElement('div');" &
                            "holder.innerHTML=" & pageHtmlJson & ";" &
                            "const replacementPage=holder.querySelector('.omr-page');" &
                            "if(!replacementPage){return false;}" &
                            "const findExact=(root,selector,attr)=>{" &
                            "const nodes=Array.from(root.querySelectorAll(selector));" &
                            "return nodes.find(n=>(n.getAttribute(attr)||'')===objectId)||null;" &
                            "};" &
                            "const currentVisual=findExact(currentPage,'[data-runtime-object=""text""]','data-object-id');" &
                            "const newVisual=findExact(replacementPage,'[data-runtime-object=""text""]','data-object-id');" &
                            "if(!currentVisual||!newVisual){return false;}" &
                            "const currentHit=findExact(currentPage,'[data-runtime-hit=""text""]','data-owner-id');" &
                            "const newHit=findExact(replacementPage,'[data-runtime-hit=""text""]','data-owner-id');" &
                            "const currentGradient=findExact(currentPage,'[data-runtime-text-gradient=""1""]','data-owner-id');" &
                            "const newGradient=findExact(replacementPage,'[data-runtime-text-gradient=""1""]','data-owner-id');" &
                            "if(newGradient){" &
                            "if(currentGradient){currentGradient.replaceWith(newGradient);}" &
                            "else{" &
                            "const svg=currentVisual.ownerSVGElement||currentPage.querySelector('svg');" &
                            "if(svg){" &
                            "let defs=svg.querySelector('defs');" &
                            "if(!defs){defs=document.createElementNS('http://www.w3.org/2000/svg','defs');svg.insertBefore(defs,svg.firstChild);}" &
                            "defs.appendChild(newGradient);" &
                            "}" &
                            "}" &
                            "}else if(currentGradient){currentGradient.remove();}" &
                            "if(currentHit){" &
                            "if(newHit){currentHit.replaceWith(newHit);}else{currentHit.remove();}" &
                            "}else if(newHit&&currentVisual.parentNode){currentVisual.parentNode.insertBefore(newHit,currentVisual);}" &
                            "currentVisual.replaceWith(newVisual);" &
                            "if(window.__omrRuntimeDesignerSelectedObjectId===objectId&&typeof drawSelectionFrameForVisual==='function'){drawSelectionFrameForVisual(newVisual);}" &
                            "return true;" &
                            "})()")
    End Sub

    ''' <summary>
    ''' Full navigation path; history is reset when the layout instance changed, and the pending
    ''' flag is cleared before navigating so the request counts as handled.
    ''' </summary>
    Private Sub LoadCurrentSvgDocument()
        If Not IsWebViewReady Then
            Return
        End If

        If _pageSurface IsNot Nothing AndAlso Not Object.ReferenceEquals(_pageSurface.CurrentLayout, _historyLayoutInstance) Then
            ResetUndoRedoHistory()
        End If

        Dim htmlDocument As String = _pageSurface.BuildHtmlDocument()
        _pendingDocumentReload = False
        _webView.NavigateToString(htmlDocument)
    End Sub

    ''' <summary>
    ''' A window flag installs the listener only once per document. Only Ctrl+wheel is taken, and
    ''' the listener is non-passive so preventDefault can stop the browser's own zoom. Upward
    ''' scroll, a negative deltaY, posts direction 1, downward posts -1, and no vertical movement
    ''' posts 0.
    ''' </summary>
    Private Sub InstallZoomMouseWheelBridgeScript()
        ExecuteScriptSafely("(function(){" &
                            "if(window.__omrZoomMouseWheelBridgeInstalled){return;}" &
                            "window.__omrZoomMouseWheelBridgeInstalled=true;" &
                            "document.addEventListener('wheel',function(event){" &
                            "if(!event.ctrlKey){return;}" &
                            "if(!window.chrome||!window.chrome.webview){return;}" &
                            "event.preventDefault();" &
                            "window.chrome.webview.postMessage({messageType:'zoomMouseWheel',direction:event.deltaY<0?1:(event.deltaY>0?-1:0)});" &
                            "},{passive:false});" &
                            "})();")
    End Sub

    ''' <summary>
    ''' A cheap substring filter on the raw message; the actual parse happens in
    ''' HandleZoomMouseWheelMessage.
    ''' </summary>
    Private Shared Function IsZoomMouseWheelMessage(jsonMessage As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(jsonMessage) AndAlso jsonMessage.IndexOf("zoomMouseWheel", StringComparison.Ordinal) >= 0
    End Function

    Private Sub HandleZoomMouseWheelMessage(jsonMessage As String)
        Try
            Using messageDocument As System.Text.Json.JsonDocument = System.Text.Json.JsonDocument.Parse(jsonMessage)
                ' Math.Sign reduces any magnitude to -1, 0 or 1, so a direction of 3 still zooms
                ' by a single step; malformed JSON is ignored.
                Dim direction As Integer = Math.Sign(ReadJsonDouble(messageDocument.RootElement, "direction"))

                ChangeZoomByWheelDirection(direction)
            End Using
        Catch ex As System.Text.Json.JsonException
        End Try
    End Sub

End Class
