' Builds a standalone printable HTML document from the question paper designer, and adds a
' favorites combo and a manager button for reserved words to the designer's search panel.
' BuildQuestionPaperPrintPreviewHtml takes the full HTML from BuildHtmlDocument and copies its
' head. It cuts out every question-page section, expands each page's editor from its base64
' attribute, and optionally blanks the answers. It then wraps the pages with print CSS and two
' scripts that redraw frame borders and lines as SVG. The smart-field controls are built once and
' reload favorites from SmartFieldsStore; _smartFieldsRefreshing stops selection handling while
' the combo is rebuilt or reset.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class UserControlQuestionPaperDesigner
    Inherits UserControl

    ''' <summary>
    ''' Created lazily by InitializeSmartFieldsForQuestionPaper, so every user checks for Nothing
    ''' first; item 0 is always the localized placeholder and real favorites start at index 1.
    ''' </summary>
    Private _smartFieldsFavoritesCombo As ComboBox
    Private _smartFieldsManageButton As Button
    Private _smartFieldsToolTip As ToolTip
    ''' <summary>
    ''' True while this code itself clears, fills or resets the combo, so
    ''' SmartFieldsFavoriteSelected ignores the SelectedIndexChanged events those changes raise.
    ''' </summary>
    Private _smartFieldsRefreshing As Boolean

    Private Const PageGap As Integer = 48
    Private Const TextToolboxButtonSize As Integer = 16

    ''' <summary>
    ''' Host panel that receives both smart-field controls, each docked to its right edge.
    ''' </summary>
    Private ReadOnly PanelQuestionBankSearchAndFontSize As Panel

    Private Shared ReadOnly WorkspaceBackColor As Color = Color.FromArgb(92, 92, 92)

#Region "Question Paper Print / Preview / Multi-page Support"

    ''' <summary>
    ''' Throws InvalidOperationException when the designer yields blank HTML or no question-page
    ''' sections. The head keeps the designer's own styles first and the print styles after them, so
    ''' the !important overrides win. The panel script goes in the head and the line script after
    ''' all pages, and each page is expanded before answers are stripped so the stripping sees the
    ''' real editor content.
    ''' </summary>
    Friend Function BuildQuestionPaperPrintPreviewHtml() As String
        Dim fullHtml = BuildHtmlDocument()

        If String.IsNullOrWhiteSpace(fullHtml) Then
            Throw New InvalidOperationException("The question paper did not produce printable HTML.")
        End If

        ' Empty when the source has no plain <head>...</head> pair; the preview then relies only
        ' on the styles and scripts appended below.
        Dim headContent = ExtractQuestionPaperHeadContents(fullHtml)
        Dim pageMarkups = ExtractQuestionPaperPageMarkups(fullHtml)

        If pageMarkups.Count = 0 Then
            Throw New InvalidOperationException("The question paper does not contain any printable A4 pages.")
        End If

        ' Editing chrome (inspectors, handles, draw previews, hit areas) is hidden in every
        ' medium. On screen the pages sit side by side on a dark stage with a 28px gap. In print
        ' each page is forced to 210mm x 297mm with zero page margin and a page break after every
        ' page except the last.
        Dim printLayoutStyles = "<style id=""__questionPaperPrintPreview"">" & vbCrLf &
            ".question-text-direction-bar,.qp-text-frame-inspector,.qp-text-frame-context,.qp-image-context,.qp-question-bank-inspector,.qp-image-handle,.qp-frame-resize-handle,.qp-frame-move-handle,.qp-frame-draw-preview,.qp-line-handle,.qp-line-move-handle,.qp-line-draw-preview,.qp-line-snap-indicator,.qp-line-hit{display:none!important;}" & vbCrLf &
            "@media screen{html,body{background:#56595e!important;overflow:auto!important;}body{display:block!important;user-select:none!important;}.question-document-stage{display:flex!important;width:max-content!important;min-width:0!important;min-height:0!important;padding:28px!important;margin:0 auto!important;gap:28px!important;background:#56595e!important;}.question-page{outline:none!important;box-shadow:0 3px 18px rgba(0,0,0,.42)!important;}.question-page.current-page{outline:none!important;}.question-page::before{display:none!important;}.question-page-editor{caret-color:transparent!important;}}" & vbCrLf &
            "@media print{ @page{size:A4 portrait;margin:0;} html,body{width:210mm!important;min-width:210mm!important;height:auto!important;margin:0!important;padding:0!important;overflow:visible!important;background:#fff!important;} body{display:block!important;} .question-document-stage{display:block!important;width:auto!important;min-width:0!important;min-height:0!important;padding:0!important;margin:0!important;background:#fff!important;} .question-page{width:210mm!important;height:297mm!important;margin:0!important;outline:none!important;box-shadow:none!important;break-after:page!important;page-break-after:always!important;} .question-page:last-child{break-after:auto!important;page-break-after:auto!important;} .question-page::before{display:none!important;} .question-page-editor,.qp-text-frame-content{caret-color:transparent!important;} }" & vbCrLf &
            "</style>"

        ' Capacity is at least 64K characters or the source length, since the output holds all
        ' page markup plus the expanded editor content.
        Dim builder As New StringBuilder(Math.Max(65536, fullHtml.Length))
        builder.AppendLine("<!DOCTYPE html>")
        builder.AppendLine("<html lang=""ar"" dir=""rtl"">")
        builder.AppendLine("<head>")
        builder.AppendLine(headContent)
        builder.AppendLine(printLayoutStyles)
        builder.AppendLine(BuildQuestionPaperPrintablePanelBootstrap())
        builder.AppendLine("</head>")
        builder.AppendLine("<body class=""question-paper-print-preview"">")
        builder.AppendLine("<div id=""questionDocumentStage"" class=""question-document-stage"">")

        For Each pageMarkup In pageMarkups
            Dim editorMarkup = MaterializeQuestionPaperEditorContent(pageMarkup)
            ' When answers are not to be printed, each page is turned into a student copy;
            ' otherwise the expanded markup is printed as is.
            If Not QuestionPaperShowAnswersWhenPrintingValue Then
                editorMarkup = PrepareQuestionPaperMarkupForStudentPrint(editorMarkup)
            End If
            builder.AppendLine(editorMarkup)
        Next

        builder.AppendLine("</div>")
        ' The line script also listens for beforeprint, so lines are re-measured against the
        ' print-sized pages.
        builder.AppendLine(BuildQuestionPaperPrintableLineBootstrap())
        builder.AppendLine("</body>")
        builder.AppendLine("</html>")

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' The CSS asks the browser to print the border SVG with exact colors so fills and strokes are
    ''' not dropped. The script draws an SVG border for every text frame inside a page editor, using
    ''' the frame's data attributes.
    ''' </summary>
    Private Shared Function BuildQuestionPaperPrintablePanelBootstrap() As String
        Dim builder As New StringBuilder(8192)

        builder.AppendLine("<style id='__questionPaperPrintablePanelsCss'>@media print{.qp-text-frame-border-svg,.qp-text-frame-border-svg *{-webkit-print-color-adjust:exact!important;print-color-adjust:exact!important;}}</style>")

        builder.AppendLine("<script id='__questionPaperPrintablePanels'>")
        builder.AppendLine("(function(){")
        builder.AppendLine("'use strict';")
        builder.AppendLine("const NS='http://www.w3.org/2000/svg';")
        builder.AppendLine("function num(v,f){const n=Number(v);return Number.isFinite(n)?n:f;}")
        builder.AppendLine("function svgNode(name){return document.createElementNS(NS,name);}")
        ' Millimetres become pixels from the page's rendered width over 210 (A4 width in mm),
        ' falling back to 96/25.4 px per mm when there is no page or it has zero width. For
        ' example, a 794px-wide page gives about 3.78 px/mm, so 0.4mm is about 1.51px.
        builder.AppendLine("function mmPx(frame,mm){const p=frame.closest('.question-page');const r=p?p.getBoundingClientRect():null;return (r&&r.width>0?r.width/210:3.7795275591)*Number(mm||0);}")
        ' The outline is inset by the stroke centre so the stroke stays inside the frame, and it
        ' returns null once the inset leaves no area. Chamfered corners become an eight-point
        ' path, rounded corners a rect with rx, and square corners rx 0. The corner is reduced by
        ' the inset so inner rings stay parallel to outer ones. For example, w=200, h=100, inset 1
        ' and cornerPx 11 give a rect at 1,1 of size 198x98 with rx 10.
        builder.AppendLine("function shape(w,h,inset,cornerStyle,cornerPx){const x=Math.max(0,inset),y=x,rw=Math.max(0,w-2*x),rh=Math.max(0,h-2*y);if(rw<=0||rh<=0){return null;}if(cornerStyle==='chamfered'){const c=Math.max(0,Math.min(cornerPx-x,rw/2,rh/2));return {tag:'path',d:'M '+(x+c)+' '+y+' L '+(x+rw-c)+' '+y+' L '+(x+rw)+' '+(y+c)+' L '+(x+rw)+' '+(y+rh-c)+' L '+(x+rw-c)+' '+(y+rh)+' L '+(x+c)+' '+(y+rh)+' L '+x+' '+(y+rh-c)+' L '+x+' '+(y+c)+' Z'};}return {tag:'rect',x:x,y:y,width:rw,height:rh,rx:cornerStyle==='rounded'?Math.max(0,Math.min(cornerPx-x,rw/2,rh/2)):0};}")
        builder.AppendLine("function append(svg,s,fill,color,width,dash,cap){const el=svgNode(s.tag);if(s.tag==='path'){el.setAttribute('d',s.d);}else{el.setAttribute('x',s.x);el.setAttribute('y',s.y);el.setAttribute('width',s.width);el.setAttribute('height',s.height);el.setAttribute('rx',s.rx);el.setAttribute('ry',s.rx);}el.setAttribute('fill',fill);el.setAttribute('stroke',color);el.setAttribute('stroke-width',width);if(dash){el.setAttribute('stroke-dasharray',dash);}if(cap){el.setAttribute('stroke-linecap',cap);}svg.appendChild(el);}")
        ' The SVG is reused, or created as the frame's first child, and its viewBox equals the
        ' client size so units are pixels. Double and triple styles draw rings centred at t/2,
        ' 2.5t and 4.5t, leaving one thickness of gap between rings, and only the outer ring gets
        ' the fill. The content is inset by the ring depth (1, 3 or 5 thicknesses) plus the
        ' padding. For example, double at 0.4mm with 2mm padding gives 3.2mm.
        builder.AppendLine("function render(frame){if(!frame){return;}let svg=frame.querySelector(':scope > .qp-text-frame-border-svg');if(!svg){svg=svgNode('svg');svg.classList.add('qp-text-frame-border-svg');svg.setAttribute('aria-hidden','true');frame.insertBefore(svg,frame.firstChild);}const w=Math.max(1,frame.clientWidth),h=Math.max(1,frame.clientHeight);svg.setAttribute('viewBox','0 0 '+w+' '+h);svg.innerHTML='';const tMm=Math.max(.1,num(frame.dataset.borderThickness,.4)),tPx=Math.max(.5,mmPx(frame,tMm)),style=String(frame.dataset.borderStyle||'single').toLowerCase(),corner=String(frame.dataset.cornerStyle||'square').toLowerCase(),cornerPx=Math.max(0,mmPx(frame,num(frame.dataset.cornerSize,3))),color=String(frame.dataset.borderColor||'#555555'),fill=frame.dataset.fillNone==='true'?'none':String(frame.dataset.fillColor||'#ffffff');let centers=[tPx/2];if(style==='double'){centers=[tPx/2,tPx*2.5];}else if(style==='triple'){centers=[tPx/2,tPx*2.5,tPx*4.5];}let dash='',cap='butt';if(style==='dashed'){dash=(tPx*4)+' '+(tPx*2.4);}else if(style==='dotted'){dash='0 '+(tPx*2.7);cap='round';}centers.forEach(function(center,i){const s=shape(w,h,center,corner,cornerPx);if(s){append(svg,s,i===0?fill:'none',color,tPx,dash,cap);}});const content=frame.querySelector(':scope > .qp-text-frame-content');if(content){const depth=(style==='double'?3:style==='triple'?5:1)*tMm;content.style.inset=(depth+Math.max(0,num(frame.dataset.paddingMm,2)))+'mm';}}")
        builder.AppendLine("function all(){document.querySelectorAll('.question-page-editor .qp-text-frame').forEach(render);}")
        ' Renders once the body has parsed, or at once if it already has. It renders again before
        ' printing because page widths, and so mm-to-px factors, change.
        builder.AppendLine("if(document.readyState==='loading'){document.addEventListener('DOMContentLoaded',all,{once:true});}else{all();}")
        builder.AppendLine("window.addEventListener('beforeprint',all);")
        builder.AppendLine("})();")
        builder.AppendLine("</script>")

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Emits a script that redraws every .qp-line-object as SVG strokes with optional end caps,
    ''' from data attributes in page coordinates.
    ''' </summary>
    Private Shared Function BuildQuestionPaperPrintableLineBootstrap() As String
        Dim builder As New StringBuilder(8192)
        builder.AppendLine("<script id=""__questionPaperPrintableLines"">")
        builder.AppendLine("(function(){")
        builder.AppendLine("'use strict';")
        builder.AppendLine("const NS='http://www.w3.org/2000/svg';")
        builder.AppendLine("function num(v,f){const n=Number(v);return Number.isFinite(n)?n:f;}")
        builder.AppendLine("function node(name){return document.createElementNS(NS,name);}")
        builder.AppendLine("function mmPx(line,mm){const p=line.closest('.question-page');const r=p?p.getBoundingClientRect():null;return (r&&r.width>0?r.width/210:3.7795275591)*Number(mm||0);}")
        ' Dash patterns scale with the stroke width w: dash is 4w on and 2.4w off, dot is
        ' zero-length dashes 2.7w apart, and dashdot alternates the two. Any other style gives a
        ' solid line.
        builder.AppendLine("function dash(style,w){switch(String(style||'solid').toLowerCase()){case 'dash':return (w*4)+' '+(w*2.4);case 'dot':return '0 '+(w*2.7);case 'dashdot':return (w*4)+' '+(w*2)+' 0 '+(w*2);default:return '';}}")
        ' A pattern starting with "0 " is the dotted one, so it gets round caps, which turn the
        ' zero-length dashes into visible dots.
        builder.AppendLine("function stroke(svg,x1,y1,x2,y2,color,w,opacity,d){const e=node('line');e.setAttribute('x1',String(x1));e.setAttribute('y1',String(y1));e.setAttribute('x2',String(x2));e.setAttribute('y2',String(y2));e.setAttribute('stroke',color);e.setAttribute('stroke-width',String(w));e.setAttribute('stroke-opacity',String(opacity));e.setAttribute('stroke-linecap',d&&String(d).startsWith('0 ')?'round':'butt');if(d){e.setAttribute('stroke-dasharray',d);}e.setAttribute('class','qp-line-visible');svg.appendChild(e);}")
        ' The unit vector runs from the opposite endpoint toward this one and (px,py) is its
        ' perpendicular, with a minimum length guarding against zero-length lines. For example, a
        ' line from (0,0) to (100,0) with w=2 gives size 4.4, an arrow base at x about 90.32 and
        ' wings 4.84 either side.
        builder.AppendLine("function cap(svg,x,y,ox,oy,style,color,w,opacity){style=String(style||'none').toLowerCase();if(style==='none'){return;}const dx=x-ox,dy=y-oy,len=Math.max(.001,Math.hypot(dx,dy)),ux=dx/len,uy=dy/len,px=-uy,py=ux,size=Math.max(2.2,w*2.2);if(style==='round'){const e=node('circle');e.setAttribute('cx',x);e.setAttribute('cy',y);e.setAttribute('r',Math.max(w/2,1));e.setAttribute('fill',color);e.setAttribute('fill-opacity',opacity);svg.appendChild(e);return;}if(style==='circle'){const e=node('circle');e.setAttribute('cx',x);e.setAttribute('cy',y);e.setAttribute('r',size);e.setAttribute('fill','#fff');e.setAttribute('fill-opacity',opacity);e.setAttribute('stroke',color);e.setAttribute('stroke-width',Math.max(1,w));e.setAttribute('stroke-opacity',opacity);svg.appendChild(e);return;}if(style==='square'){const e=node('rect'),s=Math.max(w*1.8,2.5);e.setAttribute('x',x-s/2);e.setAttribute('y',y-s/2);e.setAttribute('width',s);e.setAttribute('height',s);e.setAttribute('fill',color);e.setAttribute('fill-opacity',opacity);svg.appendChild(e);return;}if(style==='arrow'){const bx=x-(ux*size*2.2),by=y-(uy*size*2.2),wing=size*1.1;const e=node('polygon');e.setAttribute('points',[[x,y],[bx+(px*wing),by+(py*wing)],[bx-(px*wing),by-(py*wing)]].map(p=>p[0]+','+p[1]).join(' '));e.setAttribute('fill',color);e.setAttribute('fill-opacity',opacity);svg.appendChild(e);}}")
        ' The stored x/y points are page coordinates, so the element's left/top (from inline
        ' style, else its offset) is subtracted to get SVG-local points. Opacity is clamped to
        ' 0-100 then scaled to 0-1. A double line draws two strokes shifted by half the gap
        ' (default 1mm) along y for horizontal lines or x otherwise. Any orientation other than
        ' "v" counts as horizontal.
        builder.AppendLine("function render(line){if(!line){return;}let svg=line.querySelector(':scope > .qp-line-svg');if(!svg){svg=node('svg');svg.classList.add('qp-line-svg');svg.setAttribute('aria-hidden','true');line.insertBefore(svg,line.firstChild);}const left=num(parseFloat(line.style.left),line.offsetLeft||0),top=num(parseFloat(line.style.top),line.offsetTop||0),wBox=Math.max(1,num(parseFloat(line.style.width),line.offsetWidth||1)),hBox=Math.max(1,num(parseFloat(line.style.height),line.offsetHeight||1));const x1=num(line.dataset.x1,0)-left,y1=num(line.dataset.y1,0)-top,x2=num(line.dataset.x2,0)-left,y2=num(line.dataset.y2,0)-top;const color=String(line.dataset.strokeColor||'#000000'),sw=Math.max(.35,mmPx(line,Math.max(.01,num(line.dataset.strokeWidth,.35)))),opacity=Math.max(0,Math.min(100,num(line.dataset.opacity,100)))/100,d=dash(line.dataset.lineStyle,sw),type=String(line.dataset.lineType||'single').toLowerCase(),gap=Math.max(0,mmPx(line,num(line.dataset.doubleGap,1)))/2,h=String(line.dataset.orientation||'h').toLowerCase()!=='v';svg.setAttribute('viewBox','0 0 '+wBox+' '+hBox);svg.innerHTML='';if(type==='double'){const ox=h?0:gap,oy=h?gap:0;stroke(svg,x1-ox,y1-oy,x2-ox,y2-oy,color,sw,opacity,d);stroke(svg,x1+ox,y1+oy,x2+ox,y2+oy,color,sw,opacity,d);}else{stroke(svg,x1,y1,x2,y2,color,sw,opacity,d);}cap(svg,x1,y1,x2,y2,line.dataset.startCap,color,sw,opacity);cap(svg,x2,y2,x1,y1,line.dataset.endCap,color,sw,opacity);}")
        builder.AppendLine("function all(){document.querySelectorAll('.qp-line-object').forEach(render);}")
        builder.AppendLine("if(document.readyState==='loading'){document.addEventListener('DOMContentLoaded',all,{once:true});}else{all();}")
        builder.AppendLine("window.addEventListener('beforeprint',all);")
        builder.AppendLine("})();")
        builder.AppendLine("</script>")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Finds the first div whose class list has question-page-editor and decodes its
    ''' data-initial-html value as base64 UTF-8. Everything between that tag's closing bracket and
    ''' the next &lt;/div&gt; is replaced with the decoded HTML. Any missing piece, an unquoted
    ''' value or invalid base64 returns the page unchanged.
    ''' </summary>
    Private Shared Function MaterializeQuestionPaperEditorContent(pageMarkup As String) As String
        If String.IsNullOrWhiteSpace(pageMarkup) Then
            Return pageMarkup
        End If

        Dim editorStartIndex = 0
        Dim editorTagStartIndex As Integer
        Dim editorTagEndIndex As Integer
        Dim editorTag As String

        ' Each candidate tag runs from "<div" to the first following ">", and the scan resumes
        ' just past it when the class does not match.
        Do
            editorTagStartIndex = pageMarkup.IndexOf("<div", editorStartIndex, StringComparison.OrdinalIgnoreCase)
            If editorTagStartIndex < 0 Then
                Return pageMarkup
            End If

            editorTagEndIndex = pageMarkup.IndexOf(">"c, editorTagStartIndex)
            If editorTagEndIndex < 0 Then
                Return pageMarkup
            End If

            editorTag = pageMarkup.Substring(editorTagStartIndex, editorTagEndIndex - editorTagStartIndex + 1)

            If OpeningTagContainsCssClass(editorTag, "question-page-editor") Then
                Exit Do
            End If

            editorStartIndex = editorTagEndIndex + 1
        Loop

        ' The attribute is looked for only inside the editor's own opening tag.
        Dim dataAttributeStartIndex = editorTag.IndexOf("data-initial-html=", StringComparison.OrdinalIgnoreCase)
        If dataAttributeStartIndex < 0 Then
            Return pageMarkup
        End If

        Dim valueStartIndex = dataAttributeStartIndex + "data-initial-html=".Length

        ' Whitespace after the equals sign is skipped; only values in double or single quotes are
        ' accepted.
        Do While valueStartIndex < editorTag.Length AndAlso Char.IsWhiteSpace(editorTag(valueStartIndex))
            valueStartIndex += 1
        Loop

        If valueStartIndex >= editorTag.Length Then
            Return pageMarkup
        End If

        Dim valueDelimiter = editorTag(valueStartIndex)

        If valueDelimiter <> Chr(34) AndAlso valueDelimiter <> Chr(39) Then
            Return pageMarkup
        End If

        Dim valueEndIndex = editorTag.IndexOf(valueDelimiter, valueStartIndex + 1)

        If valueEndIndex < 0 Then
            Return pageMarkup
        End If

        Dim encodedInitialHtml = editorTag.Substring(valueStartIndex + 1, valueEndIndex - valueStartIndex - 1)

        If String.IsNullOrWhiteSpace(encodedInitialHtml) Then
            Return pageMarkup
        End If

        Dim initialHtml As String

        Try
            ' Invalid base64 raises FormatException, which leaves the page as it was.
            initialHtml = Encoding.UTF8.GetString(Convert.FromBase64String(encodedInitialHtml))
        Catch exception As FormatException
            Return pageMarkup
        End Try

        Const closingDivTag As String = "</div>"
        ' The search starts after the editor's opening tag, so the replaced span begins at the
        ' editor's content.
        Dim closingDivIndex = pageMarkup.IndexOf(closingDivTag, editorTagEndIndex + 1, StringComparison.OrdinalIgnoreCase)

        If closingDivIndex < 0 Then
            Return pageMarkup
        End If

        ' The editor's opening tag, including its encoded attribute, is kept, as is everything
        ' from the closing div on.
        Return pageMarkup.Substring(0, editorTagEndIndex + 1) & initialHtml & pageMarkup.Substring(closingDivIndex)
    End Function

    ''' <summary>
    ''' Answers are hidden while the layout is kept: answer text is swapped for non-breaking spaces,
    ''' then correctness classes are removed. Singleline lets .*? span newlines, and the lazy match
    ''' stops at the first &lt;/span&gt; after the tag.
    ''' </summary>
    Private Shared Function PrepareQuestionPaperMarkupForStudentPrint(pageMarkup As String) As String
        If String.IsNullOrWhiteSpace(pageMarkup) Then
            Return pageMarkup
        End If

        Dim preparedMarkup = pageMarkup
        Dim replaceOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ' True/false marks keep their span tags and get three spaces in place of their content, so
        ' the mark box keeps its width.
        preparedMarkup = Regex.Replace(preparedMarkup,
                      "(<span\b[^>]*\bclass\s*=\s*[""'][^""']*\bqp-question-bank-true-false-(?:correct|incorrect)-mark\b[^""']*[""'][^>]*>).*?(</span>)",
                      "$1&nbsp;&nbsp;&nbsp;$2",
                      replaceOptions)

        ' Correct matching answers keep their span but are left with a single space.
        preparedMarkup = Regex.Replace(preparedMarkup,
                      "(<span\b[^>]*\bclass\s*=\s*[""'][^""']*\bqp-question-bank-matching-correct-answer\b[^""']*[""'][^>]*>).*?(</span>)",
                      "$1&nbsp;$2",
                      replaceOptions)

        ' Fill-in answer spans are removed with their tags and replaced by six spaces. The
        ' negative lookahead skips spans that are also word chips, so a word bank printed for
        ' students keeps its entries.
        preparedMarkup = Regex.Replace(preparedMarkup,
                      "<span\b(?=[^>]*\bclass\s*=\s*[""'][^""']*\bqp-question-bank-fill-correct-answer\b[^""']*[""'])(?![^>]*\bclass\s*=\s*[""'][^""']*\bqp-question-bank-word-chip\b[^""']*[""'])[^>]*>.*?</span>",
                      "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;",
                      replaceOptions)

        ' Whole-token class names removed from the markup so no correct/incorrect or correction
        ' styling shows on the student copy.
        Dim transientClassNames = New String() {
            "qp-question-bank-choice-correct-answer",
            "qp-question-bank-choice-incorrect-answer",
            "qp-question-bank-fill-correct-answer",
            "qp-question-bank-fill-incorrect-answer",
            "qp-question-bank-correction-visible"
        }

        For Each transientClassName In transientClassNames
            ' The lookarounds treat letters, digits, underscore and hyphen as part of a name, so
            ' only the exact token is removed. A longer name such as one ending in "-answer-extra"
            ' stays intact. The whole markup is searched, not only class attributes.
            preparedMarkup = Regex.Replace(preparedMarkup,
                          "(?<![A-Za-z0-9_-])" & Regex.Escape(transientClassName) & "(?![A-Za-z0-9_-])",
                          String.Empty,
                          RegexOptions.IgnoreCase)
        Next

        Return preparedMarkup
    End Function

    ''' <summary>
    ''' Returns the text between the first literal "&lt;head&gt;" (any case) and the next
    ''' "&lt;/head&gt;", or empty if either is missing; a head tag with attributes is not matched.
    ''' </summary>
    Private Shared Function ExtractQuestionPaperHeadContents(htmlDocument As String) As String
        Const headStartTag As String = "<head>"
        Const headEndTag As String = "</head>"

        Dim startIndex = htmlDocument.IndexOf(headStartTag, StringComparison.OrdinalIgnoreCase)
        If startIndex < 0 Then
            Return String.Empty
        End If
        startIndex += headStartTag.Length

        Dim endIndex = htmlDocument.IndexOf(headEndTag, startIndex, StringComparison.OrdinalIgnoreCase)
        If endIndex < 0 Then
            Return String.Empty
        End If

        Return htmlDocument.Substring(startIndex, endIndex - startIndex)
    End Function

    ''' <summary>
    ''' Collects every &lt;section&gt; whose class list has question-page, from its opening tag
    ''' through the next &lt;/section&gt;, in document order. Other sections are skipped by resuming
    ''' after their opening tag, and scanning stops at the first tag with no "&gt;" or page with no
    ''' closing tag.
    ''' </summary>
    Private Shared Function ExtractQuestionPaperPageMarkups(htmlDocument As String) As List(Of String)
        Dim pages As New List(Of String)
        Dim sectionStartIndex = 0

        Do
            Dim openingTagIndex = htmlDocument.IndexOf("<section", sectionStartIndex, StringComparison.OrdinalIgnoreCase)
            If openingTagIndex < 0 Then
                Exit Do
            End If

            Dim openingTagEndIndex = htmlDocument.IndexOf(">"c, openingTagIndex)
            If openingTagEndIndex < 0 Then
                Exit Do
            End If

            Dim openingTag = htmlDocument.Substring(openingTagIndex, openingTagEndIndex - openingTagIndex + 1)

            If OpeningTagContainsCssClass(openingTag, "question-page") Then
                Const closingTag As String = "</section>"
                Dim sectionEndIndex = htmlDocument.IndexOf(closingTag, openingTagEndIndex + 1, StringComparison.OrdinalIgnoreCase)

                If sectionEndIndex < 0 Then
                    Exit Do
                End If

                sectionEndIndex += closingTag.Length

                pages.Add(htmlDocument.Substring(openingTagIndex, sectionEndIndex - openingTagIndex))
                ' Resumes after this page's closing tag so content inside it is not scanned again.
                sectionStartIndex = sectionEndIndex
            Else
                sectionStartIndex = openingTagEndIndex + 1
            End If
        Loop

        Return pages
    End Function

    ''' <summary>
    ''' Reads the first class= value in the tag, quoted with " or ', and compares whole space-, tab-
    ''' or newline-separated tokens case-insensitively. For example, class="question-page
    ''' current-page" matches question-page, but question-page-editor does not.
    ''' </summary>
    Private Shared Function OpeningTagContainsCssClass(openingTag As String, requestedClassName As String) As Boolean
        Dim classAttributeIndex = openingTag.IndexOf("class=", StringComparison.OrdinalIgnoreCase)
        If classAttributeIndex < 0 Then
            Return False
        End If

        Dim valueStartIndex = classAttributeIndex + "class=".Length

        Do While valueStartIndex < openingTag.Length AndAlso Char.IsWhiteSpace(openingTag(valueStartIndex))
            valueStartIndex += 1
        Loop

        If valueStartIndex >= openingTag.Length Then
            Return False
        End If

        Dim valueDelimiter = openingTag(valueStartIndex)

        If valueDelimiter <> Chr(34) AndAlso valueDelimiter <> Chr(39) Then
            Return False
        End If

        Dim valueEndIndex = openingTag.IndexOf(valueDelimiter, valueStartIndex + 1)

        If valueEndIndex < 0 Then
            Return False
        End If

        Dim classNames = openingTag.Substring(valueStartIndex + 1, valueEndIndex - valueStartIndex - 1).Split(New Char() {" "c, ChrW(9), ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)

        For Each className In classNames
            If String.Equals(className, requestedClassName, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region "  Smart Fields manager (QUESTION PAPER)"

    ''' <summary>
    ''' Looks up a localized string under the SmartFieldsQuestionPaper prefix, with English fallback
    ''' text.
    ''' </summary>
    Private Shared Function LSmart(key As String, fallback As String) As String
        Return OMRLanguageBridge.T("SmartFieldsQuestionPaper." & key, fallback)
    End Function

    Private Shared ReadOnly Property SmartFieldsDialogCaption As String
        Get
            Return OMRLanguageBridge.T("SmartFieldsCommon.DialogTitle", "Smart Fields")
        End Get
    End Property

    ''' <summary>
    ''' Runs on LanguageChanged and reapplies every localized label and tooltip, doing nothing
    ''' before the combo exists or after it is disposed. Item 0 is replaced in place so favorites
    ''' and the selection stay.
    ''' </summary>
    Private Sub UpdateSmartFieldsQuestionPaperLanguage(sender As Object, e As EventArgs)
        If _smartFieldsFavoritesCombo IsNot Nothing AndAlso Not _smartFieldsFavoritesCombo.IsDisposed Then
            _smartFieldsFavoritesCombo.AccessibleName = LSmart("ComboAccessibleName", "Favorite reserved words (maximum 20)")
            _smartFieldsManageButton.AccessibleName = LSmart("ManageAccessibleName", "Manage Smart Fields and reserved words")
            _smartFieldsToolTip.SetToolTip(_smartFieldsFavoritesCombo, LSmart("ComboTooltip", "Choose a favorite, then click the page to place its text. Press Esc to cancel."))
            _smartFieldsToolTip.SetToolTip(_smartFieldsManageButton, LSmart("ManageTooltip", "Manage reserved words (add, delete, save, star favorite, draw)"))
            If _smartFieldsFavoritesCombo.Items.Count > 0 Then
                _smartFieldsFavoritesCombo.Items(0) = LSmart("FavoritesPlaceholder", "Favorites...")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Detaches from the shared LanguageChanged event once the combo is disposed, so the event no
    ''' longer holds this control.
    ''' </summary>
    Private Sub SmartFieldsQuestionPaperDisposed(sender As Object, e As EventArgs)
        RemoveHandler OMRLanguageBridge.LanguageChanged, AddressOf UpdateSmartFieldsQuestionPaperLanguage
    End Sub

    ''' <summary>
    ''' Builds the controls only on the first call, wires their events, and fills the favorites;
    ''' later calls do nothing.
    ''' </summary>
    Private Sub InitializeSmartFieldsForQuestionPaper()
        If _smartFieldsFavoritesCombo Is Nothing Then
            _smartFieldsFavoritesCombo = New ComboBox() With {
                .Name = "ComboBoxQuestionPaperSmartFieldsFavorites",
                .Dock = DockStyle.Right,
                .Width = 127,
                .DropDownStyle = ComboBoxStyle.DropDownList,
                .Font = New Font("Segoe UI", 8.0F),
                .RightToLeft = RightToLeft.No,
                .AccessibleName = LSmart("ComboAccessibleName", "Favorite reserved words (maximum 20)")
            }
            _smartFieldsManageButton = New Button() With {
                .Name = "ButtonQuestionPaperSmartFieldsManager",
                .Dock = DockStyle.Right,
                .Width = 31,
                .FlatStyle = FlatStyle.Flat,
                .BackColor = Color.FromArgb(237, 237, 237),
                .Text = "★",
                .Font = New Font("Segoe UI Symbol", 12.0F),
                .AccessibleName = LSmart("ManageAccessibleName", "Manage Smart Fields and reserved words")
            }
            _smartFieldsManageButton.FlatAppearance.BorderSize = 0

            ' The optional icon sits in an Icons folder beside the application. A 21x21 copy is
            ' made so the source file is released when the Using block ends, and the text is
            ' cleared only on success. Any failure keeps the star glyph as the button text.
            Dim starIconPath As String = Path.Combine(AppContext.BaseDirectory, "Icons", "star.png")
            If File.Exists(starIconPath) Then
                Try
                    Using sourceImage As Image = Image.FromFile(starIconPath)
                        _smartFieldsManageButton.Image = New Bitmap(sourceImage, New Size(21, 21))
                    End Using
                    _smartFieldsManageButton.Text = String.Empty
                Catch ex As Exception
                End Try
            End If

            _smartFieldsToolTip = New ToolTip()
            _smartFieldsToolTip.SetToolTip(_smartFieldsFavoritesCombo, LSmart("ComboTooltip", "Choose a favorite, then click the page to place its text. Press Esc to cancel."))
            _smartFieldsToolTip.SetToolTip(_smartFieldsManageButton, LSmart("ManageTooltip", "Manage reserved words (add, delete, save, star favorite, draw)"))

            PanelQuestionBankSearchAndFontSize.Controls.Add(_smartFieldsFavoritesCombo)
            PanelQuestionBankSearchAndFontSize.Controls.Add(_smartFieldsManageButton)

            AddHandler _smartFieldsManageButton.Click, AddressOf OpenSmartFieldsManager
            AddHandler _smartFieldsFavoritesCombo.SelectedIndexChanged, AddressOf SmartFieldsFavoriteSelected
            AddHandler OMRLanguageBridge.LanguageChanged, AddressOf UpdateSmartFieldsQuestionPaperLanguage
            AddHandler _smartFieldsFavoritesCombo.Disposed, AddressOf SmartFieldsQuestionPaperDisposed

            RefreshSmartFieldsFavorites()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the combo as the placeholder followed by every favorite entry in stored order, then
    ''' selects the placeholder. If reading the store fails, only the placeholder remains and a
    ''' warning is shown. The flag is cleared in Finally whatever happens.
    ''' </summary>
    Private Sub RefreshSmartFieldsFavorites()
        If _smartFieldsFavoritesCombo Is Nothing Then
            Return
        End If

        _smartFieldsRefreshing = True
        Try
            _smartFieldsFavoritesCombo.Items.Clear()
            _smartFieldsFavoritesCombo.Items.Add(LSmart("FavoritesPlaceholder", "Favorites..."))

            Dim entries As List(Of SmartFieldEntry) = SmartFieldsStore.LoadEntries()
            For Each entry As SmartFieldEntry In entries
                If entry.Favorite Then
                    _smartFieldsFavoritesCombo.Items.Add(entry.Text)
                End If
            Next

            ' Selecting the placeholder raises SelectedIndexChanged, which the flag set above
            ' makes the handler ignore.
            _smartFieldsFavoritesCombo.SelectedIndex = 0
        Catch ex As Exception
            _smartFieldsFavoritesCombo.SelectedIndex = 0
            MessageBox.Show(Me,
                            LSmart("MsgCannotReadFavorites", "Could not read SmartFields.json. The existing file was NOT changed.") & Environment.NewLine & ex.Message,
                            SmartFieldsDialogCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
        Finally
            _smartFieldsRefreshing = False
        End Try
    End Sub

    ''' <summary>
    ''' Loads entries before opening the dialog and gives up with an error if they cannot be read.
    ''' The dialog is modal and owned by the parent form when there is one. WordToDraw is read
    ''' before the dialog is disposed, favorites are reloaded after it closes, and drawing starts
    ''' only for a non-blank word.
    ''' </summary>
    Private Sub OpenSmartFieldsManager(sender As Object, e As EventArgs)
        Dim entries As List(Of SmartFieldEntry)
        Dim wordToDraw As String

        Try
            entries = SmartFieldsStore.LoadEntries()
        Catch ex As Exception
            MessageBox.Show(Me,
                            LSmart("MsgCannotOpen", "Cannot open reserved words because SmartFields.json could not be read.") & Environment.NewLine &
                            LSmart("MsgFileUnchanged", "The file was not overwritten.") & Environment.NewLine & ex.Message,
                            SmartFieldsDialogCaption,
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return
        End Try

        wordToDraw = String.Empty
        Using manager As New FormSmartFieldsManager(entries)
            Dim ownerForm As Form = FindForm()
            If ownerForm IsNot Nothing Then
                manager.ShowDialog(ownerForm)
            Else
                manager.ShowDialog()
            End If
            wordToDraw = manager.WordToDraw
        End Using

        RefreshSmartFieldsFavorites()

        If Not String.IsNullOrWhiteSpace(wordToDraw) Then
            BeginSmartFieldTextDrawing(wordToDraw)
        End If
    End Sub

    ''' <summary>
    ''' Only indexes 1 and up are real favorites. The selection is reset to the placeholder under
    ''' the flag, so the combo acts like a menu and picking the same favorite again still fires; the
    ''' chosen text then starts placement.
    ''' </summary>
    Private Sub SmartFieldsFavoriteSelected(sender As Object, e As EventArgs)
        If Not _smartFieldsRefreshing AndAlso _smartFieldsFavoritesCombo IsNot Nothing AndAlso _smartFieldsFavoritesCombo.SelectedIndex >= 1 Then
            Dim favoriteText As String = Convert.ToString(_smartFieldsFavoritesCombo.SelectedItem)
            _smartFieldsRefreshing = True
            _smartFieldsFavoritesCombo.SelectedIndex = 0
            _smartFieldsRefreshing = False
            BeginSmartFieldTextDrawing(favoriteText)
        End If
    End Sub

#End Region

End Class
