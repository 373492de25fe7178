' Keyboard message filter that forwards Delete and Alt keys to the designer that owns it. A Delete
' key-down asks the designer to delete its selection when the designer's form, or a form it owns,
' is active. Alt down and up messages update the designer's physical Alt state, but only while the
' designer's form is active and line snapping is on.
Imports System.Windows.Forms

Friend NotInheritable Class QuestionPaperLineSnapAltMessageFilter
    Implements IMessageFilter

    Private Const WM_KEYDOWN As Integer = &H100
    Private Const WM_KEYUP As Integer = &H101
    Private Const WM_SYSKEYDOWN As Integer = &H104
    Private Const WM_SYSKEYUP As Integer = &H105
    Private Const VK_MENU As Integer = &H12
    Private Const VK_LMENU As Integer = &HA4
    Private Const VK_RMENU As Integer = &HA5
    Private Const VK_DELETE As Integer = &H2E

    Private ReadOnly Owner As UserControlQuestionPaperDesigner

    Public Sub New(ownerControl As UserControlQuestionPaperDesigner)
        Owner = ownerControl
    End Sub

    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        If Owner Is Nothing OrElse Owner.IsDisposed Then Return False
        Dim isKeyDown As Boolean = m.Msg = WM_KEYDOWN OrElse m.Msg = WM_SYSKEYDOWN
        Dim isKeyUp As Boolean = m.Msg = WM_KEYUP OrElse m.Msg = WM_SYSKEYUP
        If Not isKeyDown AndAlso Not isKeyUp Then Return False

        ' The virtual-key code is in the low 16 bits of WParam. ToInt64 avoids overflow when
        ' WParam is 64-bit.
        Dim key As Integer = CInt(m.WParam.ToInt64() And &HFFFF)
        If key = VK_DELETE Then
            If isKeyDown Then
                Dim ownerForm As Form = Owner.FindForm()
                Dim activeForm As Form = Form.ActiveForm
                If ownerForm IsNot Nothing AndAlso (activeForm Is ownerForm OrElse (activeForm IsNot Nothing AndAlso activeForm.Owner Is ownerForm)) Then
                    Owner.RequestQuestionPaperDeleteSelectedObjectFromFilter()
                End If
            End If
            ' Returning False lets Delete still reach the focused control as usual.
            Return False
        End If

        If key <> VK_MENU AndAlso key <> VK_LMENU AndAlso key <> VK_RMENU Then Return False
        Dim designerForm As Form = Owner.FindForm()
        If designerForm Is Nothing OrElse Form.ActiveForm IsNot designerForm Then Return False
        If Not Owner.IsQuestionPaperLineSnapEnabledForFilter Then Return False

        If isKeyDown Then
            Owner.SetQuestionPaperLineSnapPhysicalAltStateFromFilter(True)
        ElseIf isKeyUp Then
            Owner.SetQuestionPaperLineSnapPhysicalAltStateFromFilter(False)
        End If
        ' Returning True consumes the Alt message, so it is not dispatched any further.
        Return True
    End Function
End Class
