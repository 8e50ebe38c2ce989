Imports System.Windows

Public NotInheritable Class WpfResources

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds an absolute pack URI for a file under src/Resources in this assembly. For
    ''' example, "a.png" gives ".../component/src/Resources/a.png".
    ''' </summary>
    Friend Shared Function CreateResourceURI(ByVal asName As String) As Uri
        Return New Uri("pack://application:,,,/Norrilia.WPFContent;component/src/Resources/" & asName, UriKind.Absolute)
    End Function

    ''' <summary>Returns the requested resource or Nothing if not found.</summary>
    ''' <typeparam name="T">The type expected.</typeparam>
    ''' <param name="asKey">The key to search for.</param>
    ''' <returns>T</returns>
    Public Shared Function TryGetResource(Of T As Class)(ByVal asKey As String) As T
        ' Nothing is returned both when the key is missing and when the resource is not a T.
        Dim loObj As Object = Application.Current.TryFindResource(asKey)
        If loObj IsNot Nothing Then
            Return TryCast(loObj, T)
        Else
            Return Nothing
        End If
    End Function

End Class
