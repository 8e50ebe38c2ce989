' Attaches a file-system tile cache with a fifteen-day maximum expiration to a Bing REST map
' provider when tile caching is switched on. A cache that is already assigned is left as it is,
' and turning caching off changes nothing here. The cache folder is a subfolder of the user's
' local application data.
Imports System.Windows
Imports Telerik.Windows.Controls.Map
Imports System.IO
Imports System.ServiceModel.Syndication

Public NotInheritable Class BingRestMapProvider2
  Inherits BingRestMapProvider

  Public Sub New(mode As MapMode, labelVisible As Boolean, applicationId As String, useSession As Boolean)
    MyBase.New(mode, labelVisible, applicationId, useSession)
  End Sub

  ''' <summary>Called when the <see cref="BingRestMapProvider.IsTileCachingEnabled"/> property changes.</summary>
  ''' <param name="oldValue">The previous value.</param>
  ''' <param name="newValue">The current value.</param>
  Protected Overrides Sub OnIsTileCachingEnabledChanged(oldValue As Boolean, newValue As Boolean)
    If newValue Then
      If MyBase.CacheStorage Is Nothing Then

        'custom directory

        Dim asCacheFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' If no folder path is returned, the subfolder is not appended and the empty path is
        ' passed on unchanged.
        If String.IsNullOrEmpty(asCacheFolder) = False Then
          asCacheFolder = Path.Combine(asCacheFolder, "TelerikMapCache\")
        End If

        Dim loStorage As FileSystemCache = New Map.FileSystemCache2(asCacheFolder)

        'longer expiration time

        loStorage.MaxExpirationTime = TimeSpan.FromDays(15)


        ' Runs only while CacheStorage is still unset, so an earlier cache is never replaced.
        MyBase.CacheStorage = loStorage
      Else
        'defined: already set
      End If
    Else
      'caching disabled
    End If

  End Sub

End Class
