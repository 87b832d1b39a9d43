''' <summary>
''' Event within a deploy, with a settable start time and a read-only name.
''' </summary>
Public Interface IDeployEvent
	Property StartTime As Date
	ReadOnly Property EventName As String
End Interface
