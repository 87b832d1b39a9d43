''' <summary>
''' Pairs a product name with an executable file, both supplied through the two-argument
''' constructor.
''' </summary>
Public Class WixShortcut
    Property Executable As WixFile
    Sub New(name As String, [file] As WixFile)
        Me.ProductName = name
        Me.Executable = [file]
    End Sub

    Property ProductName As String

    Public Sub New()
        Throw New NotImplementedException
    End Sub
End Class
