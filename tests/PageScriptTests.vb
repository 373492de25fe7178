Imports System.Diagnostics
Imports System.Net
Imports System.Text.Json
Imports System.Text.RegularExpressions

''' <summary>
''' The answer-sheet page scripts. The page OMRPageSurface builds runs with the designer's page script
''' in headless Chromium, a few pointer gestures are played on it, and the messages the script posts
''' are handed to the designer's own message handler, as WebView2 would hand them.
''' </summary>
Public Class PageScriptTests
    Implements IDisposable

    Private ReadOnly _host As Form
    Private ReadOnly _designer As UserControlOMRPageDesigner

    ' Records what the page posts, converts millimetres to pointer positions and plays gestures.
    Private Const Harness As String =
        "window.__posted=[];window.chrome={webview:{postMessage:function(m){window.__posted.push(JSON.stringify(m));}}};"
    ''' <summary>
    ''' The driver runs inside the scenario's function, after the page scripts have loaded. client()
    ''' maps a page position in SVG user units to viewport pixels through the SVG's screen matrix,
    ''' so scenarios use the layout's millimetres. fire() dispatches on the topmost element at that
    ''' point, or on the SVG itself, with pointer id 1 and the primary button. Its o argument adds
    ''' fields such as ctrlKey or shiftKey. drag() passes through the midpoint before the end, so
    ''' handlers see two moves. handle() returns a selection handle's centre from its cx and cy
    ''' attributes.
    ''' </summary>
    Private Const Driver As String =
        "const svg=document.getElementById('omrSvg');const ctm=svg.getScreenCTM();" &
        "function client(x,y){const p=svg.createSVGPoint();p.x=x;p.y=y;return p.matrixTransform(ctm);}" &
        "function fire(type,x,y,o){const c=client(x,y);const t=document.elementFromPoint(c.x,c.y)||svg;t.dispatchEvent(new PointerEvent(type,Object.assign({clientX:c.x,clientY:c.y,pointerId:1,button:0,bubbles:true,cancelable:true},o||{})));}" &
        "function click(x,y,o){fire('pointerdown',x,y,o);fire('pointerup',x,y,o);}" &
        "function drag(x1,y1,x2,y2,o){fire('pointerdown',x1,y1,o);fire('pointermove',(x1+x2)/2,(y1+y2)/2,o);fire('pointermove',x2,y2,o);fire('pointerup',x2,y2,o);}" &
        "function dblclick(x,y){const c=client(x,y);document.elementFromPoint(c.x,c.y).dispatchEvent(new MouseEvent('dblclick',{clientX:c.x,clientY:c.y,bubbles:true}));}" &
        "function handle(name){const h=document.querySelector('[data-runtime-selection-handle-name=""'+name+'""]');return {x:Number(h.getAttribute('cx')),y:Number(h.getAttribute('cy'))};}"

    ''' <summary>
    ''' The host form is found from the designer with FindForm. Dispose closes and disposes it with
    ''' the test class, so each test starts from a new designer.
    ''' </summary>
    Public Sub New()
        _designer = ShowPageDesigner()
        _host = _designer.FindForm()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _host.Close()
        _host.Dispose()
    End Sub

    ''' <summary>
    ''' The layout is read again on each access, so assertions see the state after the posted
    ''' messages were handled.
    ''' </summary>
    Private ReadOnly Property Layout As OMRTemplateLayoutDefinition
        Get
            Return _designer.PageSurface.CurrentLayout
        End Get
    End Property

    ''' <summary>
    ''' Messages go through PostPageMessage, the same path the page's postMessage takes once
    ''' PlayAndDeliver hands it on.
    ''' </summary>
    Private Sub Post(json As String)
        PostPageMessage(_designer, json)
    End Sub

    ''' <summary>
    ''' The bridge script comes from a Shared member reached by reflection, so no designer instance
    ''' is needed to build it.
    ''' </summary>
    Private Shared Function BridgeScript() As String
        Return CStr(CallMember(GetType(UserControlOMRPageDesigner), "BuildRuntimeDesignerMouseBridgeJavaScript"))
    End Function

    ''' <summary>
    ''' The measurement-tool script is built by this designer for the given options JSON.
    ''' </summary>
    Private Function MeasurementScript(optionsJson As String) As String
        Return CStr(CallMember(_designer, "BuildRuntimeMeasurementToolsJavaScript", optionsJson))
    End Function

    ''' <summary>
    ''' Runs the designer's current page with the given page scripts and scenario in headless
    ''' Chromium and returns what the scenario leaves in window.__result (by default the posted
    ''' messages, as JSON texts).
    ''' </summary>
    Private Function RunPage(scripts As String, scenario As String) As JsonElement
        ' Each run gets its own temp folder for the page and the Chromium profile, so runs share
        ' no files.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "omr-page-script-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            ' The scripts go in just before the closing body tag. The harness comes first, so the
            ' fake chrome.webview exists when the page scripts load. The scenario runs inside a
            ' function, so its const and let names stay local. A scenario may replace
            ' window.__result. Its final value is written as JSON into a pre element with id
            ' result, which then appears in the dumped DOM.
            Dim injected As String = "<script>" & Harness & "</script><script>" & scripts & "</script><script>(function(){" & Driver &
                "window.__result=window.__posted;" & scenario &
                "const pre=document.createElement('pre');pre.id='result';pre.textContent=JSON.stringify(window.__result);document.body.appendChild(pre);})();</script></body>"
            Dim pagePath As String = Path.Combine(folder, "page.html")
            File.WriteAllText(pagePath, _designer.PageSurface.BuildHtmlDocument().Replace("</body>", injected))
            ' --dump-dom makes headless Chromium print the DOM after the page has loaded and then
            ' exit. The window size fixes the viewport that elementFromPoint hit-tests against.
            ' The profile lives inside the temp folder, so it is deleted with it.
            Dim start As New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-background-networking --no-first-run --window-size=1200,1400 --user-data-dir=""" & Path.Combine(folder, "profile") & """ --dump-dom ""file://" & pagePath & """") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using browser As Process = Process.Start(start)
                ' Standard error is read and dropped, so a full error pipe cannot stall Chromium
                ' while standard output is read to its end.
                AddHandler browser.ErrorDataReceived, Sub(s, e)
                                                      End Sub
                browser.BeginErrorReadLine()
                ' ReadToEnd returns once Chromium closes standard output, which is after the DOM
                ' dump.
                Dim dom As String = browser.StandardOutput.ReadToEnd()
                browser.WaitForExit(60000)
                ' Singleline lets the lazy match cross line breaks. If a scenario throws before
                ' its last statement, no pre is written and the assertion fails.
                Dim match As Match = Regex.Match(dom, "<pre id=""result"">(.*?)</pre>", RegexOptions.Singleline)
                Assert.True(match.Success, "Chromium did not run the page scenario.")
                ' The dump escapes the pre's text as HTML, so it is decoded before parsing. Clone
                ' keeps the returned element independent of the JsonDocument.
                Return JsonDocument.Parse(WebUtility.HtmlDecode(match.Groups(1).Value)).RootElement.Clone()
            End Using
        Finally
            Try
                ' A folder that cannot be removed stays in the temp folder instead of failing the
                ' test. Only IOException is caught.
                Directory.Delete(folder, True)
            Catch ex As IOException
            End Try
        End Try
    End Function

    ''' <summary>Plays the scenario with the page script and hands every posted message to the designer.</summary>
    Private Function PlayAndDeliver(scenario As String) As List(Of String)
        Dim messages As New List(Of String)()
        ' Each posted text is recorded and delivered in the order the page posted it, so each
        ' message acts on the state the earlier ones left.
        For Each message As JsonElement In RunPage(BridgeScript(), scenario).EnumerateArray()
            messages.Add(message.GetString())
            Post(message.GetString())
        Next
        Return messages
    End Function

    ''' <summary>A 30 x 20 mm shape at (20, 20), a line (20, 100)-(80, 100) and a text at (20, 150), placed through the host's own messages.</summary>
    Private Sub PlaceShapeLineAndText()
        ' The shape spans 20–50 by 20–40 mm, so later scenarios click or drag it at its centre
        ' (35, 30).
        Post("{""type"":""runtimeDesignerShape"",""eventName"":""draw-end"",""objectId"":""s1"",""left"":20,""top"":20,""width"":30,""height"":20}")
        ' The line's midpoint (50, 100) is where later scenarios grab it.
        Post("{""type"":""runtimeDesignerLine"",""eventName"":""draw-end"",""objectId"":""l1"",""x1"":20,""y1"":100,""x2"":80,""y2"":100}")
        ' The text spans 20–60 mm across from top 150, so (25, 152) falls on it.
        Post("{""type"":""runtimeDesignerText"",""eventName"":""create"",""objectId"":""t1"",""left"":20,""top"":150,""width"":40}")
    End Sub

    <Fact>
    Public Sub PlacingObjectsWithTheToolsCreatesThem()
        ' The Image tool places the picture the host prepared when the tool was chosen.
        SetField(_designer, "_pendingImageDataBase64", "iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8z8BQDwAEhQGAhKmMIQAAAABJRU5ErkJggg==")
        ' The pending picture's pixel size is set with its data. The assertion on the image checks
        ' only where its centre lands.
        SetField(_designer, "_pendingImagePixelWidth", 2)
        SetField(_designer, "_pendingImagePixelHeight", 1)

        ' Each tool is chosen through the page's own function before its gesture. Click tools
        ' create at the pointer, and the Shape and Line tools take their extent from the drag.
        PlayAndDeliver(
            "setOmrRuntimeDesignerTool('Image');click(100,150);" &
            "setOmrRuntimeDesignerTool('Shape');drag(100,200,130,220);" &
            "setOmrRuntimeDesignerTool('Line');drag(20,250,80,250);" &
            "setOmrRuntimeDesignerTool('Text');click(20,270);" &
            "setOmrRuntimeDesignerTool('BubbleGroup');click(30,40);" &
            "setOmrRuntimeDesignerTool('MachineCode');click(150,60);" &
            "setOmrRuntimeDesignerTool('PinkProbe');click(100,100);")

        ' The drag from (100, 200) to (130, 220) gives left 100, top 200 and a 30 x 20 size. The
        ' name prefix tells this shape apart from the PinkProbe one, which also lands in Shapes.
        Dim shape As OMRShapeLayoutItem = Layout.Shapes.Single(Function(s) s.Name.StartsWith("Shape_", StringComparison.Ordinal))
        Assert.Equal({100.0R, 200.0R, 30.0R, 20.0R}, {shape.LeftMm, shape.TopMm, shape.WidthMm, shape.HeightMm})
        Assert.Single(Layout.Shapes, Function(s) s.Name.StartsWith("PinkProbe_", StringComparison.Ordinal))
        Dim line As OMRLineLayoutItem = Layout.Lines.Single()
        Assert.Equal({20.0R, 250.0R, 80.0R, 250.0R}, {line.StartXmm, line.StartYmm, line.EndXmm, line.EndYmm})
        Assert.Equal(270.0R, Layout.Texts.Single().TopMm)
        Assert.Single(Layout.BubbleGrids)
        Dim code As OMRMachineCodeLayoutItem = Layout.MachineCodes.Single()
        ' The machine code is centred on the click: 150 − 14 and 60 − 14 give (136, 46), a 28 mm
        ' square.
        Assert.Equal({136.0R, 46.0R}, {code.LeftMm, code.TopMm})
        Dim image As OMRImageLayoutItem = Layout.Images.Single()
        ' The image's centre, left plus half its width and top plus half its height, equals the
        ' click point whatever size it gets.
        Assert.Equal({100.0R, 150.0R}, {image.LeftMm + image.WidthMm / 2, image.TopMm + image.HeightMm / 2})
    End Sub

    <Fact>
    Public Sub SelectingMovingAndResizingOnThePageChangesTheLayout()
        PlaceShapeLineAndText()
        ' Created at (150, 50), the 28 mm code starts at (136, 36). The later drag from (150, 50)
        ' grabs it.
        Post("{""type"":""runtimeDesignerMachineCode"",""eventName"":""create"",""x"":150,""y"":50}")
        Dim code As OMRMachineCodeLayoutItem = Layout.MachineCodes.Single()
        _designer.AddStandardRegistrationMarks()
        ' The mark with the smallest left + top is the one nearest the top-left corner. The
        ' scenario grabs it 4 mm in from its left and top. Invariant culture keeps a decimal point
        ' in the script text.
        Dim mark As OMRRegistrationMarkLayoutItem = Layout.RegistrationMarks.OrderBy(Function(m) m.TopMm + m.LeftMm).First()
        Dim markStart As Double() = {mark.LeftMm, mark.TopMm}
        Dim markCenter As String = (mark.LeftMm + 4).ToString(Globalization.CultureInfo.InvariantCulture) & "," & (mark.TopMm + 4).ToString(Globalization.CultureInfo.InvariantCulture)

        ' Trace: click(35,30) selects s1. The drag adds 10 and 10 to reach (30, 30), and the se
        ' handle adds 10 and 5 for 40 x 25. The line moves down 10 to y 110, then its end handle
        ' adds 10 to end x. The text moves to (30, 160). The code moves from (136, 36) to (146,
        ' 46), then its se handle resizes it. The mark moves by 10 and 5.
        Dim messages As List(Of String) = PlayAndDeliver(
            "click(35,30);" &
            "drag(35,30,45,40);" &
            "let h=handle('se');drag(h.x,h.y,h.x+10,h.y+5);" &
            "drag(50,100,50,110);" &
            "h=handle('end');drag(h.x,h.y,h.x+10,h.y);" &
            "drag(25,152,35,162);" &
            "drag(150,50,160,60);" &
            "h=handle('se');drag(h.x,h.y,h.x+10,h.y+5);" &
            "drag(" & markCenter & "," & (mark.LeftMm + 14).ToString(Globalization.CultureInfo.InvariantCulture) & "," & (mark.TopMm + 9).ToString(Globalization.CultureInfo.InvariantCulture) & ");")

        ' The first posted message is the plain select of s1, sent before any move.
        Assert.Equal("{""type"":""runtimeDesignerShape"",""eventName"":""select"",""objectId"":""s1""}", messages(0))
        Dim shape As OMRShapeLayoutItem = Layout.Shapes.Single()
        Assert.Equal({30.0R, 30.0R, 40.0R, 25.0R}, {shape.LeftMm, shape.TopMm, shape.WidthMm, shape.HeightMm})
        Dim line As OMRLineLayoutItem = Layout.Lines.Single()
        Assert.Equal({20.0R, 110.0R, 90.0R, 110.0R}, {line.StartXmm, line.StartYmm, line.EndXmm, line.EndYmm})
        Dim text As OMRTextLayoutItem = Layout.Texts.Single()
        Assert.Equal({30.0R, 160.0R}, {text.LeftMm, text.TopMm})
        ' A QR code stays square: the 38 x 33 drag gives 33 x 33.
        Assert.Equal({146.0R, 46.0R, 33.0R, 33.0R}, {code.LeftMm, code.TopMm, code.WidthMm, code.HeightMm})
        ' The mark moves by exactly the drag offset. As the last object dragged, it is also the
        ' designer's selection.
        Assert.Equal({markStart(0) + 10, markStart(1) + 5}, {mark.LeftMm, mark.TopMm})
        Assert.Equal(mark.Id, _designer.SelectedRuntimeDesignerObjectId)
    End Sub

    <Fact>
    Public Sub MultiSelectionAndClearingReachTheDesigner()
        PlaceShapeLineAndText()
        Dim reported As New List(Of String)()
        Dim cleared As Integer = 0
        ' Each reported selection set is recorded as its ids joined with commas, and clears are
        ' counted.
        AddHandler _designer.RuntimeDesignerMultiSelectionChanged, Sub(s, e) reported.Add(String.Join(",", e.SelectedObjectIds))
        AddHandler _designer.RuntimeDesignerSelectionCleared, Sub(s, e) cleared += 1

        PlayAndDeliver(
            "setOmrRuntimeDesignerTool('MultiSelect');click(35,30);click(50,100);" &
            "setOmrRuntimeDesignerTool('Select');click(35,30,{ctrlKey:true});" &
            "click(150,250);" &
            "setOmrRuntimeDesignerTool('MultiSelect');drag(5,5,100,120);")

        ' MultiSelect clicks add s1 and then l1. The Ctrl click under Select toggles s1 off,
        ' leaving l1. The empty spot (150, 250) clears once. The marquee (5,5)–(100,120) encloses
        ' s1 and the line at y 100, but not the text at y 150.
        Assert.Equal({"s1", "s1,l1", "l1", "s1,l1"}, reported)
        Assert.Equal(1, cleared)
    End Sub

    <Fact>
    Public Sub StackedObjectsAreReachedByClickingAgainAndLockedOnesDoNotMove()
        Post("{""type"":""runtimeDesignerShape"",""eventName"":""draw-end"",""objectId"":""under"",""left"":20,""top"":20,""width"":30,""height"":20}")
        ' Point (30, 30) lies inside both shapes: under spans 20–50 by 20–40, and over spans 25–55
        ' by 25–45.
        Post("{""type"":""runtimeDesignerShape"",""eventName"":""draw-end"",""objectId"":""over"",""left"":25,""top"":25,""width"":30,""height"":20}")
        Post("{""type"":""runtimeDesignerMachineCode"",""eventName"":""create"",""x"":150,""y"":50}")
        ' The locked code sits at (136, 36), so the drag from (150, 50) starts on it.
        Layout.MachineCodes.Single().IsLocked = True
        ' The frame is added to the layout directly. Its left edge at x 5 is what click(5,150)
        ' hits.
        Layout.Frames.Add(New OMRFrameLayoutItem() With {.Id = "f1", .Name = "Frame_001", .LeftMm = 5, .TopMm = 5, .WidthMm = 200, .HeightMm = 287, .BorderWidthMm = 0.35, .BorderColorArgb = Color.Black.ToArgb(), .Opacity = 100, .IsVisible = True})

        Dim messages As List(Of String) = PlayAndDeliver("click(30,30);click(30,30);drag(150,50,170,70);click(5,150);")

        ' The first click picks the top object, over, and the second click on the same spot
        ' reaches under. The drag on the locked code posts only a selection clear. The click on
        ' the frame edge selects f1.
        Assert.Equal({"{""type"":""runtimeDesignerShape"",""eventName"":""select"",""objectId"":""over""}",
                      "{""type"":""runtimeDesignerShape"",""eventName"":""select"",""objectId"":""under""}",
                      "{""type"":""runtimeDesignerSelectionCleared""}",
                      "{""type"":""runtimeDesignerFrame"",""eventName"":""select"",""objectId"":""f1""}"}, messages)
        ' 136 is the code's left before the drag, so the locked code did not move.
        Assert.Equal(136.0R, Layout.MachineCodes.Single().LeftMm)
        Assert.Equal("f1", _designer.SelectedRuntimeDesignerObjectId)
    End Sub

    <Fact>
    Public Sub MoveAndResizeToolsReportTheirAxisAndShiftLocksTheMove()
        PlaceShapeLineAndText()
        Dim axes As New List(Of String)()
        AddHandler _designer.RuntimeMoveAxisChanged, Sub(s, e) axes.Add("move " & e.Axis)
        AddHandler _designer.RuntimeResizeAxisChanged, Sub(s, e) axes.Add("resize " & e.Axis)

        ' The Shift drag from (35,30) to (55,33) is 20 across and 3 down. Locked to x, the shape
        ' moves 20 right and keeps top 20. The s handle then pulled down 6 changes only the
        ' height, from 20 to 26.
        PlayAndDeliver("__omrSetRuntimeMoveToolEnabled(true);__omrSetRuntimeResizeToolEnabled(true);drag(35,30,55,33,{shiftKey:true});" &
                       "const h=handle('s');drag(h.x,h.y,h.x,h.y+6);")

        ' Each tool reports its axis during its drag and resets on release: move to inactive,
        ' resize to none.
        Assert.Equal({"move x", "move inactive", "resize y", "resize none"}, axes)
        Dim shape As OMRShapeLayoutItem = Layout.Shapes.Single()
        Assert.Equal({40.0R, 20.0R, 30.0R, 26.0R}, {shape.LeftMm, shape.TopMm, shape.WidthMm, shape.HeightMm})
    End Sub

    <Fact>
    Public Sub DoubleClickingRequestsTheGridAndTextBlockEditors()
        Post("{""type"":""runtimeDesignerBubbleGrid"",""eventName"":""create"",""x"":30,""y"":40}")
        Dim grid As OMRBubbleGridLayoutItem = Layout.BubbleGrids.Single()
        Dim requested As String = Nothing
        AddHandler _designer.RuntimeDesignerBubbleGridEditRequested, Sub(s, e) requested = e.ObjectId

        Post("{""type"":""runtimeDesignerText"",""eventName"":""create"",""objectId"":""t1"",""left"":20,""top"":250,""width"":40}")
        ' The flag is set on the layout item, so the page built by the next RunPage renders the
        ' text as a text block.
        Layout.Texts.Single().IsTextBlock = True

        ' The double-click lands 1 mm inside the grid's top-left corner.
        PlayAndDeliver("dblclick(" & (grid.LeftMm + 1).ToString(Globalization.CultureInfo.InvariantCulture) & "," & (grid.TopMm + 1).ToString(Globalization.CultureInfo.InvariantCulture) & ");")
        ' The text-block editor is modal, so its request is only read, not delivered.
        Dim textBlockRequest As String = RunPage(BridgeScript(), "dblclick(25,252);").EnumerateArray().Single().GetString()

        Assert.Equal(grid.Id, requested)
        Assert.Equal("{""type"":""runtimeDesignerRichTextEdit"",""objectId"":""t1""}", textBlockRequest)
    End Sub

    <Fact>
    Public Sub DraggingABubbleMovesItsGridAndClickingItSelectsIt()
        Post("{""type"":""runtimeDesignerBubbleGrid"",""eventName"":""create"",""x"":30,""y"":40}")
        Dim grid As OMRBubbleGridLayoutItem = Layout.BubbleGrids.Single()
        ' The first bubble's centre is where the drag starts, so the gesture begins on a bubble
        ' rather than on empty grid area.
        Dim bubble As OMRBubbleLayoutItem = grid.BubbleItems.First()
        Dim gridStart As Double() = {grid.LeftMm, grid.TopMm}
        Dim center As String = bubble.CenterXMm.ToString(Globalization.CultureInfo.InvariantCulture) & "," & bubble.CenterYMm.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim selected As New List(Of String)()
        AddHandler _designer.RuntimeDesignerObjectSelected, Sub(s, e) selected.Add(e.ObjectType & " " & e.ObjectId)

        ' The bubble is dragged 10 mm across and down, then clicked where it landed.
        PlayAndDeliver("const c=[" & center & "];drag(c[0],c[1],c[0]+10,c[1]+10);click(c[0]+10,c[1]+10);")

        ' Dragging a bubble selects and moves its whole grid. A later click on the bubble selects
        ' the bubble itself.
        Assert.Equal({"Bubble Grid " & grid.Id, "Bubble " & bubble.Id}, selected)
        ' The grid's corner moves by the same 10 mm as the dragged bubble.
        Assert.Equal({gridStart(0) + 10, gridStart(1) + 10}, {grid.LeftMm, grid.TopMm})
    End Sub

    <Theory>
    <InlineData(OMRTextAlignment.Start)>
    <InlineData(OMRTextAlignment.End)>
    Public Sub RightToLeftTextStaysInsideItsBox(alignment As OMRTextAlignment)
        Post("{""type"":""runtimeDesignerText"",""eventName"":""create"",""objectId"":""t1"",""left"":20,""top"":150,""width"":40}")
        Dim text As OMRTextLayoutItem = Layout.Texts.Single()
        text.Text = "نص عربي"
        text.TextDirection = OMRTextDirection.RightToLeft
        text.TextAlignment = alignment

        ' No page script is added, so the bounding box measures only the text as the built
        ' document renders it, in SVG user units.
        Dim result As JsonElement = RunPage(String.Empty,
            "const b=document.querySelector('[data-runtime-object=""text""]').getBBox();window.__result=[b.x,b.x+b.width];")

        ' A half-millimetre tolerance is allowed on the outer side of each edge.
        Assert.InRange(result(0).GetDouble(), text.LeftMm - 0.5R, text.LeftMm + text.WidthMm)
        Assert.InRange(result(1).GetDouble(), text.LeftMm, text.LeftMm + text.WidthMm + 0.5R)
    End Sub

    <Fact>
    Public Sub PageScriptsDefineEveryFunctionTheHostCalls()
        Dim names As String() = {"setOmrRuntimeDesignerTool", "selectOmrRuntimeDesignerObject", "clearOmrRuntimeDesignerObjectSelection",
            "setOmrRuntimeDesignerObjectSelectionSet", "previewOmrRuntimeDesignerFrameNumericProperty", "previewOmrRuntimeDesignerShapeNumericProperties",
            "previewOmrRuntimeDesignerTextNumericProperties", "__omrSetRuntimeResizeToolEnabled", "__omrSetRuntimeMoveToolEnabled",
            "__omrRefreshRuntimeMoveVisual", "__omrRefreshRuntimeOfficialCursor", "__omrRefreshRuntimeMultiSelectCursor",
            "drawSelectionFrameForVisual", "__omrMeasurementToolsClearLastV1", "__omrMeasurementToolsClearAllV1"}

        ' The inserted closing and opening tags split the two scripts into separate script
        ' elements. The filter returns every name not defined as a function on window, so an empty
        ' array means all are defined.
        Dim result As JsonElement = RunPage(BridgeScript() & "</script><script>" & MeasurementScript("{""mode"":0}"),
            "window.__result=" & JsonSerializer.Serialize(names) & ".filter(function(n){return typeof window[n]!=='function';});")

        Assert.Equal(0, result.GetArrayLength())
    End Sub

    <Fact>
    Public Sub NumericPreviewMovesTheShapeAndItsSelectionFrame()
        PlaceShapeLineAndText()

        ' The shape is selected first, so a selection frame exists for the preview to move. The
        ' shape's screen rectangle is mapped back through the inverse screen matrix and rounded to
        ' 0.1 mm to absorb pixel rounding.
        Dim result As JsonElement = RunPage(BridgeScript(),
            "selectOmrRuntimeDesignerObject('s1');previewOmrRuntimeDesignerShapeNumericProperties('s1',50,60,20,10,0,0.5,100);" &
            "const r=document.querySelector('[data-runtime-object=""shape""]').getBoundingClientRect();const p=svg.createSVGPoint();p.x=r.left;p.y=r.top;const q=p.matrixTransform(ctm.inverse());" &
            "const f=document.querySelector('#__omrRuntimeDesignerSelectionFrame rect');" &
            "window.__result=[Math.round(q.x*10)/10,Math.round(q.y*10)/10,Number(f.getAttribute('x')),Number(f.getAttribute('width'))];")

        ' Left 50 and top 60 come from the preview values, and the frame's x 50 and width 20 show
        ' the frame followed.
        Assert.Equal({50.0R, 60.0R, 50.0R, 20.0R}, result.EnumerateArray().Select(Function(v) v.GetDouble()).ToArray())
    End Sub

    <Fact>
    Public Sub MeasurementToolsMeasureAndClear()
        ' Mode 1 turns the measuring click tool on, with the horizontal centre line on and the
        ' vertical one off.
        Dim options As String = "{""mode"":1,""hCenter"":true,""vCenter"":false,""display"":2,""color"":""#ff0000""}"

        ' The two clicks measure from (20,20) to (50,60): 30 across and 40 down, 50 mm straight.
        Dim result As JsonElement = RunPage(BridgeScript() & "</script><script>" & MeasurementScript(options),
            "click(20,20);click(50,60);" &
            "const label=document.querySelector('[data-measurement-overlay] text').textContent;" &
            "const centers=document.querySelectorAll('[data-measurement-centers] line').length;" &
            "__omrMeasurementToolsClearLastV1();" &
            "window.__result=[label,String(centers),String(document.querySelectorAll('[data-measurement-overlay]').length),String(window.__posted.length)];")

        ' The label gives the 50 mm distance and its 30 and 40 mm parts. Only hCenter is on, so
        ' there is one centre line. Clear-last removes the sole overlay. The tool posted nothing
        ' to the host.
        Assert.Equal({"50.0 mm (23.8%)  X 30.0 mm (14.3%)  Y 40.0 mm (13.5%)", "1", "0", "0"}, result.EnumerateArray().Select(Function(v) v.GetString()).ToArray())
    End Sub

End Class
