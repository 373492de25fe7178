Imports System.Reflection
Imports System.Threading

Public Class ZzH5ScratchTests
    Private Shared Sub Pump()
        For i = 1 To 50
            Application.DoEvents()
            Thread.Sleep(5)
        Next
    End Sub

    <Fact>
    Public Sub Smoke()
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim failures As New List(Of String)
        Dim tryit = Sub(name As String, a As Action)
                        Try
                            a()
                        Catch ex As Exception
                            failures.Add(name & ": " & ex.ToString())
                        End Try
                    End Sub
        Dim designer As New UserControlOMRPageDesigner() With {.Dock = DockStyle.Fill}
        Dim host As New Form() With {.Width = 900, .Height = 700}
        host.Controls.Add(designer)
        host.Show()
        Pump()
        tryit("symbol", Sub()
                            Using f As New FormOMRSymbolPicker()
                                f.Show() : Pump() : f.Close()
                            End Using
                        End Sub)
        tryit("selapp", Sub()
                            Dim f As New FormSelectionAppearance()
                            f.Show() : Pump() : f.Close()
                            designer.ApplyRuntimeSelectionAppearance(OMRSelectionAppearanceStore.Current)
                        End Sub)
        tryit("tagpic", Sub()
                            Using f As New OMRTagPicturePicker()
                                f.Show() : Pump() : f.Close()
                            End Using
                        End Sub)
        tryit("preset-show", Sub()
                                 Using f As New FormBubbleGridPresetDesigner()
                                     f.Show() : Pump() : f.Close()
                                 End Using
                             End Sub)
        tryit("table-show", Sub()
                                Using f As New FormOMRTableDesigner()
                                    f.Show() : Pump() : f.Close()
                                End Using
                            End Sub)
        tryit("textblock-show", Sub()
                                    Using f As New FormOMRTextBlockEditor(Nothing)
                                        f.Show() : Pump() : f.Close()
                                    End Using
                                End Sub)
        tryit("eyedropper", Sub()
                                Dim c As New OMREyedropperPaletteControl()
                                host.Controls.Add(c) : Pump()
                                designer.SetRuntimeEyedropperMode(True) : designer.SetRuntimeEyedropperMode(False)
                            End Sub)
        tryit("circbtn", Sub()
                             Dim c As New OMRCircularToolButton() With {.Width = 40, .Height = 40}
                             host.Controls.Add(c) : c.Refresh() : Pump()
                         End Sub)
        tryit("measure", Sub()
                             Dim c As New OMRMeasurementToolsControl()
                             host.Controls.Add(c) : Pump()
                             Dim g As New OMRMeasurementGuidesControl()
                             host.Controls.Add(g) : Pump()
                         End Sub)
        tryit("grid/snap/zoom", Sub()
                                    designer.SetViewportPageGridVisible(True)
                                    designer.SetRuntimeObjectSnapEnabled(True)
                                    designer.SetRuntimeObjectSnapMode(OMRObjectSnapMode.Unified)
                                    designer.ZoomPercent = 150
                                    designer.SetViewportFocusMode(True) : designer.SetViewportFocusMode(False)
                                    designer.PanViewportByMouseDelta(10, 10)
                                    designer.ToggleViewportScenePanMode()
                                    Pump()
                                End Sub)
        tryit("border", Sub()
                            Dim s = designer.GetAnswerSheetPageBorderSettings()
                            s.Style = QuestionPaperPageBorderStyle.DoubleLine
                            designer.ApplyAnswerSheetPageBorderSettings(s)
                            If Not designer.PageSurface.BuildHtmlDocument().Contains("<svg") Then Throw New Exception("no svg")
                        End Sub)
        tryit("highlighter", Sub()
                                 designer.InitializeBubbleHighlighterSupport()
                                 designer.EnsureBubbleHighlighterMessagePipeline()
                             End Sub)
        tryit("smart", Sub()
                           designer.ArmAnswerSheetSmartFieldDrawing("{{StudentName}}")
                           designer.SetRuntimeDesignerTool("Text")
                       End Sub)
        tryit("mainform", Sub()
                              Dim f As New FormOMRDesigner()
                              f.Dispose()
                          End Sub)
        host.Close()
        Assert.True(failures.Count = 0, String.Join(vbLf & "-----" & vbLf, failures))
    End Sub
End Class
