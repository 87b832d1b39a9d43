' Names an Amazon credential profile together with its region, either set by hand or copied from
' an SDK CredentialProfile, and joins both into one label.
Imports Sydadex.Common
Public Class AmazonProfile
    Implements IAmazonProfile

#Region "Properties"

    Public Property Name As String Implements IAmazonProfile.Name

    Public Property Region As String Implements IAmazonProfile.Region

#End Region

#Region "Methods"

    Public ReadOnly Property NameWithRegion As String
        Get
            Return $"{Me.Name} ({Me.Region})"
        End Get
    End Property

#End Region

#Region "Constructors"

    Public Sub New()

    End Sub

    Public Sub New(profile As Amazon.Runtime.CredentialManagement.CredentialProfile)
        Me.Name = profile.Name
        ' Keeps the region's system name; the profile must have a region, since reading SystemName
        ' from Nothing throws.
        Me.Region = profile.Region.SystemName
    End Sub

#End Region

End Class
