' Gates and records attempts at licensed operations. TryBlockOperation asks
' OMRLicenseReadOnlyPolicy for a fresh snapshot on every call and turns its WouldAllow answer into
' a block flag; when evaluation throws, it falls back to the bank-only rules. Observe only records
' what the policy would decide. Both write one pipe-separated line through AppendLog, which
' serialises writers on a shared lock and rotates the file at 2 MiB. Logging errors are swallowed
' so they cannot change the caller's outcome.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text

' Production enforcement guard for valuable operations.  It observes attempts,
' blocks commercial activities without a verified active lease and records
' metadata only.
Friend NotInheritable Class OMRLicenseOperationMonitor
    ''' <summary>
    ''' Written verbatim as the enforced= field of each Observe line; nothing else here reads it.
    ''' </summary>
    Private Const ShadowMonitoringEnabled As Boolean = True
    Private Const CommercialEnforcementEnabled As Boolean = True
    ''' <summary>
    ''' 2 * 1024 * 1024 = 2,097,152 bytes; once the log reaches this size, the next append first
    ''' moves it aside to the .old file.
    ''' </summary>
    Private Const MaxLogBytes As Long = 2 * 1024 * 1024
    ''' <summary>
    ''' Shared by every caller so that the size check, rotation and append in AppendLog run as one
    ''' step within this process.
    ''' </summary>
    Private Shared ReadOnly _writeLock As New Object()

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property CommercialEnforcementIsActive As Boolean
        Get
            Return CommercialEnforcementEnabled
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the caller must stop. The flag starts as True, so a Nothing or simulated
    ''' snapshot leaves the operation blocked and logged with verdict PolicyEvaluationFailure.
    ''' </summary>
    Friend Shared Function TryBlockOperation(ByVal operation As OMRLicenseReadOnlyPolicy.OperationKind,
                                             ByVal entryPoint As String) As Boolean
        Dim blocked As Boolean = True
        Dim verdict As String = "PolicyEvaluationFailure"
        Try
            Dim policy As OMRLicenseReadOnlyPolicy.PolicySnapshot = OMRLicenseReadOnlyPolicy.EvaluateCurrent()
            If policy IsNot Nothing AndAlso Not policy.Simulated Then
                blocked = Not OMRLicenseReadOnlyPolicy.WouldAllow(policy, operation, entryPoint)
                verdict = policy.SourceVerdict.ToString()
            End If
        Catch ex As Exception
            ' If evaluation throws, only the bank-only entry points stay open. For example,
            ' Students.Add with CreateNew is still allowed, while Template.Save with SaveChanges
            ' is blocked.
            blocked = Not OMRLicenseReadOnlyPolicy.AllowsBankOnlyOperation(operation, entryPoint)
            verdict = "Unverifiable:" & ex.GetType().Name
        End Try
        ' The log write is wrapped separately so an IO failure cannot flip the decision already
        ' made; the simulated, productionEnforced and commercialEnforcement fields are fixed text,
        ' not read from state.
        Try
            AppendLog(String.Format(CultureInfo.InvariantCulture,
                "{0:O} | stage=5L | action={1} | simulated=False | operation={2} | entry={3} | verdict={4} | productionEnforced=True | commercialEnforcement=True",
                DateTimeOffset.UtcNow,
                If(blocked, "release_block", "release_allow"), operation.ToString(), entryPoint, verdict))
        Catch ex As Exception
        End Try
        Return blocked
    End Function

    Friend Shared ReadOnly Property BlockExplanation As String
        Get
            Return "This operation requires an active signed license. A verified expired lease still permits Free Preparation: exam design, editing, saving and viewing existing reports. Printing, exporting, grading and syncing require renewal. Unactivated or unverifiable licenses retain bank, students and subjects access only. Renew in Program Preferences."
        End Get
    End Property

    Friend Shared Sub ShowBlockNotice(ByVal owner As IWin32Window)
        MessageBox.Show(owner,
            OMRMessageBoxText.T("License.FreePreparation.BlockNotice",
                "This action requires an active signed license. A verified expired lease permits preparing and saving exams, but not printing, exporting, grading or syncing. Unactivated or unverifiable licenses retain question-bank, student and subject editing only. Renew or activate in Program Preferences."),
            OMRMessageBoxText.T("M115", "License required"),
            MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Friend Shared ReadOnly Property LogFilePath As String
        Get
            Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "OMRSheetDesigner", "Diagnostics", "LicensePolicy5J.log")
        End Get
    End Property

    ''' <summary>
    ''' Records what the policy would decide without blocking anything. Any failure, including one
    ''' raised by EvaluateCurrent, is swallowed, and then no line is written.
    ''' </summary>
    Friend Shared Sub Observe(ByVal operation As OMRLicenseReadOnlyPolicy.OperationKind,
                              ByVal entryPoint As String)
        Try
            Dim policy As OMRLicenseReadOnlyPolicy.PolicySnapshot = OMRLicenseReadOnlyPolicy.EvaluateCurrent()
            Dim wouldAllow As Boolean = OMRLicenseReadOnlyPolicy.WouldAllow(policy, operation, entryPoint)
            AppendLog(String.Format(CultureInfo.InvariantCulture,
                "{0:O} | stage=5J | action=attempt | operation={1} | entry={2} | verdict={3} | mode={4} | wouldAllow={5} | enforced={6}",
                DateTimeOffset.UtcNow,
                operation.ToString(),
                entryPoint,
                policy.SourceVerdict.ToString(),
                policy.Mode.ToString(),
                wouldAllow.ToString(CultureInfo.InvariantCulture),
                ShadowMonitoringEnabled.ToString(CultureInfo.InvariantCulture)))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Creates the Diagnostics folder on demand and keeps at most one older file, because any
    ''' previous .old is deleted before the move. It then appends the line as UTF-8 without a
    ''' byte-order mark.
    ''' </summary>
    Private Shared Sub AppendLog(ByVal lines As String)
        SyncLock _writeLock
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(LogFilePath))
            If IO.File.Exists(LogFilePath) AndAlso New IO.FileInfo(LogFilePath).Length >= MaxLogBytes Then
                If IO.File.Exists(LogFilePath & ".old") Then IO.File.Delete(LogFilePath & ".old")
                IO.File.Move(LogFilePath, LogFilePath & ".old")
            End If
            IO.File.AppendAllText(LogFilePath, lines & Environment.NewLine, New UTF8Encoding(False))
        End SyncLock
    End Sub

End Class
