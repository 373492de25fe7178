Imports System.Diagnostics
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Web.WebView2.Core

''' <summary>
''' The question paper editor page (BuildHtmlDocument) against its host: the pages it holds, the
''' functions the host calls in it, and the messages it posts as the host's handler takes them.
''' </summary>
Public Class QuestionPaperEditorPageTests

    ''' <summary>
    ''' Reaches the private BuildHtmlDocument through CallMember by reflection. The result is the
    ''' whole HTML document as one string, which every test below either searches with regexes or
    ''' runs in Chromium.
    ''' </summary>
    Private Shared Function BuildPage(designer As UserControlQuestionPaperDesigner) As String
        Return CStr(CallMember(designer, "BuildHtmlDocument"))
    End Function

    ''' <summary>Hands a message to the host's WebMessageReceived handler as WebView2 delivers it.</summary>
    Private Shared Sub Deliver(designer As UserControlQuestionPaperDesigner, messageJson As String)
        ' Passes Nothing as the sender and an event-args object built from the JSON text.
        ' CallMember picks the handler by its name and its two parameters, so anything the handler
        ' throws comes back wrapped in a TargetInvocationException.
        CallMember(designer, "CoreWebView2_WebMessageReceived", Nothing, New CoreWebView2WebMessageReceivedEventArgs(messageJson))
    End Sub

    ''' <summary>
    ''' Each question-page section carries its editor HTML base64-encoded in data-initial-html. The
    ''' lazy .*? with Singleline keeps each match inside one section, so the list has one entry per
    ''' section, in page order. UTF-8 decoding keeps non-ASCII text intact.
    ''' </summary>
    Private Shared Function DecodedEditors(page As String) As List(Of String)
        Return Regex.Matches(page, "<section class=""question-page[^>]*>.*?data-initial-html=""([^""]*)"".*?</section>", RegexOptions.Singleline).
            Cast(Of Match)().Select(Function(m) Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(1).Value))).ToList()
    End Function

    ''' <summary>The host's own sources, found beside this test file's folder.</summary>
    Private Shared Function HostSources(<CallerFilePath> Optional testFile As String = "") As String
        ' CallerFilePath gives this test file's compile-time path, for example
        ' root/tests/QuestionPaperEditorPageTests.vb. Two GetDirectoryName calls climb to root,
        ' and the sources are read from root/src. Every matching UserControlQuestionPaperDesigner
        ' file except the one ending in .HtmlDocument.vb is joined with line feeds.
        Dim src = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(testFile)), "src")
        Return String.Join(vbLf, Directory.GetFiles(src, "UserControlQuestionPaperDesigner*.vb").
            Where(Function(f) Not f.EndsWith(".HtmlDocument.vb", StringComparison.Ordinal)).Select(AddressOf File.ReadAllText))
    End Function

    ''' <summary>
    ''' After AddNewPage the model has two pages, so each per-page setting below is expected exactly
    ''' twice in the page.
    ''' </summary>
    <Fact>
    Public Sub PageHoldsEveryModelPageWithItsContentAndSettings()
        Using designer = NewQuestionPaperDesigner()
            designer.AddNewPage()
            designer.DocumentModel.Pages(0).EditorHtml = "<p>First page — السؤال الأول</p>"
            designer.DocumentModel.Pages(1).EditorHtml = "<p>Second page</p>"
            designer.DocumentModel.PageBorderSettings.Style = QuestionPaperPageBorderStyle.Dashed
            designer.DocumentPageBackgroundColor = Color.FromArgb(250, 240, 230)
            ' The settings method is private and is invoked by reflection with Flags.
            ' WatermarkText holds angle brackets so the test can check that the page escapes them,
            ' and ShowAnswersInDesign False should put a hiding class on the body.
            GetType(UserControlQuestionPaperDesigner).GetMethod("ApplyQuestionPaperAnswerWatermarkSettings", Flags).Invoke(designer, New Object() {
                New QuestionPaperAnswerWatermarkSettings With {.ShowAnswersInDesign = False, .ShowWatermark = True, .WatermarkText = "Answer <Key>", .WatermarkFontSizePt = 40, .WatermarkOpacityPercent = 20}})

            Dim page = BuildPage(designer)
            ' The em dash and the Arabic text survive the round trip through base64 and UTF-8
            ' unchanged.
            Assert.Equal(New String() {"<p>First page — السؤال الأول</p>", "<p>Second page</p>"}, DecodedEditors(page).ToArray())
            Assert.Equal(2, Regex.Matches(page, "class=""question-page-border-line""[^>]*dashed").Count)
            ' Color 250,240,230 is written as uppercase hex: 250 is FA, 240 is F0 and 230 is E6,
            ' giving #FAF0E6 once per page.
            Assert.Equal(2, Regex.Matches(page, "background-color:#FAF0E6").Count)
            ' The watermark text appears HTML-escaped, so Answer <Key> becomes Answer &lt;Key&gt;.
            Assert.Equal(2, Regex.Matches(page, "qp-document-watermark[^>]*>Answer &lt;Key&gt;<").Count)
            Assert.Contains("<body class=""qp-hide-design-answers"">", page)

            ' The print preview reads the same sections back.
            Assert.Contains("<p>Second page</p>", designer.BuildQuestionPaperPrintPreviewHtml())
        End Using
    End Sub

    <Fact>
    Public Sub EveryFunctionTheHostCallsIsDefinedInThePage()
        Dim sources = HostSources()
        ' Names are gathered in two ways. The first is window.<name> calls whose name starts with
        ' one of three prefixes. The second is any identifier the host guards with typeof
        ' name==='function'. Distinct removes names found both ways.
        Dim called = Regex.Matches(sources, "window\.((?:questionPaper|setTrueFalse|refreshQuestionPaper)\w+)").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value).
            Concat(Regex.Matches(sources, "typeof (\w+)==='function'").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)).
            Distinct().ToList()
        ' The floor of 40 keeps the check below from passing vacuously if the regexes stop
        ' matching the host sources.
        Assert.True(called.Count >= 40, "Only " & called.Count & " page functions found in the host.")

        Using designer = NewQuestionPaperDesigner()
            Dim page = BuildPage(designer)
            ' A name counts as defined only where the page assigns it literally as window.name=
            ' with no space before the equals sign.
            Dim missing = called.Where(Function(name) Not page.Contains("window." & name & "=")).ToList()
            Assert.Empty(missing)
        End Using
    End Sub

    <Fact>
    Public Sub EditorChangedUpdatesThePageAndHistoryCommandUndoesIt()
        Using designer = NewQuestionPaperDesigner()
            designer.AddNewPage()
            ' This message stands for typing on page 1. Its historyDescription labels the undo
            ' entry, and its merge key lets later typing messages join that entry.
            Deliver(designer, "{""type"":""editorChanged"",""pageIndex"":1,""html"":""<p>typed</p>"",""historyDescription"":""Typing"",""historyMergeKey"":""typing:1""}")
            Assert.Equal("<p>typed</p>", designer.DocumentModel.Pages(1).EditorHtml)
            Assert.Equal("Typing", designer.GetUndoHistoryDescriptions()(0))

            Deliver(designer, "{""type"":""historyCommand"",""command"":""undo""}")
            ' Undo brings back <p><br></p>, the content page 1 held right after AddNewPage and
            ' before the typing message.
            Assert.Equal("<p><br></p>", designer.DocumentModel.Pages(1).EditorHtml)
            Assert.True(designer.CanRedo)
            ' The undone state is what the next editor page shows.
            Assert.Equal("<p><br></p>", DecodedEditors(BuildPage(designer))(1))
        End Using
    End Sub

    <Fact>
    Public Sub SelectPageAndOverflowMoveTheCurrentPage()
        Using designer = NewQuestionPaperDesigner()
            designer.AddNewPage()
            designer.AddNewPage()
            ' With three pages, index 1 is the middle page.
            Deliver(designer, "{""type"":""selectPage"",""pageIndex"":1}")
            Assert.Equal(1, designer.CurrentPageIndex)
            ' The current section gets the current-page class, written immediately before its
            ' data-page-index attribute.
            Assert.Contains(" current-page"" data-page-index=""1""", BuildPage(designer))

            ' Out-of-range pages are ignored.
            Deliver(designer, "{""type"":""selectPage"",""pageIndex"":7}")
            ' Three pages give indexes 0 to 2, so index 7 leaves the current page at 1.
            Assert.Equal(1, designer.CurrentPageIndex)

            ' The overflow message carries the full list of page contents. Two entries replace the
            ' three-page model with exactly two pages, and an empty merge key is accepted.
            Deliver(designer, "{""type"":""editorOverflow"",""pages"":[""<p>a</p>"",""<p>b</p>""],""pageIndex"":1,""historyDescription"":""Typing"",""historyMergeKey"":""""}")
            Assert.Equal(New String() {"<p>a</p>", "<p>b</p>"}, designer.DocumentModel.Pages.Select(Function(p) p.EditorHtml).ToArray())
            Assert.Equal(1, designer.CurrentPageIndex)
        End Using
    End Sub

    <Fact>
    Public Sub ToolbarPlacementIsKeptForTheNextPage()
        Using designer = NewQuestionPaperDesigner()
            ' The negative left offset of -12 is stored as 0, while the top of 40 is kept as sent.
            Deliver(designer, "{""type"":""toolbarPlacement"",""dock"":""left"",""orientation"":""vertical"",""left"":-12,""top"":40}")
            Dim page = BuildPage(designer)
            Assert.Contains("data-dock=""left"" data-orientation=""vertical"" data-left=""0"" data-top=""40""", page)
        End Using
    End Sub

    ''' <summary>
    ''' Runs the page in headless Chromium (Debian's package) with script after the page's own, its
    ''' posts collected; the script hands its result object to done(r). Nothing without Chromium.
    ''' </summary>
    Private Shared Function RunInChromium(designer As UserControlQuestionPaperDesigner, script As String) As JsonDocument
        ' Takes the first of the two paths that exists as a file.
        Dim browser = {"/usr/bin/chromium", "/usr/bin/chromium-browser"}.FirstOrDefault(AddressOf IO.File.Exists)
        ' Callers treat Nothing as "no browser" and return without asserting.
        If browser Is Nothing Then Return Nothing
        ' The harness replaces chrome.webview.postMessage with a collector. done() adds the
        ' collected posts to the result and writes it as JSON into pre#qpResult. The caller's
        ' script runs inside the harness function, so its consts stay local.
        Dim harness = "<script>(function(){const posted=[];window.chrome=window.chrome||{};window.chrome.webview={postMessage:function(m){posted.push(m);}};" &
            "function done(r){r.posted=posted;const pre=document.createElement('pre');pre.id='qpResult';pre.textContent=JSON.stringify(r);document.body.appendChild(pre);}" &
            script & "})();</script>"
        ' A GUID in "N" format, which has no dashes, gives each run its own temporary file.
        Dim file = Path.Combine(Path.GetTempPath(), "qp-editor-" & Guid.NewGuid().ToString("N") & ".html")
        ' Inserting the harness just before </body> makes it run after the page's own scripts.
        IO.File.WriteAllText(file, BuildPage(designer).Replace("</body>", harness & "</body>"), Encoding.UTF8)
        Dim dom As String
        Try
            ' --virtual-time-budget=5000 lets up to five seconds of page timers run before
            ' --dump-dom prints the final DOM. This is what lets the one-second setTimeout used in
            ' the typing test fire.
            Using run = Process.Start(New ProcessStartInfo(browser, "--headless --no-sandbox --disable-gpu --virtual-time-budget=5000 --dump-dom file://" & file) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
                ' Standard output is read to the end before waiting for exit, so a full output
                ' pipe cannot stall the browser process.
                dom = run.StandardOutput.ReadToEnd()
                run.WaitForExit(60000)
            End Using
        Finally
            ' The Finally block removes the temporary file even when the process fails to start.
            IO.File.Delete(file)
        End Try
        ' The pre's text is HTML-escaped in the dumped DOM, and HtmlDecode restores the JSON. If
        ' done never ran, the match is empty and JsonDocument.Parse throws, which fails the test.
        Return JsonDocument.Parse(Net.WebUtility.HtmlDecode(Regex.Match(dom, "<pre id=""qpResult"">(.*?)</pre>", RegexOptions.Singleline).Groups(1).Value))
    End Function

    ''' <summary>Calls a few host functions in the page run in Chromium and hands what it posted back to the host.</summary>
    <Fact>
    Public Sub PageRunInChromiumPostsWhatTheHostTakes()
        Using designer = NewQuestionPaperDesigner()
            designer.DocumentModel.Pages(0).EditorHtml = "<p>Intro</p>"
            ' A TrueFalse question-bank block for question 42, part 1, whose answer code P1=T
            ' marks True as correct.
            Dim block = "<div class=""qp-question-bank-block"" data-question-type=""TrueFalse"" data-source-question-id=""42"" data-source-part-number=""1"" data-correct-answer-code=""P1=T""><p class=""qp-question-bank-stem qp-question-bank-true-false-stem"">1. Sky is blue <span class=""qp-question-bank-true-false-answer"">( )</span></p></div>"
            ' The block is base64-encoded and then JSON-serialized, so it enters the script as a
            ' quoted string literal.
            Dim script = "const r={};" &
                "r.insert=window.questionPaperInsertQuestionBankHtml(" & JsonSerializer.Serialize(Convert.ToBase64String(Encoding.UTF8.GetBytes(block))) & ");" &
                "r.paste=window.questionPaperPasteClipboard('x','',false);" &
                "r.border=window.questionPaperApplyPageBorderInPlace({pageCount:5});" &
                "window.setTrueFalseBubbleOptions([{id:'B-T',name:'Q001-1-T',questionType:'TrueFalse',questionOrder:1,paragraphOrder:1,bubbleOrderIndex:0,selected:false},{id:'B-F',name:'Q001-1-F',questionType:'TrueFalse',questionOrder:1,paragraphOrder:1,bubbleOrderIndex:1,selected:false}]);" &
                "window.questionPaperToggleLineDrawMode();" &
                "r.snapshot=window.questionPaperApplyHistorySnapshot({pages:['<p>A</p>','<p>B</p>','<p>C</p>'],currentPageIndex:2,direction:'ltr',alignment:'left',contentInsetCss:'10mm',pageBorderHtml:'',pageBackgroundCss:'#FFFFFF',lineBorderReachMm:0,gridVisible:false});" &
                "r.sections=document.querySelectorAll('section.question-page').length;r.current=document.querySelector('.current-page').dataset.pageIndex;done(r);"
            Using result = RunInChromium(designer, script)
                If result Is Nothing Then Return
                Dim root = result.RootElement
                Assert.True(root.GetProperty("insert").GetBoolean())
                Assert.Equal("no-range", root.GetProperty("paste").GetString())
                Assert.False(root.GetProperty("border").GetBoolean())
                Assert.Equal(3, root.GetProperty("sections").GetInt32())
                Assert.Equal("2", root.GetProperty("current").GetString())

                Dim posted = root.GetProperty("posted").EnumerateArray().ToList()
                Dim kinds = posted.Select(Function(m) m.GetProperty("type").GetString()).ToList()
                Assert.Contains("trueFalseBubbleAutoSelected", kinds)
                ' The expected pick is B-T, the first-ordered bubble of question 1, paragraph 1,
                ' named with the -T suffix.
                Assert.Equal("B-T", posted.First(Function(m) m.GetProperty("type").GetString() = "trueFalseBubbleAutoSelected").GetProperty("bubbleId").GetString())
                Assert.Contains("lineDrawMode", kinds)

                ' The inserted question, as posted, becomes the page's content in the model.
                Dim edit = posted.First(Function(m) m.GetProperty("type").GetString() = "editorChanged")
                ' The first editorChanged post, as raw JSON, goes through the same handler
                ' WebView2 would use.
                Deliver(designer, edit.GetRawText())
                Dim stored = designer.DocumentModel.Pages(0).EditorHtml
                ' The existing Intro paragraph stays first, and the inserted block follows it.
                Assert.StartsWith("<p>Intro</p>", stored)
                Assert.Contains("data-source-question-id=""42""", stored)
                ' The correct-mark class is not in the inserted block, so its presence shows the
                ' page added it before posting.
                Assert.Contains("qp-question-bank-true-false-correct-mark", stored)
            End Using
        End Using
    End Sub

    ' Typing on page 1, then on page 2 before page 1's typing pause has passed: both pages reach the model.
    <Fact>
    Public Sub TypingOnTwoPagesInQuickSuccessionPostsBoth()
        Using designer = NewQuestionPaperDesigner()
            designer.AddNewPage()
            ' The script types into editor 0, then into editor 1 after 100 ms, and reports at 1000
            ' ms, within the browser's five-second virtual budget.
            Dim script = "const eds=document.querySelectorAll('.question-page-editor');" &
                "eds[0].innerHTML='<p>one</p>';eds[0].dispatchEvent(new Event('input'));" &
                "setTimeout(function(){eds[1].innerHTML='<p>two</p>';eds[1].dispatchEvent(new Event('input'));},100);" &
                "setTimeout(function(){done({});},1000);"
            Using result = RunInChromium(designer, script)
                If result Is Nothing Then Return
                ' Only the editorChanged posts are replayed, in the order the page sent them.
                For Each message In result.RootElement.GetProperty("posted").EnumerateArray().Where(Function(m) m.GetProperty("type").GetString() = "editorChanged")
                    Deliver(designer, message.GetRawText())
                Next
            End Using
            Assert.Equal(New String() {"<p>one</p>", "<p>two</p>"}, designer.DocumentModel.Pages.Select(Function(p) p.EditorHtml).ToArray())
        End Using
    End Sub

End Class
