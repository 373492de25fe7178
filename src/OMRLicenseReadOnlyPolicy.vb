' Maps a license decision to an access mode and answers, for each operation and entry-point name,
' whether that mode permits it. EvaluateCurrent builds a live snapshot from
' OMRLicensePolicyEvaluator, PreviewScenario builds a simulated one for any chosen decision, and
' WouldAllow then checks the snapshot's mode. The entry-point tables are layered: anything allowed
' in bank-only mode is also allowed in free preparation, and full access allows everything.
Option Strict On
Option Explicit On


Friend NotInheritable Class OMRLicenseReadOnlyPolicy
    Private Sub New()
    End Sub

    Friend Enum AccessMode
        FullAccess
        BankOnlyAccess
        ActivationRequired
        FreePreparation
    End Enum

    Friend Enum OperationKind
        OpenExisting
        ViewExisting
        ViewExistingReports
        ExportExistingBackup
        ManageSubscription
        CreateNew
        ModifyExisting
        SaveChanges
        DeleteExisting
        PrintDocuments
        GradePapers
        SyncGradingResults
    End Enum

    ''' <summary>
    ''' Immutable pairing of a decision with its derived mode. Simulated marks snapshots from
    ''' PreviewScenario, which TryBlockOperation in the monitor refuses to act on.
    ''' </summary>
    Friend NotInheritable Class PolicySnapshot
        Friend ReadOnly Property SourceVerdict As OMRLicensePolicyEvaluator.LicenseDecision
        Friend ReadOnly Property Mode As AccessMode
        Friend ReadOnly Property Simulated As Boolean

        Friend Sub New(ByVal verdict As OMRLicensePolicyEvaluator.LicenseDecision,
                       ByVal modeValue As AccessMode,
                       ByVal isSimulation As Boolean)
            Me.SourceVerdict = verdict
            Me.Mode = modeValue
            Me.Simulated = isSimulation
        End Sub
    End Class

    Friend Shared Function EvaluateCurrent() As PolicySnapshot
        Dim result As OMRLicensePolicyEvaluator.PolicyResult = OMRLicensePolicyEvaluator.EvaluateCurrent()
        Return CreatePolicy(result.Decision, False)
    End Function

    Friend Shared Function PreviewScenario(ByVal verdict As OMRLicensePolicyEvaluator.LicenseDecision) As PolicySnapshot
        Return CreatePolicy(verdict, True)
    End Function

    Private Shared Function CreatePolicy(ByVal verdict As OMRLicensePolicyEvaluator.LicenseDecision,
                                         ByVal simulated As Boolean) As PolicySnapshot
        ' Valid leases get FullAccess, expired ones FreePreparation, and the two unlicensed
        ' decisions BankOnlyAccess; ActivationRequired is reached only for a value outside the
        ' four defined decisions.
        Dim mode As AccessMode = AccessMode.ActivationRequired
        Select Case verdict
            Case OMRLicensePolicyEvaluator.LicenseDecision.ValidSignedLease
                mode = AccessMode.FullAccess
            Case OMRLicensePolicyEvaluator.LicenseDecision.ExpiredSignedLease
                mode = AccessMode.FreePreparation
            Case OMRLicensePolicyEvaluator.LicenseDecision.NoRegisteredDevice,
                 OMRLicensePolicyEvaluator.LicenseDecision.MissingOrUnverifiableLease
                mode = AccessMode.BankOnlyAccess
            Case Else
                mode = AccessMode.ActivationRequired
        End Select
        Return New PolicySnapshot(verdict, mode, simulated)
    End Function

    ''' <summary>
    ''' A Nothing snapshot denies everything. ManageSubscription is checked before the mode, so it
    ''' stays reachable even under ActivationRequired, where every other operation is refused.
    ''' </summary>
    Friend Shared Function WouldAllow(ByVal snapshot As PolicySnapshot,
                                      ByVal operation As OperationKind,
                                      Optional ByVal entryPoint As String = Nothing) As Boolean
        If snapshot Is Nothing Then Return False
        Select Case operation
            Case OperationKind.ManageSubscription
                Return True
        End Select
        Select Case snapshot.Mode
            Case AccessMode.FullAccess
                Return True
            Case AccessMode.BankOnlyAccess
                Return AllowsBankOnlyOperation(operation, entryPoint)
            Case AccessMode.FreePreparation
                Return AllowsFreePreparationOperation(operation, entryPoint)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Allows a fixed set of student, question-bank and subject actions, each tied to one entry
    ''' point and its matching operation; a blank or unknown entry point is refused. For example,
    ''' Subjects.Update permits ModifyExisting but not DeleteExisting.
    ''' </summary>
    Friend Shared Function AllowsBankOnlyOperation(ByVal operation As OperationKind, ByVal entryPoint As String) As Boolean
        If operation = OperationKind.ManageSubscription Then Return True
        If String.IsNullOrWhiteSpace(entryPoint) Then Return False
        Select Case entryPoint
            Case "Students.Add"
                Return operation = OperationKind.CreateNew
            Case "Students.Update"
                Return operation = OperationKind.ModifyExisting
            Case "Students.Deactivate"
                Return operation = OperationKind.DeleteExisting
            Case "QuestionBank.SaveQuestion"
                Return operation = OperationKind.CreateNew OrElse operation = OperationKind.ModifyExisting
            Case "QuestionBank.DeleteOrArchive"
                Return operation = OperationKind.DeleteExisting
            Case "Subjects.SeedDefaults", "Subjects.Add"
                Return operation = OperationKind.CreateNew
            Case "Subjects.Update"
                Return operation = OperationKind.ModifyExisting
            Case "Subjects.Deactivate"
                Return operation = OperationKind.DeleteExisting
            Case Else
                Return False
        End Select
    End Function

    Friend Shared Function AllowsFreePreparationOperation(ByVal operation As OperationKind, ByVal entryPoint As String) As Boolean
        ' Bank-only rights are checked first, so free preparation grants everything bank-only mode
        ' does.
        If AllowsBankOnlyOperation(operation, entryPoint) Then
            Return True
        End If
        If String.IsNullOrWhiteSpace(entryPoint) Then
            Return False
        End If
        ' Worked case: Exams.Add with CreateNew fails the bank-only table, then matches here and
        ' returns True, while the same call in BankOnlyAccess mode is refused. No entry point here
        ' allows PrintDocuments, GradePapers, SyncGradingResults or ExportExistingBackup, so those
        ' need FullAccess.
        Select Case entryPoint
            Case "Designer.Workspace", "Template.New"
                Return operation = OperationKind.CreateNew
            ' Template.Open covers both opening and viewing; any other operation, such as
            ' SaveChanges, through this entry point is refused.
            Case "Template.Open"
                Return operation = OperationKind.OpenExisting OrElse operation = OperationKind.ViewExisting
            Case "Template.Save",
                 "Template.SaveAs",
                 "Template.CentralSave",
                 "AnswerKey.SaveMarkPackage"
                Return operation = OperationKind.SaveChanges
            Case "QuestionBank.SaveReusableItem"
                Return operation = OperationKind.CreateNew
            ' Only ViewExistingReports passes here; plain ViewExisting through these report entry
            ' points is refused.
            Case "Reports.OpenFromDesigner",
                 "Reports.OpenFromMobileResults"
                Return operation = OperationKind.ViewExistingReports
            Case "AnswerSheetTemplates.Add",
                 "Exams.Add",
                 "ExamQuestionBlocks.Add",
                 "ExamSheetVersions.Add"
                Return operation = OperationKind.CreateNew
            Case "AnswerSheetTemplates.Update",
                 "Exams.Update",
                 "ExamQuestionBlocks.Update",
                 "ExamSheetVersions.Update"
                Return operation = OperationKind.ModifyExisting
            Case "AnswerSheetTemplates.Deactivate",
                 "Exams.Deactivate",
                 "ExamQuestionBlocks.Delete",
                 "ExamSheetVersions.Archive",
                 "Template.DeleteFromBrowser",
                 "Canvas.DeleteObject"
                Return operation = OperationKind.DeleteExisting
            Case Else
                Return False
        End Select
    End Function
End Class
