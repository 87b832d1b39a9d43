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

        Private Function PathArgument(path As String) As Object
            Dim uri As Uri = Nothing
            If Uri.TryCreate(path, UriKind.Absolute, uri) AndAlso uri.Scheme.Length > 1 Then Return uri
            Return New GenericPathString(path)
        End Function

        <Extension> Public Function ToFileLocation(path As String) As FileLocation
            Return Deserialize(Of FileLocation)(PathArgument(path))
        End Function

        <Extension> Public Function ToFileLocation(uri As Uri) As FileLocation
            Return Deserialize(Of FileLocation)(uri)
        End Function

        <Extension> Public Function ToDirectoryLocation(path As String) As IDirectoryLocation
            Return Deserialize(Of IDirectoryLocation)(PathArgument(path))
        End Function

        <Extension> Public Function ToUriLocation(uri As Uri) As UriLocation
            Return New UriLocation(uri)
        End Function

    End Module

End Namespace
