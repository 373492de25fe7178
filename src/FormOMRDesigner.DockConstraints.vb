' Sends the current layout's armed empty-container constraints into the page WebView as bounding
' boxes keyed by object id. Each armed assignment whose group resolves to an empty object adds one
' millimetre rectangle plus its dock mode. The list is serialized to JSON and embedded in a script
' that rebuilds window.__omrEmptyChildBounds. Nothing is pushed when the WebView or layout is
' missing.
Option Strict On
Option Explicit On

Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports Microsoft.Web.WebView2.WinForms

Partial Public Class FormOMRDesigner
    Private Async Function OMRDOCK_PushLiveConstraintsAsync() As Task
        If OMREMPTY_WebView Is Nothing OrElse OMREMPTY_WebView.IsDisposed OrElse OMREMPTY_WebView.CoreWebView2 Is Nothing Then Exit Function
        Dim layout = OMRHIER_GetCurrentLayout()
        If layout Is Nothing Then Exit Function
        Dim constraints As New List(Of OMRDOCK_LiveConstraint)()
        If layout.ObjectGroupAssignments IsNot Nothing Then
            For Each item As OMRObjectGroupAssignment In layout.ObjectGroupAssignments
                If item Is Nothing OrElse Not item.EmptyContainmentArmed Then Continue For
                If String.IsNullOrWhiteSpace(item.ObjectId) OrElse String.IsNullOrWhiteSpace(item.GroupId) Then Continue For
                Dim emptyGroup = OMRDesignHierarchy.FindGroupById(layout, item.GroupId)
                If emptyGroup Is Nothing OrElse Not emptyGroup.IsEmptyObject Then Continue For
                ' The empty's Left and Top act as its centre, and its size is clamped to at least
                ' 2 mm. For example, centre 50 with width 10 gives 45 to 55, and width 1 becomes
                ' 2, giving 49 to 51.
                Dim halfWidthMm = Math.Max(2.0R, emptyGroup.EmptyWidthMm) / 2.0R
                Dim halfHeightMm = Math.Max(2.0R, emptyGroup.EmptyHeightMm) / 2.0R
                constraints.Add(New OMRDOCK_LiveConstraint With {
                    .ObjectId = item.ObjectId,
                    .Left = emptyGroup.EmptyLeftMm - halfWidthMm,
                    .Top = emptyGroup.EmptyTopMm - halfHeightMm,
                    .Right = emptyGroup.EmptyLeftMm + halfWidthMm,
                    .Bottom = emptyGroup.EmptyTopMm + halfHeightMm,
                    .DockMode = item.EmptyDockMode
                })
            Next
        End If
        ' The default serializer keeps the PascalCase property names (ObjectId, Left, Right,
        ' DockMode) that the script reads.
        Dim payload = System.Text.Json.JsonSerializer.Serialize(constraints)
        ' The map is replaced rather than merged, so an empty list clears earlier bounds. A
        ' repeated ObjectId keeps its last entry, and a missing DockMode becomes 0.
        Dim script = "(() => {" &
                    "const list=" & payload & ";" &
                    "const map=Object.create(null);" &
                    "for(const item of list){if(!item||!item.ObjectId){continue;}map[String(item.ObjectId)]={" &
                    "x:Number(item.Left)," &
                    "y:Number(item.Top)," &
                    "x2:Number(item.Right)," &
                    "y2:Number(item.Bottom)," &
                    "width:Number(item.Right)-Number(item.Left)," &
                    "height:Number(item.Bottom)-Number(item.Top)," &
                    "dock:Number(item.DockMode)||0," &
                    "emptyConstraint:true};}" &
                    "window.__omrEmptyChildBounds=map;return true;})()"
        ' Disposal or an unready WebView during the await is ignored.
        Try
            Await OMREMPTY_WebView.CoreWebView2.ExecuteScriptAsync(script)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Function


End Class
