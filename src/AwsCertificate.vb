' Wraps an ACM certificate summary. At construction it copies the summary's domain, status, type
' and dates into plain settable properties, and it keeps the summary in a private field.
Imports Sydadex.Common
Imports Sydadex.Sql

Public Class AwsCertificate
    Public Property DomainName As String
    Public Property Status As String
    Public Property CreationDate As Date
    Public Property ExpirationDate As Date?
    Public Property CertificateType As String

    Private Cert As Amazon.CertificateManager.Model.CertificateSummary

    Public ReadOnly Property CNAME As String
        Get
            Return DomainName.Cname
        End Get
    End Property

    Sub New(cert As Amazon.CertificateManager.Model.CertificateSummary)
        Me.Cert = cert
        Me.DomainName = cert.DomainName
        Me.Status = cert.Status.ToString
        ' CreationDate keeps the Date default when the summary has no issue time, while
        ' ExpirationDate stays Nothing when there is no expiry.
        If cert.IssuedAt.HasValue Then Me.CreationDate = cert.IssuedAt.Value
        If cert.NotAfter.HasValue Then Me.ExpirationDate = cert.NotAfter.Value.TruncateTime
        Me.CertificateType = cert.Type.ToString
    End Sub
End Class
