Imports Newtonsoft.Json.Linq

Public NotInheritable Class TopconSite
       ''' <summary>
       ''' Site ID
       ''' </summary>
       Public ReadOnly Property ID As String

	''' <summary>
	''' Site UUID
	''' </summary>
	Public ReadOnly Property UUID As String

	''' <summary>
	''' Site Name
	''' </summary>
	Public ReadOnly Property Name As String

	''' <summary>
	''' Time Zone des Projekts
	''' </summary>
	Public ReadOnly Property TimeZone As String

	''' <summary>
	''' Links für diesen Site
	''' </summary>
	Public ReadOnly Property Links As JArray

	''' <summary>
	''' Ursprüngliche JSON für diesen Site
	''' </summary>
	Public ReadOnly Property SiteJSON As String

	''' <summary>
	''' Layer als JSON String
	''' </summary>
	Public Property LayersJSON As String
		Get
			Return mLayersJSON
		End Get
		Set
			' Assigning reparses at once. Invalid JSON leaves Layers empty rather than keeping
			' the previous entries.
			mLayersJSON = value
			LoadLayers()
		End Set
	End Property

	''' <summary>
	''' Taks als JSON String
	''' </summary>
	Public Property TasksJSON As String
		Get
			Return mTasksJSON
		End Get
		Set
			' Assigning reparses at once. Invalid JSON leaves Tasks empty rather than keeping
			' the previous entries.
			mTasksJSON = value
			LoadTasks()
		End Set
	End Property

	Friend ReadOnly Property Layers As IReadOnlyDictionary(Of Integer, String)
		Get
			Return mLayers
		End Get
	End Property

	''' <summary>
	''' Zuordnung Taks => Layer
	''' </summary>
	Friend ReadOnly Property Tasks As IReadOnlyDictionary(Of Integer, Integer)
		Get
			Return mTasks
		End Get
	End Property

	''' <summary>
	''' Layers and Tasks start empty. They are only filled when LayersJSON or TasksJSON is
	''' assigned.
	''' </summary>
	Friend Sub New(aSource As JObject)
		_SiteJSON = aSource.ToString()
		_ID = aSource.Value(Of String)("id")
		_Links = aSource.SelectToken("link")
		_Name = aSource.Value(Of String)("name")
		_UUID = aSource.Value(Of String)("uuid")
		_TimeZone = aSource.Value(Of String)("timeZone")
		mLayers = New Dictionary(Of Integer, String)
		mTasks = New Dictionary(Of Integer, Integer)
	End Sub

	Public Overrides Function ToString() As String
		Return Name
	End Function

	''' <summary>
	''' Alle Tasks ermitteln
	''' </summary>
	Private Sub LoadTasks()
		Dim _Root As JObject = Nothing
		Dim _JTokenLayer As JToken
		Dim _TasksArray As JArray

		mTasks.Clear()
		If ReaderUtils.JsonTryParse(TasksJSON, _Root) Then
			_TasksArray = _Root.SelectToken("tasks")
			mTasks = New Dictionary(Of Integer, Integer)(_TasksArray.Count)
			For Each _task In _TasksArray
				_JTokenLayer = _task("asbuiltLayerId")
				' A task without an as-built layer maps to 0. This matches the empty-name
				' entry 0 that LoadLayers adds, so such tasks still resolve to a layer name.
				If _JTokenLayer.Type = JTokenType.Null Then
					' Task ids must be unique, because Add throws on a duplicate key.
					mTasks.Add(_task.Value(Of Integer)("id"), 0)
				Else
					mTasks.Add(_task.Value(Of Integer)("id"), _JTokenLayer.Value(Of Integer)())
				End If
			Next
		End If

	End Sub

	''' <summary>
	''' Alle Layer ermitteln und mappen
	''' </summary>
	Private Sub LoadLayers()
		Dim _Root As JObject = Nothing
		Dim _LayerArray As JArray

		mLayers.Clear()
		If ReaderUtils.JsonTryParse(LayersJSON, _Root) Then
			_LayerArray = _Root.SelectToken("layers")
			mLayers = New Dictionary(Of Integer, String)(_LayerArray.Count)
			' Key 0 stands for "no layer". A layer in the JSON with id 0, or any repeated id,
			' makes Add throw.
			mLayers.Add(0, String.Empty)
			For Each _Layer In _LayerArray
				mLayers.Add(_Layer.Value(Of Integer)("id"), _Layer.Value(Of String)("name"))
			Next
		End If
	End Sub

	''' <summary>
	''' Ursprüngliche LayerIDs
	''' </summary>
	Private mLayers As Dictionary(Of Integer, String)
	''' <summary>
	''' Site Tasks
	''' </summary>
	Private mTasks As Dictionary(Of Integer, Integer)
	''' <summary>
	''' Site Layers als JSON
	''' </summary>
	Private mLayersJSON As String
	''' <summary>
	''' Site Tasks als JSON
	''' </summary>
	Private mTasksJSON As String
   End Class
