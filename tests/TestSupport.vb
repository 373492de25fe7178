Imports System.Diagnostics
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Helpers the test classes share: reading, writing and calling the program's private members,
''' pumping the Windows Forms message loop, and the designers as the tests host them.
''' </summary>
Friend Module TestSupport

    Friend Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public

    ''' <summary>
    ''' A field of target, or the property Visual Basic puts in front of a WithEvents field. A Type
    ''' as target reads that type's shared member.
    ''' </summary>
    Friend Function GetField(target As Object, name As String) As Object
        Dim type As Type = If(TryCast(target, Type), target.GetType())
        Dim instance As Object = If(TypeOf target Is Type, Nothing, target)
        Dim field = type.GetField(name, Flags)
        If field IsNot Nothing Then Return field.GetValue(instance)
        Return type.GetProperty(name, Flags).GetValue(instance)
    End Function

    ''' <summary>Sets a field of target; a Type as target sets that type's shared field.</summary>
    Friend Sub SetField(target As Object, name As String, value As Object)
        Dim type As Type = If(TryCast(target, Type), target.GetType())
        type.GetField(name, Flags).SetValue(If(TypeOf target Is Type, Nothing, target), value)
    End Sub

    ''' <summary>
    ''' Calls the method of that name taking as many arguments; a Type as target calls that type's
    ''' shared method. What the method throws comes out wrapped in a TargetInvocationException.
    ''' </summary>
    Friend Function CallMember(target As Object, name As String, ParamArray args As Object()) As Object
        Dim type As Type = If(TryCast(target, Type), target.GetType())
        Dim method = type.GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length)
        Return method.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    ''' <summary>
    ''' Runs the message loop until condition holds or timeoutMs has passed, under the Windows Forms
    ''' context as the program runs it. Under xunit's context, xunit waits after the test for every
    ''' Async Sub the loop started (a page fit awaiting Task.Delay) and, with no loop left, forever.
    ''' </summary>
    Friend Sub PumpUntil(condition As Func(Of Boolean), Optional timeoutMs As Integer = 15000)
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim watch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.ElapsedMilliseconds < timeoutMs
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>
    ''' The answer-sheet designer in a shown form, as the main window hosts it, once its page is
    ''' ready. The caller closes and disposes the form (FindForm).
    ''' </summary>
    Friend Function ShowPageDesigner() As UserControlOMRPageDesigner
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Dim designer As New UserControlOMRPageDesigner() With {.Dock = DockStyle.Fill}
        Dim host As New Form() With {.Width = 900, .Height = 700, .ShowInTaskbar = False}
        host.Controls.Add(designer)
        host.Show()
        PumpUntil(Function() designer.IsWebViewReady, 15000)
        Assert.True(designer.IsWebViewReady)
        Return designer
    End Function

    ''' <summary>Hands a page message to the designer through the WebView2 stand-in, as the page posts it.</summary>
    Friend Sub PostPageMessage(designer As UserControlOMRPageDesigner, json As String)
        DirectCast(GetField(designer, "_webView"), WebView2).CoreWebView2.RaiseWebMessage(json)
        Application.DoEvents()
    End Sub

    Friend Function NewQuestionPaperDesigner() As UserControlQuestionPaperDesigner
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        Return New UserControlQuestionPaperDesigner()
    End Function

    ''' <summary>Makes the next EnsureDatabaseReady set the working database up again.</summary>
    Friend Sub ForgetDatabaseInitialization()
        SetField(GetType(OMRDatabaseManager), "IsInitialized", False)
    End Sub

    ''' <summary>Answers every message box that opens while the caller runs, and lists their texts.</summary>
    Friend Function AnswerMessageBoxes(seen As List(Of String), Optional answer As DialogResult = DialogResult.OK) As System.Windows.Forms.Timer
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                       seen.Add(box.Text)
                                       box.DialogResult = answer
                                   Next
                               End Sub
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' Acts on the next modal dialog of type T once its message loop runs, then closes it. What the
    ''' act throws is kept in the returned list, for the caller to check after the dialog.
    ''' </summary>
    Friend Function WhenDialogOpens(Of T As Form)(act As Action(Of T)) As List(Of Exception)
        Dim failures As New List(Of Exception)()
        Dim timer As New System.Windows.Forms.Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim dialog As T = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If dialog Is Nothing OrElse Not dialog.Visible Then Return
                                   timer.Stop()
                                   Try
                                       act(dialog)
                                   Catch ex As Exception
                                       failures.Add(ex)
                                   Finally
                                       dialog.Close()
                                   End Try
                               End Sub
        timer.Start()
        Return failures
    End Function

End Module
