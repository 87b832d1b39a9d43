' Contract for objects that set up a given WebEnvironment.
Imports Sydadex

Public Interface IWebEnvironmentInitializer
	Sub Initialize(env As WebEnvironment)
End Interface
