' Classifies the current license state into one of four decisions by checking, in order, for a
' registered device, for a signed ticket that can be read, and for whether that ticket's expiry
' has passed; the first failing check decides. The result carries the evaluation time and, for the
' two lease outcomes, the verified lease.
Option Strict On
Option Explicit On

Friend NotInheritable Class OMRLicensePolicyEvaluator
    Private Sub New()
    End Sub

    Friend Enum LicenseDecision
        ValidSignedLease
        ExpiredSignedLease
        NoRegisteredDevice
        MissingOrUnverifiableLease
    End Enum

    Friend NotInheritable Class PolicyResult
        Friend ReadOnly Property Decision As LicenseDecision
        Friend ReadOnly Property EvaluatedAtUtc As DateTimeOffset
        Friend ReadOnly Property SignedLease As OMRLicenseLeaseClient.VerifiedLease
        ''' <summary>
        ''' Only ValidSignedLease counts; an expired lease still carried in SignedLease does not
        ''' authorise anything.
        ''' </summary>
        Friend ReadOnly Property WouldAuthorizeIfEnforced As Boolean
            Get
                Return Decision = LicenseDecision.ValidSignedLease
            End Get
        End Property

        Friend Sub New(ByVal decisionValue As LicenseDecision,
                       ByVal evaluatedUtc As DateTimeOffset,
                       ByVal verified As OMRLicenseLeaseClient.VerifiedLease)
            Me.Decision = decisionValue
            Me.EvaluatedAtUtc = evaluatedUtc
            Me.SignedLease = verified
        End Sub
    End Class

    Friend Shared Function EvaluateCurrent() As PolicyResult
        Dim nowUtc As DateTimeOffset = DateTimeOffset.UtcNow
        If Not OMRLicenseLeaseClient.HasDevice() Then Return New PolicyResult(LicenseDecision.NoRegisteredDevice, nowUtc, Nothing)
        Dim verified As OMRLicenseLeaseClient.VerifiedLease = OMRLicenseLeaseClient.TryReadSignedTicketForPolicyDiagnostics()
        If verified Is Nothing Then Return New PolicyResult(LicenseDecision.MissingOrUnverifiableLease, nowUtc, Nothing)
        ' Compares against a fresh UtcNow rather than nowUtc, and uses <=, so a lease whose
        ' ExpiresUtc equals that moment is already treated as expired.
        If verified.ExpiresUtc <= DateTimeOffset.UtcNow Then Return New PolicyResult(LicenseDecision.ExpiredSignedLease, nowUtc, verified)
        Return New PolicyResult(LicenseDecision.ValidSignedLease, nowUtc, verified)
    End Function
End Class
