' Stands in for the AWSSDK.SimpleEmail package: the SES sends the project makes, handed on over SES's query protocol.
Imports Amazon.Runtime
Imports Amazon.SimpleEmail.Model

Namespace Amazon.SimpleEmail
    Public Class AmazonSimpleEmailServiceClient
        Private ReadOnly Service As ServiceCall

        Public Sub New(credentials As AWSCredentials, region As RegionEndpoint)
            Service = New ServiceCall(credentials, region, "ses", "email.{0}.amazonaws.com")
        End Sub

        Public Function SendEmailAsync(request As SendEmailRequest) As Task(Of SendEmailResponse)
            Return Service.Query(Of SendEmailResponse)("SendEmail", "2010-12-01", request)
        End Function

        Public Function SendRawEmailAsync(request As SendRawEmailRequest) As Task(Of SendRawEmailResponse)
            Return Service.Query(Of SendRawEmailResponse)("SendRawEmail", "2010-12-01", request)
        End Function
    End Class
End Namespace

Namespace Amazon.SimpleEmail.Model
    Public Class SendEmailRequest : Inherits AmazonWebServiceRequest
        Public Property Destination As Destination
        Public Property Message As Message
        Public Property ReplyToAddresses As List(Of String)
        Public Property Source As String
    End Class

    Public Class SendEmailResponse : Inherits AmazonWebServiceResponse
        Public Property MessageId As String
    End Class

    Public Class SendRawEmailRequest : Inherits AmazonWebServiceRequest
        Public Property RawMessage As RawMessage
    End Class

    Public Class SendRawEmailResponse : Inherits AmazonWebServiceResponse
        Public Property MessageId As String
    End Class

    Public Class Destination
        Public Property BccAddresses As List(Of String)
        Public Property CcAddresses As List(Of String)
        Public Property ToAddresses As List(Of String)
    End Class

    Public Class Message
        Public Property Body As Body
        Public Property Subject As Content
    End Class

    Public Class Body
        Public Sub New(Optional text As Content = Nothing)
            Me.Text = text
        End Sub

        Public Property Html As Content
        Public Property Text As Content
    End Class

    Public Class Content
        ''' <summary>
        ''' The SDK's Content and RawMessage also have parameterless constructors that are set
        ''' through properties afterwards. Here both can be built only with their data argument.
        ''' Body matches the SDK, since its argument is optional.
        ''' </summary>
        Public Sub New(data As String)
            Me.Data = data
        End Sub

        Public Property Charset As String
        Public Property Data As String
    End Class

    Public Class RawMessage
        Public Sub New(data As IO.MemoryStream)
            Me.Data = data
        End Sub

        Public Property Data As IO.MemoryStream
    End Class
End Namespace
