' Turns mouse-wheel messages posted by the page inside the WebView2 control into zoom steps, and
' injects a measurement crosshair script after each successful navigation. A zoom-in saves the
' current zoom and scroll on a history stack, raises ZoomPercent and scrolls the page so a fixed
' anchor sits at the viewport centre. A zoom-out pops one saved state and restores its zoom and
' scroll. A busy flag drops wheel messages that arrive while a step is still awaiting.
Imports System.Globalization
Imports System.Text.Json
Imports Microsoft.Web.WebView2.Core

Partial Public Class UserControlOMRPageDesigner
	Inherits UserControl

#Region "Viewport Focus Mode"

	Private Async Sub ViewportFocus_WebMessageReceived(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
		' The busy flag is set before the first Await, so a message arriving during the delay or
		' the script call is dropped instead of interleaving pushes and pops on the history stack.
		If e Is Nothing OrElse Not _viewportFocusModeEnabled OrElse _viewportFocusWheelBusy Then Return

		Dim messageJson As String = e.WebMessageAsJson
		If String.IsNullOrWhiteSpace(messageJson) Then Return

		' Malformed JSON or wrongly typed element access is caught below, and the message is
		' ignored silently.
		Try
			Using document As JsonDocument = JsonDocument.Parse(messageJson)
				Dim root As JsonElement = document.RootElement
				If root.ValueKind <> JsonValueKind.Object Then Return

				Dim typeElement As JsonElement
				If Not root.TryGetProperty("type", typeElement) OrElse
				   typeElement.ValueKind <> JsonValueKind.String OrElse
				   Not String.Equals(typeElement.GetString(), "omrViewportFocusWheel", StringComparison.Ordinal) Then
					Return
				End If

				' Only the sign of direction is used. Positive zooms in, negative restores one
				' step, and zero stops here.
				Dim wheelDirection As Integer = Math.Sign(ReadViewportFocusJsonDouble(root, "direction"))
				If wheelDirection = 0 Then Return

				_viewportFocusWheelBusy = True
				Try
					If wheelDirection > 0 Then
						Await ApplyViewportFocusZoomInAsync(
							ReadViewportFocusJsonDouble(root, "anchorDocumentX"),
							ReadViewportFocusJsonDouble(root, "anchorDocumentY"),
							ReadViewportFocusJsonDouble(root, "scrollLeft"),
							ReadViewportFocusJsonDouble(root, "scrollTop"))
					Else
						Await RestorePreviousViewportFocusStepAsync()
					End If
				Finally
					' Clearing the flag in Finally means a failed step does not block all later
					' wheel messages.
					_viewportFocusWheelBusy = False
				End Try
			End Using
		Catch ex As JsonException
		Catch ex As InvalidOperationException
		End Try
	End Sub

	Private Async Function ApplyViewportFocusZoomInAsync(
		anchorDocumentX As Double,
		anchorDocumentY As Double,
		currentScrollLeft As Double,
		currentScrollTop As Double) As Task
		If Not _viewportFocusModeEnabled Then Return

		Dim currentZoom As Integer = ZoomPercent
		' The zoom is clamped to MaximumZoomPercent. At the limit nextZoom equals currentZoom, so
		' the step returns before pushing history and zoom-outs stay balanced with zoom-ins.
		Dim nextZoom As Integer = Math.Min(MaximumZoomPercent, currentZoom + ZoomStepPercent)
		If nextZoom = currentZoom Then Return

		' The anchor is taken only on the first step of a sequence. Repeated zoom-ins therefore
		' keep centring the same document point.
		If Not _viewportFocusAnchorValid Then
			_viewportFocusAnchorDocumentX = anchorDocumentX
			_viewportFocusAnchorDocumentY = anchorDocumentY
			_viewportFocusAnchorValid = True
		End If

		' The snapshot holds the state from before this step, so one pop undoes exactly one step.
		_viewportFocusHistory.Push(New OMRViewportFocusSnapshot With {
			.ZoomPercent = currentZoom,
			.ScrollLeft = currentScrollLeft,
			.ScrollTop = currentScrollTop
		})

		ZoomPercent = nextZoom
		' The pause lets the new zoom reach the page before scroll positions are written.
		Await Task.Delay(35)
		Await CenterViewportFocusAnchorAsync()
	End Function

	Private Async Function RestorePreviousViewportFocusStepAsync() As Task
		If _viewportFocusHistory.Count = 0 Then Return

		Dim previous As OMRViewportFocusSnapshot = _viewportFocusHistory.Pop()
		ZoomPercent = previous.ZoomPercent
		Await Task.Delay(35)
		Await SetViewportFocusScrollAsync(previous.ScrollLeft, previous.ScrollTop)

		' Once the history is empty the anchor is invalidated, so the next zoom-in picks a fresh
		' point.
		If _viewportFocusHistory.Count = 0 Then
			_viewportFocusAnchorValid = False
		End If
	End Function

	Private Async Function CenterViewportFocusAnchorAsync() As Task
		If Not _viewportFocusAnchorValid OrElse
		   _webView Is Nothing OrElse
		   _webView.IsDisposed OrElse
		   _webView.CoreWebView2 Is Nothing Then
			Return
		End If

		' Invariant culture keeps '.' as the decimal separator. A comma would make the injected
		' script invalid.
		Dim anchorXText As String = _viewportFocusAnchorDocumentX.ToString(CultureInfo.InvariantCulture)
		Dim anchorYText As String = _viewportFocusAnchorDocumentY.ToString(CultureInfo.InvariantCulture)
		' Subtracting half the window centres the anchor. For example, anchor x 1200 in an
		' 800-pixel-wide window gives scrollLeft 800.
		Dim script As String =
			"(function(){" &
			"const s=document.scrollingElement||document.documentElement;" &
			"const x=" & anchorXText & ";" &
			"const y=" & anchorYText & ";" &
			"s.scrollLeft=x-(window.innerWidth/2);" &
			"s.scrollTop=y-(window.innerHeight/2);" &
			"return true;" &
			"})();"

		' A WebView disposed or not ready mid-call is ignored, and the step simply ends.
		Try
			Await _webView.CoreWebView2.ExecuteScriptAsync(script)
		Catch ex As ObjectDisposedException
		Catch ex As InvalidOperationException
		End Try
	End Function

	Private Async Function SetViewportFocusScrollAsync(scrollLeft As Double, scrollTop As Double) As Task
		If _webView Is Nothing OrElse
		   _webView.IsDisposed OrElse
		   _webView.CoreWebView2 Is Nothing Then
			Return
		End If

		Dim scrollLeftText As String = scrollLeft.ToString(CultureInfo.InvariantCulture)
		Dim scrollTopText As String = scrollTop.ToString(CultureInfo.InvariantCulture)
		Dim script As String =
			"(function(){" &
			"const s=document.scrollingElement||document.documentElement;" &
			"s.scrollLeft=" & scrollLeftText & ";" &
			"s.scrollTop=" & scrollTopText & ";" &
			"return true;" &
			"})();"

		Try
			Await _webView.CoreWebView2.ExecuteScriptAsync(script)
		Catch ex As ObjectDisposedException
		Catch ex As InvalidOperationException
		End Try
	End Function

#End Region

#Region "Measurement Guides"

	Private Async Sub MeasurementGuides_WebViewNavigationCompleted(sender As Object, e As CoreWebView2NavigationCompletedEventArgs)
		' A failed navigation skips the crosshair, and each successful one reapplies it to the new
		' document.
		If e Is Nothing OrElse Not e.IsSuccess Then Return

		Await ApplyMeasurementCrosshairToDocumentAsync()
	End Sub

	Private Async Function ApplyMeasurementCrosshairToDocumentAsync() As Task
		If _webView Is Nothing OrElse
		   _webView.IsDisposed OrElse
		   _webView.CoreWebView2 Is Nothing Then
			Return
		End If

		' The settings are serialized to JSON so the flag and colour strings reach the generated
		' script as a valid literal.
		Dim settingsJson As String = JsonSerializer.Serialize(New With {
			.crosshair = _measurementShowMouseCrosshair,
			.xColor = ColorToMeasurementCss(_measurementXAxisColor),
			.yColor = ColorToMeasurementCss(_measurementYAxisColor)
		})
		Dim script As String = BuildMeasurementCrosshairJavaScript(settingsJson)

		Try
			Await _webView.CoreWebView2.ExecuteScriptAsync(script)
		Catch ex As ObjectDisposedException
		Catch ex As InvalidOperationException
		End Try
	End Function

#End Region

End Class
