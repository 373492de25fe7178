' Models a question paper as an ordered list of pages, each with its own editor HTML and a fixed
' A4 size of 210 by 297 mm. Document-wide defaults cover text direction, alignment, border
' settings and an opaque page background. The constructor creates one page, RemovePageAt refuses
' to drop the last page, and a history restore falls back to one blank page, so the document never
' reaches zero pages. Page numbers are 1-based positions, and RenumberPages rewrites them after a
' removal or a restore. The viewport panel applies a scroll offset twice: once immediately and
' once more after pending messages.
Imports System.Globalization
Imports System.Drawing.Printing
Public NotInheritable Class QuestionPaperPageModel
    Public Sub New(pageNumber As Integer)
        Id = Guid.NewGuid()
        Me.PageNumber = pageNumber
    End Sub

    Public ReadOnly Property Id As Guid
    Public Property PageNumber As Integer
    ''' <summary>
    ''' New pages start with an empty paragraph holding a line break. Pages restored from history
    ''' get an empty string instead when their stored value is Nothing.
    ''' </summary>
    Public Property EditorHtml As String = "<p><br></p>"

    Public ReadOnly Property WidthMm As Double
        Get
            Return 210.0
        End Get
    End Property

    Public ReadOnly Property HeightMm As Double
        Get
            Return 297.0
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' The localized format receives the page number under the invariant culture.
        Return String.Format(CultureInfo.InvariantCulture, OMRLanguageBridge.T("QuestionPaper.PageName", "Page {0}"), PageNumber)
    End Function
End Class

Public NotInheritable Class QuestionPaperDocumentModel
    ''' <summary>
    ''' The list is exposed only through the read-only Pages wrapper, so pages can be added or
    ''' removed only through the methods below.
    ''' </summary>
    Private ReadOnly InternalPages As New List(Of QuestionPaperPageModel)

    Public Property DefaultTextDirection As QuestionPaperTextDirection = QuestionPaperTextDirection.Rtl
    Public Property DefaultTextAlignment As QuestionPaperTextAlignment = QuestionPaperTextAlignment.Right
    Public ReadOnly Property PageBorderSettings As New QuestionPaperPageBorderSettings()
    Private PageBackgroundColorValue As Color = Color.White

    Public Property PageBackgroundColor As Color
        Get
            Return PageBackgroundColorValue
        End Get
        Set(value As Color)
            ' Alpha is forced to 255. For example, assigning ARGB (128, 255, 0, 0) stores (255,
            ' 255, 0, 0), so the background is always opaque.
            PageBackgroundColorValue = Color.FromArgb(255, value.R, value.G, value.B)
        End Set
    End Property

    Public Sub New()
        AddPage()
    End Sub

    ' OMRBridge:key=نموذج توثيق فعلي لرتلف رقة الأسئلة والصفحة يملك صفحات الرقة وترتيبها ومحرر HTML المستقل لكل صفحة
    Public ReadOnly Property Pages As IReadOnlyList(Of QuestionPaperPageModel)
        Get
            Return InternalPages.AsReadOnly()
        End Get
    End Property

    Public Function AddPage() As QuestionPaperPageModel
        ' The new number is Count + 1, which is correct because pages are only ever appended at
        ' the end.
        Dim pageModel As New QuestionPaperPageModel(InternalPages.Count + 1)
        InternalPages.Add(pageModel)
        Return pageModel
    End Function

    Public Function RemovePageAt(pageIndex As Integer) As Boolean
        ' Returns False with no change when the index is out of range or only one page remains.
        If InternalPages.Count <= 1 OrElse pageIndex < 0 OrElse pageIndex >= InternalPages.Count Then
            Return False
        End If

        InternalPages.RemoveAt(pageIndex)
        ' Closes the numbering gap. Removing index 1 from pages 1, 2 and 3 leaves the remaining
        ' pages numbered 1 and 2.
        RenumberPages()
        Return True
    End Function

    ''' <summary>
    ''' Replaces every page with a new model, each with a fresh Id, one per HTML string in the given
    ''' order.
    ''' </summary>
    Friend Sub RestorePagesFromHistory(editorHtmlValues As IReadOnlyList(Of String))
        InternalPages.Clear()
        If editorHtmlValues IsNot Nothing Then
            For Each editorHtml In editorHtmlValues
                Dim pageModel As New QuestionPaperPageModel(InternalPages.Count + 1) With {
                    .EditorHtml = If(editorHtml, String.Empty)
                }
                InternalPages.Add(pageModel)
            Next
        End If

        ' A Nothing or empty list still yields a single default page.
        If InternalPages.Count = 0 Then
            AddPage()
        End If
        RenumberPages()
    End Sub

    Private Sub RenumberPages()
        For pageIndex = 0 To InternalPages.Count - 1
            InternalPages(pageIndex).PageNumber = pageIndex + 1
        Next
    End Sub
End Class

Friend NotInheritable Class QuestionPaperScrollableViewportPanel
    Inherits Panel

    Public Sub SetExactScrollOffset(scrollX As Integer, scrollY As Integer)
        ' Negative offsets are clamped to zero.
        Dim safeScrollX = Math.Max(0, scrollX)
        Dim safeScrollY = Math.Max(0, scrollY)
        ' Layout runs first so the scrollable area is current before the position is set;
        ' otherwise the offset could be clamped to stale bounds.
        PerformLayout()
        AutoScrollPosition = New Point(safeScrollX, safeScrollY)
        If IsHandleCreated AndAlso Not IsDisposed Then
            ' The position is applied again after queued messages, in case later layout resets it.
            ' BeginInvoke needs a window handle, and the callback checks again because the control
            ' may be disposed by the time it runs.
            BeginInvoke(CType(Sub()
                                  If IsDisposed OrElse Not IsHandleCreated Then
                                      Return
                                  End If

                                  PerformLayout()
                                  AutoScrollPosition = New Point(safeScrollX, safeScrollY)
                                  Invalidate()
                              End Sub, MethodInvoker))
        End If
        Invalidate()
    End Sub
End Class
