' Stands in for the engine's location helpers: paths and URIs resolved through the loaded location serializers.
Imports System.Runtime.CompilerServices

Namespace Sydadex.Common

    Public Module LocationExtensions

        ''' <summary>The location made by the loaded serializer of T (a CustomSerializer(Of T) that is an IDeserializer) from the argument.</summary>
        Private Function Deserialize(Of T)(argument As Object) As T
            Dim serializer = Statics.ConcreteTypes(GetType(CustomSerializer(Of T))).First(Function(s) GetType(IDeserializer).IsAssignableFrom(s))
            Try
                Return CType(CType(serializer.Create(argument), IDeserializer).Deserialize, T)
            Catch ex As Reflection.TargetInvocationException
                Runtime.ExceptionServices.ExceptionDispatchInfo.Throw(ex.InnerException)
                Throw
            End Try
        End Function

        ''' <summary>A text in one of the given protocols goes to the serializer's own path form, which keeps its case (a Uri lower-cases the host); a folder's in directory form, as a Uri's.</summary>
        Private Function PathArgument(path As String, directory As Boolean, ParamArray pathProtocols As CustomProtocols()) As Object
            Dim protocol = New GenericPathString(path).Protocol
            If pathProtocols.Any(Function(p) p.ToString = protocol) Then Return New GenericPathString(If(directory AndAlso Not path.EndsWith("/"), path & "/", path))
            Dim uri As Uri = Nothing
            If Uri.TryCreate(path, UriKind.Absolute, uri) AndAlso uri.Scheme.Length > 1 Then Return uri
            Return New GenericPathString(path)
        End Function

        <Extension> Public Function ToFileLocation(path As String) As FileLocation
            Return Deserialize(Of FileLocation)(PathArgument(path, False, CustomProtocols.github, CustomProtocols.s3, CustomProtocols.calendas))
        End Function

        <Extension> Public Function ToFileLocation(uri As Uri) As FileLocation
            Return Deserialize(Of FileLocation)(uri)
        End Function

        <Extension> Public Function ToDirectoryLocation(path As String) As IDirectoryLocation
            Return Deserialize(Of IDirectoryLocation)(PathArgument(path, True, CustomProtocols.github, CustomProtocols.s3))
        End Function

        <Extension> Public Function ToUriLocation(uri As Uri) As UriLocation
            Return New UriLocation(uri)
        End Function

    End Module

End Namespace
